' Draws a trend chart in picGraph and handles the read and zoom mouse modes on it. The visible
' window is held in miViewStart/miViewEnd (seconds) and miViewTop/miViewBot. Any change to the
' window sets mbRefGraph and refreshes the form. Paint draws the grid, then the trend lines, and
' rebuilds the data table only when the window or a tick counter calls for it. A one-second timer
' loads the configuration once, updates the EFT label, and periodically appends data and repaints.
' The Read and Zoom buttons keep the two modes mutually exclusive and do nothing when msDBType is
' "Recipe".
Option Strict Off
Option Explicit On
Imports NbsEventLogger.NBSEventLogger
Partial Public Class frmTrend
	Inherits System.Windows.Forms.Form


	''' <summary>
	''' Draws a dashed gray grid: four horizontal lines at fifths of the height and three vertical
	''' lines at quarters of the width. For example, a client height of 501 gives lfMaxY 500 and
	''' lines at y = 100, 200, 300 and 400.
	''' </summary>
	Private Sub DrawGrid(ByVal G As Graphics, ByVal R As Rectangle)

		Dim li As Integer
		Dim lfMaxX As Single
		Dim lfMaxY As Single

		Dim moPen As Pen

		Try
			lfMaxX = picGraph.ClientSize.Width
			lfMaxY = picGraph.ClientSize.Height - 1

			moPen = New Pen(Color.Gray, 1)
			moPen.DashStyle = Drawing2D.DashStyle.Dash
			For li = 1 To 4
				' Only lines that fall inside the clip rectangle are drawn, so a partial repaint
				' touches only the invalidated strip, and each line is drawn only across R.
				If lfMaxY * li / 5 >= R.Top And lfMaxY * li / 5 <= R.Bottom Then
					G.DrawLine(moPen, R.Left, CInt(lfMaxY * li / 5), R.Right, CInt(lfMaxY * li / 5))
				End If
			Next li
			For li = 1 To 3
				If lfMaxX * li / 4 >= R.Left And lfMaxX * li / 4 <= R.Right Then
					G.DrawLine(moPen, CInt(lfMaxX * li / 4), R.Top, CInt(lfMaxX * li / 4), R.Bottom)
				End If
			Next li
			moPen.Dispose()
		Catch ex As Exception
			' Disposing here as well keeps the pen from leaking when a draw call throws.
			If Not moPen Is Nothing Then
				moPen.Dispose()
			End If
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.DrawGrid - " & ex.ToString)
		End Try

	End Sub

	''' <summary>
	''' Read mode stands picLine1 as a one-pixel vertical bar over the full graph height at the
	''' click. Zoom mode collapses all four line boxes to a 1x1 point at the click, so the drag in
	''' MouseMove can grow them into a rectangle. The +2 converts picGraph client coordinates into
	''' the parent's, and ZoomGraph subtracts the same offset.
	''' </summary>
	Private Sub picGraph_MouseDown(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles picGraph.MouseDown
		Try
			If mbReadMode Then
				picLine1.Top = picGraph.Top + 2
				picLine1.Height = picGraph.ClientSize.Height
				picLine1.Left = eventArgs.X + picGraph.Left + 2
				picLine1.Width = 1
				picLine1.Visible = True
				lblEFT.Visible = True
				txtEFT.Visible = True
				ShowReadValues(eventArgs.X)
			ElseIf mbZoomMode Then
				picLine1.Top = eventArgs.Y + picGraph.Top + 2
				picLine1.Left = eventArgs.X + picGraph.Left + 2
				picLine1.Height = 1
				picLine1.Width = 1
				picLine2.Top = eventArgs.Y + picGraph.Top + 2
				picLine2.Left = eventArgs.X + picGraph.Left + 2
				picLine2.Height = 1
				picLine2.Width = 1
				picLine3.Top = eventArgs.Y + picGraph.Top + 2
				picLine3.Left = eventArgs.X + picGraph.Left + 2
				picLine3.Height = 1
				picLine3.Width = 1
				picLine4.Top = eventArgs.Y + picGraph.Top + 2
				picLine4.Left = eventArgs.X + picGraph.Left + 2
				picLine4.Height = 1
				picLine4.Width = 1
				picLine1.Visible = True
				picLine2.Visible = True
				picLine3.Visible = True
				picLine4.Visible = True
			End If
		Catch ex As Exception
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.picGraphMouseDown - " & ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Clamps the pointer to the graph's client area, then shifts it into the same parent
	''' coordinates that MouseDown used.
	''' </summary>
	Private Sub picGraph_MouseMove(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles picGraph.MouseMove
		Dim liNewX As Integer
		Dim liNewY As Integer

		lblEvDesc.Visible = False
		Try
			liNewX = eventArgs.X
			If liNewX < 0 Then liNewX = 0
			If liNewX > picGraph.ClientSize.Width Then liNewX = picGraph.ClientSize.Width
			liNewY = eventArgs.Y
			If liNewY < 0 Then liNewY = 0
			If liNewY > picGraph.ClientSize.Height Then liNewY = picGraph.ClientSize.Height

			liNewX = liNewX + picGraph.Left + 2
			liNewY = liNewY + picGraph.Top + 2

			' In read mode the cursor line follows the pointer only while the left button is held.
			If mbReadMode And eventArgs.Button = MouseButtons.Left Then
				picLine1.Left = liNewX
				ShowReadValues(eventArgs.X)
				picGraph.Refresh()
			ElseIf mbZoomMode Then
				' The rectangle only grows right and down from the anchor. picLine2 and picLine4
				' are the top and bottom edges, and picLine1 and picLine3 are the left and right
				' edges, so dragging left of or above the start point leaves that dimension
				' unchanged.
				If liNewX > picLine2.Left Then
					picLine2.Width = liNewX - picLine2.Left
					picLine4.Width = picLine2.Width
					picLine3.Left = liNewX
				End If
				If liNewY > picLine1.Top Then
					picLine1.Height = liNewY - picLine1.Top
					picLine3.Height = picLine1.Height
					picLine4.Top = liNewY
				End If
			End If
		Catch ex As Exception
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.picGraph_MouseMove - " & ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Hides the cursor and zoom boxes on release, then zooms in using the box geometry left by the
	''' drag.
	''' </summary>
	Private Sub picGraph_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles picGraph.MouseUp
		picLine1.Visible = False
		picLine2.Visible = False
		picLine3.Visible = False
		picLine4.Visible = False
		lblEFT.Visible = False
		txtEFT.Visible = False
		If mbZoomMode Then ZoomGraph("In")
	End Sub

	''' <summary>
	''' "In" pushes the current window onto moZoomStack as a Rectangle (X = start, Width = span, Y =
	''' top, Height = vertical range), then maps the box edges to fractions of the old window. "Out"
	''' pops the most recent window, and an empty stack leaves the window unchanged. Both modes
	''' relabel the axis and repaint.
	''' </summary>
	Private Sub ZoomGraph(ByVal Mode As String)
		Dim liViewStart As Integer
		Dim liViewEnd As Integer
		Dim liViewTop As Integer
		Dim liViewBot As Integer
		Dim loRect As Rectangle

		If Mode = "In" Then
			Try
				If moZoomStack Is Nothing Then
					moZoomStack = New Collection()
				End If
				loRect = New Rectangle(miViewStart, miViewTop, miViewEnd - miViewStart, miViewBot - miViewTop)
				moZoomStack.Add(loRect)
				liViewStart = miViewStart
				liViewTop = miViewTop
				Dim lfRatio As Single
				Dim liRange As Long
				Dim liRangeH As Long
				liRange = miViewEnd - miViewStart
				liRangeH = miViewBot - miViewTop
				' The fraction is rounded to two decimals. For example, with a window of 0..36000
				' s and a width of 800 px, a left edge at pixel 200 gives 0.25 and a start of
				' 9000, and a right edge at 600 gives 0.75 and an end of 27000.
				lfRatio = (picLine1.Left - picGraph.Left - 2) / picGraph.ClientSize.Width
				lfRatio = Math.Round(lfRatio, 2)
				miViewStart = liViewStart + (liRange * lfRatio)
				lfRatio = (picLine2.Right - picGraph.Left - 2) / picGraph.ClientSize.Width
				lfRatio = Math.Round(lfRatio, 2)
				miViewEnd = liViewStart + (liRange * lfRatio)
				' Enforces a minimum span of 240 seconds so that a tiny drag cannot collapse the
				' window.
				If (miViewEnd - miViewStart) < 240 Then miViewEnd = miViewStart + 240
				lfRatio = (picLine1.Top - picGraph.Top - 2) / picGraph.ClientSize.Height
				lfRatio = Math.Round(lfRatio, 2)
				miViewTop = liViewTop + (liRangeH * lfRatio)
				lfRatio = (picLine1.Bottom - picGraph.Top - 2) / picGraph.ClientSize.Height
				lfRatio = Math.Round(lfRatio, 2)
				miViewBot = liViewTop + (liRangeH * lfRatio)
				' The vertical range is held to at least 1000 units in the same way.
				If (miViewBot - miViewTop) < 1000 Then miViewBot = miViewTop + 1000

			Catch ex As Exception
				If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.ZoomGraph - In - " & ex.ToString)
			End Try

		ElseIf Mode = "Out" Then
			Try
				If Not moZoomStack Is Nothing Then
					If moZoomStack.Count > 0 Then
						' Collection is 1-based, so Item(Count) is the window pushed most
						' recently.
						loRect = moZoomStack.Item(moZoomStack.Count)
						miViewStart = loRect.Left
						miViewEnd = loRect.Right
						miViewTop = loRect.Top
						miViewBot = loRect.Bottom
						moZoomStack.Remove(moZoomStack.Count)
					End If
				End If
			Catch ex As Exception
				If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.ZoomGraph - Out - " & ex.ToString)
			End Try
		End If
		LabelTimeAxis()
		mbRefGraph = True
		Me.Refresh()
	End Sub

	''' <summary>
	''' The paint time is recorded so that the timer can tell when the graph has gone longer than
	''' twice the log interval without a repaint.
	''' </summary>
	Private Sub picGraph_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles picGraph.Paint
		mdLastRefreshTime = Now
		DrawGrid(eventArgs.Graphics, eventArgs.ClipRectangle)
		DrawTrendGraphs(eventArgs.Graphics, eventArgs.ClipRectangle)
		mbAutoScroll = False
	End Sub

	''' <summary>
	''' Loads every recipe and returns the ID of the first one whose name equals msDBName. If no
	''' recipe matches or the read fails, the function falls through and returns 0.
	''' </summary>
	Private Function GetRecipeID() As Integer

		Dim larRecs As ArrayList
		Dim loRec As DbSetup.Recipe
		Dim loSql As DbSetup.SqlInformation

		Dim liCt As Integer

		Try

			larRecs = New ArrayList
			loSql = moDB.GetDb(larRecs, "RecipeDatabase", "Recipe")
			For liCt = 0 To larRecs.Count - 1
				loRec = larRecs(liCt)
				If loRec.RecipeName = msDBName Then
					Return CInt(loRec.RecipeID)
				End If
			Next liCt

		Catch ex As Exception
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.GetRecipeID - " & ex.ToString)
		End Try

	End Function

	''' <summary>
	''' Searches by name in the same way as GetRecipeID and returns that recipe's UsedInBatch flag,
	''' or False when no recipe matches or the read fails.
	''' </summary>
	Private Function GetRecipeInUse() As Boolean

		Dim larRecs As ArrayList
		Dim loRec As DbSetup.Recipe
		Dim loSql As DbSetup.SqlInformation

		Dim liCt As Integer

		Try

			larRecs = New ArrayList
			loSql = moDB.GetDb(larRecs, "RecipeDatabase", "Recipe")
			For liCt = 0 To larRecs.Count - 1
				loRec = larRecs(liCt)
				If loRec.RecipeName = msDBName Then
					Return loRec.UsedInBatch
				End If
			Next liCt

		Catch ex As Exception
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.GetRecipeInUse - " & ex.ToString)
			Return False
		End Try

	End Function

	Public Sub MenuSelect(ByVal strMenu As String)
	End Sub

	Public Sub RestoreFromString(ByVal strRestore As String)

	End Sub

	Public Function SaveToString() As String
		Return ""
	End Function

	''' <summary>
	''' The time mode index selects the format: 0 shows hours:minutes:seconds and any other value
	''' shows decimal hours, in the EFT label and in the axis text parsed by the scroll handler.
	''' </summary>
	Private Sub cmbTmMode_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTmMode.DropDownClosed
		miTimeMode = cmbTmMode.SelectedIndex
		SaveGraphSettingsToDB()
	End Sub

	Private Sub cmbSpan_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSpan.DropDownClosed
		Dim liNewSpanSeconds As Integer
		Try
			' The span items are hours. The start is kept and the end moves, so choosing 8 gives
			' an end 28800 seconds after the start.
			liNewSpanSeconds = (cmbSpan.SelectedItem * 3600)
			miViewEnd = miViewStart + liNewSpanSeconds
			SaveGraphSettingsToDB()
			SetupScrollbar()
			mbRefGraph = True
			Me.Refresh()
		Catch ex As Exception
			If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.cmbSpan_DDClosed - " & ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Toggles read mode, with a red flat button marking the active mode. Turning read mode on also
	''' clears zoom mode and restores the zoom button's look.
	''' </summary>
	Private Sub btnRead_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRead.Click
		If msDBType = "Recipe" Then Exit Sub
		If mbReadMode Then
			mbReadMode = False
			picGraph.Cursor = Cursors.Arrow
			btnRead.FlatStyle = System.Windows.Forms.FlatStyle.Standard
			btnRead.BackColor = System.Drawing.Color.MediumBlue
		Else
			mbReadMode = True
			btnRead.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			btnRead.BackColor = System.Drawing.Color.Red
			btnRead.FlatAppearance.BorderColor = System.Drawing.Color.Red
			btnRead.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
			btnRead.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Red
			mbZoomMode = False
			picGraph.Cursor = Cursors.VSplit
			btnZoom.FlatStyle = System.Windows.Forms.FlatStyle.Standard
			btnZoom.BackColor = System.Drawing.Color.MediumBlue
		End If
	End Sub

	''' <summary>
	''' Leaving zoom mode through this button also pops one zoom level. Entering it loads
	''' ZoomCursor.Cur from the startup folder and clears read mode.
	''' </summary>
	Private Sub btnZoom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnZoom.Click
		If msDBType = "Recipe" Then Exit Sub
		If mbZoomMode Then
			mbZoomMode = False
			btnZoom.Text = "Zoom"
			picGraph.Cursor = Cursors.Arrow
			btnZoom.FlatStyle = System.Windows.Forms.FlatStyle.Standard
			btnZoom.BackColor = System.Drawing.Color.MediumBlue
			ZoomGraph("Out")
		Else
			mbZoomMode = True
			btnZoom.Text = "Zoom Out"
			Dim lsPath As String
			lsPath = Application.StartupPath
			picGraph.Cursor = New System.Windows.Forms.Cursor(lsPath & "\ZoomCursor.Cur")
			btnZoom.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			btnZoom.BackColor = System.Drawing.Color.Red
			btnZoom.FlatAppearance.BorderColor = System.Drawing.Color.Red
			btnZoom.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Red
			btnZoom.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Red
			mbReadMode = False
			btnRead.FlatStyle = System.Windows.Forms.FlatStyle.Standard
			btnRead.BackColor = System.Drawing.Color.MediumBlue
		End If
	End Sub

	''' <summary>
	''' Exits zoom mode and steps back one level on the zoom stack.
	''' </summary>
	Private Sub btnZmOut_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnZmOut.Click
		If msDBType = "Recipe" Then Exit Sub
		mbZoomMode = False
		picGraph.Cursor = Cursors.Arrow
		btnZoom.FlatStyle = System.Windows.Forms.FlatStyle.Standard
		btnZoom.BackColor = System.Drawing.Color.MediumBlue
		ZoomGraph("Out")
	End Sub

	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		Dim dtTmp As Date
		Dim liTmp As Long
		' The interval is forced to one second on every tick, so only the first tick uses the
		' designer's interval.
		Timer1.Interval = 1000

		' The configuration, event lists, scrollbar and loop buttons are loaded once, on the first
		' tick after mbReadCfg is set.
		If mbReadCfg Then
			mbReadCfg = False
			ReadTrendConfig()
			If mbNewTrendView Then
				SaveGraphSettingsToDB()
				mbNewTrendView = False
			End If
			ReadUserEvents()
			ReadAlarmEvents()
			SetupScrollbar()
			RefreshLoopButtons()
			mbRefGraph = True
		End If
		If msDBType = "Batch" Then
			If mbBatchEnded Then
				lblEFTime.Text = "EFT:  Batch Ended"
			ElseIf mbReportMode Then
				lblEFTime.Text = "EFT: Report Mode"
			Else
				dtTmp = GetLastEFTReset()
				' A new EFT reset moves the elapsed-time origin, so the graph is marked for a
				' repaint.
				If mdBatchStartTime <> dtTmp Then
					mdBatchStartTime = dtTmp
					mbRefGraph = True
				End If
				liTmp = DateDiff(DateInterval.Second, mdBatchStartTime, Now())
				' For example, 3725 elapsed seconds show as 1:02:05 in mode 0, and as 1.035 Hrs in
				' any other mode.
				If miTimeMode = 0 Then
					Dim liMin As Long
					Dim liHr As Long
					liMin = liTmp \ 60
					liTmp = liTmp Mod 60
					liHr = liMin \ 60
					liMin = liMin Mod 60
					lblEFTime.Text = "EFT:  " & Format(liHr, "###0") & ":" & Format(liMin, "00") & ":" & Format(liTmp, "00")
				Else
					lblEFTime.Text = "EFT:  " & Format(liTmp / 3600.0F, "###0.000") & " Hrs"
				End If

				Try
					If moDB Is Nothing = False Then
						Dim dtInterval As New DataTable
						Dim dtrow As DataRow
						Dim ival As Object
						Dim loSql As DbSetup.SqlInformation
						Dim tmp As Integer

						loSql = moDB.GetDb(dtInterval, msDBName, "Batch")

						If dtInterval.Rows.Count > 0 Then
							For CurrRow As Integer = 0 To dtInterval.Rows.Count - 1
								dtrow = dtInterval.Rows(CurrRow)

								' Finds this batch's row and forces a repaint when the last paint
								' is older than twice its DataLogInterval. The interval is floored
								' at 60 s, so the threshold is at least 120 s.
								If dtrow.Item("BatchName") = msDBName Then
									ival = dtrow.Item("DataLogInterval")
									If IsNumeric(ival) Then
										tmp = ival
										If tmp < 60 Then tmp = 60
										tmp = tmp * 2
										If DateDiff(DateInterval.Second, mdLastRefreshTime, Now()) > tmp Then
											mbRefGraph = True
										End If
									End If
									Exit For
								End If

							Next
						End If
					End If
				Catch ex As Exception
					If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.File, "Error in frmTrend.Timer1_Tick - " & ex.ToString)
				End Try

			End If
			' miTimerCount paces the work: UpdateStatus runs on every second tick unless the read
			' readout is showing, and AppendGraph runs on every tenth tick except in read or
			' report mode.
			miTimerCount += 1
			If (miTimerCount Mod 2) = 0 Then
				If Not lblEFT.Visible Then
					UpdateStatus()
				End If
			End If
			If miTimerCount > 9 Then
				miTimerCount = 0
				If Not mbReadMode And Not mbReportMode Then
					AppendGraph()
				End If
			End If
			If mbRefGraph Then
				Me.Refresh()
			End If
			' miGraphCount counts ticks since the last rebuild, and DrawTrendGraphs compares it
			' against its read interval.
			miGraphCount += 1
		ElseIf msDBType = "Recipe" Then
			Me.Refresh()
		End If
	End Sub

	''' <summary>
	''' Replaces the user-event list with a fresh read for the batch, then repaints so the markers
	''' match.
	''' </summary>
	Private Sub ReadUserEvents()
		Dim loSql As DbSetup.SqlInformation
		If msDBType = "Batch" Then
			arUsrEv = New ArrayList
			loSql = moDB.GetDb(arUsrEv, msDBName, "UserDefinedEventLog")
			Me.Refresh()
		End If
	End Sub

	''' <summary>
	''' Lets other code reload the alarm markers.
	''' </summary>
	Public Sub RefreshAlarmMarkers()
		ReadAlarmEvents()
	End Sub

	''' <summary>
	''' Replaces the alarm list in the same way as the user events, for batch databases only.
	''' </summary>
	Private Sub ReadAlarmEvents()
		Dim loSql As DbSetup.SqlInformation
		If msDBType = "Batch" Then
			arAlmEv = New ArrayList
			loSql = moDB.GetDb(arAlmEv, msDBName, "AlarmLog")
			Me.Refresh()
		End If
	End Sub

	Private Sub txtPV0_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV0.DoubleClick
		'User double clicked on PV0, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV1_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV1.DoubleClick
		'User double clicked on PV1, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	''' <summary>
	''' Toggles the setpoint/output display, saves the choice, and resizes the graph before
	''' repainting.
	''' </summary>
	Private Sub ChangeSPDisplay()
		mbShowSPOU = Not mbShowSPOU
		SaveGraphSettingsToDB()
		SetGraphHeight()
		Me.Refresh()
	End Sub

	Private Sub txtPV2_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV2.DoubleClick
		'User double clicked on PV2, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV3_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV3.DoubleClick
		'User double clicked on PV3, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV4_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV4.DoubleClick
		'User double clicked on PV4, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV5_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV5.DoubleClick
		'User double clicked on PV5, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV6_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV6.DoubleClick
		'User double clicked on PV6, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub txtPV7_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPV7.DoubleClick
		'User double clicked on PV7, toggle the setpoint/opoutput PV's to the PV display
		ChangeSPDisplay()
	End Sub

	Private Sub HScrollBar1_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll
		Dim liStart As Integer
		Dim liRange As Integer

		' Acts only when the scroll ends. The span is kept and the start moves to the thumb
		' position.
		If eventArgs.Type = ScrollEventType.EndScroll Then
			liStart = HScrollBar1.Value
			If miViewStart = liStart Then Exit Sub

			liRange = miViewEnd - miViewStart
			miViewStart = liStart
			miViewEnd = miViewStart + liRange

			LabelTimeAxis()
			' The window is read back from the axis text just written, so it matches the
			' resolution the labels display.
			If miTimeMode = 0 Then
				miViewStart = HHMMToSeconds(txtViewStart.Text)
				miViewEnd = HHMMToSeconds(txtViewEnd.Text)
			Else
				miViewStart = DecHToSeconds(txtViewStart.Text)
				miViewEnd = DecHToSeconds(txtViewEnd.Text)
			End If
			SaveGraphSettingsToDB()
			Me.Refresh()
		End If
	End Sub

	''' <summary>
	''' Rebuilds the trend table only when the window has moved, the loop selection has changed, or
	''' miGraphCount exceeds the read interval, and never while the configuration is still pending.
	''' It then plots the selected loops.
	''' </summary>
	Private Sub DrawTrendGraphs(ByVal G As Graphics, ByVal R As Rectangle)

		Dim X As Integer
		Dim lbRebuild As Boolean
		Dim liReadInterval As Integer

		lbRebuild = False
		' One point per 800 seconds of window, with a floor of 60. For example, a 24-hour window
		' of 86400 s gives 108, and a 4-hour window gives 18, so it uses 60.
		liReadInterval = (miViewEnd - miViewStart) / 800
		If liReadInterval < 60 Then liReadInterval = 60

		If ((miViewStart <> miLastGraphStart) Or (miViewEnd <> miLastGraphEnd) Or (miGraphCount > liReadInterval) Or mbLoopChanged) Then
			If Not mbReadCfg Then
				miGraphCount = 0
				miLastGraphStart = miViewStart
				miLastGraphEnd = miViewEnd
				miLastAxisMode = miAxisMode
				mbLoopChanged = False
				lbRebuild = True
			End If
		End If

		If lbRebuild Then BuildTrendDataTable2(dtTrendData)

		For X = 0 To 7
			' An axis mode of 10 plots all eight loops, 8 plots loops 0-3, 9 plots loops 4-7, and
			' 0-7 plots that one loop.
			If (miAxisMode = 10 Or (miAxisMode = 8 And X < 4) Or (miAxisMode = 9 And X > 3)) Or X = miAxisMode Then

				' A loop is plotted only if it has a name and a positive ID. Its series is named
				' loop_parameter.
				If msLpNames(X) <> "" And Not (miLoopID(X) <= 0) Then
					PlotTrendData2(X, msLpNames(X) & "_" & msParam(X), dtTrendData, G, R)
				End If
			End If
		Next X

	End Sub

End Class
