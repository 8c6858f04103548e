' Reads batch datalog history for up to eight loop slots, thins it to a manageable number of
' timestamps, and draws each loop's PV, setpoint or output as a trend on picGraph. It also
' refreshes live values and writes them back to DataLog. Slot state is shared through parallel
' arrays indexed 0 to 7 (miLoopID, msLpNames, msParam, the display limits and colours). Time is
' held as seconds offset from mdBatchStartTime, with miViewStart and miViewEnd as the window.
' BuildTrendDataTable must fill a slot's row array before PlotTrendData draws it, and
' BuildTrendDataTable2 builds the table that PlotTrendData2 reads by column name. Both plotters
' leave miLastX and milastY behind so AppendGraph can continue each line from its last plotted
' pixel, using values that UpdateStatus loads.
Option Strict Off
Option Explicit On

Imports System.Math
Imports DbSetup.DatabaseSetup
Imports QuavovexEventLogger.QUAVOVEXEventLogger

Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one wide table with a Datetime key column and one value column per selected loop and
    ''' parameter, named after the loop plus _PV, _SP or _OU. dtTrend is replaced only once data has
    ''' been found, so on every early exit the caller keeps the table it passed in. Nothing runs
    ''' unless the database type is Batch and a database object exists.
    ''' </summary>
    Private Sub BuildTrendDataTable2(ByRef dtTrend As DataTable)

        Dim dtTemp, dtAll As DataTable
        Dim dcKeys() As DataColumn
        Dim results2 As DataTable
        Dim Sqlinfo As DbSetup.SqlInformation
        Dim dBuildDate As DateTime
        Dim dBuildEndDate As Date
        Dim sSql As String
        Dim LpIDCount As Integer
        Dim Lp_ParamName As String
        Dim DataTypeName As String
        Dim tempdatatable As DataTable

        Dim Results4 As IEnumerable(Of DataRow)
        Dim i As Integer
        Dim j As Integer

        If msDBType <> "Batch" Then
            Exit Sub
        End If
        If moDB Is Nothing Then
            Exit Sub
        End If
        Try

            'build trend data table by querying a table with all the datalog data

            dtTemp = New DataTable
            dtAll = New DataTable
            ReDim dcKeys(0)

            ' The view window is stored as second offsets from the batch start, so adding them to
            ' mdBatchStartTime gives the absolute range to query; for example, offsets 0 and 3600
            ' select the batch's first hour.
            dBuildDate = DateAdd(DateInterval.Second, miViewStart, mdBatchStartTime)
            dBuildEndDate = DateAdd(DateInterval.Second, miViewEnd, mdBatchStartTime)

            sSql = "Select DataLog.LoopID,DataLog.Datetime,DataLog.Setpoint,DataLog.PV,DataLog.Output"
            sSql = sSql & " from DataLog where DataLog.Datetime >= '" & dBuildDate & "'"
            sSql = sSql & " and DataLog.Datetime <= '" & dBuildEndDate & "'"

            ' Only slots that have both a name and a positive loop ID are placed in the IN list,
            ' and LpIDCount tells when a comma is needed before the next ID.
            sSql = sSql & " and LoopID  in ("
            LpIDCount = 0
            For i = 0 To 7
                If msLpNames(i) <> "" And miLoopID(i) > 0 Then
                    If LpIDCount <> 0 Then
                        sSql = sSql & ","
                    End If
                    sSql = sSql & "'" & miLoopID(i) & "'"
                    LpIDCount += 1
                End If
            Next
            sSql = sSql & ")"
            ' Ordering by time matters, because SelectDistinct walks the rows in sequence and
            ' compares each one with the last timestamp it kept.
            sSql = sSql & " order by DataLog.Datetime"

            'sql all the datalog data for the date range and all the loopid selected in the trendview
            'and put them in table dtall
            Sqlinfo = moDB.GetDb(sSql, dtAll, msDBName)
            ' An empty result leaves dtTrend untouched and nothing is drawn from it.
            If dtAll.Rows.Count <= 0 Then
                Exit Sub
            End If

            'distinct value of the datetime column
            results2 = SelectDistinct("TimeStamp", dtAll)

            'copy all the temptable to a new table that will be returned
            dtTrend = results2.Copy

            'add the datetime as the key column to the dttrend table
            dcKeys(0) = New DataColumn
            ' Keying on Datetime lets each later Merge line incoming rows up with the existing
            ' timestamps instead of only appending them.
            dcKeys(0) = dtTrend.Columns("Datetime")
            dtTrend.PrimaryKey = dcKeys

            'loop to build the table

            For i = 0 To 7
                Dim thisLoopId As Integer
                If msLpNames(i) <> "" And miLoopID(i) > 0 Then
                    thisLoopId = miLoopID(i)

                    ' Each selected loop makes three passes, with j = 0 giving PV, 1 giving
                    ' Setpoint and 2 giving Output, so each loop can contribute up to three
                    ' columns.
                    For j = 0 To 2
                        If j = 1 Then
                            DataTypeName = "Setpoint"
                            Lp_ParamName = msLpNames(i) & "_SP"
                        ElseIf j = 2 Then
                            DataTypeName = "Output"
                            Lp_ParamName = msLpNames(i) & "_OU"
                        Else
                            DataTypeName = "PV"
                            Lp_ParamName = msLpNames(i) & "_PV"
                        End If

                        ' This inner Try keeps a failure on one loop or parameter from stopping
                        ' the remaining columns; the error is only logged.
                        Try
                            If results2.Rows.Count > 0 Then

                                ' The join keeps only this loop's rows whose timestamp survived
                                ' the thinning in SelectDistinct, so every merged row matches a
                                ' key already in dtTrend.
                                Results4 = From Datarow1 In dtAll
                                   Join Datarow2 In results2 On Datarow1.Item("Datetime") Equals Datarow2.Item("Datetime")
                                          Where Datarow1.Field(Of Integer)("LoopID") = thisLoopId
                                            Select Datarow1

                                If Results4.Any Then
                                    tempdatatable = New DataTable

                                    tempdatatable = Results4.CopyToDataTable

                                    'remove unwanted column
                                    tempdatatable.Columns.Remove("LoopID")

                                    'remove unwanted param
                                    If DataTypeName = "PV" Then
                                        tempdatatable.Columns.Remove("Setpoint")
                                        tempdatatable.Columns.Remove("Output")
                                    ElseIf DataTypeName = "Setpoint" Then
                                        tempdatatable.Columns.Remove("PV")
                                        tempdatatable.Columns.Remove("Output")
                                    ElseIf DataTypeName = "Output" Then
                                        tempdatatable.Columns.Remove("PV")
                                        tempdatatable.Columns.Remove("Setpoint")
                                    End If

                                    dcKeys(0) = tempdatatable.Columns(0)

                                    '  change column name
                                    tempdatatable.Columns(1).ColumnName = Lp_ParamName

                                    ' MissingSchemaAction.Add creates the newly named column in
                                    ' dtTrend on the first merge for that name. Timestamps where
                                    ' this loop had no row are left as DBNull in that column.
                                    dtTrend.Merge(tempdatatable, False, MissingSchemaAction.Add)
                                End If
                            End If
                        Catch ex As Exception
                            If Not moErrLog Is Nothing Then
                                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.BuildTrendTable2 - " & ex.ToString)
                            End If
                        End Try

                    Next
                End If
            Next

        Catch ex As Exception
            ' Errors outside the per-column loop are shown to the user rather than logged.
            MsgBox(ex.ToString & " Stack Trace: " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when both values compare equal to Nothing and False when only one does;
    ''' otherwise it defers to Equals. The Boolean result is handed back typed as Object.
    ''' </summary>
    Private Function ColumnEqual(ByVal A As Object, ByVal B As Object) As Object

        ' Compares two values to see if they are equal. Also compares DBNULL.Value.
        ' Note: If your DataTable contains object fields, then you must extend this
        ' function to handle them in a meaningful way if you intend to group on them.

        If A = Nothing And B = Nothing Then Return True
        ' both are nothing
        If A = Nothing Or B = Nothing Then Return False
        ' only one is nothing
        Return A.Equals(B)

        ' value type standard comparison
    End Function
    ''' <summary>
    ''' Thins the timestamps by keeping a row only when it falls more than MaxPoints seconds after
    ''' the last kept one. MaxPoints is the view range divided by 1000 using integer division; for
    ''' example, a 36000-second view gives 36, so kept timestamps are at least 37 seconds apart. A
    ''' view shorter than 1000 seconds gives 0, which keeps every timestamp that moves forward by at
    ''' least a second. TableName only names the new table.
    ''' </summary>
    Private Function SelectDistinct(ByVal TableName As String, ByVal SourceTable As DataTable) As DataTable
        Dim dt As DataTable = New DataTable(TableName)
        Dim dr As DataRow
        Dim nTimeDiff As Single
        Dim drLast As DataRow
        Dim LastDt As Date
        Dim XRange As Integer
        Dim MaxPoints As Integer
        Dim i As Integer

        XRange = miViewEnd - miViewStart
        MaxPoints = XRange \ 1000

        ' The single column copies the source's Datetime type, so the join and the Merge in
        ' BuildTrendDataTable2 compare like with like.
        dt.Columns.Add("Datetime", SourceTable.Columns("Datetime").DataType)

        ' The fixed starting date lets the first row pass the gap test, provided it is dated well
        ' after that date.
        LastDt = CType("1/1/2000", Date)
        For i = 0 To SourceTable.Rows.Count - 1
            drLast = SourceTable.Rows(i)
            ' Rows within the same second as the last kept row give a difference of 0 and are
            ' always dropped, which removes duplicate timestamps across loops.
            nTimeDiff = DateDiff(DateInterval.Second, LastDt, CType(drLast.Item("Datetime"), Date))
            If nTimeDiff > MaxPoints Then
                LastDt = CType(drLast.Item("Datetime"), Date)
                dr = dt.NewRow()
                dr.Item("Datetime") = LastDt
                dt.Rows.Add(dr)
            End If
        Next

        SelectDistinct = dt

    End Function

    ''' <summary>
    ''' Loads one slot's history into its own module-level row array (moDataRows0 to moDataRows7),
    ''' which PlotTrendData then reads. The whole DataLog table is fetched and then filtered in
    ''' memory. Out-of-range indexes, non-Batch databases, a missing database object and loop IDs of
    ''' zero or less all return without changing the array.
    ''' </summary>
    Private Sub BuildTrendDataTable(ByVal Index As Integer)

        Dim LoopID As Integer
        Dim dBuildStart, dBuildEnd As Date
        Dim sFilter As String
        Dim ds As DataTable
        Dim Sqlinfo As DbSetup.SqlInformation

        If msDBType <> "Batch" Then
            Exit Sub
        End If
        If Index < 0 Or Index > 7 Then
            Exit Sub
        End If
        If moDB Is Nothing Then
            Exit Sub
        End If
        Try
            dBuildStart = DateAdd(DateInterval.Second, miViewStart, mdBatchStartTime)
            dBuildEnd = DateAdd(DateInterval.Second, miViewEnd, mdBatchStartTime)
            LoopID = miLoopID(Index)
            If LoopID <= 0 Then
                Exit Sub
            End If
            ' This is a DataTable.Select filter expression, not SQL. The date range is the same as
            ' in BuildTrendDataTable2, but only a single loop is matched.
            sFilter = "LoopID = '" & LoopID & "'"
            sFilter = sFilter & " And Datetime >= '" & dBuildStart & "'"
            sFilter = sFilter & " And Datetime <= '" & dBuildEnd & "'"

            ds = New DataTable

            Sqlinfo = moDB.GetDb(ds, msDBName, "DataLog")

            'move data to appropriate module level array based on index

            Select Case Index
                Case 0
                    moDataRows0 = Nothing
                    moDataRows0 = ds.Select(sFilter)
                Case 1
                    moDataRows1 = Nothing
                    moDataRows1 = ds.Select(sFilter)
                Case 2
                    moDataRows2 = Nothing
                    moDataRows2 = ds.Select(sFilter)
                Case 3
                    moDataRows3 = Nothing
                    moDataRows3 = ds.Select(sFilter)
                Case 4
                    moDataRows4 = Nothing
                    moDataRows4 = ds.Select(sFilter)
                Case 5
                    moDataRows5 = Nothing
                    moDataRows5 = ds.Select(sFilter)
                Case 6
                    moDataRows6 = Nothing
                    moDataRows6 = ds.Select(sFilter)
                Case 7
                    moDataRows7 = Nothing
                    moDataRows7 = ds.Select(sFilter)
            End Select
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.BuildTrendTable - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Draws one slot from its cached row array, taking the column that msParam selects: SP means
    ''' Setpoint, OU means Output, and anything else means PV. The last plotted pixel is saved in
    ''' miLastX and milastY for AppendGraph.
    ''' </summary>
    Private Sub PlotTrendData(ByVal Index As Integer, ByVal G As Graphics, ByVal R As Rectangle)

        Dim DataPoint As Single
        Dim dDT As Date
        Dim nPixelY As Integer
        Dim ClipHigh As Single
        Dim ClipTop As Single
        Dim ClipBot As Single
        Dim ClipWide As Single
        Dim ElapsedTime As Single
        Dim nPixelX As Integer
        Dim LastY As Integer
        Dim LastX As Integer
        Dim nRow As Integer
        Dim DrawPen As Pen
        Dim tempDataRow As DataRow
        Dim tempDataRowArray() As DataRow

        Try

            Select Case Index
                Case 0
                    tempDataRowArray = moDataRows0
                Case 1
                    tempDataRowArray = moDataRows1
                Case 2
                    tempDataRowArray = moDataRows2
                Case 3
                    tempDataRowArray = moDataRows3
                Case 4
                    tempDataRowArray = moDataRows4
                Case 5
                    tempDataRowArray = moDataRows5
                Case 6
                    tempDataRowArray = moDataRows6
                Case 7
                    tempDataRowArray = moDataRows7
            End Select

            If tempDataRowArray Is Nothing Then
                Exit Sub
            End If
            If tempDataRowArray.Length = 0 Then
                Exit Sub
            End If

            DrawPen = New Pen(miDispColor(Index))

            ' ClipTop and ClipBot are the value band currently visible. miViewTop and miViewBot
            ' are read as parts of 100000 of the display span. For example, with DispHigh 200,
            ' DispLow 0, miViewTop 25000 and miViewBot 75000, ClipTop = 200 - 200*0.25 = 150 and
            ' ClipBot = 0 + 200*(1 - 0.75) = 50.
            ClipTop = mfDispHigh(Index) - (mfDispHigh(Index) - mfDispLow(Index)) * miViewTop / 100000.0#
            ClipBot = mfDispLow(Index) + (mfDispHigh(Index) - mfDispLow(Index)) * (1.0# - miViewBot / 100000.0#)
            ClipHigh = picGraph.ClientSize.Height - 1
            ClipWide = picGraph.ClientSize.Width - 1
            ElapsedTime = miViewEnd - miViewStart


            ' A value of -1 in LastX or LastY marks that there is no previous point to connect
            ' from.
            LastX = -1
            LastY = -1

            For nRow = 0 To tempDataRowArray.Length - 1
                tempDataRow = tempDataRowArray(nRow)

                dDT = tempDataRow("Datetime")

                If msParam(Index) = "SP" Then
                    DataPoint = tempDataRow("Setpoint")
                ElseIf msParam(Index) = "OU" Then
                    DataPoint = tempDataRow("Output")
                Else
                    DataPoint = tempDataRow("PV")
                End If
                ' A value outside the visible band breaks the line: LastY is reset, so the next
                ' visible point starts a new segment instead of joining across the gap.
                If DataPoint > ClipTop Then
                    LastY = -1
                ElseIf DataPoint < ClipBot Then
                    LastY = -1
                Else
                    ' X is the row's offset into the window, scaled to the width. With a window of
                    ' 0 to 3600 seconds and ClipWide 800, a row 1800 seconds after batch start
                    ' lands at x = 400. Y is inverted so that ClipTop maps to pixel 0.
                    nPixelX = ((DateDiff(DateInterval.Second, mdBatchStartTime, dDT) - miViewStart) / ElapsedTime) * ClipWide
                    nPixelY = ((ClipTop - DataPoint) / (ClipTop - ClipBot)) * ClipHigh
                    ' A new segment begins with a single dot on the first point, when time runs
                    ' backwards, or when the jump is larger than both 1/60 of the width and the
                    ' pixel width of 100 seconds. With ClipWide 800 and a 3600-second window those
                    ' limits are about 13.3 and 22.2, so only a jump of more than 22 pixels starts
                    ' a new segment.
                    If LastX < 0 Or nPixelX < LastX Or (nPixelX - LastX > ClipWide / 60 And nPixelX - LastX > 100 * ClipWide / ElapsedTime) Then
                        G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                        LastX = nPixelX
                        LastY = nPixelY
                    Else
                        If LastY < 0 Then
                            G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                            LastX = nPixelX
                            LastY = nPixelY
                        ElseIf nPixelX > LastX Then
                            G.DrawLine(DrawPen, LastX, LastY, nPixelX, nPixelY)
                            LastX = nPixelX
                            LastY = nPixelY
                        End If
                    End If
                End If

            Next
            miLastX(Index) = LastX
            milastY(Index) = LastY

            DrawPen.Dispose()

        Catch ex As Exception
            If Not DrawPen Is Nothing Then
                DrawPen.Dispose()
            End If
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.PlotTrendData - " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Draws one column, named by Param, of a table such as the one built by BuildTrendDataTable2.
    ''' It uses the clipping and scaling of PlotTrendData but reads no more than 1600 rows and
    ''' starts a new segment on any gap wider than a tenth of the width.
    ''' </summary>
    Private Sub PlotTrendData2(ByVal Index As Integer, ByVal Param As String, ByVal TT As DataTable, ByVal G As Graphics, ByVal R As Rectangle)

        Dim DataPoint As Single
        Dim dDT As Date
        Dim nPixelY As Integer
        Dim ClipHigh As Single
        Dim ClipTop As Single
        Dim ClipBot As Single
        Dim ClipWide As Single
        Dim ElapsedTime As Single
        Dim nPixelX As Integer
        Dim LastY As Integer
        Dim LastX As Integer
        Dim nRow As Integer
        Dim DrawPen As Pen
        Dim tempDataRow As DataRow
        Dim tempDataRowArray() As DataRow
        Dim tempDataRowStepSize As Single
        Dim tempTotalStep As Integer

        Try

            tempDataRowArray = TT.Select()

            If tempDataRowArray Is Nothing Then
                Exit Sub
            End If
            If tempDataRowArray.Length = 0 Then
                Exit Sub
            End If

            DrawPen = New Pen(miDispColor(Index))

            ClipTop = mfDispHigh(Index) - (mfDispHigh(Index) - mfDispLow(Index)) * miViewTop / 100000.0#
            ClipBot = mfDispLow(Index) + (mfDispHigh(Index) - mfDispLow(Index)) * (1.0# - miViewBot / 100000.0#)
            ClipHigh = picGraph.ClientSize.Height - 1
            ClipWide = picGraph.ClientSize.Width - 1
            ElapsedTime = miViewEnd - miViewStart

            LastX = -1
            LastY = -1

            ' For example, 4000 rows give a step of 2.5, and CInt rounds the products to rows 0,
            ' 2, 5, 8 and so on. The last index is CInt(1599*2.5) = 3998, which stays inside the
            ' array.
            If tempDataRowArray.Length > 1600 Then
                tempTotalStep = 1600
                'step size is distance of available sample divied by available draw
                tempDataRowStepSize = CType(tempDataRowArray.Length, Single) / 1600.0#
            Else
                'maximum step size and total step is the the sample size
                tempTotalStep = tempDataRowArray.Length
                tempDataRowStepSize = 1
            End If


            For nRow = 0 To tempTotalStep - 1
                tempDataRow = tempDataRowArray(CInt(nRow * tempDataRowStepSize))

                dDT = tempDataRow("Datetime")

                'check if this is number just in case
                If IsNumeric(tempDataRow(Param)) Then
                    DataPoint = tempDataRow(Param)

                    If DataPoint > ClipTop Then
                        LastY = -1
                    ElseIf DataPoint < ClipBot Then
                        LastY = -1
                    Else
                        nPixelX = ((DateDiff(DateInterval.Second, mdBatchStartTime, dDT) - miViewStart) / ElapsedTime) * ClipWide
                        nPixelY = ((ClipTop - DataPoint) / (ClipTop - ClipBot)) * ClipHigh
                        ' With ClipWide 800, a forward jump of more than 80 pixels starts a new
                        ' segment instead of drawing a connecting line.
                        If LastX < 0 Or nPixelX < LastX Or (nPixelX - LastX) > ClipWide / 10 Then
                            G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                            LastX = nPixelX
                            LastY = nPixelY
                        Else
                            If LastY < 0 Then
                                G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                                LastX = nPixelX
                                LastY = nPixelY
                            ElseIf nPixelX > LastX Then
                                G.DrawLine(DrawPen, LastX, LastY, nPixelX, nPixelY)
                                LastX = nPixelX
                                LastY = nPixelY
                            End If
                        End If
                    End If
                End If
            Next
            miLastX(Index) = LastX
            milastY(Index) = LastY

            DrawPen.Dispose()

        Catch ex As Exception
            If Not DrawPen Is Nothing Then
                DrawPen.Dispose()
            End If
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.PlotTrendData2 - " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Called to extend the trend with the current live values. When the present time runs past the
    ''' right edge and mbAutoScroll is set, it widens the window and repaints instead of drawing;
    ''' otherwise each displayed loop gets one new point joined to its stored last pixel.
    ''' </summary>
    Private Sub AppendGraph()

        Dim DataPoint As Single
        Dim dDT As Date
        Dim nPixelY As Integer
        Dim ClipHigh As Single
        Dim ClipTop As Single
        Dim ClipBot As Single
        Dim ClipWide As Single
        Dim ElapsedTime As Single
        Dim nPixelX As Integer
        Dim i As Integer
        Dim G As Graphics
        Dim DrawPen As Pen

        Try
            dDT = Now

            ClipHigh = picGraph.ClientSize.Height - 1
            ClipWide = picGraph.ClientSize.Width - 1
            ElapsedTime = miViewEnd - miViewStart
            nPixelX = ((DateDiff(DateInterval.Second, mdBatchStartTime, dDT) - miViewStart) / ElapsedTime) * ClipWide
            ' The window grows by a third and then rounds up to a whole hour of seconds. For
            ' example, a view from 0 to 3600 becomes 4800 and then rounds to 7200. The settings
            ' are saved and the axis is relabelled before the full repaint.
            If nPixelX > ClipWide Then
                If mbAutoScroll Then
                    miViewEnd = miViewStart + CInt(ElapsedTime * 4 / 3)
                    miViewEnd = ((miViewEnd + 3599) \ 3600) * 3600
                    SaveGraphSettingsToDB()
                    LabelTimeAxis()
                    picGraph.Refresh()
                    Exit Sub
                End If
            Else
                ' Auto-scroll is re-armed whenever the present time is inside the view. When it is
                ' past the edge and the flag is already off, the code falls through and draws with
                ' x beyond the width.
                mbAutoScroll = True

            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.AppendGraph - AutoScroll - " & ex.ToString)
            End If
        End Try

        Try
            ' Points are drawn straight onto the control's surface rather than inside a paint
            ' event.
            G = picGraph.CreateGraphics

            For i = 0 To 7
                ' miAxisMode chooses which slots are drawn: 10 draws all eight, 8 draws slots 0 to
                ' 3, 9 draws slots 4 to 7, and 0 to 7 draw only that slot.
                If miAxisMode = 10 Or (miAxisMode = 8 And i < 4) Or (miAxisMode = 9 And i > 3) Or miAxisMode = i Then
                    If msLpNames(i) <> "" And miLoopID(i) > 0 Then
                        DrawPen = New Pen(miDispColor(i))

                        ClipTop = mfDispHigh(i) - (mfDispHigh(i) - mfDispLow(i)) * miViewTop / 100000.0#
                        ClipBot = mfDispLow(i) + (mfDispHigh(i) - mfDispLow(i)) * (1.0# - miViewBot / 100000.0#)

                        ' Live values come from mfSP, mfOU and mfCurVal as UpdateStatus last
                        ' filled them, chosen by the same SP or OU code that the history plot
                        ' uses.
                        If msParam(i) = "SP" Then
                            DataPoint = mfSP(i)
                        ElseIf msParam(i) = "OU" Then
                            DataPoint = mfOU(i)
                        Else
                            DataPoint = mfCurVal(i)
                        End If
                        If DataPoint > ClipTop Then
                            milastY(i) = -1
                        ElseIf DataPoint < ClipBot Then
                            milastY(i) = -1
                        Else
                            nPixelY = ((ClipTop - DataPoint) / (ClipTop - ClipBot)) * ClipHigh
                            ' The gap rule matches the one in PlotTrendData, so a live point joins
                            ' the stored history end under the same conditions the history used
                            ' between its own samples.
                            If miLastX(i) < 0 Or nPixelX < miLastX(i) Or (nPixelX - miLastX(i) > ClipWide / 60 And nPixelX - miLastX(i) > 100 * ClipWide / ElapsedTime) Then
                                G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                            Else
                                If milastY(i) < 0 Then
                                    G.DrawLine(DrawPen, nPixelX, nPixelY, nPixelX, nPixelY)
                                Else
                                    G.DrawLine(DrawPen, miLastX(i), milastY(i), nPixelX, nPixelY)
                                End If
                            End If
                            ' Unlike the history plotters, the stored end point is updated after
                            ' every visible point, even when x has not moved.
                            miLastX(i) = nPixelX
                            milastY(i) = nPixelY
                        End If

                        DrawPen.Dispose()

                    End If
                End If
            Next
            G.Dispose()
        Catch ex As Exception
            If Not DrawPen Is Nothing Then
                DrawPen.Dispose()
            End If
            If Not G Is Nothing Then
                G.Dispose()
            End If
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.AppendGraph - Draw Lines" & ex.ToString)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Copies the latest status row for each loop into the live value arrays and the PV, SP and
    ''' Output text boxes. In report mode the boxes are blanked instead. Slots with a negative loop
    ''' ID are zeroed first; a loop ID of zero is left as it was.
    ''' </summary>
    Private Sub UpdateStatus()

        Dim nLoopID As Integer
        Dim nLp As Integer
        Dim nOf As Integer
        Dim drRow As DataRow
        Dim i As Integer

        Try

            For i = 0 To 7
                If miLoopID(i) < 0 Then
                    mfCurVal(i) = 0
                    mfSP(i) = 0
                    mfOU(i) = 0
                    moPVTxt(i).Text = ""
                    moSPTxt(i).Text = ""
                    moOUTxt(i).Text = ""
                End If
            Next

            If mbReportMode Then
                For nOf = 0 To 7
                    moPVTxt(nOf).Text = ""
                    moSPTxt(nOf).Text = ""
                    moOUTxt(nOf).Text = ""
                Next
            Else
                If moStatus Is Nothing Then
                    Exit Sub
                End If
                ' Every slot whose loop ID matches a status row is updated, so two slots that
                ' share an ID both receive the same values.
                For Each drRow In moStatus.Rows
                    nLoopID = drRow("LoopID")
                    For nLp = 0 To 7
                        If miLoopID(nLp) = nLoopID Then
                            mfCurVal(nLp) = drRow("PV")
                            mfSP(nLp) = drRow("SP")
                            mfOU(nLp) = drRow("Output")
                            ' PV and SP take the per-slot format suffix, while Output always shows
                            ' one decimal place; for example, 5 becomes "5.0".
                            moPVTxt(nLp).Text = Format(mfCurVal(nLp), "###" & msFormat(nLp))
                            moSPTxt(nLp).Text = Format(mfSP(nLp), "###" & msFormat(nLp))
                            moOUTxt(nLp).Text = Format(mfOU(nLp), "##0.0")
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.UpdateStatus - " & ex.ToString)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Writes one DataLog record for each status row, all stamped with the TimeStamp argument
    ''' rather than each row's own time, and only for Batch databases. These are the rows that
    ''' BuildTrendDataTable and BuildTrendDataTable2 later read back.
    ''' </summary>
    Private Sub AddEventDataLog(ByVal TimeStamp As Date)

        Dim drRow As DataRow
        Dim dlRow As DbSetup.DataLog

        If msDBType <> "Batch" Then
            Exit Sub
        End If
        If moStatus Is Nothing Then
            Exit Sub
        End If

        For Each drRow In moStatus.Rows
            Try
                ' A row is written only when LoopID and PV are numeric and "Time Stamp" holds a
                ' date. SP and Output are set only when numeric, and Mode and Units only when they
                ' are not DBNull.
                If IsNumeric(drRow("LoopID")) And IsNumeric(drRow("PV")) And IsDate(drRow("Time Stamp")) Then
                    dlRow = New DbSetup.DataLog
                    dlRow.LoopID = drRow("LoopID")
                    dlRow.Datetime = TimeStamp
                    dlRow.PV = drRow("PV")
                    If IsNumeric(drRow("SP")) Then
                        dlRow.SP = drRow("SP")
                    End If
                    'add output to datalog tabel in batch databases
                    If IsNumeric(drRow("Output")) Then
                        dlRow.Output = drRow("Output")
                    End If
                    If Not IsDBNull(drRow("Mode")) Then
                        dlRow.Mode = drRow("Mode")
                    End If
                    If Not IsDBNull(drRow("Units")) Then
                        dlRow.Units = drRow("Units")
                    End If
                    moDB.AddDb(dlRow, msDBName, "DataLog")
                End If

            Catch ex As Exception
                ' Each row has its own Try, so one failed insert does not stop the rest. The
                ' message box and the log entry both appear only when a logger exists.
                If Not moErrLog Is Nothing Then
                    MsgBox("Error in Datalog - " & ex.ToString)
                    moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.AddEventDataLog - " & ex.ToString)
                End If
            End Try
        Next

    End Sub

End Class
