''' <summary>
''' Module members are shared, so RevisionString needs no instance.
''' </summary>
Module RevisionTracking

    '6.1.0.2 Updated for new Databasesetupv1

    ''' <summary>
    ''' Release 6.0.0.2 3/11/22
    ''' </summary>
    Public RevisionString As String = "ProgramView Release 6.0.0.2 3/11/22"
End Module
