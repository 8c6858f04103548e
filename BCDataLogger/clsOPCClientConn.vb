' Connects the batch data logger to one equipment server over either OPC DA or OPC UA, depending
' on which constructor runs, and keeps that server's per-loop item registrations, queued writes
' and controller groups. Callers register a loop's items with an AddLoopToServerGroup overload and
' its shutdown item with AddLoopSDItem. Each item gets an integer key derived from the loop
' number, and RefreshItems hands that key back to the parent logger with every value it reads.
' Changes are queued per loop by the Add...ChgRequest functions and are sent only when the
' matching Write... function runs. That function drops each change the server accepted and keeps
' the rest for the next call, while Dispose releases the controller groups and, under DA, the
' groups and the connection.
Option Strict Off
Option Explicit On

Imports OPCDA.NET
Imports System.Threading

Imports EvreRen.OPC.Client
Imports EvreRen.OPC.Client.UA

''' <summary>
''' Holds one server connection. The mbOPCUA flag set by the constructor decides, for the object's
''' whole life, whether each public method works through the UA client and the path dictionaries or
''' through the DA server, its two groups and the handle dictionaries.
''' </summary>
Friend Class clsOPCClientConn
    Implements IDisposable

    ''' <summary>
    ''' DA server connection. It stays Nothing under UA and is set back to Nothing when the DA
    ''' connect or status check fails; later steps in the constructor test it before adding groups.
    ''' </summary>
    Private moOPC As OPCDA.NET.OpcServer

    ''' <summary>
    ''' Group holding every loop's process items. It is created inactive with a requested update
    ''' rate of 2000 and is first activated when a loop's items are added without error.
    ''' RefreshItems reads its cache, and every Write... function except WriteShutdown writes
    ''' through it.
    ''' </summary>
    Private WithEvents moOPCGroup As OPCDA.NET.OpcGroup
    ''' <summary>
    ''' Separate group for the per-loop shutdown items, created with a requested update rate of
    ''' 10000. Only AddLoopSDItem, RemoveLoopFromSDGroup, WriteShutdown and Dispose touch it.
    ''' </summary>
    Private WithEvents moSDGroup As OPCDA.NET.OpcGroup

    ''' <summary>
    ''' Set True only at the end of a constructor that got past its early returns. The UA
    ''' constructor leaves it False when the server is not in the XML list or when Init or the
    ''' browse fails.
    ''' </summary>
    Private mbConnected As Boolean = False
    ''' <summary>
    ''' Client handle counter for groups: 1 for the loop group and 2 for the shutdown group, then
    ''' one more for each DA controller group, so the first controller group gets 3.
    ''' </summary>
    Private miGrpHandle As Integer
    ''' <summary>
    ''' Maps a loop item's client handle, which is the encoded key such as LoopID*14+101, to the
    ''' server handle that AddItems returned. Only items added without error are stored, and this is
    ''' the dictionary the Add...ChgRequest functions check under DA.
    ''' </summary>
    Private moHandles As Generic.Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Same mapping for shutdown items, keyed by LoopID+32, so loop 3 is stored under 35.
    ''' </summary>
    Private moSDHandles As Generic.Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Pending setpoint writes keyed by LoopID, not by item key. A later request for the same loop
    ''' overwrites the value, and an entry is removed only after the server accepts its write.
    ''' </summary>
    Private moSPChgs As Generic.Dictionary(Of Integer, Single)
    ''' <summary>
    ''' The gain, deadband, control-mode and primary queues below follow the same rule as moSPChgs,
    ''' each tied to its own slot in the 14-item layout: P 108, I 109, D 110, deadband 107, mode
    ''' 105, primary 113.
    ''' </summary>
    Private moPGainChgs As Generic.Dictionary(Of Integer, Single)
    Private moIGainChgs As Generic.Dictionary(Of Integer, Single)
    Private moDGainChgs As Generic.Dictionary(Of Integer, Single)
    Private moDBGainChgs As Generic.Dictionary(Of Integer, Single)
    ''' <summary>
    ''' Control mode is queued as a Single like the others; only the UA path of WriteCntrlMode
    ''' converts it to an integer before writing.
    ''' </summary>
    Private moCntrlModeChgs As Generic.Dictionary(Of Integer, Single)
    Private moPrimaryChgs As Generic.Dictionary(Of Integer, Single)

    ''' <summary>
    ''' Pending shutdown flags keyed by LoopID. WriteShutdown finds the handle at LoopID+32 under
    ''' DA, or the path in uaShutDnItems under UA.
    ''' </summary>
    Private moSDChgs As Generic.Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Controller groups keyed by controller name. The name must equal an EquipmentName row for
    ''' RefreshControllerItems to copy that group's properties into the database.
    ''' </summary>
    Private moCtrls As Generic.Dictionary(Of String, clsControllerGroup)
    Private moParent As clsBatchDataLogger

    ''' <summary>
    ''' Unnamed mutex owned by this instance. It is held around each DA group write and each
    ''' controller refresh so these calls do not overlap across threads; the queue dictionaries are
    ''' changed outside it.
    ''' </summary>
    Private moMutex As System.Threading.Mutex

    ''' <summary>
    ''' Under UA this is True when the server list file mentions the equipment, and it selects the
    ''' fixed user-name login. Under DA it is True when the server name has one of two prefixes, and
    ''' it decides whether AddControllerGroup loads equipment items.
    ''' </summary>
    Private mbNBSServer As Boolean = False

    Private moServerName As String
    ''' <summary>
    ''' Returns EquipName under UA or Server under DA, exactly as passed to the constructor.
    ''' </summary>
    Public ReadOnly Property ServerName() As String
        Get
            ServerName = moServerName
        End Get
    End Property
    ''' <summary>
    ''' True when characters 5 to 11 of ServerName equal R320TCP, compared without case. For example
    ''' xxx.R320TCP.1 matches, while a name shorter than 5 characters gives an empty Mid$ and False.
    ''' Under DA it selects the 14-item key layout over the 5-item one for setpoint lookups and
    ''' RefreshItems, and the gain, mode and primary functions return False when it is False.
    ''' </summary>
    Private ReadOnly Property TCPServer() As Boolean
        Get
            TCPServer = (UCase(Mid$(ServerName, 5, 7)) = "R320TCP")
        End Get
    End Property

    ''' <summary>
    ''' Fixed by the constructor; every public method branches on it before anything else.
    ''' </summary>
    Private mbOPCUA As Boolean = False
    ''' <summary>
    ''' UA client. It is Nothing after any failed UA construction and under DA.
    ''' </summary>
    Private moUAClient As ClientUABase

    ''' <summary>
    ''' UA counterpart of moHandles, mapping an encoded item key to a browse path such as
    ''' Objects/Unit1/Loop2/PV. The AddLoopToServerGroup overloads fill it, and RefreshItems reads
    ''' all of it at once.
    ''' </summary>
    Private uaBatchItems As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Shutdown path per plain LoopID; unlike DA, no +32 offset is added here.
    ''' </summary>
    Private uaShutDnItems As Dictionary(Of Integer, String)
    ''' <summary>
    ''' UA key layout in use: False after the 5-item overload and True after the 14-item one. It is
    ''' one flag for all loops, so the most recent overload call decides how every loop's keys are
    ''' computed in RefreshItems and in the write functions. The gain, deadband, mode and primary
    ''' functions refuse to work while it is False.
    ''' </summary>
    Private mb14Items As Boolean = False

    Public ReadOnly Property Connected() As Boolean
        Get
            Connected = mbConnected
        End Get
    End Property

#Region "New"

    ''' <summary>
    ''' Builds a UA connection in four steps. It decides login and security settings from the server
    ''' list file or the UA server list XML, creates and initialises the client, then browses
    ''' Objects to confirm the server answers. Any failure returns early with moUAClient Nothing and
    ''' Connected False, and the DA fields moOPC, moOPCGroup and moSDGroup stay Nothing throughout.
    ''' </summary>
    Public Sub New(ByVal opcuaURL As String, ByVal BatchName As String, ByVal Parent As clsBatchDataLogger, ByVal EquipName As String, moDB As DbSetup.DatabaseSetup)
        mbOPCUA = True

        ' These two dictionaries are created before the Try, so they exist even when construction
        ' fails later. The other dictionaries below are created only after the server list file
        ' has been read.
        uaBatchItems = New Dictionary(Of Integer, String)
        uaShutDnItems = New Dictionary(Of Integer, String)

        Try
            'opc ua path instead
            Dim strTmp As String = Application.StartupPath
            ' Reads the list file from the application's startup folder; a missing file throws and
            ' lands in the Catch, which ends construction.
            Dim strServerList As String = System.IO.File.ReadAllText(strTmp & "\NBSServerList.txt")
            ' The whole file is searched, case-insensitive, for the first five characters of
            ' EquipName, and InStr returns 0 when they are not found. For example, EquipName
            ' Fermenter2 counts as listed if FERME appears anywhere in the file.
            Dim szServer As Integer = InStr(UCase(strServerList), UCase(Left$(EquipName, 5)))
            If szServer > 0 Then
                mbNBSServer = True
            Else
                mbNBSServer = False
            End If

            ' Stored before the branch below, so ServerName never carries the leading slash added
            ' there.
            moServerName = EquipName

            moParent = Parent

            moHandles = New Generic.Dictionary(Of Integer, Integer)
            moSPChgs = New Generic.Dictionary(Of Integer, Single)
            moPGainChgs = New Generic.Dictionary(Of Integer, Single)
            moIGainChgs = New Generic.Dictionary(Of Integer, Single)
            moDGainChgs = New Generic.Dictionary(Of Integer, Single)
            moDBGainChgs = New Generic.Dictionary(Of Integer, Single)
            moCntrlModeChgs = New Generic.Dictionary(Of Integer, Single)
            moPrimaryChgs = New Generic.Dictionary(Of Integer, Single)

            moSDChgs = New Generic.Dictionary(Of Integer, Boolean)
            moSDHandles = New Generic.Dictionary(Of Integer, Integer)
            moCtrls = New Generic.Dictionary(Of String, clsControllerGroup)
            moMutex = New Mutex

            Dim EquipmentTable As New DataTable
            Dim ServerLogin As String = ""
            Dim ServerPswd As String = ""
            ' Defaults used for servers in the list file: Basic256 with sign-and-encrypt and
            ' anonymous login, the last of which the branch below replaces with user name and
            ' password.
            Dim UaPolicy As SecurityPolicy = SecurityPolicy.Basic256
            Dim UaSecMode As SecurityMode = SecurityMode.SignAndEncrypt
            Dim OPCUAAuthMode As AuthenticationMode = AuthenticationMode.Anonymous
            Dim listOPCDomains As Object

            ' Servers found in the list file skip the XML lookup and log in with fixed
            ' credentials.
            If mbNBSServer Then
                ServerLogin = "OPCClient"
                ServerPswd = "<OPC_PASSWORD>"
                OPCUAAuthMode = AuthenticationMode.UsernameAndPassword
                EquipName = "/" & EquipName
            Else
                moDB.GetDb(EquipmentTable, BatchName, "Equipment")
                EquipmentTable.Select("EquipmentName = '" & Replace(EquipName, "'", "''") & "'")

                ' Per-server UA settings come from an XML file at a fixed path. A server missing
                ' from that list ends construction at Exit Sub, with no client created and
                ' Connected left False.
                Dim UASvrList As SelLoops.UASvrList = New SelLoops.UASvrList("C:\BioCommand\OPCUASvrList.xml")

                If UASvrList.Contains(EquipName) Then

                    Dim UASrvrParam As SelLoops.UASettingsParameters = UASvrList.Item(EquipName)

                    ' Anonymous servers get empty credentials; otherwise the user name and
                    ' password come from the list entry.
                    If UASrvrParam.AuthAnonymous Then
                        ServerLogin = ""
                        ServerPswd = ""
                        OPCUAAuthMode = AuthenticationMode.Anonymous
                    Else
                        ServerLogin = UASrvrParam.UAUserName
                        ServerPswd = UASrvrParam.UAPswd
                        OPCUAAuthMode = AuthenticationMode.UsernameAndPassword
                    End If

                    Dim UASecPolicy As String = UASrvrParam.SecurityPolicy
                    ' Policy names are compared upper-cased, so none and None both disable
                    ' security, and any unrecognised name falls back to Basic256. Choosing None
                    ' also forces message mode None, and the mode block below is then skipped.
                    If UASecPolicy.ToUpper() = "NONE" Then
                        UaPolicy = SecurityPolicy.None
                        UaSecMode = SecurityMode.None

                    ElseIf UASecPolicy.ToUpper() = "BASIC256SHA256" Then
                        UaPolicy = SecurityPolicy.Basic256Sha256

                    ElseIf UASecPolicy.ToUpper() = "BASIC256" Then
                        UaPolicy = SecurityPolicy.Basic256

                    ElseIf UASecPolicy.ToUpper() = "AES128_SHA256_RSAOAEP" Then
                        UaPolicy = SecurityPolicy.Aes128_Sha256_RsaOaep

                    ElseIf UASecPolicy.ToUpper() = "AES256_SHA256_RSAPSS" Then
                        UaPolicy = SecurityPolicy.Aes256_Sha256_RsaPss

                    Else
                        UaPolicy = SecurityPolicy.Basic256
                    End If

                    ' For a secured policy the mode string selects SignAndEncrypt or Sign, and any
                    ' other text gives mode None. This means a secured policy can end up paired
                    ' with mode None.
                    If UaPolicy <> SecurityPolicy.None Then
                        If UASrvrParam.MsgSecurityMode.ToUpper() = "SIGNANDENCRYPT" Then
                            UaSecMode = SecurityMode.SignAndEncrypt
                        ElseIf UASrvrParam.MsgSecurityMode.ToUpper() = "SIGN" Then
                            UaSecMode = SecurityMode.Sign
                        Else
                            UaSecMode = SecurityMode.None
                        End If
                    End If
                Else
                    Exit Sub
                End If
            End If

            ' The client is created with a certificate store base path under the common
            ' application data folder. Init then receives the URL, credentials, security mode,
            ' policy and authentication mode together.
            moUAClient = New ClientUABase With
             {
             .CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"
             }

            Dim SuccInit As Boolean = moUAClient.Init("CoreClient", opcuaURL, "CoreClient", ServerLogin, ServerPswd, False, Nothing, Nothing, UaSecMode, UaPolicy, OPCUAAuthMode, Nothing, True, False)
            ' On failure, both a generic message and the client's own URL, security settings and
            ' error text go to the file log, and then the client is dropped.
            If Not SuccInit Then
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.NewUA - Init Client failed.")
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCClientConn.New - ServerUrl - " & moUAClient.ServerUrl.ToString() & " SecMode - " & moUAClient.SecurityMode.ToString() & " SecPolicy - " & moUAClient.SecurityPolicy.ToString() & " AuthMode - " & moUAClient.AuthenticationMode & " ErrorMsg returned from connection - " & moUAClient.ErrorMessage)
                End If
                moUAClient = Nothing
                Return
            End If

            ' listOPCDomains is declared As Object, so with Option Strict Off the Count below is
            ' resolved at run time on the List(Of String).
            listOPCDomains = New List(Of String)
            ' Browsing the Objects folder serves as the connection test. An empty result counts as
            ' a failed connection, showing a message box and leaving Connected False.
            moUAClient.BrowseDomains("Objects", listOPCDomains, False, False)
            If listOPCDomains.Count <= 0 Then
                MsgBox("Error Browse OPCUA domains failed.", MsgBoxStyle.OkOnly, "Batch Data Logger")
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.NewUA - Browse OPCUA domains failed.")
                End If
                moUAClient = Nothing
                Return
            End If

        Catch ex As Exception
            ' Any exception, including a missing list file, shows its message, logs the full
            ' exception text and leaves moUAClient Nothing.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Batch Data Logger")
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.NewUA - " & ex.ToString)
            End If
            moUAClient = Nothing
            Return
        End Try

        ' Reached only when every step above succeeded.
        mbConnected = True

    End Sub
    ''' <summary>
    ''' Builds a DA connection in three steps. It connects to Server locally or on Machine, checks
    ''' the server status, and then adds the loop group and the shutdown group. A failed result code
    ''' at any step shows a message, logs it and returns with Connected False.
    ''' </summary>
    Public Sub New(ByVal Machine As String, ByVal Server As String, ByVal BatchName As String, ByVal Parent As clsBatchDataLogger)
        Dim status As OPCDA.SERVERSTATUS = Nothing
        Dim lRet As Integer

        mbOPCUA = False
        Try
            ' Either of two name prefixes, in any case, sets mbNBSServer. Nothing here resets it,
            ' since it starts False.
            If UCase(Left$(Server, 3)) = "NBS" Then
                mbNBSServer = True
            End If
            If UCase(Left$(Server, 6)) = "BIOFLO" Then
                mbNBSServer = True
            End If

            moServerName = Server

            moParent = Parent

            moHandles = New Generic.Dictionary(Of Integer, Integer)
            moSPChgs = New Generic.Dictionary(Of Integer, Single)
            moPGainChgs = New Generic.Dictionary(Of Integer, Single)
            moIGainChgs = New Generic.Dictionary(Of Integer, Single)
            moDGainChgs = New Generic.Dictionary(Of Integer, Single)
            moDBGainChgs = New Generic.Dictionary(Of Integer, Single)
            moCntrlModeChgs = New Generic.Dictionary(Of Integer, Single)
            moPrimaryChgs = New Generic.Dictionary(Of Integer, Single)

            moSDChgs = New Generic.Dictionary(Of Integer, Boolean)
            moSDHandles = New Generic.Dictionary(Of Integer, Integer)
            moCtrls = New Generic.Dictionary(Of String, clsControllerGroup)
            moMutex = New Mutex

            moOPC = New OPCDA.NET.OpcServer

            ' Only the exact, case-sensitive text LOCAL selects the one-argument Connect; any
            ' other Machine value is passed as the remote host.
            If Machine = "LOCAL" Then
                lRet = moOPC.Connect(Server)
            Else
                lRet = moOPC.Connect(Machine, Server)
            End If

            ' A failed connect shows the numeric result and clears moOPC before returning.
            If OPC.HRESULTS.Failed(lRet) Then
                MsgBox("Error " & lRet.ToString & " at connection to server.", MsgBoxStyle.OkOnly, "Batch Data Logger")
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New - " & lRet.ToString)
                End If
                moOPC = Nothing
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Batch Data Logger")
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New - " & ex.ToString)
            End If
            moOPC = Nothing
            Return

        End Try

        Try
            ' A status query right after connecting confirms the server answers; the returned
            ' status is not examined further.
            lRet = moOPC.GetStatus(status)
            If OPC.HRESULTS.Failed(lRet) Then
                MsgBox("Error " & lRet.ToString & " at GetStatus.", MsgBoxStyle.OkOnly, "Batch Data Logger")
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New - get status " & lRet.ToString)
                End If
                moOPC = Nothing
                Return
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New - get status " & ex.ToString)
            End If
            moOPC = Nothing
            Return

        End Try

        ' Every failure above returns early, so moOPC is set whenever execution reaches this
        ' point.
        If Not moOPC Is Nothing Then
            Try
                miGrpHandle = 1

                ' Group name is the batch name plus Items, with client handle 1. It is created
                ' inactive, and AddLoopToServerGroup activates it once items are added.
                moOPCGroup = moOPC.AddGroup(BatchName & "Items", False, 2000, miGrpHandle, lRet)
                ' A failed result code returns before the shutdown group is created and leaves
                ' Connected False.
                If OPC.HRESULTS.Failed(lRet) Then
                    MsgBox("Error " & lRet.ToString & " at AddGroup.", MsgBoxStyle.OkOnly, "Batch Data Logger")
                    If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                        moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New create OPC group - " & lRet.ToString)
                    End If
                    moOPCGroup = Nothing
                    Return
                End If

            Catch ex As Exception
                ' Unlike a failed result code, an exception is only logged. Construction then goes
                ' on to the shutdown group and to Connected True with moOPCGroup Nothing, and
                ' AddLoopToServerGroup returns False after that.
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Batch Data Logger")
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New create OPC group - " & ex.ToString)
                End If
                moOPCGroup = Nothing

            End Try
        End If

        If Not moOPC Is Nothing Then
            Try
                ' The shutdown group gets client handle 2.
                miGrpHandle += 1
                moSDGroup = moOPC.AddGroup(BatchName & "ShutdownItems", False, 10000, miGrpHandle, lRet)
                If OPC.HRESULTS.Failed(lRet) Then
                    MsgBox("Error " & lRet.ToString & " at AddShutdownGroup.", MsgBoxStyle.OkOnly, "Batch Data Logger")
                    If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                        moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New create OPC Shutdown group - " & lRet.ToString)
                    End If
                    moSDGroup = Nothing
                    Return
                End If

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Batch Data Logger")
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.New create OPC Shutdown group - " & ex.ToString)
                End If
                ' As with the loop group, an exception here leaves moSDGroup Nothing but
                ' construction still reaches Connected True. AddLoopSDItem then returns False
                ' under DA.
                moSDGroup = Nothing

            End Try
        End If

        ' Reached when no failed result code caused an early return, even if a group-creation
        ' exception was logged.
        mbConnected = True
    End Sub

#End Region

    ''' <summary>
    ''' Registers a loop's items under keys LoopID*5+100 to +104. PV is required and the other four
    ''' are optional. For loop 3 the keys are 115 PV, 116 SP, 117 OU, 118 MD and 119 UN, and an
    ''' empty optional item leaves its key unused. Under UA the method only records browse paths;
    ''' under DA it replaces the loop's previous items in the loop group and maps each client handle
    ''' to its server handle.
    ''' </summary>
    Public Function AddLoopToServerGroup(ByVal LoopID As Integer, ByVal PVItem As String, ByVal SPItem As String, ByVal OUItem As String, ByVal MDItem As String, ByVal UNItem As String) As Boolean

        ' LoopID must be at least 1, so the smallest keys in use are 105 to 109. moHandles is
        ' Nothing only when the UA constructor failed before creating the dictionaries.
        If LoopID < 1 Then Return False
        If moHandles Is Nothing Then Return False
        If PVItem = "" Then Return False


        If mbOPCUA = True Then
            ' Marks the shared UA layout as 5 items per loop; see mb14Items.
            mb14Items = False

            ' All five old keys are removed first. This lets re-registering a loop replace its
            ' paths, stops an item that is now empty from keeping its old path, and keeps the Add
            ' calls below from throwing on a duplicate key.
            If uaBatchItems.ContainsKey(LoopID * 5 + 100) = True Then
                uaBatchItems.Remove(LoopID * 5 + 100)
            End If
            If uaBatchItems.ContainsKey(LoopID * 5 + 101) = True Then
                uaBatchItems.Remove(LoopID * 5 + 101)
            End If
            If uaBatchItems.ContainsKey(LoopID * 5 + 102) = True Then
                uaBatchItems.Remove(LoopID * 5 + 102)
            End If
            If uaBatchItems.ContainsKey(LoopID * 5 + 103) = True Then
                uaBatchItems.Remove(LoopID * 5 + 103)
            End If
            If uaBatchItems.ContainsKey(LoopID * 5 + 104) = True Then
                uaBatchItems.Remove(LoopID * 5 + 104)
            End If
            ' Every dot in the item name becomes a slash under Objects, so Unit1.Loop2.PV becomes
            ' Objects/Unit1/Loop2/PV.
            uaBatchItems.Add(LoopID * 5 + 100, "Objects/" & Replace(PVItem, ".", "/", 1, -1, vbBinaryCompare))

            If SPItem <> "" Then
                uaBatchItems.Add(LoopID * 5 + 101, "Objects/" & Replace(SPItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If OUItem <> "" Then
                uaBatchItems.Add(LoopID * 5 + 102, "Objects/" & Replace(OUItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If MDItem <> "" Then
                uaBatchItems.Add(LoopID * 5 + 103, "Objects/" & Replace(MDItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If UNItem <> "" Then
                uaBatchItems.Add(LoopID * 5 + 104, "Objects/" & Replace(UNItem, ".", "/", 1, -1, vbBinaryCompare))
            End If

            Return True
        End If


        ' The DA path needs the loop group, which is Nothing if group creation failed in the
        ' constructor.
        If moOPCGroup Is Nothing Then Return False

        ' Removes this loop's earlier items from the group and from moHandles, so the Add calls
        ' below do not hit duplicate keys.
        RemoveLoopFromServerGroupNBS(LoopID)

        Dim ItemDef() As OPCDA.NET.OPCItemDef
        Dim ItemRes() As OPCDA.NET.OPCItemResult
        ' The array size is 1 for PV plus 1 for each non-empty optional item; for example, PV, SP
        ' and MD give 3.
        Dim numItems As Integer = 1

        If SPItem <> "" Then
            numItems += 1
        End If
        If OUItem <> "" Then
            numItems += 1
        End If
        If MDItem <> "" Then
            numItems += 1
        End If
        If UNItem <> "" Then
            numItems += 1
        End If

        ReDim ItemDef(numItems - 1)


        Try

            ItemDef(0) = New OPCDA.NET.OPCItemDef
            ItemDef(0).AccessPath = ""
            ItemDef(0).ItemID = PVItem
            ItemDef(0).HandleClient = LoopID * 5 + 100
            ItemDef(0).Active = True


            ' numItems is reset and reused as the next free array slot, so items are packed
            ' without gaps while each keeps its fixed key offset. With PV, SP and MD, slot 2 holds
            ' MD with key LoopID*5+103.
            numItems = 1
            If SPItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = SPItem
                ItemDef(numItems).HandleClient = LoopID * 5 + 101
                ItemDef(numItems).Active = True
                numItems += 1

            End If

            If OUItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = OUItem
                ItemDef(numItems).HandleClient = LoopID * 5 + 102
                ItemDef(numItems).Active = True
                numItems += 1
            End If

            If MDItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = MDItem
                ItemDef(numItems).HandleClient = LoopID * 5 + 103
                ItemDef(numItems).Active = True
                numItems += 1
            End If

            If UNItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = UNItem
                ItemDef(numItems).HandleClient = LoopID * 5 + 104
                ItemDef(numItems).Active = True
                numItems += 1
            End If

            ' AddItems returns one result per definition in the same order, so ItemRes(i) belongs
            ' to ItemDef(i).
            moOPCGroup.AddItems(ItemDef, ItemRes)
            Dim LastFailed As Boolean = False
            ' Every item is checked. Failures are logged and skipped, while successes are stored
            ' in moHandles even when another item failed, so a partial registration stays in place
            ' and the function returns False.
            For i As Integer = 0 To numItems - 1
                If OPC.HRESULTS.Failed(ItemRes(i).Error) Then
                    If moParent.ErrLog IsNot Nothing Then
                        moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddLoopToServerGroup - OPCGroup.AddItems failed.  Add item " & ItemDef(i).ItemID & " returned result code " & ItemRes(i).Error)
                    End If
                    LastFailed = True
                Else
                    moHandles.Add(ItemDef(i).HandleClient, ItemRes(i).HandleServer)
                End If
            Next

            ' Any failed item returns False before the group is activated and the data callback is
            ' set up.
            If LastFailed Then Return False

            ' Activation and the callback setup run on every successful registration, not only the
            ' first.
            moOPCGroup.Active = True
            moOPCGroup.AdviseIOPCDataCallback()

            Return (True)

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddLoopToServerGroup - " & ex.ToString)
            End If
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Registers a loop's items like the 5-item overload, but with fourteen slots at LoopID*14+100
    ''' to +113. In order, the slots are PV, SP, OU, MD, UN, control mode, total, deadband, P, I, D,
    ''' SP low limit, SP high limit and primary. For loop 2 the keys run from 128 to 141, so the P
    ''' gain is 136. The gain, deadband, mode and primary write functions work only with loops
    ''' registered this way.
    ''' </summary>
    Public Function AddLoopToServerGroup(ByVal LoopID As Integer, ByVal PVItem As String, ByVal SPItem As String, ByVal OUItem As String, ByVal MDItem As String, ByVal UNItem As String, ByVal CtrlMode As String, ByVal Total As String, ByVal Deadband As String, ByVal PGain As String, ByVal IGain As String, ByVal DGain As String, ByVal SPLowLim As String, ByVal SPHighLim As String, ByVal Primary As String) As Boolean

        If LoopID < 1 Then Return False
        If moHandles Is Nothing Then Return False
        If PVItem = "" Then Return False

        If mbOPCUA = True Then
            ' Switches the shared UA layout to 14 items per loop. Loops registered earlier through
            ' the 5-item overload keep their old keys, while every lookup now uses this layout.
            mb14Items = True

            ' All fourteen old slots are cleared, so a re-registration fully replaces the loop's
            ' paths.
            If uaBatchItems.ContainsKey(LoopID * 14 + 100) = True Then
                uaBatchItems.Remove(LoopID * 14 + 100)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 101) = True Then
                uaBatchItems.Remove(LoopID * 14 + 101)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 102) = True Then
                uaBatchItems.Remove(LoopID * 14 + 102)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 103) = True Then
                uaBatchItems.Remove(LoopID * 14 + 103)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 104) = True Then
                uaBatchItems.Remove(LoopID * 14 + 104)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 105) = True Then
                uaBatchItems.Remove(LoopID * 14 + 105)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 106) = True Then
                uaBatchItems.Remove(LoopID * 14 + 106)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 107) = True Then
                uaBatchItems.Remove(LoopID * 14 + 107)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 108) = True Then
                uaBatchItems.Remove(LoopID * 14 + 108)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 109) = True Then
                uaBatchItems.Remove(LoopID * 14 + 109)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 110) = True Then
                uaBatchItems.Remove(LoopID * 14 + 110)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 111) = True Then
                uaBatchItems.Remove(LoopID * 14 + 111)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 112) = True Then
                uaBatchItems.Remove(LoopID * 14 + 112)
            End If
            If uaBatchItems.ContainsKey(LoopID * 14 + 113) = True Then
                uaBatchItems.Remove(LoopID * 14 + 113)
            End If

            ' Same dot-to-slash path conversion as the 5-item overload.
            uaBatchItems.Add(LoopID * 14 + 100, "Objects/" & Replace(PVItem, ".", "/", 1, -1, vbBinaryCompare))

            If SPItem <> "" Then
                uaBatchItems.Add(LoopID * 14 + 101, "Objects/" & Replace(SPItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If OUItem <> "" Then
                uaBatchItems.Add(LoopID * 14 + 102, "Objects/" & Replace(OUItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If MDItem <> "" Then
                uaBatchItems.Add(LoopID * 14 + 103, "Objects/" & Replace(MDItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If UNItem <> "" Then
                uaBatchItems.Add(LoopID * 14 + 104, "Objects/" & Replace(UNItem, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If CtrlMode <> "" Then
                uaBatchItems.Add(LoopID * 14 + 105, "Objects/" & Replace(CtrlMode, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If Total <> "" Then
                uaBatchItems.Add(LoopID * 14 + 106, "Objects/" & Replace(Total, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If Deadband <> "" Then
                uaBatchItems.Add(LoopID * 14 + 107, "Objects/" & Replace(Deadband, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If PGain <> "" Then
                uaBatchItems.Add(LoopID * 14 + 108, "Objects/" & Replace(PGain, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If IGain <> "" Then
                uaBatchItems.Add(LoopID * 14 + 109, "Objects/" & Replace(IGain, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If DGain <> "" Then
                uaBatchItems.Add(LoopID * 14 + 110, "Objects/" & Replace(DGain, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If SPLowLim <> "" Then
                uaBatchItems.Add(LoopID * 14 + 111, "Objects/" & Replace(SPLowLim, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If SPHighLim <> "" Then
                uaBatchItems.Add(LoopID * 14 + 112, "Objects/" & Replace(SPHighLim, ".", "/", 1, -1, vbBinaryCompare))
            End If
            If Primary <> "" Then
                uaBatchItems.Add(LoopID * 14 + 113, "Objects/" & Replace(Primary, ".", "/", 1, -1, vbBinaryCompare))
            End If

            Return True
        End If


        ' These guards repeat the ones above; the group check matters only on the DA path.
        If LoopID < 1 Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If PVItem = "" Then Return False

        ' Uses the 14-slot remover, which matches the keys this overload creates.
        RemoveLoopFromServerGroup(LoopID)

        Dim ItemDef() As OPCDA.NET.OPCItemDef
        Dim ItemRes() As OPCDA.NET.OPCItemResult
        Dim numItems As Integer = 1

        If SPItem <> "" Then
            numItems += 1
        End If
        If OUItem <> "" Then
            numItems += 1
        End If
        If MDItem <> "" Then
            numItems += 1
        End If
        If UNItem <> "" Then
            numItems += 1
        End If
        If CtrlMode <> "" Then
            numItems += 1
        End If
        If Total <> "" Then
            numItems += 1
        End If
        If Deadband <> "" Then
            numItems += 1
        End If
        If PGain <> "" Then
            numItems += 1
        End If
        If IGain <> "" Then
            numItems += 1
        End If
        If DGain <> "" Then
            numItems += 1
        End If
        If SPLowLim <> "" Then
            numItems += 1
        End If
        If SPHighLim <> "" Then
            numItems += 1
        End If
        If Primary <> "" Then
            numItems += 1
        End If

        ReDim ItemDef(numItems - 1)

        Try
            ItemDef(0) = New OPCDA.NET.OPCItemDef
            ItemDef(0).AccessPath = ""
            ItemDef(0).ItemID = PVItem
            ItemDef(0).HandleClient = LoopID * 14 + 100
            ItemDef(0).Active = True

            ' Same packing as the 5-item overload: numItems becomes the next free slot while each
            ' key keeps its fixed offset.
            numItems = 1
            If SPItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = SPItem
                ItemDef(numItems).HandleClient = LoopID * 14 + 101
                ItemDef(numItems).Active = True
                numItems += 1

            End If
            If OUItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = OUItem
                ItemDef(numItems).HandleClient = LoopID * 14 + 102
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If MDItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = MDItem
                ItemDef(numItems).HandleClient = LoopID * 14 + 103
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If UNItem <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = UNItem
                ItemDef(numItems).HandleClient = LoopID * 14 + 104
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If CtrlMode <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = CtrlMode
                ItemDef(numItems).HandleClient = LoopID * 14 + 105
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If Total <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = Total
                ItemDef(numItems).HandleClient = LoopID * 14 + 106
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If Deadband <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = Deadband
                ItemDef(numItems).HandleClient = LoopID * 14 + 107
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If PGain <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = PGain
                ItemDef(numItems).HandleClient = LoopID * 14 + 108
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If IGain <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = IGain
                ItemDef(numItems).HandleClient = LoopID * 14 + 109
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If DGain <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = DGain
                ItemDef(numItems).HandleClient = LoopID * 14 + 110
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If SPLowLim <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = SPLowLim
                ItemDef(numItems).HandleClient = LoopID * 14 + 111
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If SPHighLim <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = SPHighLim
                ItemDef(numItems).HandleClient = LoopID * 14 + 112
                ItemDef(numItems).Active = True
                numItems += 1
            End If
            If Primary <> "" Then
                ItemDef(numItems) = New OPCDA.NET.OPCItemDef
                ItemDef(numItems).AccessPath = ""
                ItemDef(numItems).ItemID = Primary
                ItemDef(numItems).HandleClient = LoopID * 14 + 113
                ItemDef(numItems).Active = True
                numItems += 1
            End If

            ' Results line up with ItemDef index for index, and the handling below matches the
            ' 5-item overload.
            moOPCGroup.AddItems(ItemDef, ItemRes)
            Dim LastFailed As Boolean = False
            For i As Integer = 0 To numItems - 1
                If OPC.HRESULTS.Failed(ItemRes(i).Error) Then
                    If moParent.ErrLog IsNot Nothing Then
                        moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddLoopToServerGroup - OPCGroup.AddItems failed.  Add item " & ItemDef(i).ItemID & " returned result code " & ItemRes(i).Error)
                    End If
                    LastFailed = True
                Else
                    moHandles.Add(ItemDef(i).HandleClient, ItemRes(i).HandleServer)
                End If
            Next

            If LastFailed Then Return False

            moOPCGroup.Active = True
            moOPCGroup.AdviseIOPCDataCallback()

            Return (True)

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddLoopToServerGroup - " & ex.ToString)
            End If
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Registers the loop's shutdown flag item, named ItemName plus Shutdown. Under UA it stores
    ''' the path under the plain LoopID. Under DA it replaces any previous item and adds the new one
    ''' to the shutdown group with client handle LoopID+32, for example 35 for loop 3. It returns
    ''' False if the DA add reports an error or throws.
    ''' </summary>
    Public Function AddLoopSDItem(ByVal LoopID As Integer, ByVal ItemName As String) As Boolean
        Dim ItemDef() As OPCDA.NET.OPCItemDef
        Dim ItemRes() As OPCDA.NET.OPCItemResult

        If LoopID < 1 Then Return False
        ' Refuses only under DA when no shutdown group exists, because under UA moSDGroup is
        ' always Nothing.
        If moSDGroup Is Nothing And Not mbOPCUA Then Return False
        If moSDHandles Is Nothing Then Return False

        If mbOPCUA = True Then
            If uaShutDnItems.ContainsKey(LoopID) = True Then
                uaShutDnItems.Remove(LoopID)
            End If

            ' Dots are replaced after Shutdown is appended, so ItemName Unit1.Loop2 becomes
            ' Objects/Unit1/Loop2/Shutdown.
            Dim strTmp As String = "Objects/" & ItemName & "/Shutdown"
            strTmp = Replace(strTmp, ".", "/", 1, -1, vbBinaryCompare)
            uaShutDnItems.Add(LoopID, strTmp)

            Return True
        End If

        ' Removes any shutdown item already added for this loop, so its handle key is free again.
        RemoveLoopFromSDGroup(LoopID)
        ReDim ItemDef(0)

        Try
            ItemDef(0) = New OPCDA.NET.OPCItemDef
            ItemDef(0).AccessPath = ""
            ItemDef(0).ItemID = ItemName & ".Shutdown"
            ItemDef(0).HandleClient = LoopID + 32
            ItemDef(0).Active = True

            moSDGroup.AddItems(ItemDef, ItemRes)

            ' A failed item returns False before its handle is stored or the group is activated.
            If OPC.HRESULTS.Failed(ItemRes(0).Error) Then Return False

            moSDHandles.Add(ItemDef(0).HandleClient, ItemRes(0).HandleServer)

            ' The shutdown group is activated and advised after every successful add, not only the
            ' first.
            moSDGroup.Active = True
            moSDGroup.AdviseIOPCDataCallback()

            Return (True)

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddLoopSDItem - " & ex.ToString)
            End If
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes the loop's shutdown item from moSDHandles and from the shutdown group; a loop
    ''' without one is a no-op. The dictionary entry is removed before the server call, so an
    ''' exception in RemoveItems is only logged and the handle is forgotten anyway. Under UA
    ''' moSDGroup is Nothing, so this does nothing.
    ''' </summary>
    Public Sub RemoveLoopFromSDGroup(ByVal LoopID As Integer)
        Dim hItems() As Integer = Nothing
        Dim sErrs() As Integer

        If LoopID < 1 Then Exit Sub
        If moSDGroup Is Nothing Then Exit Sub
        If moSDHandles Is Nothing Then Exit Sub

        Try
            If moSDHandles.ContainsKey(LoopID + 32) Then
                ReDim hItems(0)
                hItems(0) = moSDHandles.Item(LoopID + 32)
                moSDHandles.Remove(LoopID + 32)
            End If

            If Not hItems Is Nothing Then
                ' The per-item error codes returned in sErrs are not examined.
                moSDGroup.RemoveItems(hItems, sErrs)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.RemoveLoopFromSDGroup - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads every registered loop item once and passes each value to the parent logger with its
    ''' encoded key, which the parent decodes into loop and item. Under UA all paths are read in one
    ''' call; under DA the loop group's cache is read. Values from the 14-item layout go to
    ''' UpdateLoopData, and values from the 5-item layout go to UpdateLoopDataNBS.
    ''' </summary>
    Public Sub RefreshItems()

        Dim vIList() As Integer
        Dim vItemStatus() As OPCDA.NET.OPCItemState = Nothing

        Dim i As Integer = 0
        Dim ItemValues As Object()
        Dim ItemKeys As String()
        Dim LoopIDs As Integer()
        Dim ii As Integer

        Try
            If mbOPCUA = True Then
                ' And evaluates both tests; both the client and the parent must be set for any
                ' read to happen.
                If moUAClient IsNot Nothing And moParent IsNot Nothing Then
                    ReDim ItemValues(uaBatchItems.Count - 1)
                    ReDim ItemKeys(uaBatchItems.Count - 1)
                    ReDim LoopIDs(uaBatchItems.Count - 1)
                    ' Dictionary keys and values enumerate in matching order, so LoopIDs(i) is the
                    ' encoded key for the path in ItemKeys(i). Despite the array name, these are
                    ' item keys such as 143, not loop numbers.
                    uaBatchItems.Keys.CopyTo(LoopIDs, 0)
                    uaBatchItems.Values.CopyTo(ItemKeys, 0)
                    Try
                        ' One ReadValues call covers all paths, and ItemValues comes back in the
                        ' same order as ItemKeys.
                        moUAClient.ReadValues(ItemKeys, ItemValues)
                        For iv = 0 To uaBatchItems.Count - 1
                            ' Every value is reported with quality 192 and the current local time
                            ' rather than a server timestamp.
                            If mb14Items Then moParent.UpdateLoopData(LoopIDs(iv), ItemValues(iv), 192, Date.Now) Else moParent.UpdateLoopDataNBS(LoopIDs(iv), ItemValues(iv), 192, Date.Now)
                        Next
                    Catch
                        ' If the read throws, every registered key is reported with value 0,
                        ' quality 0 and a fixed past timestamp, so the parent sees all items as
                        ' bad in the same refresh.
                        For iv = 0 To uaBatchItems.Count - 1
                            If mb14Items Then moParent.UpdateLoopData(LoopIDs(iv), 0, 0, "1/1/2000") Else moParent.UpdateLoopDataNBS(LoopIDs(iv), 0, 0, "1/1/2000")
                        Next
                    End Try

                End If

                ' The UA branch never reaches the DA read below.
                Exit Sub
            End If


            ' Sized from the handle count, so with no loops registered the array is empty.
            ReDim vIList(moHandles.Count - 1)

            If Not moOPCGroup Is Nothing And Not moParent Is Nothing Then
                ' Collects server handles, which is the form Read expects; the client handles come
                ' back in the results.
                For Each iClient In moHandles.Values
                    vIList(i) = iClient
                    i = i + 1
                Next
                ' Reads from the server's cache rather than the device, so values are only as
                ' fresh as the group's update rate.
                moOPCGroup.Read(OPCDA.OPCDATASOURCE.OPC_DS_CACHE, vIList, vItemStatus)

                If Not vItemStatus Is Nothing Then

                    ii = vItemStatus.Length - 1
                    i = 0

                    Do While i <= ii
                        ' TCPServer, not the overload used at registration, decides which parent
                        ' method decodes each key here.
                        If TCPServer Then
                            moParent.UpdateLoopData(vItemStatus(i).HandleClient, vItemStatus(i).DataValue, vItemStatus(i).Quality, vItemStatus(i).TimeStampNet)
                        Else
                            moParent.UpdateLoopDataNBS(vItemStatus(i).HandleClient, vItemStatus(i).DataValue, vItemStatus(i).Quality, vItemStatus(i).TimeStampNet)
                        End If
                        i = i + 1
                    Loop
                End If
            End If

        Catch ex As Exception
            If moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.RefreshItems - " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Removes every item a 14-slot registration could have made for the loop, keys LoopID*14+100
    ''' to +113, deleting each from moHandles and collecting its server handle. The collected items
    ''' are then removed from the loop group in one call. Pending change requests for the loop stay
    ''' in their queues.
    ''' </summary>
    Public Sub RemoveLoopFromServerGroup(ByVal LoopID As Integer)
        Dim hItems(), sErrs() As Integer
        Dim index As Integer = 0

        If LoopID < 1 Then Exit Sub
        If moOPCGroup Is Nothing Then Exit Sub
        If moHandles Is Nothing Then Exit Sub

        Try
            For i As Integer = 100 To 113
                If moHandles.ContainsKey(LoopID * 14 + i) Then
                    ' The handle array grows by one slot per key found, and ReDim Preserve keeps
                    ' the handles already collected.
                    ReDim Preserve hItems(index)
                    hItems(index) = moHandles.Item(LoopID * 14 + i)
                    index += 1
                    moHandles.Remove(LoopID * 14 + i)
                End If
            Next

            ' The server is called only when at least one item was found.
            If index > 0 Then
                moOPCGroup.RemoveItems(hItems, sErrs)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.RemoveLoopFromServerGroup - " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Five-slot counterpart of RemoveLoopFromServerGroup for keys LoopID*5+100 to +104; loop 3
    ''' clears keys 115 to 119.
    ''' </summary>
    Public Sub RemoveLoopFromServerGroupNBS(ByVal LoopID As Integer)
        Dim hItems(), sErrs() As Integer
        Dim index As Integer = 0

        If LoopID < 1 Then Exit Sub
        If moOPCGroup Is Nothing Then Exit Sub
        If moHandles Is Nothing Then Exit Sub

        Try
            For i As Integer = 100 To 104
                If moHandles.ContainsKey(LoopID * 5 + i) Then
                    ReDim Preserve hItems(index)
                    hItems(index) = moHandles.Item(LoopID * 5 + i)
                    index += 1
                    moHandles.Remove(LoopID * 5 + i)
                End If
            Next

            If index > 0 Then
                moOPCGroup.RemoveItems(hItems, sErrs)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.RemoveLoopFromServerGroup - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Queues a setpoint, and a later request for the same loop replaces the value. Under OPC DA
    ''' the SP item must already be registered, and under OPC UA the loop's SP path; otherwise False
    ''' is returned and nothing is queued.
    ''' </summary>
    Public Function AddSPChgRequest(ByVal LoopID As Integer, ByVal NewSP As Single) As Boolean
        Dim ItemID As Integer

        Try
            ' Computes the DA key from TCPServer: loop 3 gives 3*14+101 = 143 on such a server and
            ' 3*5+101 = 116 otherwise. The UA branch computes its own key from mb14Items instead.
            If TCPServer Then
                ItemID = LoopID * 14 + 101
            Else
                ItemID = LoopID * 5 + 101

            End If

            If mbOPCUA = True Then
                ' Checks the loop's SP path under whichever layout mb14Items currently selects, so
                ' loop 3 looks up 143 or 116.
                If Not moSPChgs Is Nothing AndAlso uaBatchItems.ContainsKey(LoopID * If(mb14Items, 14, 5) + 101) Then
                    If moSPChgs.ContainsKey(LoopID) Then
                        moSPChgs.Item(LoopID) = NewSP
                    Else
                        moSPChgs.Add(LoopID, NewSP)
                    End If
                    Return (True)
                Else
                    Return (False)
                End If
            End If

            If moHandles Is Nothing Then Return False

            ' Under DA the SP item must be in moHandles, which means it was added to the group
            ' without error.
            If moHandles.ContainsKey(ItemID) Then
                If Not moSPChgs Is Nothing Then
                    If moSPChgs.ContainsKey(LoopID) Then
                        moSPChgs.Item(LoopID) = NewSP
                    Else
                        moSPChgs.Add(LoopID, NewSP)
                    End If
                End If

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddSPChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Sends every queued setpoint and removes the ones the server accepted. Rejected ones stay
    ''' queued, so calling this again retries them. Returns True only when the queue ends empty,
    ''' which includes the case where it was already empty.
    ''' </summary>
    Public Function WriteSetpoints() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer = 0
        Dim x As Integer
        Dim lRet As Integer


        If moSPChgs Is Nothing Then Return False

        Try
            ' An empty queue counts as success without contacting the server.
            If moSPChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moSPChgs.Count - 1)
            ReDim itemVals(moSPChgs.Count - 1)
            ReDim itemKeys(moSPChgs.Count - 1)

            If mbOPCUA = True Then
                Dim strRef As String
                Dim svar As Object
                Dim BoolAr(moSPChgs.Count - 1) As Boolean
                x = 0
                ' Under UA each setpoint is written separately to the loop's SP path, chosen by
                ' the shared mb14Items layout. BoolAr records each write's result in the same
                ' order as itemKeys.
                For Each sp_key As Integer In moSPChgs.Keys
                    itemKeys(x) = sp_key
                    If mb14Items Then
                        strRef = uaBatchItems.Item(sp_key * 14 + 101)
                    Else
                        strRef = uaBatchItems.Item(sp_key * 5 + 101)
                    End If
                    svar = moSPChgs.Item(sp_key)
                    BoolAr(x) = moUAClient.Write(strRef, svar, False)
                    x = x + 1
                Next
                ' Removal runs as a second pass over the saved keys, because removing entries
                ' while enumerating Keys would throw.
                For iv = 0 To moSPChgs.Count - 1
                    If BoolAr(iv) = True Then
                        moSPChgs.Remove(itemKeys(iv))
                    End If
                Next

                If moSPChgs.Count = 0 Then
                    Return (True)
                Else
                    Return (False)
                End If
            End If

            If moOPCGroup Is Nothing Then Return False
            If moHandles Is Nothing Then Return False

            ' x is still 0 here, because the UA branch has returned; it counts the entries packed
            ' into the parallel arrays.
            For Each sp_key As Integer In moSPChgs.Keys
                itemKeys(x) = sp_key
                ' Handles are looked up with the same TCPServer-based key as AddSPChgRequest, so
                ' loop 3 uses 143 or 116.
                If TCPServer Then
                    itemHandles(x) = moHandles.Item(sp_key * 14 + 101)
                Else
                    itemHandles(x) = moHandles.Item(sp_key * 5 + 101)
                End If

                itemVals(x) = moSPChgs.Item(sp_key)
                x = x + 1
            Next

            ' The mutex is held only across the group write itself.
            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            ' Per-item codes are examined only when the call as a whole returns 0, and an
            ' iErrors(i) of 0 removes the matching loop from the queue. A nonzero result leaves
            ' every entry queued and logs once.
            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moSPChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - OPCGroup.Write failed")
                End If

            End If

            If moSPChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Queues a proportional gain for slot 108, which is key 136 for loop 2. This works only with
    ''' the 14-item layout: under UA mb14Items must be True and the path registered, and under DA
    ''' TCPServer must be True and the item must be in moHandles. A later request for the same loop
    ''' replaces the earlier value.
    ''' </summary>
    Public Function AddPGainChgRequest(ByVal LoopID As Integer, ByVal NewPGain As Single) As Boolean
        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If uaBatchItems Is Nothing Then Return (False)

            Try
                If uaBatchItems.ContainsKey(LoopID * 14 + 108) = True Then
                    If Not moPGainChgs Is Nothing Then
                        If moPGainChgs.ContainsKey(LoopID) Then
                            moPGainChgs.Item(LoopID) = NewPGain
                        Else
                            moPGainChgs.Add(LoopID, NewPGain)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddPGainChgRequest - " & ex.ToString)
                End If
                Return (False)
            End Try

        End If

        If Not TCPServer Then Return False
        If moHandles Is Nothing Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 108) Then
                If Not moPGainChgs Is Nothing Then
                    If moPGainChgs.ContainsKey(LoopID) Then
                        moPGainChgs.Item(LoopID) = NewPGain
                    Else
                        moPGainChgs.Add(LoopID, NewPGain)
                    End If
                End If

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddPGainChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same rules as AddPGainChgRequest for the integral gain in slot 109, which is key 137 for
    ''' loop 2.
    ''' </summary>
    Public Function AddIGainChgRequest(ByVal LoopID As Integer, ByVal NewIGain As Single) As Boolean
        If mbOPCUA = True Then
            Try
                If mb14Items = False Then Return False
                If uaBatchItems Is Nothing Then Return (False)

                If uaBatchItems.ContainsKey(LoopID * 14 + 109) Then
                    If Not moIGainChgs Is Nothing Then
                        If moIGainChgs.ContainsKey(LoopID) Then
                            moIGainChgs.Item(LoopID) = NewIGain
                        Else
                            moIGainChgs.Add(LoopID, NewIGain)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddIGainChgRequest - " & ex.ToString)
                End If
                Return (False)
            End Try

        End If

        If Not TCPServer Then Return False
        If moHandles Is Nothing Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 109) Then
                If Not moIGainChgs Is Nothing Then
                    If moIGainChgs.ContainsKey(LoopID) Then
                        moIGainChgs.Item(LoopID) = NewIGain
                    Else
                        moIGainChgs.Add(LoopID, NewIGain)
                    End If
                End If

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddIGainChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same rules as AddPGainChgRequest for the derivative gain in slot 110, which is key 138 for
    ''' loop 2.
    ''' </summary>
    Public Function AddDGainChgRequest(ByVal LoopID As Integer, ByVal NewDGain As Single) As Boolean
        If mbOPCUA = True Then
            Try
                If mb14Items = False Then Return False
                If uaBatchItems Is Nothing Then Return (False)

                If uaBatchItems.ContainsKey(LoopID * 14 + 110) Then
                    If Not moDGainChgs Is Nothing Then
                        If moDGainChgs.ContainsKey(LoopID) Then
                            moDGainChgs.Item(LoopID) = NewDGain
                        Else
                            moDGainChgs.Add(LoopID, NewDGain)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddDGainChgRequest - " & ex.ToString)
                End If
                Return (False)
            End Try
        End If

        If Not TCPServer Then Return False
        If moHandles Is Nothing Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 110) Then
                If Not moDGainChgs Is Nothing Then
                    If moDGainChgs.ContainsKey(LoopID) Then
                        moDGainChgs.Item(LoopID) = NewDGain
                    Else
                        moDGainChgs.Add(LoopID, NewDGain)
                    End If
                End If

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddDGainChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same rules as AddPGainChgRequest for the deadband in slot 107, which is key 135 for loop 2.
    ''' </summary>
    Public Function AddDBGainChgRequest(ByVal LoopID As Integer, ByVal NewDBGain As Single) As Boolean
        If mbOPCUA = True Then
            Try
                If mb14Items = False Then Return False
                If uaBatchItems Is Nothing Then Return (False)

                If uaBatchItems.ContainsKey(LoopID * 14 + 107) Then
                    If Not moDBGainChgs Is Nothing Then
                        If moDBGainChgs.ContainsKey(LoopID) Then
                            moDBGainChgs.Item(LoopID) = NewDBGain
                        Else
                            moDBGainChgs.Add(LoopID, NewDBGain)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddDBGainChgRequest - " & ex.ToString)
                End If
                Return (False)
            End Try
        End If

        ' Here the handle dictionary is checked before the server type; either failing check
        ' returns False.
        If moHandles Is Nothing Then Return (False)
        If Not TCPServer Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 107) Then
                If Not moDBGainChgs Is Nothing Then
                    If moDBGainChgs.ContainsKey(LoopID) Then
                        moDBGainChgs.Item(LoopID) = NewDBGain
                    Else
                        moDBGainChgs.Add(LoopID, NewDBGain)
                    End If
                End If

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddDBGainChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same rules as AddPGainChgRequest for the control mode in slot 105, which is key 133 for loop
    ''' 2.
    ''' </summary>
    Public Function AddCntrlModeChgRequest(ByVal LoopID As Integer, ByVal NewCntrlMode As Single) As Boolean
        If mbOPCUA = True Then
            Try
                If mb14Items = False Then Return False
                If uaBatchItems Is Nothing Then Return (False)

                If uaBatchItems.ContainsKey(LoopID * 14 + 105) Then
                    If Not moCntrlModeChgs Is Nothing Then
                        If moCntrlModeChgs.ContainsKey(LoopID) Then
                            moCntrlModeChgs.Item(LoopID) = NewCntrlMode
                        Else
                            moCntrlModeChgs.Add(LoopID, NewCntrlMode)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddCntrlModeRequest - " & ex.ToString)
                End If
                Return (False)
            End Try
        End If

        If moHandles Is Nothing Then Return False
        If Not TCPServer Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 105) Then
                If Not moCntrlModeChgs Is Nothing Then
                    If moCntrlModeChgs.ContainsKey(LoopID) Then
                        moCntrlModeChgs.Item(LoopID) = NewCntrlMode
                    Else
                        moCntrlModeChgs.Add(LoopID, NewCntrlMode)
                    End If
                End If
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddCntrlModeChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same rules as AddPGainChgRequest for the primary item in slot 113, which is key 141 for loop
    ''' 2.
    ''' </summary>
    Public Function AddPrimaryChgRequest(ByVal LoopID As Integer, ByVal NewPrimary As Single) As Boolean
        If mbOPCUA = True Then
            Try
                If mb14Items = False Then Return False
                If uaBatchItems Is Nothing Then Return (False)

                If uaBatchItems.ContainsKey(LoopID * 14 + 113) Then
                    If Not moPrimaryChgs Is Nothing Then
                        If moPrimaryChgs.ContainsKey(LoopID) Then
                            moPrimaryChgs.Item(LoopID) = NewPrimary
                        Else
                            moPrimaryChgs.Add(LoopID, NewPrimary)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddIGainChgRequest - " & ex.ToString)
                End If
                Return (False)
            End Try
        End If

        If moHandles Is Nothing Then Return False
        If Not TCPServer Then Return False

        Try
            If moHandles.ContainsKey(LoopID * 14 + 113) Then
                If Not moPrimaryChgs Is Nothing Then
                    If moPrimaryChgs.ContainsKey(LoopID) Then
                        moPrimaryChgs.Item(LoopID) = NewPrimary
                    Else
                        moPrimaryChgs.Add(LoopID, NewPrimary)
                    End If
                End If
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddCntrlModeChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Writes queued proportional gains to slot 108 and drops the accepted ones, following the same
    ''' pattern as WriteSetpoints. Under UA it needs the 14-item layout and writes each path
    ''' separately. Under DA it needs TCPServer and writes one batch through the loop group under
    ''' the mutex, keeping every entry queued if the group write fails as a whole.
    ''' </summary>
    Public Function WritePGain() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moPGainChgs Is Nothing Then Return False

            ' The UA branch has no early return for an empty queue. With zero entries the arrays
            ' are empty, no write happens, and the Count = 0 test at the end returns True.
            ReDim itemHandles(moPGainChgs.Count - 1)
            ReDim itemVals(moPGainChgs.Count - 1)
            ReDim itemKeys(moPGainChgs.Count - 1)

            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moPGainChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moPGainChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 108)
                svar = moPGainChgs.Item(sp_key)
                BoolAr(x) = moUAClient.Write(strRef, svar, False)
                x = x + 1
            Next
            ' As in WriteSetpoints, removal waits until the enumeration of Keys has finished.
            For iv = 0 To moPGainChgs.Count - 1
                If BoolAr(iv) = True Then
                    moPGainChgs.Remove(itemKeys(iv))
                End If
            Next

            If moPGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If
        End If

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moPGainChgs Is Nothing Then Return False

        Dim lRet As Integer

        Try
            ' Under DA an empty queue returns True before any array is built.
            If moPGainChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moPGainChgs.Count - 1)
            ReDim itemVals(moPGainChgs.Count - 1)
            ReDim itemKeys(moPGainChgs.Count - 1)

            For Each sp_key As Integer In moPGainChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 108)
                itemVals(x) = moPGainChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            ' Per-item codes are examined only when the group write as a whole returns 0.
            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moPGainChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WritePGain - OPCGroup.Write failed")
                End If

            End If

            If moPGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same as WritePGain, for the integral gains in slot 109.
    ''' </summary>
    Public Function WriteIGain() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0


        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moIGainChgs Is Nothing Then Return False

            ReDim itemHandles(moIGainChgs.Count - 1)
            ReDim itemVals(moIGainChgs.Count - 1)
            ReDim itemKeys(moIGainChgs.Count - 1)


            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moIGainChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moIGainChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 109)
                svar = moIGainChgs.Item(sp_key)
                BoolAr(x) = moUAClient.Write(strRef, svar, False)
                x = x + 1
            Next
            For iv = 0 To moIGainChgs.Count - 1
                If BoolAr(iv) = True Then
                    moIGainChgs.Remove(itemKeys(iv))
                End If
            Next

            If moIGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        End If

        Dim lRet As Integer

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moIGainChgs Is Nothing Then Return False

        Try
            If moIGainChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moIGainChgs.Count - 1)
            ReDim itemVals(moIGainChgs.Count - 1)
            ReDim itemKeys(moIGainChgs.Count - 1)

            For Each sp_key As Integer In moIGainChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 109)
                itemVals(x) = moIGainChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moIGainChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteIGain - OPCGroup.Write failed")
                End If

            End If

            If moIGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same as WritePGain, for the derivative gains in slot 110.
    ''' </summary>
    Public Function WriteDGain() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moDGainChgs Is Nothing Then Return False

            ReDim itemHandles(moDGainChgs.Count - 1)
            ReDim itemVals(moDGainChgs.Count - 1)
            ReDim itemKeys(moDGainChgs.Count - 1)

            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moDGainChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moDGainChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 110)
                svar = moDGainChgs.Item(sp_key)
                BoolAr(x) = moUAClient.Write(strRef, svar, False)
                x = x + 1
            Next
            For iv = 0 To moDGainChgs.Count - 1
                If BoolAr(iv) = True Then
                    moDGainChgs.Remove(itemKeys(iv))
                End If
            Next

            If moDGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        End If

        Dim lRet As Integer

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moDGainChgs Is Nothing Then Return False

        Try
            If moDGainChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moDGainChgs.Count - 1)
            ReDim itemVals(moDGainChgs.Count - 1)
            ReDim itemKeys(moDGainChgs.Count - 1)

            For Each sp_key As Integer In moDGainChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 110)
                itemVals(x) = moDGainChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moDGainChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteDGain - OPCGroup.Write failed")
                End If

            End If

            If moDGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same as WritePGain, for the deadband values in slot 107.
    ''' </summary>
    Public Function WriteDBGain() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moDBGainChgs Is Nothing Then Return False

            ReDim itemHandles(moDBGainChgs.Count - 1)
            ReDim itemVals(moDBGainChgs.Count - 1)
            ReDim itemKeys(moDBGainChgs.Count - 1)

            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moDBGainChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moDBGainChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 107)
                svar = moDBGainChgs.Item(sp_key)
                BoolAr(x) = moUAClient.Write(strRef, svar, False)
                x = x + 1
            Next
            For iv = 0 To moDBGainChgs.Count - 1
                If BoolAr(iv) = True Then
                    moDBGainChgs.Remove(itemKeys(iv))
                End If
            Next

            If moDBGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        End If

        Dim lRet As Integer

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moDBGainChgs Is Nothing Then Return False

        Try
            If moDBGainChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moDBGainChgs.Count - 1)
            ReDim itemVals(moDBGainChgs.Count - 1)
            ReDim itemKeys(moDBGainChgs.Count - 1)

            For Each sp_key As Integer In moDBGainChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 107)
                itemVals(x) = moDBGainChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moDBGainChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteDGain - OPCGroup.Write failed")
                End If

            End If

            If moDBGainChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same as WritePGain, for the control modes in slot 105, except for the integer conversion
    ''' under UA.
    ''' </summary>
    Public Function WriteCntrlMode() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moCntrlModeChgs Is Nothing Then Return False

            ReDim itemHandles(moCntrlModeChgs.Count - 1)
            ReDim itemVals(moCntrlModeChgs.Count - 1)
            ReDim itemKeys(moCntrlModeChgs.Count - 1)

            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moCntrlModeChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moCntrlModeChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 105)
                svar = moCntrlModeChgs.Item(sp_key)
                ' Under UA the queued Single is converted with CInt before writing, so 2.0 goes
                ' out as 2 and 2.5 also as 2, because CInt rounds halves to even. Under DA the
                ' Single is written unchanged.
                BoolAr(x) = moUAClient.Write(strRef, CInt(svar), False)
                x = x + 1
            Next
            For iv = 0 To moCntrlModeChgs.Count - 1
                If BoolAr(iv) = True Then
                    moCntrlModeChgs.Remove(itemKeys(iv))
                End If
            Next

            If moCntrlModeChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If
        End If

        Dim lRet As Integer

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moCntrlModeChgs Is Nothing Then Return False

        Try
            If moCntrlModeChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moCntrlModeChgs.Count - 1)
            ReDim itemVals(moCntrlModeChgs.Count - 1)
            ReDim itemKeys(moCntrlModeChgs.Count - 1)

            For Each sp_key As Integer In moCntrlModeChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 105)
                itemVals(x) = moCntrlModeChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moCntrlModeChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteCntrlMode - OPCGroup.Write failed")
                End If

            End If

            If moCntrlModeChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteSetpoints - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same as WritePGain, for the primary values in slot 113.
    ''' </summary>
    Public Function WritePrimary() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        If mbOPCUA = True Then
            If mb14Items = False Then Return False
            If moPrimaryChgs Is Nothing Then Return False

            ReDim itemHandles(moPrimaryChgs.Count - 1)
            ReDim itemVals(moPrimaryChgs.Count - 1)
            ReDim itemKeys(moPrimaryChgs.Count - 1)


            Dim strRef As String
            Dim svar As Object
            Dim BoolAr(moPrimaryChgs.Count - 1) As Boolean
            x = 0
            For Each sp_key As Integer In moPrimaryChgs.Keys
                itemKeys(x) = sp_key
                strRef = uaBatchItems.Item(sp_key * 14 + 113)
                svar = moPrimaryChgs.Item(sp_key)
                BoolAr(x) = moUAClient.Write(strRef, svar, False)
                x = x + 1
            Next
            For iv = 0 To moPrimaryChgs.Count - 1
                If BoolAr(iv) = True Then
                    moPrimaryChgs.Remove(itemKeys(iv))
                End If
            Next

            If moPrimaryChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        End If

        Dim lRet As Integer

        If Not TCPServer Then Return False
        If moOPCGroup Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        If moPrimaryChgs Is Nothing Then Return False

        Try
            If moPrimaryChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moPrimaryChgs.Count - 1)
            ReDim itemVals(moPrimaryChgs.Count - 1)
            ReDim itemKeys(moPrimaryChgs.Count - 1)

            For Each sp_key As Integer In moPrimaryChgs.Keys
                itemKeys(x) = sp_key
                itemHandles(x) = moHandles.Item(sp_key * 14 + 113)
                itemVals(x) = moPrimaryChgs.Item(sp_key)
                x = x + 1
            Next

            moMutex.WaitOne()
            iNumItems = x
            lRet = moOPCGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moPrimaryChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WritePrimary - OPCGroup.Write failed")
                End If

            End If

            If moPrimaryChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WritePrimary - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Queues a shutdown flag for a loop that has a registered shutdown item. Under DA that item is
    ''' found at LoopID+32, so loop 3 needs key 35 in moSDHandles. A later request for the same loop
    ''' replaces the earlier flag.
    ''' </summary>
    Public Function AddSDChgRequest(ByVal LoopID As Integer, ByVal NewSD As Boolean) As Boolean

        ' Both branches need moSDHandles, which the DA constructor always creates and the UA
        ' constructor creates after reading the server list file.
        If moSDHandles Is Nothing Then Return (False)
        Try
            If mbOPCUA = True Then
                ' As for OPC DA, only loops registered through AddLoopSDItem can be queued.
                If Not moSDChgs Is Nothing AndAlso uaShutDnItems.ContainsKey(LoopID) Then
                    If moSDChgs.ContainsKey(LoopID) Then
                        moSDChgs.Item(LoopID) = NewSD
                    Else
                        moSDChgs.Add(LoopID, NewSD)
                    End If
                    Return (True)
                Else
                    Return (False)
                End If
            Else

                If moSDHandles Is Nothing Then Return (False)

                If moSDHandles.ContainsKey(LoopID + 32) Then
                    If Not moSDChgs Is Nothing Then
                        If moSDChgs.ContainsKey(LoopID) Then
                            moSDChgs.Item(LoopID) = NewSD
                        Else
                            moSDChgs.Add(LoopID, NewSD)
                        End If
                    End If

                    Return (True)
                Else
                    Return (False)
                End If
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddSDChgRequest - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Queues False for every loop with a registered shutdown item but sends nothing; WriteShutdown
    ''' must be called afterwards to write the flags. Exceptions are swallowed, and under DA this
    ''' happens per loop, so one failing loop does not stop the rest.
    ''' </summary>
    Public Sub ReleaseAllShutdownLoops()
        If mbOPCUA = True Then
            Try
                ' AddSDChgRequest changes only moSDChgs, so enumerating uaShutDnItems here is not
                ' disturbed.
                For Each key As Integer In uaShutDnItems.Keys
                    AddSDChgRequest(key, False)
                Next
            Catch ex As Exception
            End Try
        Else
            If moSDHandles IsNot Nothing Then
                Try
                    For Each hClient As Integer In moSDHandles.Keys
                        ' DA keys carry the +32 offset, so key 35 is queued as loop 3, and keys
                        ' below 32 are skipped.
                        If hClient >= 32 Then
                            Try
                                AddSDChgRequest(hClient - 32, False)
                            Catch e1 As Exception
                            End Try
                        End If
                    Next

                Catch e2 As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends queued shutdown flags and drops the accepted ones, following the same pattern as
    ''' WriteSetpoints. Under UA each flag goes to the loop's stored shutdown path. Under DA the
    ''' flags are written in one batch to the shutdown group, using handles at LoopID+32.
    ''' </summary>
    Public Function WriteShutdown() As Boolean
        Dim itemHandles() As Integer
        Dim itemVals() As Object
        Dim itemKeys() As Integer
        Dim ix, iErrors() As Integer
        Dim iNumItems As Integer
        Dim x As Integer = 0

        ' Refuses only under DA when there is no shutdown group.
        If moSDGroup Is Nothing And Not mbOPCUA Then Return False
        If moSDHandles Is Nothing Then Return (False)
        If moSDChgs Is Nothing Then Return (False)

        Try
            If moSDChgs.Count <= 0 Then Return (True)

            ReDim itemHandles(moSDChgs.Count - 1)
            ReDim itemVals(moSDChgs.Count - 1)
            ReDim itemKeys(moSDChgs.Count - 1)

            If mbOPCUA = True Then
                Dim strRef As String
                Dim svar As Object
                Dim BoolAr(moSDChgs.Count - 1) As Boolean
                x = 0
                For Each sd_key As Integer In moSDChgs.Keys
                    itemKeys(x) = sd_key
                    strRef = uaShutDnItems.Item(sd_key)
                    svar = moSDChgs.Item(sd_key)
                    BoolAr(x) = moUAClient.Write(strRef, svar, False)
                    x = x + 1
                Next
                For iv = 0 To moSDChgs.Count - 1
                    If BoolAr(iv) = True Then
                        moSDChgs.Remove(itemKeys(iv))
                    End If
                Next

                If moSDChgs.Count = 0 Then
                    Return (True)
                Else
                    Return (False)
                End If
            End If

            For Each sd_key As Integer In moSDChgs.Keys
                itemKeys(x) = sd_key
                ' The 32 offset is added back for the lookup, so queued loop 3 uses
                ' moSDHandles(35).
                itemHandles(x) = moSDHandles.Item(sd_key + 32)
                itemVals(x) = moSDChgs.Item(sd_key)
                x = x + 1
            Next

            iNumItems = x
            ' The item count is set before the mutex is taken; only the write itself runs inside
            ' the mutex.
            moMutex.WaitOne()
            Dim lRet As Integer = moSDGroup.Write(itemHandles, itemVals, iNumItems, ix, iErrors)
            moMutex.ReleaseMutex()

            ' As with the other queues, accepted flags are removed only when the group write as a
            ' whole returns 0.
            If lRet = 0 Then
                For i As Integer = 0 To UBound(iErrors)
                    If iErrors(i) = 0 Then moSDChgs.Remove(itemKeys(i))
                Next
            Else
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                    moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteShutdown - OPCGroup.Write failed")
                End If

            End If

            If moSDChgs.Count = 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.WriteShutdown - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Creates a controller group for CtrlName and has it load its equipment items; a name already
    ''' present returns False. Under UA the group is built on the shared UA client and stored before
    ''' loading, so it stays registered even when AddEquipmentItems fails. Under DA it gets the next
    ''' group handle and is stored only if its OPC group was created. Equipment items are then
    ''' loaded only when mbNBSServer is True; otherwise the call returns False but keeps the group.
    ''' </summary>
    Public Function AddControllerGroup(ByVal CtrlName As String) As Boolean

        If moCtrls.ContainsKey(CtrlName) Then Return (False)

        Try
            If mbOPCUA = True Then
                Dim ctrlg1 As clsControllerGroup = New clsControllerGroup(CtrlName, moUAClient, moParent)
                moCtrls.Add(CtrlName, ctrlg1)

                If ctrlg1.AddEquipmentItems Then
                    Return (True)
                Else
                    Return (False)
                End If

            End If

            ' Handles 1 and 2 belong to the loop and shutdown groups, so the first DA controller
            ' group gets 3; the counter advances even when group creation then fails.
            miGrpHandle += 1

            Dim ctrlg As clsControllerGroup = New clsControllerGroup(CtrlName, miGrpHandle, moOPC, moParent)
            If ctrlg.CreateOPCGroup Then
                moCtrls.Add(CtrlName, ctrlg)
                If mbNBSServer Then
                    If ctrlg.AddEquipmentItems Then
                        Return (True)
                    Else
                        Return (False)
                    End If
                Else
                    Return (False)
                End If
            Else
                Return (False)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Batch Data Logger")
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in clsOPCConnection.AddControllerGroup - " & ex.ToString)
            End If
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Disposes the group before removing it from the dictionary; an unknown name does nothing.
    ''' </summary>
    Public Sub RemoveControllerGroup(ByVal Ctrlname As String)
        If moCtrls.ContainsKey(Ctrlname) Then
            moCtrls.Item(Ctrlname).Dispose()
            moCtrls.Remove(Ctrlname)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes every controller group, then copies each group's lockable flag, lock state,
    ''' versions, name and type into the matching Equipment row and saves the whole table back. Rows
    ''' whose EquipmentName has no controller group keep their stored values.
    ''' </summary>
    Public Sub RefreshControllerItems(ByVal DB As DbSetup.DatabaseSetup, ByVal DBName As String)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim s As String

        Try
            For Each ctrlg1 As clsControllerGroup In moCtrls.Values
                ' The mutex is taken per group, so a DA group write from another thread can run
                ' between two groups but not during a single refresh.
                moMutex.WaitOne()
                ctrlg1.RefreshItems()
                moMutex.ReleaseMutex()
            Next

            dt = New DataTable
            DB.GetDb(dt, DBName, "Equipment")

            For Each dr In dt.Rows
                ' The row's EquipmentName is the lookup key into moCtrls, so it must match the
                ' controller name exactly, including case.
                s = dr("EquipmentName")
                If moCtrls.ContainsKey(s) Then
                    dr("DeviceLockable") = moCtrls.Item(s).Lockable
                    dr("Locked") = moCtrls.Item(s).Locked
                    dr("SoftVer") = moCtrls.Item(s).SoftVer
                    dr("CtrlVer") = moCtrls.Item(s).CtrlVer
                    dr("Name") = moCtrls.Item(s).CtrlName
                    dr("Type") = moCtrls.Item(s).CtrlType

                End If
            Next

            ' The table is written back even when no row matched a controller group.
            DB.UpdateDb(dt, DBName, "Equipment")

        Catch ex As Exception
            If moParent.ErrLog IsNot Nothing Then
                moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Unknown, NbsEventLogger.NBSEventLogger.LogTargets.File, "Error in OPCClientConn.RefreshControllerItems - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for an unknown or non-lockable controller; otherwise returns what WriteLock
    ''' reports.
    ''' </summary>
    Public Function LockController(ByVal Ctrlr As String, ByVal Lock As Boolean) As Boolean
        If moCtrls Is Nothing Then Return False
        If Not moCtrls.ContainsKey(Ctrlr) Then Return False
        If moCtrls.Item(Ctrlr).Lockable Then
            Return (moCtrls.Item(Ctrlr).WriteLock(Lock))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes unlock to every controller group, lockable or not. Each failure is swallowed
    ''' separately, so the remaining groups are still tried.
    ''' </summary>
    Public Sub UnlockAllControllers()
        Dim ctrl As clsControllerGroup

        If Not moCtrls Is Nothing Then
            Try
                For Each ctrl In moCtrls.Values
                    Try
                        ctrl.WriteLock(False)
                    Catch e1 As Exception
                    End Try
                Next
            Catch e2 As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' False for unknown names; otherwise the group's own Lockable value.
    ''' </summary>
    Public ReadOnly Property IsControllerLockable(ByVal Ctrlr As String) As Boolean
        Get
            If moCtrls Is Nothing Then Return False
            If Not moCtrls.ContainsKey(Ctrlr) Then Return False
            If moCtrls.Item(Ctrlr).Lockable Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs once per instance. It first disposes all controller groups, then, for a DA
        ' connection with a loop group, removes the shutdown items and all loop items, removes the
        ' loop group and disconnects. Under UA only the controller groups are released here.
        If Not Me.disposedValue Then

            If moCtrls IsNot Nothing Then
                For Each cg As clsControllerGroup In moCtrls.Values
                    cg.Dispose()
                Next
            End If
            moCtrls = Nothing

            ' Under UA moOPCGroup is Nothing, so this whole block is skipped.
            If Not moOPCGroup Is Nothing And Not moHandles Is Nothing Then
                If Not moSDHandles Is Nothing Then
                    If moSDHandles.Count > 0 Then
                        ' Collects server handles, which are the dictionary values, because
                        ' RemoveItems takes server handles.
                        Dim hItems(moSDHandles.Count - 1), sErrs(moSDHandles.Count - 1) As Integer

                        Dim i As Integer = 0
                        For Each hClient As Integer In moSDHandles.Values
                            hItems(i) = hClient
                            i += 1
                        Next

                        moSDGroup.RemoveItems(hItems, sErrs)
                    End If
                End If

                If moHandles.Count > 0 Then

                    Dim hItems(moHandles.Count - 1), sErrs(moHandles.Count - 1) As Integer

                    Dim i As Integer = 0
                    For Each hClient As Integer In moHandles.Values
                        hItems(i) = hClient
                        i += 1
                    Next

                    moOPCGroup.RemoveItems(hItems, sErrs)

                End If

                ' The loop group is removed with the force flag True before the server is
                ' disconnected.
                moOPC.RemoveGroup(moOPCGroup, True)
                moOPC.Disconnect()

                moOPCGroup = Nothing
                moOPC = Nothing
            End If

        End If
        ' Set even when the block above was skipped, so a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
