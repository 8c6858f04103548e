Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Text
Imports System.Array
Imports System.Math

Imports QuavovexEventLogger
Imports System.Data
Imports GlobalVariables
Imports Databasesetupv1

Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

    Private Sub SetupScrollbar()
        'Purpose: Size the scrollbar for the current graph and set the correct start point on it
        Dim liRange As Long
        Dim lTimeSinceStart As Long

        Try
            'Determine the range of the scroll bar
            liRange = (miViewEnd - miViewStart)

            'Make sure the current end time with the set time-scale and the current readout time are not off the scroll scale
            lTimeSinceStart = DateDiff(DateInterval.Second, mdBatchStartTime, DateTime.Now)
            If lTimeSinceStart > liRange Then liRange = lTimeSinceStart
            If liRange > 0 Then 'In case we ever read points BEFORE the start time!
                ' E.g. 5000 s becomes 7200 s; an exact 7200 stays.
                If liRange Mod 3600 <> 0 Then liRange = (((liRange \ 3600) + 1) * 3600) 'Round up to the next full hour
            Else
                ' A zero or negative range falls back to one hour so the scrollbar always has a
                ' span.
                liRange = 3600
            End If

            ' When the view start lies past the rounded range, the view is moved to begin at the
            ' range value and made one full range wide; the previous view width is not kept.
            If miViewStart > liRange Then
                lTimeSinceStart = miViewEnd - miViewStart
                miViewStart = liRange
                miViewEnd = miViewStart + liRange
            End If

            'Set other initial scolllbar stuff
            HScrollBar1.Minimum = -DateDiff(DateInterval.Second, mdLogStartTime, mdBatchStartTime)
            ' Scroll values are seconds from batch start; Minimum is negative by the time the log
            ' started before the batch, so earlier logged data can be scrolled to.
            HScrollBar1.Maximum = liRange
            ' Value must lie between Minimum and Maximum or assigning it throws
            ' ArgumentOutOfRangeException, which lands in the catch below and leaves SmallChange
            ' and LargeChange unset.
            HScrollBar1.Value = miViewStart
            ' One arrow click moves an eighth of the view, e.g. 450 s for a one-hour view.
            HScrollBar1.SmallChange = CInt((miViewEnd - miViewStart) / 8)
            ' A page step moves one full view width. The highest value a user can scroll to is
            ' Maximum - LargeChange + 1, so the view end lands on the range end.
            HScrollBar1.LargeChange = miViewEnd - miViewStart

        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.SetupScrollbar - " & lExp.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Each loop button passes its fixed index 0-7.
    ''' </summary>
    Private Sub btnLp0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp0.Click
        LpBtnClick(0)
    End Sub

    Private Sub btnLp1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp1.Click
        LpBtnClick(1)
    End Sub

    Private Sub btnLp2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp2.Click
        LpBtnClick(2)
    End Sub

    Private Sub btnLp3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp3.Click
        LpBtnClick(3)
    End Sub

    Private Sub btnLp4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp4.Click
        LpBtnClick(4)
    End Sub

    Private Sub btnLp5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp5.Click
        LpBtnClick(5)
    End Sub

    Private Sub btnLp6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp6.Click
        LpBtnClick(6)
    End Sub

    Private Sub btnLp7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLp7.Click
        LpBtnClick(7)
    End Sub

    Private Sub frmTrend_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        Dim lsDesc As String

        ' The hover strip is the 11 pixels just above picGraph, where the diamonds are drawn (from
        ' 13 pixels above its top, 12 pixels tall). e.X is in form coordinates, the same as the
        ' marker positions.
        If e.Y > picGraph.Top - 12 And e.Y < picGraph.Top Then
            lsDesc = GetEventDescription(e.X)
            ' User events win over alarms when both are within reach.
            If lsDesc Is Nothing Then lsDesc = GetAlarmDescription(e.X)
            If lsDesc IsNot Nothing Then
                lblEvDesc.Text = lsDesc
                ' The position is set only when the label first appears, so it does not follow the
                ' mouse between nearby markers; only the text changes.
                If Not lblEvDesc.Visible Then
                    lblEvDesc.Left = e.X - 20
                    If lblEvDesc.Left + lblEvDesc.Width > Me.ClientRectangle.Width Then lblEvDesc.Left = Me.ClientRectangle.Width - lblEvDesc.Width
                    ' The label's bottom sits 14 pixels above the graph, clear of the marker row.
                    lblEvDesc.Top = picGraph.Top - lblEvDesc.Height - 14
                    lblEvDesc.Visible = True
                End If
            Else
                lblEvDesc.Visible = False
            End If

        Else
            lblEvDesc.Visible = False
        End If

    End Sub

    Private Sub frmTrend_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Dim lsTemp As Object
        Dim liCount As Integer

        Label3.Visible = (mbShowSPOU = True)
        Label4.Visible = (mbShowSPOU = True)
        For liCount = 0 To 7
            moSPTxt(liCount).Visible = (mbShowSPOU = True)
            moOUTxt(liCount).Visible = (mbShowSPOU = True)
        Next liCount

        If miTimeMode = 0 Then
            lsTemp = HHMMToSeconds(txtViewStart.Text)
        Else
            lsTemp = DecHToSeconds(txtViewStart.Text)
        End If

        If lsTemp IsNot Nothing Then
            ' A new start is taken only while it stays below the view end, so end minus start
            ' never reaches zero; the marker and hover code divide by that width. A Nothing result
            ' leaves the view as it is.
            If miViewStart <> lsTemp And lsTemp < miViewEnd Then
                miViewStart = CInt(lsTemp)
                ' Without a database object the new value is kept, but it is not saved, the
                ' scrollbar is not resized and the graph is not flagged for redraw.
                If moDB IsNot Nothing Then
                    Call SaveGraphSettingsToDB()
                    SetupScrollbar()
                    mbRefGraph = True
                End If
            End If
        End If

        If miTimeMode = 0 Then
            lsTemp = HHMMToSeconds(txtViewEnd.Text)
        Else
            lsTemp = DecHToSeconds(txtViewEnd.Text)
        End If

        If lsTemp IsNot Nothing Then
            ' Compared against the start as possibly just updated above, so start stays below end.
            If miViewEnd <> lsTemp And lsTemp > miViewStart Then
                miViewEnd = CInt(lsTemp)
                If moDB IsNot Nothing Then
                    Call SaveGraphSettingsToDB()
                    SetupScrollbar()
                    mbRefGraph = True
                End If
            End If
        End If

        ' DrawVerticals runs first because it can change miNumAxes and the graph's width and
        ' height, and the time labels and markers are placed from those. LabelTimeAxis then
        ' rewrites both view text boxes, which this handler parses again on the next paint.
        Call DrawVerticals(e.Graphics)
        Call LabelTimeAxis()
        Call DrawEventMarkers(e.Graphics)
        ' Alarms are drawn after events, so an alarm diamond covers an event diamond at the same
        ' time.
        Call DrawAlarmMarkers(e.Graphics)

    End Sub

    Private Sub frmTrend_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Dim lngClient As Integer, lnWidth As Integer, liGapWidth As Integer
        Dim liCount As Integer, liLpBtnWid As Integer, liMnBtnGap As Integer

        Dim lRM As System.Resources.ResourceManager

        Try
            pnlStatus.Left = 0
            pnlStatus.Width = Me.ClientRectangle.Width

            ' Uses the outer form width, not the client width.
            btnClose.Left = Me.Width - 140

            'Place the two forms connected buttons next to the close button
            btnPrint.Left = btnClose.Left - btnPrint.Width - 20
            btnCopy.Left = btnPrint.Left - btnCopy.Width - 20

            lRM = New System.Resources.ResourceManager("TrendView.LangStrings", GetType(frmTrend).Assembly)

            'Place the loop buttons so they fit the window width

            If moLpBtn(0) Is Nothing Then Exit Sub
            ' Bottom rows are placed relative to the client height above the status strip.
            lngClient = ClientSize.Height - StatusStrip1.Height

            'We connect the graph width to the window width
            lnWidth = ClientSize.Width

            'Here we try to make sure that the buttons etc don't overlap in narrow windows
            If lnWidth < 560 Then
                btnSummary.Text = lRM.GetString("strSummAbrv")
                btnZmOut.Text = lRM.GetString("strZmOuAbrv")
            Else
                btnSummary.Text = lRM.GetString("strSummary")
                btnZmOut.Text = lRM.GetString("strZmOut")
            End If

            ' Eight equal slots after a 70-pixel left margin, at most 100 pixels each; e.g. width
            ' 900 gives 103, capped to 100; width 500 gives 53.
            liLpBtnWid = (lnWidth - 70) \ 8
            If liLpBtnWid > 100 Then liLpBtnWid = 100
            For liCount = 0 To 7
                'Move and size loop buttons
                moLpBtn(liCount).Left = 70 + (liCount * liLpBtnWid)
                moLpBtn(liCount).Width = liLpBtnWid
                'Move and size process value textboxes
                moPVTxt(liCount).Left = 70 + (liCount * liLpBtnWid)
                moPVTxt(liCount).Width = liLpBtnWid
                'Move and size set point values textboxes
                moSPTxt(liCount).Left = 70 + (liCount * liLpBtnWid)
                moSPTxt(liCount).Width = liLpBtnWid
                'Move and size output value textboxes
                moOUTxt(liCount).Left = 70 + (liCount * liLpBtnWid)
                moOUTxt(liCount).Width = liLpBtnWid
            Next liCount

            'Place the buttons along the bottom
            btnSingle.Top = lngClient - 30
            btnSummary.Top = lngClient - 30
            btnEvent.Top = lngClient - 30
            btnZoom.Top = lngClient - 30
            btnZmOut.Top = lngClient - 30
            btnRead.Top = lngClient - 30
            cmbSpan.Top = lngClient - 30
            lblSpan.Top = lngClient - 27

            'Place the time scaler and end time description
            HScrollBar1.Top = lngClient - 58
            'Place the log end time next to the scrollbar
            txtEFT.Top = lngClient - 58
            lblEFT.Top = lngClient - 58

            For liCount = 0 To 4
                moTmLbl(liCount).Top = lngClient - 72
            Next liCount
            txtViewStart.Top = lngClient - 75
            txtViewEnd.Top = lngClient - 75

            'Put the graph in the appropriate place
            Call SetGraphWidth()
            ' SetGraphWidth depends on miNumAxes and SetGraphHeight on mbShowSPOU, both as last
            ' set.
            Call SetGraphHeight()

            'Place the bottom buttons below the graph - even if there is a deviation
            liGapWidth = (lnWidth - 180) \ 5
            ' Five gaps from the width less 180; buttons are 4 pixels narrower and at most 92;
            ' e.g. width 800 gives gap 124 and buttons 92.
            liMnBtnGap = liGapWidth - 4
            If liMnBtnGap > 92 Then liMnBtnGap = 92
            btnSingle.Width = liMnBtnGap
            btnSummary.Width = liMnBtnGap
            btnEvent.Width = liMnBtnGap
            btnZoom.Width = liMnBtnGap
            btnZmOut.Width = liMnBtnGap
            btnRead.Width = liMnBtnGap

            btnSingle.Left = 8
            btnSummary.Left = 8 + liMnBtnGap + 4
            lblSpan.Left = 8 + (liGapWidth * 2)
            cmbSpan.Left = 44 + (liGapWidth * 2)
            ' Read, Zoom, Zoom Out and Event are placed from the right edge, one, two, three and
            ' four button widths in.
            btnZoom.Left = lnWidth - (liMnBtnGap + 4) * 2
            btnZmOut.Left = lnWidth - (liMnBtnGap + 4) * 3
            btnEvent.Left = lnWidth - (liMnBtnGap + 4) * 4
            btnRead.Left = lnWidth - (liMnBtnGap + 4)

            ' Refresh raises Paint, which redraws axes and markers at the new sizes.
            Me.Refresh()
        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.Resize - " & lExp.ToString)
            End If
        End Try

    End Sub

    Private Sub SetGraphWidth()
        'Purpose: To set the width of the drwing area and position the scroll bar, numtimelabels and textboxes appropriatly
        Dim liTmp2 As Integer
        Dim liAxisSpc As Integer = 49

        Try

            ' Each axis slot is 49 pixels, plus a 12-pixel margin; e.g. 3 axes put the graph at
            ' Left 159. Keep in step with DrawVerticalAxis.
            picGraph.Left = (miNumAxes * liAxisSpc) + 12
            picGraph.Width = ClientSize.Width - picGraph.Left - 8
            HScrollBar1.Left = picGraph.Left
            HScrollBar1.Width = picGraph.Width
            'Place the start and end time textboxes and labels in their new position
            moTmLbl(0).Left = picGraph.Left - 2
            moTmLbl(4).Left = picGraph.Left + (picGraph.Width) - 30
            txtViewStart.Left = picGraph.Left - 2
            txtViewEnd.Left = picGraph.Left + (picGraph.Width) - 36
            For liTmp2 = 1 To 3
                ' Labels 1-3 sit at the quarter points, moved 18 pixels left to centre them; e.g.
                ' Left 61 and Width 800 put label 1 at 243.
                moTmLbl(liTmp2).Left = picGraph.Left + (((picGraph.Width) * liTmp2) \ 4) - 18
            Next liTmp2

        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.SetGraphWidth - " & lExp.ToString)
            End If
        End Try


    End Sub

    Private Sub SetGraphHeight()
        Try

            'Place the graph below the process value textboxes
            If mbShowSPOU Then
                ' 22 pixels leave room above the graph for the marker row and the axis titles
                ' drawn 16 pixels above it.
                picGraph.Top = (txtOU0.Top + txtOU0.Height) + 22
            Else
                picGraph.Top = (txtPV0.Top + txtPV0.Height) + 22
            End If

            'Place it by 76 above the bottom status bar
            picGraph.Height = (ClientSize.Height - picGraph.Top) - 76 - StatusStrip1.Height

        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.SetGraphHeight - " & lExp.ToString)
            End If
        End Try


    End Sub

    Private Sub DrawVerticals(ByVal G As Graphics)
        'Purpose: Draw the vertical axes that are currently needed
        'Returns: Nothing

        Dim liTmp As Integer, liStartAx As Integer, liEndAx As Integer
        ' Saved to detect whether this pass changes the axis count or the graph height.
        Dim liOldNumAxes As Integer = miNumAxes
        Dim liOldHeight As Integer = picGraph.ClientSize.Height

        'Make sure we always have the correct height
        Call SetGraphHeight()

        ' Modes 0-7 show one loop's axis by index; 8 shows loops 0-3, 9 loops 4-7 and 10 all
        ' eight.
        If miAxisMode < 8 Then
            miNumAxes = 1
            Call DrawVerticalAxis(0, miAxisMode, G)
        Else

            If miAxisMode = 8 Then
                liStartAx = 0
                liEndAx = 4
            ElseIf miAxisMode = 9 Then
                liStartAx = 4
                liEndAx = 8
            ElseIf miAxisMode = 10 Then
                liStartAx = 0
                liEndAx = 8
            End If

            'Display all defined loops
            liTmp = 0
            ' Loops with an empty name are skipped without leaving a gap, so axis slots are packed
            ' from the left.
            Do
                If msLpNames(liStartAx) <> "" Then
                    Call DrawVerticalAxis(liTmp, liStartAx, G)
                    liTmp = liTmp + 1
                End If
                liStartAx = liStartAx + 1
            Loop While liStartAx < liEndAx

            ' At least one axis slot is kept so the graph keeps its left margin even when no loop
            ' is named.
            If liTmp <> 0 Then
                miNumAxes = liTmp
            Else
                miNumAxes = 1
            End If

        End If

        If miNumAxes <> liOldNumAxes Then
            Call SetGraphWidth()
            mbRefGraph = True
        End If
        ' Compared with the height taken before SetGraphHeight ran above.
        If picGraph.ClientSize.Height <> liOldHeight Then mbRefGraph = True
        ' picGraph is repainted only when flagged, not on every form paint.
        If mbRefGraph = True Then
            picGraph.Refresh()
            mbRefGraph = False
        End If

    End Sub

    ''' <summary>
    ''' Returns Object; under Option Strict Off the caller gets either the Comments value or
    ''' Nothing.
    ''' </summary>
    Private Function GetEventDescription(ByVal XPos As Integer)
        'Purpose: Return the description of the user defined event marker applicable by the given XPos (if any!)
        'Returns: Either Nothing or text with dsecription

        Dim loEv As DbSetup.UserDefinedEventLog, liEvPos As Integer, liEvTime As Integer
        Dim lfTmp As Single, liTmp As Integer

        If arUsrEv Is Nothing Then Return Nothing
        'Loop through all event markers and if the given XPos is within 3 pixels from on of them, display the description
        For liTmp = 0 To arUsrEv.Count - 1
            loEv = CType(arUsrEv.Item(liTmp), DbSetup.UserDefinedEventLog)
            ' Event times are whole seconds from batch start, the same scale as miViewStart and
            ' miViewEnd.
            liEvTime = DateDiff(DateInterval.Second, mdBatchStartTime, loEv.TimeStamp)
            If liEvTime >= miViewStart And liEvTime <= miViewEnd Then
                ' Fraction of the view; e.g. view 0-7200 s and an event at 1800 s give 0.25, so
                ' with picGraph at Left 100 and Width 800 the marker is at x 300. This mapping
                ' must match DrawEventMark or hovering misses the drawn marker.
                lfTmp = (liEvTime - miViewStart) / (miViewEnd - miViewStart)
                liEvPos = picGraph.Left + CInt(picGraph.Width * lfTmp)
                ' Matches within 3 pixels either side; the first event in list order wins when
                ' markers overlap.
                If Math.Abs(liEvPos - XPos) < 4 Then Return loEv.Comments
            End If
        Next liTmp

        Return Nothing 'None found at that position then!

    End Function

    Private Function GetAlarmDescription(ByVal XPos As Integer)
        'Purpose: Return the description of the ALARM marker applicable by the given XPos (if any!)
        'Returns: Either Nothing or text with dsecription

        Dim loAlm As DbSetup.AlarmLog, liTmp As Integer, liAlmPos As Integer, liAlmTime As Integer, lfTmp As Single
        Dim liLoop As Integer, lsAlmText As String
        Dim loInfo As DbSetup.SqlInformation, loRow As DataRow

        If arAlmEv Is Nothing Then Return Nothing
        'Loop through all event markers and if the given XPos is within 3 pixels from on of them, display the description
        For liTmp = 0 To arAlmEv.Count - 1
            loAlm = CType(arAlmEv.Item(liTmp), DbSetup.AlarmLog)
            liAlmTime = DateDiff(DateInterval.Second, mdBatchStartTime, loAlm.Datetime)
            ' This matches alarms of any Activity, while DrawAlarmMarkers draws only "Generated"
            ' ones.
            If liAlmTime >= miViewStart And liAlmTime <= miViewEnd Then
                lfTmp = (liAlmTime - miViewStart) / (miViewEnd - miViewStart)
                liAlmPos = picGraph.Left + CInt(picGraph.Width * lfTmp)
                If Math.Abs(liAlmPos - XPos) < 4 Then
                    'Get the loop name
                    liLoop = CInt(loAlm.LoopID)
                    ' The loop table is cleared and read again from the database each time the
                    ' pointer is over an alarm marker.
                    If moLpTbl IsNot Nothing Then moLpTbl.Clear()
                    ' Batch databases are read by msDBName with mbReportMode passed through; other
                    ' database types read the recipe database by miRecipeID.
                    If msDBType = "Batch" Then
                        If mbReportMode Then
                            loInfo = moDB.GetDb(True, moLpTbl, msDBName, "Loops")
                        Else
                            loInfo = moDB.GetDb(False, moLpTbl, msDBName, "Loops")
                        End If
                    Else
                        loInfo = moDB.GetDb(miRecipeID, moLpTbl, "RecipeDatabase", "Loops")
                    End If
                    ' An alarm whose LoopID has no row in the loop table gives no text, and the
                    ' search moves on to the next alarm.
                    If moLpTbl IsNot Nothing Then
                        For Each loRow In moLpTbl.Rows
                            If CInt(loRow("LoopID")) = liLoop Then
                                lsAlmText = "Alarm: " & loRow("AliasName") & " - " & loAlm.Type
                                Return lsAlmText
                            End If
                        Next loRow
                    End If

                End If
            End If
        Next liTmp

        Return Nothing 'None found at that position then!

    End Function

    Private Sub DrawAlarmMarkers(ByVal G As Graphics)
        'Purpose: To loop through all alarms (that we managed to gather) from the current batch and draw the applicable ones
        Dim liAlmNum As Integer, loAlm As DbSetup.AlarmLog, liAlmTime As Integer

        Try
            If arAlmEv Is Nothing Then Exit Sub
            If arAlmEv.Count <= 0 Then Exit Sub

            For liAlmNum = 0 To arAlmEv.Count - 1
                loAlm = CType(arAlmEv.Item(liAlmNum), DbSetup.AlarmLog)
                liAlmTime = DateDiff(DateInterval.Second, mdBatchStartTime, loAlm.Datetime)
                'Only plot the "Generated" alarms
                If loAlm.Activity = "Generated" Then
                    ' The diamond is labelled with AlarmLogID, not the position in the list.
                    Call DrawAlarmMark(loAlm.AlarmLogID, liAlmTime, G)
                End If
            Next liAlmNum

        Catch lExp As Exception
            MsgBox(lExp.ToString)
        End Try

    End Sub

    Private Sub DrawAlarmMark(ByVal AlmNum As Integer, ByVal AlmTime As Integer, ByVal G As Graphics)

        Dim lnX As Integer, lnY As Integer, loPath As GraphicsPath
        Dim loPen As Pen
        Dim loFont As Font, lfTmp As Single
        Dim loBrush As SolidBrush

        'Only draw the event marker if it is between the start and end time!
        If AlmTime < miViewStart Then Exit Sub
        If AlmTime > miViewEnd Then Exit Sub

        ' The diamond spans 12 pixels from 13 above the graph top, ending one pixel above it, and
        ' 6 pixels either side of lnX.
        lnY = (picGraph.Top) - 13
        ' Same time-to-pixel mapping as GetAlarmDescription; change both together.
        lfTmp = ((AlmTime - miViewStart) / (miViewEnd - miViewStart))
        lnX = picGraph.Left + CInt(picGraph.Width * lfTmp)

        'Draw the diamond marking the start of the event
        loPen = New System.Drawing.Pen(Color.Red)
        loBrush = New SolidBrush(Color.Red)
        loPath = New GraphicsPath
        loPath.AddLine(lnX, lnY, lnX - 6, lnY + 6)
        loPath.AddLine(lnX - 6, lnY + 6, lnX, lnY + 12)
        loPath.AddLine(lnX, lnY + 12, lnX + 6, lnY + 6)
        loPath.AddLine(lnX + 6, lnY + 6, lnX, lnY)
        G.FillPath(loBrush, loPath)
        G.DrawPath(loPen, loPath)
        loPen.Dispose()
        loBrush.Dispose()
        loPath.Dispose()

        'Add the number
        loFont = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Pixel)
        ' Offsets 5 and 3 centre two- and one-digit numbers in the diamond; longer numbers use the
        ' two-digit offset and run past its edges.
        If Len(CStr(AlmNum)) > 1 Then
            'Center the number if it's double digit!
            G.DrawString(CStr(AlmNum), loFont, System.Drawing.Brushes.White, lnX - 5, lnY + 1)
        Else
            'Center the number if it's single digit!
            G.DrawString(CStr(AlmNum), loFont, System.Drawing.Brushes.White, lnX - 3, lnY + 1)
        End If
        loFont.Dispose()

    End Sub

    Private Sub DrawEventMarkers(ByVal G As Graphics)
        'Purpose: To loop through all event markers (that we managed to gather) from the current batch and draw the applicable ones

        Dim liEvNum As Integer, loEv As DbSetup.UserDefinedEventLog
        Dim liEvTime As Integer

        Try
            If arUsrEv Is Nothing Then Exit Sub
            If arUsrEv.Count <= 0 Then Exit Sub

            For liEvNum = 0 To arUsrEv.Count - 1
                loEv = CType(arUsrEv.Item(liEvNum), DbSetup.UserDefinedEventLog)
                liEvTime = DateDiff(DateInterval.Second, mdBatchStartTime, loEv.TimeStamp)
                ' Every event is drawn whatever its type; the label is EventID as an Integer.
                DrawEventMark(CInt(loEv.EventID), liEvTime, G)
            Next liEvNum

        Catch lExp As Exception
            MsgBox(lExp.ToString)
        End Try

    End Sub

    Private Sub DrawEventMark(ByVal EvNum As Integer, ByVal EvTime As Integer, ByVal G As Graphics)
        'Purpose: To draw the indicated event marking (with given number) from the given time onscreen
        Dim lnX As Integer, lnY As Integer, loPath As GraphicsPath
        Dim loPen As Pen
        Dim loFont As Font, lfTmp As Single
        Dim loBrush As SolidBrush

        'Only draw the event marker if it is between the start and end time!
        If EvTime < miViewStart Then Exit Sub
        If EvTime > miViewEnd Then Exit Sub

        lnY = (picGraph.Top) - 13
        ' Same time-to-pixel mapping as GetEventDescription; change both together.
        lfTmp = ((EvTime - miViewStart) / (miViewEnd - miViewStart))
        lnX = picGraph.Left + CInt(picGraph.Width * lfTmp)

        'Draw the diamond marking the start of the event
        loPen = New System.Drawing.Pen(Color.Green)
        loBrush = New SolidBrush(Color.Green)
        loPath = New GraphicsPath
        loPath.AddLine(lnX, lnY, lnX - 6, lnY + 6)
        loPath.AddLine(lnX - 6, lnY + 6, lnX, lnY + 12)
        loPath.AddLine(lnX, lnY + 12, lnX + 6, lnY + 6)
        loPath.AddLine(lnX + 6, lnY + 6, lnX, lnY)
        G.FillPath(loBrush, loPath)
        G.DrawPath(loPen, loPath)
        loPen.Dispose()
        loBrush.Dispose()
        loPath.Dispose()

        'Add the number
        loFont = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Pixel)
        If Len(CStr(EvNum)) > 1 Then
            'Center the numebr if it's double digit!
            G.DrawString(CStr(EvNum), loFont, System.Drawing.Brushes.White, lnX - 5, lnY + 1)
        Else
            'Center the numebr if it's single digit!
            G.DrawString(CStr(EvNum), loFont, System.Drawing.Brushes.White, lnX - 3, lnY + 1)
        End If
        loFont.Dispose()

    End Sub

    Private Sub DrawVerticalAxis(ByVal AxisPos As Integer, ByVal LoopPos As Integer, ByVal G As Graphics)
        'Purpose: Draw the vertical axis at the given place on the graph with the given measurement unit on it
        'Returns: Nothing

        Dim liTmp As Integer, lnX As Integer, lnY As Integer
        Dim loPen As Pen, lsTmp As String
        Dim loBrush As SolidBrush, loFont As Font

        Try
            ' AxisPos is the slot from the left; LoopPos picks the loop's colour, name and range.
            ' Both must be 0-7.
            If AxisPos < 0 Or AxisPos > 7 Then Exit Sub
            If LoopPos < 0 Or LoopPos > 7 Then Exit Sub

            loPen = New System.Drawing.Pen(miDispColor(LoopPos))
            ' Slot x is 50 plus 49 per slot, matching the 49-pixel spacing in SetGraphWidth; e.g.
            ' slot 2 ticks from x 148 with the axis line at 153.
            lnX = 8 + (AxisPos * 49) + 42
            'Draw the tick markings down the axis
            For liTmp = 0 To 5
                ' Six ticks spread over the height less 5, starting 2 pixels below the top.
                lnY = (picGraph.Top + 2) + ((picGraph.Height - 5) * liTmp / 5)
                G.DrawLine(loPen, lnX, lnY, lnX + 5, lnY) 'Add the actual little tick
            Next liTmp
            G.DrawLine(loPen, lnX + 5, picGraph.Top + 2, lnX + 5, picGraph.Top + picGraph.Height - 4) 'Draw a line down the axis
            loPen.Dispose()

            loBrush = New SolidBrush(miDispColor(LoopPos))
            loFont = New Font("Arial", 8, System.Drawing.FontStyle.Regular)

            ' The title is the first six characters of the loop button text.
            lsTmp = Strings.Left(moLpBtn(LoopPos).Text, 6)
            'Display title of axis on top and bottom of graph
            lnX = 8 + ((AxisPos * 49) + 8)
            lnY = picGraph.Top - 16
            G.DrawString(lsTmp, loFont, loBrush, lnX, lnY)
            lnY = picGraph.Top + picGraph.Height + 4
            G.DrawString(lsTmp, loFont, loBrush, lnX, lnY)
            lnX = lnX + 3

            'Display the numbers that indicate the measuring range
            For liTmp = 0 To 5
                Dim lfValHigh As Single, lfHighVal As Single, lfLowVal As Single
                ' miViewTop and miViewBot are in 1/100000 of the display range. E.g. low 0, high
                ' 100, miViewTop 10000 and miViewBot 90000 give 90 at the top and 10 at the
                ' bottom.
                lfHighVal = mfDispHigh(LoopPos) - ((mfDispHigh(LoopPos) - mfDispLow(LoopPos)) * miViewTop / 100000)
                lfLowVal = mfDispLow(LoopPos) + ((mfDispHigh(LoopPos) - mfDispLow(LoopPos)) * (1 - (miViewBot / 100000)))
                ' Label 0 shows the high value and label 5 the low one.
                lfValHigh = lfLowVal + (((lfHighVal - lfLowVal) * (5 - liTmp)) / 5)
                lsTmp = Format(lfValHigh, "###" & msFormat(LoopPos))
                ' Each number sits 6 pixels above its tick.
                lnY = (picGraph.Top - 4) + ((picGraph.Height - 5) * liTmp) \ 5
                G.DrawString(lsTmp, loFont, loBrush, lnX, lnY)
            Next liTmp
            loBrush.Dispose()
            loFont.Dispose()

        Catch lExp As Exception
            If loPen IsNot Nothing Then loPen.Dispose()
            If loBrush IsNot Nothing Then loBrush.Dispose()
            If loFont IsNot Nothing Then loFont.Dispose()

            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.DrawVerticalAxis - " & lExp.ToString)
            End If
        End Try
    End Sub

    Private Sub btnSingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSingle.Click
        'Purpose: To deactivate "summary mode" and chose a single axis to display during runtime
        Dim liStartAx As Integer

        If mbReadOnly Then Exit Sub

        ' From a summary mode the cycle starts at loop 0, so the first click shows the next named
        ' loop after 0; loop 0 is reached only after wrapping.
        If miAxisMode > 7 Then miAxisMode = 0
        liStartAx = miAxisMode

        ' Steps to the next named loop, wrapping 7 to 0; it stops after one full lap at most.
        Do
            miAxisMode = miAxisMode + 1
            If miAxisMode >= 8 Then miAxisMode = 0
            If msLpNames(miAxisMode) <> "" Then
                Call SaveGraphSettingsToDB()
                Me.Refresh()
                Exit Do
            ElseIf liStartAx = miAxisMode Then
                miAxisMode = liStartAx
                Call SaveGraphSettingsToDB()
                Me.Refresh()
                Exit Do
            End If
        Loop

    End Sub

    Private Sub btnSummary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSummary.Click
        'Purpose: To switch to either of the available "summary modes" during runtime
        Dim lbFoundHi As Boolean = False, lbFoundLo As Boolean = False, liTmp As Integer

        If mbReadOnly Then Exit Sub

        For liTmp = 0 To 3
            If msLpNames(liTmp) <> "" Then
                lbFoundHi = True
                Exit For
            End If
        Next liTmp
        For liTmp = 4 To 7
            If msLpNames(liTmp) <> "" Then
                lbFoundLo = True
                Exit For
            End If
        Next liTmp

        ' From single view: 8 if any of loops 0-3 is named, else 9 if any of 4-7 is, else 10.
        If miAxisMode < 8 Then
            If lbFoundHi Then
                miAxisMode = 8
            ElseIf lbFoundLo Then
                miAxisMode = 9
            Else
                miAxisMode = 10
            End If
        Else
            ' Cycles 8, 9, 10 and back; 9 is skipped when no loop 4-7 is named.
            miAxisMode = miAxisMode + 1
            If miAxisMode = 9 And lbFoundLo = False Then miAxisMode = 10
            If miAxisMode > 10 Then
                If lbFoundHi Then
                    miAxisMode = 8
                ElseIf lbFoundLo Then
                    miAxisMode = 9
                Else
                    miAxisMode = 10
                End If

            End If
        End If

        Call SaveGraphSettingsToDB()
        Me.Refresh()

    End Sub

    Private Sub LabelTimeAxis()
        'Purpose: To set the text on the "time scaler"
        'Returns: Nothing

        Dim liTmp As Integer

        For liTmp = 1 To 3
            If miTimeMode = 0 Then
                ' Quarter points of the view, multiplied as Long; e.g. view 0-7200 s gives 1800,
                ' 3600 and 5400, shown as 00:30, 01:00 and 01:30.
                moTmLbl(liTmp).Text = SecondsToHHMM(CLng(miViewEnd - miViewStart) * liTmp \ 4 + miViewStart)
            Else
                moTmLbl(liTmp).Text = SecondsToDecH(CLng(miViewEnd - miViewStart) * liTmp \ 4 + miViewStart)
            End If
        Next liTmp

        If miTimeMode = 0 Then
            ' Paint reads these boxes back, so the text written here is compared with the view on
            ' the next paint.
            txtViewStart.Text = SecondsToHHMM(miViewStart)
            txtViewEnd.Text = SecondsToHHMM(miViewEnd)
        Else
            txtViewStart.Text = SecondsToDecH(miViewStart)
            txtViewEnd.Text = SecondsToDecH(miViewEnd)
        End If
        cmbTmMode.SelectedIndex = miTimeMode

    End Sub

    Private Function SecondsToHHMM(ByVal Seconds As Long) As String
        'Purpose: Change a time measure from seconds to hours and minutes
        Dim lnHours As Long, lnMins As Long
        Dim liTotMins As Integer

        Try
            ' Rounds to the nearest minute; Int floors toward minus infinity. E.g. 89 s gives 1,
            ' 90 s gives 2, -100 s gives -2.
            liTotMins = CInt((Int((Seconds + 30) / 60)))
            If liTotMins < 0 Then lnMins = -liTotMins Else lnMins = liTotMins
            lnHours = lnMins \ 60
            If liTotMins < 0 Then lnHours = -lnHours
            lnMins = lnMins Mod 60
            ' Below one hour the hours part is 0 and carries no sign, so the minus is added here,
            ' e.g. -100 s gives "-00:02".
            If lnHours = 0 And liTotMins < 0 Then
                SecondsToHHMM = "-" & "00:" & Format(lnMins, "00")
            Else
                ' Hours have at least two digits and a negative count keeps its sign, e.g. -3700 s
                ' gives "-01:02".
                SecondsToHHMM = Format(lnHours, "##00") & ":" & Format(lnMins, "00")
            End If

        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.SecondsToHHMM - " & lExp.ToString)
            End If
            SecondsToHHMM = ""
        End Try

    End Function

    Private Function SecondsToDecH(ByVal Seconds As Long) As String
        'Purpose: Change a time measure from seconds to decimal hours
        Dim lfHours As Single

        Try
            lfHours = Seconds / 3600
            ' One decimal place, e.g. 5400 s gives "1.5" and -1800 s gives "-0.5".
            SecondsToDecH = Format(lfHours, "###0.0")

        Catch lExp As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.MSGBOX, "Error in frmTrend.SecondsToDecH - " & lExp.ToString)
            End If
            SecondsToDecH = ""
        End Try
    End Function

End Class
