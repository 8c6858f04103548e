Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The list of OPC UA servers, one UASettingsParameters each, named by EqpName (any letter case). The list is
''' read from its XML file when created, and every change writes the file again; a missing file is an empty list.
''' A backslash in the path is taken as the folder separator of the system the program runs on.
''' </summary>
Public Class UASvrList
    Private Shared ReadOnly moXml As New XmlSerializer(GetType(List(Of UASettingsParameters)), New XmlRootAttribute("OPCUASvrList"))
    Private ReadOnly msPath As String
    Private ReadOnly moSvrs As List(Of UASettingsParameters)

    Public Sub New(ByVal FilePath As String)
        msPath = FilePath.Replace("\"c, Path.DirectorySeparatorChar)
        If File.Exists(msPath) Then
            Using fs As New FileStream(msPath, FileMode.Open, FileAccess.Read)
                moSvrs = CType(moXml.Deserialize(fs), List(Of UASettingsParameters))
            End Using
        Else
            moSvrs = New List(Of UASettingsParameters)
        End If
    End Sub

    Public Function Count() As Integer
        Return moSvrs.Count
    End Function

    Public Function Items() As IEnumerable(Of UASettingsParameters)
        Return moSvrs
    End Function

    Public Function SvrNames() As IEnumerable(Of String)
        Return moSvrs.Select(Function(s) s.EqpName).ToList()
    End Function

    Public Function Contains(ByVal Name As String) As Boolean
        Return IndexOf(Name) >= 0
    End Function

    ''' <summary>The server of that name, or Nothing.</summary>
    Public Function Item(ByVal Name As String) As UASettingsParameters
        Dim i As Integer = IndexOf(Name)
        Return If(i >= 0, moSvrs(i), Nothing)
    End Function

    ''' <summary>Adds the server, or replaces the one of the same name in its place, and saves the list.</summary>
    Public Sub AddSvr(ByVal Svr As UASettingsParameters)
        Dim i As Integer = IndexOf(Svr.EqpName)
        If i >= 0 Then
            moSvrs(i) = Svr
        Else
            moSvrs.Add(Svr)
        End If
        Save()
    End Sub

    Public Sub RmvSvr(ByVal Name As String)
        Dim i As Integer = IndexOf(Name)
        If i >= 0 Then
            moSvrs.RemoveAt(i)
            Save()
        End If
    End Sub

    Private Function IndexOf(ByVal Name As String) As Integer
        Return moSvrs.FindIndex(Function(s) String.Equals(s.EqpName, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(msPath)))
        Using fs As New FileStream(msPath, FileMode.Create, FileAccess.Write)
            moXml.Serialize(fs, moSvrs)
        End Using
    End Sub
End Class
