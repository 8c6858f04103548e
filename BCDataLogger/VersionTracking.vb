''' <summary>
''' Holds one module-wide, reassignable text field describing the program's release.
''' </summary>
Friend Module VersionTracking
    Public RevisionString As String = "BCDataLogger Release 6.1.0.03, January 10th, 2022"
End Module
