' Keeps the trend view's settings: eight trace positions, 0 to 7, each with a loop, parameter,
' format, scale and color, plus one graph-wide record stored at position 8. All of it is held in
' parallel arrays and read from or written to the "Trend" table through moDB, in either the batch
' database or the recipe database. ReadTrendConfig loads the loop table and the trend rows into
' those arrays. LpBtnClick edits one position through a dialog, saves it with
' SaveLoopSettingsToDB, and then rereads. Report mode, recipe-in-use and read-only flags together
' decide what may be edited or saved.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.DateTime
Imports System.Math
Imports System.Drawing.Imaging
Imports QuavovexEventLogger
Imports QuavovexEventLogger.QUAVOVEXEventLogger
Imports System.Runtime.InteropServices
Imports GlobalVariables
Imports System.ComponentModel

Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

#Region " # Graph Properties"
    Private mbShowSP As Boolean
    Private mbShowOU As Boolean

    ''' <summary>
    ''' The False branch always re-enables btnEvent, but it clears mbReadOnly and enables the time
    ''' controls only when no recipe is in use or the form is in report mode. So a recipe in use
    ''' outside report mode stays read-only even after setting False. Both branches refresh the
    ''' title.
    ''' </summary>
    Public Property ReadOnlyMode() As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                mbReadOnly = True
                txtViewEnd.Enabled = False
                txtViewStart.Enabled = False
                HScrollBar1.Enabled = False
                cmbTmMode.Enabled = False
                btnEvent.Enabled = False
            Else
                btnEvent.Enabled = True
                If mbRecipeInUse = False Then
                    mbReadOnly = False
                    txtViewEnd.Enabled = True
                    txtViewStart.Enabled = True
                    HScrollBar1.Enabled = True
                    cmbTmMode.Enabled = True
                Else
                    If mbReportMode = True Then
                        mbReadOnly = False
                        txtViewEnd.Enabled = True
                        txtViewStart.Enabled = True
                        HScrollBar1.Enabled = True
                        cmbTmMode.Enabled = True
                    End If
                End If
            End If
            SetFormTitle()
        End Set
    End Property

    ''' <summary>
    ''' Maps onto miTimeMode, where 0 reads as False and any other value reads as True. Setting the
    ''' property saves the graph record at once, and that save also rereads the whole configuration.
    ''' </summary>
    Public Property DisplayDecimalEFT As Boolean
        Get
            If miTimeMode = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                miTimeMode = 1
            Else
                miTimeMode = 0
            End If
            SaveGraphSettingsToDB()
        End Set
    End Property

    Public Property TrendID() As Integer
        Get
            Return miTrendID
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the current ID is a no-op, so mbReadCfg is raised only on a real change.
            If miTrendID = Value Then Return
            miTrendID = Value
            mbReadCfg = True
        End Set
    End Property

    Public WriteOnly Property CurrentStatus As DataTable
        Set(value As DataTable)
            ' Stores the table reference the caller passes; no copy is made here.
            moStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Index i of each array refers to trace position i, so the loops over 0 to 7 elsewhere depend
    ''' on these eight entries being filled first. Only five time labels exist.
    ''' </summary>
    Private Sub FillControlArrays()
        moLpBtn(0) = btnLp0
        moLpBtn(1) = btnLp1
        moLpBtn(2) = btnLp2
        moLpBtn(3) = btnLp3
        moLpBtn(4) = btnLp4
        moLpBtn(5) = btnLp5
        moLpBtn(6) = btnLp6
        moLpBtn(7) = btnLp7

        moPVTxt(0) = txtPV0
        moPVTxt(1) = txtPV1
        moPVTxt(2) = txtPV2
        moPVTxt(3) = txtPV3
        moPVTxt(4) = txtPV4
        moPVTxt(5) = txtPV5
        moPVTxt(6) = txtPV6
        moPVTxt(7) = txtPV7

        moSPTxt(0) = txtSP0
        moSPTxt(1) = txtSP1
        moSPTxt(2) = txtSP2
        moSPTxt(3) = txtSP3
        moSPTxt(4) = txtSP4
        moSPTxt(5) = txtSP5
        moSPTxt(6) = txtSP6
        moSPTxt(7) = txtSP7

        moOUTxt(0) = txtOU0
        moOUTxt(1) = txtOU1
        moOUTxt(2) = txtOU2
        moOUTxt(3) = txtOU3
        moOUTxt(4) = txtOU4
        moOUTxt(5) = txtOU5
        moOUTxt(6) = txtOU6
        moOUTxt(7) = txtOU7

        moTmLbl(0) = lblTm0
        moTmLbl(1) = lblTm1
        moTmLbl(2) = lblTm2
        moTmLbl(3) = lblTm3
        moTmLbl(4) = lblTm4

    End Sub

    ''' <summary>
    ''' Defaults for the eight positions; ReadTrendConfig replaces them with the color names stored
    ''' in each trend row.
    ''' </summary>
    Private Sub SetDefaultColors()
        miDispColor(0) = Color.Red
        miDispColor(1) = Color.MediumBlue
        miDispColor(2) = Color.Fuchsia
        miDispColor(3) = Color.Green
        miDispColor(4) = Color.DarkRed
        miDispColor(5) = Color.MidnightBlue
        miDispColor(6) = Color.DarkMagenta
        miDispColor(7) = Color.DarkCyan
    End Sub

    ''' <summary>
    ''' The hover and pressed colors match the base color, so a flat button does not change color
    ''' under the mouse. The name gets ".S" or ".O" for set point or output; for example, a loop
    ''' named "TIC1" with parameter "SP" shows as "TIC1.S", while "PV" adds nothing.
    ''' </summary>
    Private Sub RefreshLoopButtons()
        Dim liX As Integer
        For liX = 0 To 7
            moLpBtn(liX).BackColor = miDispColor(liX)
            moPVTxt(liX).ForeColor = miDispColor(liX)
            moSPTxt(liX).ForeColor = miDispColor(liX)
            moOUTxt(liX).ForeColor = miDispColor(liX)
            moLpBtn(liX).FlatAppearance.MouseDownBackColor = miDispColor(liX)
            moLpBtn(liX).FlatAppearance.MouseOverBackColor = miDispColor(liX)
            moLpBtn(liX).FlatAppearance.BorderColor = Color.LightGray
            moLpBtn(liX).Text = msLpNames(liX)
            If msParam(liX) = "SP" Then
                moLpBtn(liX).Text = moLpBtn(liX).Text & ".S"
            ElseIf msParam(liX) = "OU" Then
                moLpBtn(liX).Text = moLpBtn(liX).Text & ".O"
            End If
        Next

    End Sub

    ''' <summary>
    ''' RecordID -1 means no stored row, and the save methods insert rather than update when the ID
    ''' is not above 0. Slot 8 is the graph-wide record. mbNewTrendView makes ReadTrendConfig skip
    ''' stored rows in report mode.
    ''' </summary>
    Private Sub InitializeLoopSettings()
        If msDBType = "Recipe" Then btnEvent.Visible = False

        mbNewTrendView = True
        Dim liX As Integer
        For liX = 0 To 7
            msLpNames(liX) = ""
            msFormat(liX) = "0.0"
            mfDispHigh(liX) = 100
            mfDispLow(liX) = 0
            msParam(liX) = "PV"
            miRecordID(liX) = -1
            miLastX(liX) = -1
            milastY(liX) = -1
        Next
        miRecordID(8) = -1

    End Sub

    ''' <summary>
    ''' When form closes, save any changes made and return settings to parent form
    ''' </summary>
    Private Sub frmTrend_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Saving happens only for a new form. When the user accepts a different, unique name, all
        ' used positions and the graph record are saved and FormRenamed carries the new name.
        ' Otherwise only the graph record is saved. The parent is notified of closing in every
        ' case.
        Dim eArgs As ChildFormEventArgs

        If mbNewForm Then
            If RenameView() = True Then
                SaveAllLoopsToDB()
                SaveGraphSettingsToDB()
                eArgs = New ChildFormEventArgs(msViewName)
                eArgs.BatchName = msDBName
                RaiseEvent FormRenamed(Me, eArgs)
            Else
                SaveGraphSettingsToDB()
            End If
        End If

        eArgs = New ChildFormEventArgs("Trend Closing")
        eArgs.BatchName = msDBName
        RaiseEvent ParentNotify(Me, eArgs)

    End Sub

    ''' <summary>
    ''' Returns True only when the user ends up with a non-empty name that differs from the current
    ''' one, in which case msViewName is updated.
    ''' </summary>
    Private Function RenameView() As Boolean
        Dim rm As New System.Resources.ResourceManager("TrendView.LangStrings", GetType(frmTrend).Assembly)
        Dim lsName As String

        ' Keeps reopening the rename dialog until the entered name is not used by another trend ID
        ' in this database.
        While (1)
            Dim View As New frmRenameView
            View.Viewname = msViewName
            View.ShowDialog()

            lsName = View.Viewname
            View.Dispose()
            If IsViewnameUsed(lsName) Then
                MsgBox(lsName & " is already used as a trend view name in this " & msDBType & ".  Please enter a unique name.", , "BioCommand Trend View")
            Else
                Exit While
            End If
        End While

        ' The empty-name check comes after the uniqueness loop, so an empty entry still passes
        ' through IsViewnameUsed first.
        If lsName = "" Then Return False

        If lsName <> msViewName Then
            msViewName = lsName
            Return True
        End If
        Return False

    End Function

#End Region

#Region " # Graph Display"


    ''' <summary>
    ''' Special handling for loading the graph form
    ''' </summary>
    Private Sub frmTrend_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Loop buttons start with empty text, and the value boxes are display-only. The timer,
        ' started last with a 100 ms interval, begins firing only after the form has its fixed
        ' size and default combo selections.
        Me.Cursor = Cursors.Arrow
        picGraph.Cursor = Cursors.Arrow

        Dim liX As Integer
        For liX = 0 To 7
            moLpBtn(liX).FlatStyle = System.Windows.Forms.FlatStyle.Flat
            moLpBtn(liX).Text = ""
            moPVTxt(liX).ReadOnly = True
            moSPTxt(liX).ReadOnly = True
            moOUTxt(liX).ReadOnly = True
        Next

        Me.Width = 620
        Me.Height = 410

        cmbSpan.SelectedIndex = 2
        cmbTmMode.SelectedIndex = 0

        ' Report mode hides the event button and turns the close button into a wider, labelled
        ' "Close" button.
        If mbReportMode = True Then
            btnEvent.Visible = False
            btnClose.Width = 70
            btnClose.Text = "Close"
            btnClose.Image = picClose.Image
        End If

        RefreshLoopButtons()

        Me.Refresh()

        Timer1.Interval = 100
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Reads the EFT rows. The first row's StartTime becomes mdLogStartTime as a side effect, and
    ''' the last row's StartTime is returned. A non-date value falls back to the current time, and
    ''' so does a missing database.
    ''' </summary>
    Private Function GetLastEFTReset() As DateTime
        Dim lOleDbRecordLoad As DbSetup.SqlInformation
        Dim loTable As System.Data.DataTable
        Dim loRow As DataRow
        Dim liX As Integer
        If moDB Is Nothing Then
            GetLastEFTReset = DateTime.Now
            Exit Function
        End If
        Try
            loTable = New DataTable
            lOleDbRecordLoad = moDB.GetDb(False, loTable, msDBName, "EFT")
            ' An empty EFT table makes Rows(0) throw; the catch shows a message and returns the
            ' current time.
            loRow = loTable.Rows(0)
            If IsDate(loRow("StartTime")) = True Then
                mdLogStartTime = CDate(loRow("StartTime"))
            Else
                mdLogStartTime = DateTime.Now
            End If
            liX = loTable.Rows.Count - 1
            loRow = loTable.Rows(liX)
            If IsDate(loRow("StartTime")) = True Then
                GetLastEFTReset = CDate(loRow("StartTime"))
            Else
                GetLastEFTReset = DateTime.Now
            End If

        Catch ex As Exception
            MsgBox("Error in ReadLastEFTTReset")
            GetLastEFTReset = DateTime.Now
        End Try
        Exit Function

    End Function


    ''' <summary>
    ''' Reloads everything from the database. It sets the batch start or end state, the recipe ID
    ''' and lock, and the loop table, then copies each trend row for this TrendID into the position
    ''' arrays. It finishes by restoring the graph cursor saved on entry.
    ''' </summary>
    Private Sub ReadTrendConfig()
        Me.Cursor = Cursors.WaitCursor
        Dim lOleDbRecordLoad As DbSetup.SqlInformation
        Dim loRow As DataRow
        Dim loRowNext() As DataRow
        Dim liX, liLpID, liTrPos As Integer
        Dim lButtonCursor As Cursor
        lButtonCursor = picGraph.Cursor
        If moDB Is Nothing Then
            moDB = New DbSetup.DatabaseSetup(moErrLog)
        End If
        If moDB Is Nothing Then Exit Sub

        ' Only batches have an EFT table. A last row whose EndTime is later than 1/1/1800 counts
        ' as an ended batch, and adding events is then hidden. Recipes use the current time as the
        ' start.
        If msDBType = "Batch" Then
            Try
                mdBatchStartTime = GetLastEFTReset()

                Dim loEFTTbl As New DataTable
                lOleDbRecordLoad = moDB.GetDb(False, loEFTTbl, msDBName, "EFT")
                loRow = loEFTTbl.Rows(loEFTTbl.Rows.Count - 1)
                If IsDate(loRow("EndTime")) = True Then
                    If loRow("EndTime") > CDate("1/1/1800") Then
                        mbBatchEnded = True
                        btnEvent.Visible = False
                    End If
                End If

            Catch ex As Exception
                If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in ReadTrendConfig - GetEFTStart - " + ex.ToString)
            End Try
        Else
            mdBatchStartTime = DateTime.Now
        End If

        'Read in the Loops for this database
        If msDBType = "Recipe" Then
            miRecipeID = GetRecipeID()
            mbRecipeInUse = GetRecipeInUse()
            ' A recipe in use locks the time controls, as the ReadOnlyMode setter does for True,
            ' though btnEvent is left untouched here.
            If mbRecipeInUse = True Then
                mbReadOnly = True
                txtViewEnd.Enabled = False
                txtViewStart.Enabled = False
                HScrollBar1.Enabled = False
                cmbTmMode.Enabled = False
            Else
                txtViewEnd.Enabled = True
                txtViewStart.Enabled = True
                HScrollBar1.Enabled = True
                cmbTmMode.Enabled = True
            End If

        Else
            miRecipeID = 0
        End If

        moLpTbl = New System.Data.DataTable
        If msDBType = "Batch" Then
            ' The first GetDb argument for batches is True only in report mode; for recipes the
            ' recipe ID selects the rows from the shared recipe database.
            If mbReportMode Then
                lOleDbRecordLoad = moDB.GetDb(True, moLpTbl, msDBName, "Loops")
            Else
                lOleDbRecordLoad = moDB.GetDb(False, moLpTbl, msDBName, "Loops")
            End If
        Else
            lOleDbRecordLoad = moDB.GetDb(miRecipeID, moLpTbl, "RecipeDatabase", "Loops")
        End If

        moTrTbl = New System.Data.DataTable
        If msDBType = "Batch" Then
            lOleDbRecordLoad = moDB.GetDb(False, moTrTbl, msDBName, "Trend")
        Else
            lOleDbRecordLoad = moDB.GetDb(miRecipeID, moTrTbl, "RecipeDatabase", "Trend")
        End If

        Try

            Dim liRows() As DataRow
            ' Every position of one view shares the same TrendID, so this returns up to nine rows:
            ' positions 0 to 7 and the graph record at 8.
            liRows = moTrTbl.Select("TrendID = '" + CStr(miTrendID) + "'")

            ' In report mode a brand-new view ignores stored rows and keeps the defaults from
            ' InitializeLoopSettings.
            If liRows.Length > 0 And (mbReportMode = False Or mbNewTrendView = False) Then
                For liX = 0 To liRows.Length - 1
                    liTrPos = CInt(liRows(liX)("TrendPos"))
                    If liTrPos >= 0 And liTrPos < 8 Then
                        liLpID = CInt(liRows(liX)("LoopID"))
                        loRowNext = moLpTbl.Select("LoopID = '" & CStr(liLpID) & "'")

                        ' A trend row whose LoopID is no longer in the loop table leaves that
                        ' position with an empty name, so it is treated as unused.
                        If CInt(loRowNext.Length) > 0 Then
                            miLoopID(liTrPos) = liLpID
                            msLpNames(liTrPos) = CStr(loRowNext(0)("AliasName"))
                            miRecordID(liTrPos) = CInt(liRows(liX)("RecordID"))
                            msParam(liTrPos) = CStr(liRows(liX)("Param"))
                            msFormat(liTrPos) = CStr(liRows(liX)("Format"))
                            mfDispHigh(liTrPos) = CSng(liRows(liX)("DisplayHigh"))
                            mfDispLow(liTrPos) = CSng(liRows(liX)("DisplayLow"))
                            miDispColor(liTrPos) = Color.FromName(CStr(liRows(liX)("Color")))
                        Else
                            msLpNames(liTrPos) = ""
                        End If
                    ElseIf liTrPos = 8 Then
                        'Save the trend view information
                        If mbNewForm = False Then
                            ' A stored view name is kept only for existing forms; a null name
                            ' falls back to "Trend View" plus the ID.
                            If liRows(liX)("TrendViewName") IsNot Nothing AndAlso Not IsDBNull(liRows(liX)("TrendViewName")) Then
                                msViewName = liRows(liX)("TrendViewName")
                            Else
                                msViewName = "Trend View " & CStr(miTrendID)
                            End If
                        End If

                        miRecordID(8) = CInt(liRows(liX)("RecordID"))
                        miViewStart = CInt(liRows(liX)("StartTime"))
                        miViewEnd = CInt(liRows(liX)("EndTime"))
                        LabelTimeAxis()
                        Try
                            ' Start and end are in seconds, so the span in hours picks the combo
                            ' item. For example, 0 to 7200 gives "2" and 0 to 5400 gives "1.5".
                            ' Any failure is logged, and the remaining settings are still read.
                            Dim s As String = CStr((miViewEnd - miViewStart) / 3600)
                            cmbSpan.SelectedItem = s

                        Catch ex As Exception
                            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in ReadTrendConfig - SetSpan - " + ex.ToString)
                        End Try
                        If liRows(liX)("Param") = "False" Then
                            mbShowSPOU = False
                        Else
                            mbShowSPOU = True
                        End If
                        miAxisMode = CInt(liRows(liX)("DisplayHigh"))
                    End If

                Next
            End If

            SetFormTitle()

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in ReadTrendConfig - " + ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow
        picGraph.Cursor = lButtonCursor

    End Sub


    ''' <summary>
    ''' Check if trend view name is already in use.
    ''' </summary>
    Private Function IsViewnameUsed(Name As String) As Boolean
        Dim loArray As New ArrayList
        Dim loTrend As DbSetup.Trend
        Dim lOleDbRecordLoad As DbSetup.SqlInformation
        If msDBType = "Batch" Then
            lOleDbRecordLoad = moDB.GetDb(loArray, msDBName, "Trend")
        Else
            lOleDbRecordLoad = moDB.GetDb(loArray, miRecipeID, "RecipeDatabase", "Trend")
        End If

        For liX As Integer = 0 To loArray.Count - 1
            loTrend = loArray(liX)
            If loTrend.TrendID <> miTrendID And loTrend.TrendViewName = Name Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Trend Parameters"

#Region "Left Panel Buttons - Selection and Formatting"

    ''' <summary>
    ''' Show configuration for a specific loop.
    ''' </summary>
    Private Sub LpBtnClick(ByVal Index As Integer)
        ' Edits one trace position through the setup dialog, seeded with the current values and a
        ' fresh list of loop aliases. Cancel leaves everything unchanged. Any error is logged and
        ' the click is dropped.
        Try

            Dim lOleDbRecordLoad As DbSetup.SqlInformation
            Dim loRow As DataRow
            Dim loForm As frmSetup
            Dim lbAny As Boolean
            If mbReadOnly Then Exit Sub
            loForm = New frmSetup(moErrLog)

            loForm.Color = miDispColor(Index)
            loForm.Format = msFormat(Index)
            loForm.Max = mfDispHigh(Index)
            loForm.Min = mfDispLow(Index)
            loForm.Param = msParam(Index)
            ''loadloopnames into the combo box

            If moLpTbl IsNot Nothing Then moLpTbl.Clear()

            If msDBType = "Batch" Then
                If mbReportMode Then
                    lOleDbRecordLoad = moDB.GetDb(True, moLpTbl, msDBName, "Loops")
                Else
                    lOleDbRecordLoad = moDB.GetDb(False, moLpTbl, msDBName, "Loops")
                End If
            Else
                lOleDbRecordLoad = moDB.GetDb(miRecipeID, moLpTbl, "RecipeDatabase", "Loops")
            End If


            If moLpTbl IsNot Nothing Then

                ' Loop to show all the loop names
                For Each loRow In moLpTbl.Rows
                    loForm.AddLoopsItem((CStr(loRow("AliasName"))))
                Next
            End If

            ' "none" is the dialog's marker for an empty position, and it is turned back into an
            ' empty name after the dialog closes.
            If msLpNames(Index) <> "" Then
                loForm.LoopName = msLpNames(Index)
            Else
                loForm.LoopName = "none"
            End If
            '' Show the Loop select and scale form

            loForm.ShowDialog()

            If loForm.Cancel Then
                loForm.Dispose()
                Exit Sub
            End If
            mbLoopChanged = True

            miDispColor(Index) = loForm.Color
            msParam(Index) = loForm.Param
            mfDispHigh(Index) = loForm.Max
            mfDispLow(Index) = loForm.Min
            msFormat(Index) = loForm.Format
            ' Clearing a position also resets it to the defaults InitializeLoopSettings uses, so a
            ' later reuse starts from PV, "0.0" and a 0 to 100 scale.
            If loForm.LoopName = "none" Or loForm.LoopName = "" Then
                'No loops are selected for this position
                msLpNames(Index) = ""
                miLoopID(Index) = -1
                msParam(Index) = "PV"
                msFormat(Index) = "0.0"
                mfDispLow(Index) = 0
                mfDispHigh(Index) = 100

            Else
                msLpNames(Index) = loForm.LoopName
                ' Report mode never saves, so the LoopID must be found here from the alias;
                ' outside report mode, SaveLoopSettingsToDB resolves it from the same table.
                If mbReportMode Then

                    If moLpTbl IsNot Nothing Then
                        For Each loRow In moLpTbl.Rows
                            If loRow("AliasName") = msLpNames(Index) Then
                                miLoopID(Index) = CInt(loRow("LoopID"))
                                Exit For
                            End If
                        Next
                    End If
                End If

            End If
            loForm.Dispose()
            SaveLoopSettingsToDB(Index)

            lbAny = False
            For liX As Integer = 0 To 7
                If msLpNames(liX) <> "" Then
                    lbAny = True
                    Exit For
                End If
            Next

            ' When no position holds a loop, the graph record at position 8 is deleted too, so an
            ' emptied view leaves no rows behind.
            If lbAny = False Then
                RemoveGraphSettingsRecord()
            End If

            ' Rereading picks up the RecordID that AddDb gave a newly inserted row. Without this,
            ' the next save of that position would insert a duplicate instead of updating.
            If mbReportMode = False Then ReadTrendConfig()
            RefreshLoopButtons()
            Me.Refresh()

            picGraph.Focus()

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in frmTrend.LpBtnClick - " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Persists one position, 0 to 7, as a trend row; it does nothing in report mode or for an
    ''' out-of-range index. An empty name deletes the stored row, if any. Otherwise a RecordID above
    ''' 0 updates the row and anything else adds a new one.
    ''' </summary>
    Private Sub SaveLoopSettingsToDB(ByVal LpPos As Integer)
        Dim loRow() As DataRow
        If mbReportMode Then Exit Sub
        If LpPos < 0 Or LpPos > 7 Then Exit Sub

        Dim moTrend As New DbSetup.Trend
        moTrend.TrendID = miTrendID
        moTrend.TrendPOS = LpPos
        moTrend.RecipeID = miRecipeID
        moTrend.Color = miDispColor(LpPos).Name
        moTrend.DisplayHigh = mfDispHigh(LpPos)
        moTrend.DisplayLow = mfDispLow(LpPos)
        moTrend.Param = msParam(LpPos)
        moTrend.Format = msFormat(LpPos)
        moTrend.TrendViewName = msViewName

        If msLpNames(LpPos) = "" Then
            Try
                If miRecordID(LpPos) > 0 Then
                    moTrend.RecordID = miRecordID(LpPos)

                    If msDBType = "Batch" Then
                        moDB.DeleteDb(moTrend, msDBName, "Trend")
                    Else
                        moDB.DeleteDb(moTrend, "RecipeDatabase", "Trend")
                    End If

                    ' Marking the slot as unsaved makes a later save insert a new row instead of
                    ' updating the deleted one.
                    miRecordID(LpPos) = -1
                End If
            Catch ex As Exception
                If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in SaveLoop - Delete record - " + ex.ToString)
            End Try
            Exit Sub
        End If

        If moLpTbl Is Nothing Then
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "No loop table object in SaveLoopSettings ")
            Exit Sub
        End If

        ' Single quotes are doubled for the Select filter; for example, the alias Tank'A becomes
        ' 'Tank''A'. With no match, the error is logged and nothing is saved.
        loRow = moLpTbl.Select("AliasName = '" + msLpNames(LpPos).Replace("'", "''") + "'")
        If loRow.Length > 0 Then
            moTrend.LoopID = CInt(loRow(0)("LoopID"))
        Else
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Selected loop not in table in SaveLoopSettings ")
            Exit Sub
        End If
        Try
            If msDBType = "Batch" Then
                If miRecordID(LpPos) > 0 Then
                    moTrend.RecordID = miRecordID(LpPos)
                    moDB.UpdateDb(moTrend, msDBName, "Trend")
                Else
                    moDB.AddDb(moTrend, msDBName, "Trend")
                End If
            Else
                If miRecordID(LpPos) > 0 Then
                    moTrend.RecordID = miRecordID(LpPos)
                    moDB.UpdateDb(moTrend, "RecipeDatabase", "Trend")
                Else
                    moDB.AddDb(moTrend, "RecipeDatabase", "Trend")
                End If
            End If

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in SaveLoopSettingsToDB - Save - " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Only used positions are written; empty positions are not deleted here, unlike a single save.
    ''' </summary>
    Private Sub SaveAllLoopsToDB()
        For liX As Integer = 0 To 7
            If msLpNames(liX) <> "" Then
                SaveLoopSettingsToDB(liX)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the graph-wide settings as the position 8 trend row, and does nothing in report mode
    ''' or without a loop table. DisplayLow carries the time mode, DisplayHigh the axis mode and
    ''' Param the SP/OU flag as text, matching what ReadTrendConfig reads back.
    ''' </summary>
    Private Sub SaveGraphSettingsToDB()
        Dim lrw As DataRow
        If mbReportMode Then Exit Sub
        If moLpTbl Is Nothing Then
            Exit Sub
        End If

        Dim moTrend As New DbSetup.Trend
        moTrend.TrendID = miTrendID
        moTrend.RecipeID = miRecipeID

        moTrend.DisplayLow = miTimeMode
        moTrend.DisplayHigh = miAxisMode
        If mbShowSPOU Then
            moTrend.Param = "True"
        Else
            moTrend.Param = "False"
        End If

        moTrend.StartTime = miViewStart
        moTrend.EndTime = miViewEnd
        moTrend.TrendPOS = 8  'Tr position 8 is reserved for the graph title information

        moTrend.Format = ""
        moTrend.Color = ""

        moTrend.TrendViewName = msViewName

        ' The row needs some LoopID, so the first loop's ID is used. An empty loop table throws
        ' here, and the error is logged without saving.
        Try
            lrw = moLpTbl.Rows(0)
            moTrend.LoopID = CInt(lrw("LoopID"))
        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in SaveGraphSettings get LoopID - " + ex.ToString)
            Exit Sub
        End Try

        Try

            If msDBType = "Batch" Then
                If miRecordID(8) > 0 Then
                    moTrend.RecordID = miRecordID(8)
                    moDB.UpdateDb(moTrend, msDBName, "Trend")
                Else
                    moDB.AddDb(moTrend, msDBName, "Trend")
                End If
            Else
                If miRecordID(8) > 0 Then
                    moTrend.RecordID = miRecordID(8)
                    moDB.UpdateDb(moTrend, "RecipeDatabase", "Trend")
                Else
                    moDB.AddDb(moTrend, "RecipeDatabase", "Trend")
                End If
            End If

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.LogFile, "Error in SaveGraphSettingsToDB - Save - " + ex.ToString)
        End Try

        ' Rereading captures the RecordID of a newly added position 8 row and refreshes every
        ' position from the database.
        ReadTrendConfig()

    End Sub
    ''' <summary>
    ''' Deletes the stored position 8 record, if there is one, from the batch or recipe table. Slot
    ''' 8 is marked unsaved either way, so the next graph save inserts a fresh row.
    ''' </summary>
    Private Sub RemoveGraphSettingsRecord()
        If mbReportMode Then Exit Sub

        Dim moTrend As New DbSetup.Trend

        If msDBType = "Batch" Then
            If miRecordID(8) > 0 Then
                moTrend.RecordID = miRecordID(8)
                moDB.DeleteDb(moTrend, msDBName, "Trend")
            End If
        Else
            If miRecordID(8) > 0 Then
                moTrend.RecordID = miRecordID(8)
                moDB.DeleteDb(moTrend, "RecipeDatabase", "Trend")
            End If
        End If
        miRecordID(8) = -1

    End Sub


#End Region

#End Region

End Class
