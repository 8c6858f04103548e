' Tracks one controller's status (lock state, versions, name, type) for the batch data logger,
' reading it either through an OPC DA group or through an OPC UA client, depending on which
' constructor runs. For DA, CreateOPCGroup must run before AddEquipmentItems, because the items
' are added to the group it creates. For UA, AddEquipmentItems only builds the list of node paths.
' RefreshItems then copies current values into the fields behind the read-only properties,
' WriteLock sends a lock request to the controller, and Dispose removes the DA items and group
' from the server.
Option Strict On

Friend Class clsControllerGroup
    Implements IDisposable

#Region " Local Variable Declarations "
    ''' <summary>
    ''' Prefix for the group name, item IDs and UA node paths. It differs from msName, which is the
    ''' name read back from the controller.
    ''' </summary>
    Private msCtrlName As String        'Name of group
    Private miGrpHandle As Integer
    Private moGrp As OPCDA.NET.OpcGroup = Nothing
    Private moOPC As OPCDA.NET.OpcServer
    Private moParent As clsBatchDataLogger
    Private msSoftVer As String = "None"
    Private msCtrlVer As String = "None"
    Private mbLocked As Boolean = False
    Private msType As String = "None"
    Private mbLockable As Boolean = False
    ''' <summary>
    ''' Vessel size, filled only by the UA branch of RefreshItems.
    ''' </summary>
    Private mfSize As Single
    Private msName As String = "None"
    ''' <summary>
    ''' UA node paths in a fixed order; RefreshItems assigns the read results by position in this
    ''' order.
    ''' </summary>
    Private msEquipItems() As String
    Private moClient As EvreRen.OPC.Client.UA.ClientUABase
    Private mbOPCUA As Boolean = False
    ''' <summary>
    ''' Maps client handle (1 to 5) to the server handle returned by AddItems. Only accepted items
    ''' are added, so Count can be below five, and key 1 exists only when the lock item was
    ''' accepted.
    ''' </summary>
    Private moHandles As Dictionary(Of Integer, Integer)
#End Region

#Region " Public Properties "
    Public ReadOnly Property SoftVer() As String
        Get
          Return msSoftVer
        End Get
    End Property
    ''' <summary>
    ''' Returns the name read from the controller, not the constructor argument; it stays "None"
    ''' until a refresh succeeds.
    ''' </summary>
    Public ReadOnly Property CtrlName() As String
        Get
            Return msName
        End Get
    End Property
    Public ReadOnly Property CtrlVer() As String
        Get
            Return msCtrlVer
        End Get
    End Property
    Public ReadOnly Property CtrlType() As String
        Get
            Return msType
        End Get
    End Property
    Public ReadOnly Property Lockable() As Boolean
        Get
            Return mbLockable
        End Get
    End Property
    Public Property Locked() As Boolean
        Get
            Return mbLocked
        End Get
        Set(ByVal Value As Boolean)
            mbLocked = Value
        End Set
    End Property
#End Region

#Region " Controller Group Initialization "
    ''' <summary>
    ''' DA constructor; moGrp stays Nothing until CreateOPCGroup succeeds.
    ''' </summary>
    Public Sub New(ByVal CtrlName As String, ByVal GrpHandle As Integer, ByVal OpcSvr As OPCDA.NET.OpcServer, ByVal Parent As clsBatchDataLogger)
        msCtrlName = CtrlName
        miGrpHandle = GrpHandle
        moOPC = OpcSvr
        moParent = Parent
        moHandles = New Dictionary(Of Integer, Integer)
        mbOPCUA = False
    End Sub
    ''' <summary>
    ''' UA constructor; moOPC and moGrp stay Nothing, so the DA parts of RefreshItems and Dispose
    ''' are skipped.
    ''' </summary>
    Public Sub New(ByVal CtrlName As String, ByVal OpcSvr As EvreRen.OPC.Client.UA.ClientUABase, ByVal Parent As clsBatchDataLogger)
        msCtrlName = CtrlName
        moParent = Parent
        moClient = OpcSvr
        moHandles = New Dictionary(Of Integer, Integer)
        mbOPCUA = True
    End Sub
    Public Function CreateOPCGroup() As Boolean
        Dim lErr As Integer
        ' The group is created inactive with a 2000 ms update rate and is activated in
        ' AddEquipmentItems once at least one item is accepted; lErr receives the HRESULT.
        moGrp = moOPC.AddGroup(msCtrlName & "Items", False, 2000, miGrpHandle, lErr)
        If OPC.HRESULTS.Failed(lErr) Then
            ' The message box blocks until it is dismissed; only then is the error logged, when a
            ' parent and log exist.
            MsgBox("Error " & lErr.ToString & " at CreateOPCGroup.", MsgBoxStyle.OkOnly, "Batch Data Logger")
            If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
              moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ErrorLog, NbsEventLogger.NBSEventLogger.LogTargets.All, "Error in clsControllerGroup.CreateOPCGroup - " & lErr.ToString)
            End If
            Return False
        Else
            Return True
        End If
    End Function
    Public Function AddEquipmentItems() As Boolean
        Dim intItemCount As Integer = 0
        If mbOPCUA Then
            ' ReDim with bound 5 gives six entries, indices 0 to 5.
            ReDim msEquipItems(5)
            msEquipItems(0) = "Objects/" & msCtrlName & "/OITLocked"
            msEquipItems(1) = "Objects/" & msCtrlName & "/OSVersion"
            msEquipItems(2) = "Objects/" & msCtrlName & "/UnitName"
            msEquipItems(3) = "Objects/" & msCtrlName & "/SoftwareVersion"
            msEquipItems(4) = "Objects/" & msCtrlName & "/VesselSize"
            msEquipItems(5) = "Objects/" & msCtrlName & "/VesselType"
            ' In UA mode the item is marked lockable without checking that the nodes exist.
            mbLockable = True
            Return True
        Else
            ' Five definitions; HandleClient values 1 to 5 are the keys used by the Select Case in
            ' RefreshItems and by the lookup in WriteLock.
            Dim AddItems(4) As OPCDA.NET.OPCItemDef
            AddItems(0) = New OPCDA.NET.OPCItemDef
            AddItems(0).AccessPath = ""
            AddItems(0).ItemID = msCtrlName & ".Lock"
            AddItems(0).HandleClient = 1
            AddItems(0).Active = True
            AddItems(1) = New OPCDA.NET.OPCItemDef
            AddItems(1).AccessPath = ""
            AddItems(1).ItemID = msCtrlName & ".CtrlVer"
            AddItems(1).HandleClient = 2
            AddItems(1).Active = True
            AddItems(2) = New OPCDA.NET.OPCItemDef
            AddItems(2).AccessPath = ""
            AddItems(2).ItemID = msCtrlName & ".Name"
            AddItems(2).HandleClient = 3
            AddItems(2).Active = True
            AddItems(3) = New OPCDA.NET.OPCItemDef
            AddItems(3).AccessPath = ""
            AddItems(3).ItemID = msCtrlName & ".SoftVer"
            AddItems(3).HandleClient = 4
            AddItems(3).Active = True
            AddItems(4) = New OPCDA.NET.OPCItemDef
            AddItems(4).AccessPath = ""
            AddItems(4).ItemID = msCtrlName & ".Type"
            AddItems(4).HandleClient = 5
            AddItems(4).Active = True

            Dim opcErrors() As OPCDA.NET.OPCItemResult
            moGrp.AddItems(AddItems, opcErrors)
            Dim intLcv As Integer
            ' Relies on opcErrors holding one result per definition, in the same order. Rejected
            ' items get no handle entry and are never read.
            For intLcv = 0 To 4
                If OPC.HRESULTS.Failed(opcErrors(intLcv).Error) Then

                Else
                    moHandles.Add(AddItems(intLcv).HandleClient, opcErrors(intLcv).HandleServer)
                    intItemCount += 1
                    ' Lockable is true only when the lock item was accepted.
                    If intLcv = 0 Then mbLockable = True
                End If
            Next

            ' For example, if only Name and Type are accepted, intItemCount is 2 and the group is
            ' activated with just those two items.
            If intItemCount > 0 Then
                moGrp.Active = True
                'AdviseIOPCDataCallback registers as client for callbacks while moGrp.Active = True is just making the group active in the server
                moGrp.AdviseIOPCDataCallback()
                Return True
            Else
                ' With no items accepted, the group stays inactive and no callback is registered.
                Return False
            End If
        End If
    End Function
    Public Sub RefreshItems()

        If mbOPCUA Then
            Try
                Dim alvals(5) As Object
                ' Values come back in msEquipItems order. If one conversion fails, the fields
                ' assigned before it keep their new values and the rest keep their old ones, and
                ' the error is logged.
                moClient.ReadValues(msEquipItems, alvals)
                mbLocked = CBool(alvals(0))
                msCtrlVer = CStr(alvals(1))
                msName = CStr(alvals(2))
                msSoftVer = CStr(alvals(3))
                mfSize = CSng(alvals(4))
                msType = CStr(alvals(5))
            Catch ex As Exception
                If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
                  moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ErrorLog, NbsEventLogger.NBSEventLogger.LogTargets.All, "Error in clsControllerGroup.RefreshItems - " & ex.ToString)
                End If
            End Try
        End If

        ' Sized from moHandles. With no entries (UA mode, or every item rejected) the bound is -1,
        ' which gives an empty array.
        Dim aiServerHandles(moHandles.Count - 1) As Integer
        Dim pStates() As OPCDA.NET.OPCItemState
        Dim intloop As Integer = 0
        Try
          If moOPC IsNot Nothing And moGrp IsNot Nothing Then
            ' Dictionary order does not matter, because results are matched by HandleClient rather
            ' than by position.
            For Each hnd As Integer In moHandles.Values
              aiServerHandles(intloop) = hnd
              intloop += 1
            Next

            ' Reads from the server cache rather than the device, so values are as fresh as the
            ' group's last update.
            moGrp.Read(OPCDA.OPCDATASOURCE.OPC_DS_CACHE, aiServerHandles, pStates)

            If pStates IsNot Nothing Then
              For intloop = 0 To pStates.Length - 1
                ' 192 is the OPC DA "good" quality value; items with any other quality leave their
                ' fields unchanged.
                If pStates(intloop).Quality = 192 Then
                   Select Case pStates(intloop).HandleClient
                     Case 1 'Lock status value
                       If IsNumeric(pStates(intloop).DataValue) Then 'Controller changed style to DWORD for this value 20 Oct 2016
                            ' Any nonzero number means locked; for example 1 or 2 gives True,
                            ' while 0 or a non-numeric value gives False.
                            If CSng(pStates(intloop).DataValue) <> 0 Then
                              mbLocked = True
                            Else
                              mbLocked = False
                           End If
                        Else
                           mbLocked = False
                        End If
                     Case 2 'Controller Version
                          msCtrlVer = CStr(pStates(intloop).DataValue)
                     Case 3 'Controller name
                          msName = CStr(pStates(intloop).DataValue)
                     Case 4 'Controller software version
                          msSoftVer = CStr(pStates(intloop).DataValue)
                     Case 5 'Controller type
                          msType = CStr(pStates(intloop).DataValue)
                   End Select
                End If
              Next
            End If
          End If
        Catch ex As Exception
            If moParent.ErrLog IsNot Nothing Then
              moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ErrorLog, NbsEventLogger.NBSEventLogger.LogTargets.All, "Error in clsControllerGroup.RefreshItems - " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the UA write or the DA item write reports success.
    ''' </summary>
    Public Function WriteLock(ByVal [Lock] As Boolean) As Boolean

        'Only process for this function is to write a value to the OIT Locked value
        If mbOPCUA Then
            Try
                Dim lockvalue As Object
                lockvalue = [Lock]
                ' Returns the client's Write result; an exception gives False without logging.
                Return moClient.Write("Objects/" & msCtrlName & "/OITLocked", lockvalue, False)
            Catch ex As Exception
                Return False
            End Try
        End If

        Dim aiServerHandles(0) As Integer
        Dim Vals(0) As Object
        Dim piErrs(0) As Integer
        ' After Dispose, or before CreateOPCGroup, moGrp is Nothing and the write is refused.
        If moGrp Is Nothing Then Return False
        If moHandles Is Nothing Then Return False
        Try
            ' Key 1 is the lock item. If that item was rejected, the lookup throws, and the Catch
            ' logs the error and returns False.
            aiServerHandles(0) = moHandles.Item(1)
            If [Lock] Then
               ' Written as 1 or 0 rather than a Boolean, matching the numeric lock value handled
               ' in RefreshItems.
               Vals(0) = 1
            Else
               Vals(0) = 0
            End If
            moGrp.Write(aiServerHandles, Vals, piErrs)
            ' Success means the item's error code is exactly zero.
            If piErrs(0) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
          If moParent IsNot Nothing AndAlso moParent.ErrLog IsNot Nothing Then
            moParent.ErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ErrorLog, NbsEventLogger.NBSEventLogger.LogTargets.All, "Error in ControllerGroup.WriteLock - " & ex.ToString)
          End If
          Return False
        End Try

    End Function
#End Region

#Region " IDisposable Support "
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Items are removed before their group, using server handles gathered from moHandles.
        If Not Me.disposedValue Then
            'Remove all items from our group and remove the group itself
            If moGrp IsNot Nothing And moHandles IsNot Nothing Then
                If moHandles.Count > 0 Then
                    Dim intTemp(moHandles.Count - 1) As Integer
                    Dim intErrors(moHandles.Count - 1) As Integer
                    Dim num As Integer = 0
                    For Each handle As Integer In moHandles.Values
                        intTemp(num) = handle
                        num += 1
                    Next
                    moGrp.RemoveItems(intTemp, intErrors)
                End If
                moOPC.RemoveGroup(moGrp, True)
                ' Clearing the reference makes later DA refreshes skip the read and makes
                ' WriteLock return False.
                moGrp = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Cleanup has already run, so the finalizer is not needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
