Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Data.SqlClient
Imports GlobalVariables
Imports Databasesetupv1
Imports QUAVOVEXModbusDB

Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

#Region "Form Parameters and Constructors"
    ''' <summary>
    ''' Windows Forms reads CreateParams only when the window handle is created, so a change here
    ''' takes effect only for a newly created handle.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' This assigns the class style outright instead of combining it with the base value,
            ' so any class style set by the base CreateParams is dropped.
            cp.ClassStyle = &H208
            Return cp
        End Get
    End Property
    'form object for database functions
    'used locally for configuring trend view
    'True, if configuration has been done and view is not new
    Dim mbReadCfg As Boolean = False
    'Variables used to create trend lines under left view pane
    Dim moLpBtn(7) As Button
    ''' <summary>
    ''' There is one text box per loop for each of PV, SP and OU, indexed the same way as moLpBtn.
    ''' </summary>
    Dim moPVTxt(7) As TextBox
    Dim moSPTxt(7) As TextBox
    Dim moOUTxt(7) As TextBox
    'Variables used to fill labels at top and bottom below the graph
    Dim moTmLbl(4) As Label
    'Variable used to set the show setup is enabled
    Dim mbShowSPOU As Boolean = True
    'Varible used to set the how many axes to show on the graph
    Dim miNumAxes As Integer = 1
    'Variable for setting axes to AutoScale, zero(0) or AutoLoop on Autoscale(1)
    Dim miAxisMode As Short = 0
    'Variable for setting X axis start and end
    Dim miViewStart As Integer = 14400 - 14400
    ''' <summary>
    ''' The default X window is 0 to 14400, because miViewStart is 14400 - 14400 = 0, so the span
    ''' equals miViewEnd.
    ''' </summary>
    Dim miViewEnd As Integer = 14400
    'Variables to store last graph boundaries and Axis Mode 
    Dim miLastGraphStart As Integer = 0
    Dim miLastGraphEnd As Integer = 0
    ''' <summary>
    ''' -1 matches neither axis mode 0 nor 1, so the first comparison against the current mode
    ''' always sees a change.
    ''' </summary>
    Dim miLastAxisMode As Integer = -1
    'Count tracks number of graphs printed simce last refresh
    Dim miGraphCount As Integer = 0
    'Variables to track top and bottom for axis scal[e
    Dim miViewTop As Integer = 0
    ''' <summary>
    ''' miViewTop defaults to 0 and miViewBot to 100000.
    ''' </summary>
    Dim miViewBot As Integer = 100000
    'Variable to track whether a manual refresh is occuring 
    Dim mbReadMode As Boolean = False
    'Variable to track whether A manual zoom is occuring
    Dim mbZoomMode As Boolean = False
    Dim miReadPos As Integer = -1
    'Variable to track the last auto refresh time
    Dim mdLastRefreshTime As Date = "1/1/2000"
    Dim msLpNames(7) As String
    Dim msParam(7) As String                                ' current selected parameter for the loops
    ''' <summary>
    ''' Declared with upper bound 8, so this array has nine elements (0 to 8), while the per-loop
    ''' arrays around it have eight (0 to 7).
    ''' </summary>
    Dim miRecordID(8) As Integer                         ' record id for discret and anloge input (1 - 7)
    Dim miLoopID(7) As Integer                           ' current selected loop id for the (1 - 8)
    Dim mfDispHigh(7) As Single                          ' parameter hi limit for the loops
    Dim mfDispLow(7) As Single                           ' parameter low limit for the loops
    Dim miDispColor(7) As System.Drawing.Color                       ' loop color
    Dim msFormat(7) As String                    ' loop display format
    Dim mfCurVal(7) As Single                            ' current loop value
    Dim mfSP(7) As Single                                ' sp value for the current loop
    Dim mfOU(7) As Single                    ' ou value for the current loop
    Dim miLastX(7) As Integer                            ' point graphing - last graphing x
    Dim milastY(7) As Integer                            ' point graphing - last graphing y
    Dim mbRefGraph As Boolean = False                ' reload and graph the trend
    Dim mbAutoScroll As Boolean = False
    Dim mbLoopChanged As Boolean = False
    'timer variables
    Dim miTimerCount As Integer = 0
    'New Trend Form or Not
    Dim mbNewForm As Boolean = False
    'Variable to track whether its for project database or program's own database
    Dim mbReadOnly As Boolean = False
    'Variable to track if form loaed for Trend, Alarm Report 
    Dim mbReportMode As Boolean = False
    'Variable to check if recipe is in use 
    Dim mbRecipeInUse As Boolean = False
    'Variable for TrendData Table
    Dim dtTrendData As DataTable = New DataTable()
    'Variable to track if Batch has ended or not
    Dim mbBatchEnded As Boolean = False
    'Global variables passed in by parent form

    'Declare event to notify parent
    'Declare event for form rename 

    'Variable for Print
    Private WithEvents PD As System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' This overload leaves mbReadCfg False even for "Report", and it leaves moStatus, miTrendID,
    ''' msViewName and moGV unset.
    ''' </summary>
    Public Sub New(DBName As String, DBType As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        ' "Report" is stored as "Batch" with mbReportMode set, so after any constructor msDBType
        ' never holds "Report"; only mbReportMode tells a report window from a batch one.
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = Nothing
        'Localize form
        LocalizeForm()
        'Perform logic to fill & populate control array
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        ' In this overload moErrLog has just been set to Nothing, so this check always fails and
        ' the creation entry is never logged.
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If
    End Sub
    ''' <summary>
    ''' mbReadCfg is set here only for "Report"; there is no TrendID, so miTrendID and msViewName
    ''' keep their defaults.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'If report mode, we should read config information
        If DBType = "Report" Then
            ' Uses the caller's DBType here, because msDBType was already rewritten to "Batch"
            ' above.
            mbReadCfg = True
        End If
        'Localize form
        LocalizeForm()
        'Perform logic to fill & populate control arraay'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If
    End Sub
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal TrendID As Integer, ByVal CurrStat As DataTable, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Store modbus db status
        moStatus = CurrStat
        'Populate View Name
        miTrendID = TrendID
        ' The name is built from the ID, for example TrendID 3 gives "Trend View 3".
        msViewName = "Trend View " & miTrendID
        mbReadCfg = True
        'Localize form
        LocalizeForm()
        'Perform logic to fill & populate control arraay'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If

    End Sub
    ''' <summary>
    ''' This overload takes no CurrStat, so moStatus stays Nothing and moGV is not set.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal TrendID As Integer, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Populate View Name
        miTrendID = TrendID
        msViewName = "Trend View " & miTrendID
        'Read Configuration
        mbReadCfg = True
        'Localize form
        LocalizeForm()
        'Perform logic to fill & populate control array
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If
    End Sub
    ''' <summary>
    ''' Passing DefName marks the view as new (mbNewForm) and uses DefName as the view name instead
    ''' of the "Trend View n" default.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal TrendID As Integer, ByVal CurrStat As DataTable, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger, ByVal DefName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Store Modbus DB information
        moStatus = CurrStat
        'Populate View Name
        miTrendID = TrendID
        msViewName = DefName
        ' Only the DefName overloads set mbNewForm, and they also set mbReadCfg to True.
        mbNewForm = True
        'The new trend needs to be saved to the database 
        mbReadCfg = True
        'Localize form
        LocalizeForm()
        'Perform logic To fill & populate control array'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If

    End Sub
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal TrendID As Integer, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger, ByVal DefName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Populate View Name
        miTrendID = TrendID
        msViewName = DefName
        mbNewForm = True
        'The new trend needs to be saved to the database 
        mbReadCfg = True

        'Localize form
        LocalizeForm()
        'Perform logic To fill & populate control array'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If


    End Sub
    ''' <summary>
    ''' Only this overload and the next one assign moGV; every other constructor leaves it Nothing.
    ''' </summary>
    Public Sub New(ByVal DBName As String,
                   ByVal DBType As String, _
                   ByVal TrendID As Integer, _
                   ByVal CurrStat As DataTable, _
                   ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger,
                   ByVal GVar As GlobalVariables.GlobalVar)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        moGV = GVar
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Store modbus db status
        moStatus = CurrStat
        'Populate View Name
        miTrendID = TrendID
        msViewName = "Trend View " & miTrendID
        mbReadCfg = True
        'Localize form
        LocalizeForm()
        'Perform logic to fill & populate control arraay'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If

    End Sub

    Public Sub New(ByVal DBName As String, _
                   ByVal DBType As String, _
                   ByVal TrendID As Integer, _
                   ByVal CurrStat As DataTable, _
                   ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger, _
                   ByVal DefName As String, _
                   ByVal GVar As GlobalVariables.GlobalVar)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msDBName = DBName
        msDBType = DBType
        moGV = GVar
        If DBType = "Report" Then
            msDBType = "Batch"
            mbReportMode = True
        End If
        'Assign error logging object
        moErrLog = ErrLog
        'Store Modbus DB information
        moStatus = CurrStat
        'Populate View Name
        miTrendID = TrendID
        msViewName = DefName
        mbNewForm = True
        'The new trend needs to be saved to the database 
        mbReadCfg = True
        'Localize form
        LocalizeForm()
        'Perform logic To fill & populate control array'
        FillControlArrays()
        SetDefaultColors()
        InitializeLoopSettings()
        If moErrLog IsNot Nothing Then
            moErrLog.LogEvent(QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogType.Info, QUAVOVEXEventLogger.QUAVOVEXEventLogger.LogTargets.File, "frmTrend Created")
        End If


    End Sub
#End Region

#Region "Form Properties"
    'Define Revision version of Trend Form
    Public ReadOnly Property Revision() As String
        Get
            Revision = VersionTracking.RevisionString
        End Get
    End Property
#End Region
#Region "Form Methods"
    ''' <summary>
    ''' This builds a snapshot of the current fields, so it must be called again after msViewName or
    ''' mbReadOnly changes.
    ''' </summary>
    Private Sub SetFormTitle()
        'Populate text label with DatabaseName and Currentview
        Dim StrText As String
        ' For a report window this shows "Batch", because the constructors rewrite the "Report"
        ' type.
        StrText = msDBType & ": " & msDBName
        ' Example: type "Batch", name "Plant", view "Trend View 3", read-only gives "Batch: Plant
        ' - Trend View 3 (ReadOnly)".
        StrText = StrText & " - " & msViewName
        ' mbReadOnly starts False, so the suffix appears only after something sets it.
        If mbReadOnly Then
            StrText = StrText & " (ReadOnly)"
        End If
        Me.Text = StrText
    End Sub
#End Region

End Class
