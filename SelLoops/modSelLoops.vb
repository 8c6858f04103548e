' Probes an OPC UA server and reports its name, description, endpoint and software version, or the
' client's error text. TryOPCUAConnection turns the string security options into library enums,
' builds an endpoint URL when none is given, and initializes the client. It then browses the
' Objects folder and asks IsNBSServer about each name. The first match gives the reported name and
' the path for reading SoftwareVersion.
Imports System.IO
Imports EvreRen.OPC.Client
Imports EvreRen.OPC.Client.UA
Module ModSelLoops
    Public gFileMutex As System.Threading.Mutex = Nothing
    Public Structure opcuaInfo
        Dim Name As String
        Dim Desc As String
        Dim EndPt As String
        Dim SWVer As String
        Dim ErrReturned As String
    End Structure
    Function IsNBSServer(ByVal Servername As String) As Boolean
        Try
            If Servername = "" Then
                Return False
            End If
            If InStr(Servername, "\") > 0 Then 'cannot process old opc da server yet.
                Return False
            End If
            Dim FilePath As String = Application.StartupPath
            ' The match is a case-insensitive substring search over the whole file text, so a name
            ' matches if it appears anywhere in the file. A missing or unreadable file throws, and
            ' the Catch turns that into False.
            Dim ServerList As String = UCase(File.ReadAllText(FilePath & "\NBSServerList.txt"))
            If InStr(ServerList, UCase(Servername)) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function TryOPCUAConnection(ByVal IPAddr As String, Optional ByVal Port As String = "4840", Optional ByVal UAServerUrl As String = "", Optional ByVal UserName As String = "", Optional ByVal PW As String = "", Optional ByVal SecPolicy As String = "Basic256", Optional ByVal SecMode As String = "SignAndEncrypt") As opcuaInfo

        Dim uaInfo As opcuaInfo = New opcuaInfo
        uaInfo.Name = "" : uaInfo.Desc = ""
        uaInfo.EndPt = ""
        uaInfo.SWVer = ""
        uaInfo.ErrReturned = ""
        Dim OPCUA As ClientUABase
        Dim uaSecPolicy As SecurityPolicy = SecurityPolicy.Basic256
        Dim authMode As AuthenticationMode = AuthenticationMode.Anonymous
        Dim uaSecMode As SecurityMode = SecurityMode.SignAndEncrypt
        ' An empty user name selects anonymous login, and any other value selects user-name login.
        If UserName = "" Then
            authMode = AuthenticationMode.Anonymous
        Else
            authMode = AuthenticationMode.UserName
        End If
        ' Only "NONE" and "SIGN" are recognized, in any case. Every other text, including "Sign &
        ' Encrypt", falls to SignAndEncrypt.
        If UCase(SecMode) = "NONE" Then
            uaSecMode = SecurityMode.None
        ElseIf UCase(SecMode) = "SIGN" Then
            uaSecMode = SecurityMode.Sign
        Else
            uaSecMode = SecurityMode.SignAndEncrypt
        End If

        Select Case UCase(SecPolicy)
            ' Policy None overrides the SecMode argument and forces security mode None.
            Case "NONE"
                uaSecPolicy = SecurityPolicy.None
                uaSecMode = SecurityMode.None
            Case "BASIC256SHA256" : uaSecPolicy = SecurityPolicy.Basic256Sha256
            Case "BASIC128RSA15" : uaSecPolicy = SecurityPolicy.Basic128Rsa15
            Case "AES128_SHA256_RSAOAEP" : uaSecPolicy = SecurityPolicy.Aes128_Sha256_RsaOaep
            Case "AES256_SHA256_RSAPSS" : uaSecPolicy = SecurityPolicy.Aes256_Sha256_RsaPss
            Case Else : uaSecPolicy = SecurityPolicy.Basic256
        End Select


        OPCUA = New ClientUABase
        OPCUA.CertificateStoreBasePath = "%CommonApplicationData%\CYVAVEX\CertificateStores\"
        If UAServerUrl = "" Then
            UAServerUrl = "opc.tcp://" & IPAddr & ":" & Port & "/"
        End If
        Dim Desc, EndPt As String
        If OPCUA.Init("CoreClient", UAServerUrl, "CoreClient", UserName, PW, False, Nothing, Nothing, uaSecMode, uaSecPolicy, authMode, Nothing, True, False) Then
            Desc = OPCUA.Information(2).Item2
            EndPt = OPCUA.Information(3).Item2

            Dim ListName As Object = New List(Of String)
            OPCUA.BrowseDomains("Objects", ListName, False, False)
            Dim Found As Boolean = False
            Dim ServerName As String
            If ListName.Count > 0 Then
                For i As Integer = 0 To ListName.Count - 1
                    ServerName = ListName(i)
                    ' Drops the first 8 characters of each browsed name, and only the first 5
                    ' remaining characters are checked against the list.
                    ServerName = Right(ServerName, Len(ServerName) - 8)
                    If IsNBSServer(Left(ServerName, 5)) Then
                        Found = True
                        uaInfo.Name = ServerName
                        Exit For
                    End If
                Next
                If Found Then
                    uaInfo.Desc = Desc : uaInfo.EndPt = EndPt
                    Dim Value As New EvreRen.OPC.Client.ItemData
                    OPCUA.Read("Objects" & "/" & ServerName & "/" & "SoftwareVersion", Value, False)
                    uaInfo.SWVer = Value.Value
                Else
                    ' With no listed name found, the server description fills both Name and Desc,
                    ' and SWVer stays empty.
                    uaInfo.Name = Desc : uaInfo.Desc = Desc : uaInfo.EndPt = EndPt
                End If

            End If

        Else
            ' On a failed Init only ErrReturned is set, and every other field stays an empty
            ' string.
            uaInfo.ErrReturned = OPCUA.ErrorMessage
        End If

        Return uaInfo
    End Function

End Module
