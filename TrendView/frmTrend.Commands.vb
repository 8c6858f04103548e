' Code-behind for a trend form's commands. A horizontal click position on the graph becomes an
' elapsed-batch time, and the last data row near that time fills the PV, SP and output boxes for
' up to eight loops. Button handlers record user events, capture the graph area to the clipboard
' or a printer, and close the form. They share the memImage bitmap, which btnPrint_Click fills
' before PD.Print raises PD_PrintPage. Helpers turn typed HH:MM or decimal-hour text into seconds.
Imports System.Resources
Imports System.Threading
Imports DbSetup

Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Signatures for events that pass a ChildFormEventArgs, one for renaming and one for notifying
    ''' a parent.
    ''' </summary>
    Public Delegate Sub FormRenamedEventHandler(ByVal Sender As Object, ByVal e As ChildFormEventArgs)
    Public Delegate Sub ParentNotifyEventHandler(ByVal Sender As Object, ByVal e As ChildFormEventArgs)

#Region "Member Variables"

    ' program level variables
#End Region

    ''' <summary>
    ''' X is a pixel offset across picGraph; it is mapped linearly onto the current view span
    ''' miViewStart to miViewEnd, in seconds from the batch start.
    ''' </summary>
    Private Sub ShowReadValues(ByVal X As Integer)
        ' Not implemented for Continuous
        If msDBType <> "Batch" Then Exit Sub

        ' Without a database object there is nothing to read, so the boxes keep their current
        ' text.
        If moDB Is Nothing Then Exit Sub

        ' Declared outside the first Try so the read loop below can use the window it computes.
        Dim dtStartWin As DateTime
        Dim dtEndWin As DateTime

        Try

            Dim iRange As Single  ' In seconds
            Dim iPicWidth As Integer
            Dim iTime As Integer   ' Selected time in seconds from start of Batch
            Dim iDataWin As Single  ' Window in seconds for data search

            iRange = miViewEnd - miViewStart
            iPicWidth = picGraph.ClientSize.Width - 1
            ' Example: a span of 1000 s, a usable width of 300 and X = 100 gives 333.33 + 0.5,
            ' rounded to 334, plus miViewStart.
            iTime = CInt((iRange * X) / iPicWidth + 0.5) + miViewStart
            ' The search window is 1% of the view span but never under 60 s; a 1000 s span gives
            ' 10, raised to 60.
            iDataWin = iRange \ 100
            If iDataWin < 60 Then iDataWin = 60

            If miTimeMode = 0 Then ' Display in HH:MM mode
                txtEFT.Text = SecondsToHHMM(iTime)
            Else  ' show decimal hours
                txtEFT.Text = SecondsToDecH(iTime)
            End If

            ' The window runs from iDataWin seconds before the chosen time to 5 seconds after it,
            ' as absolute times from mdBatchStartTime.
            dtStartWin = DateAdd(DateInterval.Second, iTime - iDataWin, mdBatchStartTime)
            dtEndWin = DateAdd(DateInterval.Second, iTime + 5, mdBatchStartTime)

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILEONLY, "Error in frmTrend.ShowReadValues - " & "Calc Time Window - " & ex.ToString)

        End Try

        Try
            Dim iCtr As Integer
            Dim sql_stmt As String
            Dim rowsSel() As DataRow
            Dim row As DataRow

            ' Eight loop slots; a slot is filled only when it has a name and a positive loop ID,
            ' and other slots are left untouched.
            For iCtr = 0 To 7
                If (msLpNames(iCtr) <> "") And miLoopID(iCtr) > 0 Then
                    ' The dates are turned into text with the thread's current culture inside #
                    ' delimiters for DataTable.Select.
                    sql_stmt = "Datetime >= #" & dtStartWin & "#"
                    sql_stmt += " And Datetime <= #" & dtEndWin & "#"
                    rowsSel = dtTrendData.Select(sql_stmt)


                    If rowsSel.Length > 0 Then
                        row = rowsSel(rowsSel.Length - 1) 'Use last row if multiple rows in window
                        ' Columns are found by the loop name plus a _PV, _SP or _OU suffix; a
                        ' non-numeric value such as DBNull blanks the box.
                        If IsNumeric(row(msLpNames(iCtr) & "_PV")) Then
                            ' PV and SP use the loop's own format suffix, while output always
                            ' shows one decimal.
                            moPVTxt(iCtr).Text = Format(row(msLpNames(iCtr) & "_PV"), "###" & msFormat(iCtr))
                        Else
                            moPVTxt(iCtr).Text = ""
                        End If

                        If IsNumeric(row(msLpNames(iCtr) & "_SP")) Then
                            moSPTxt(iCtr).Text = Format(row(msLpNames(iCtr) & "_SP"), "###" & msFormat(iCtr))
                        Else
                            moSPTxt(iCtr).Text = ""
                        End If

                        If IsNumeric(row(msLpNames(iCtr) & "_OU")) Then
                            moOUTxt(iCtr).Text = Format(row(msLpNames(iCtr) & "_OU"), "##0.0")
                        Else
                            moOUTxt(iCtr).Text = ""
                        End If

                    Else
                        moPVTxt(iCtr).Text = ""
                        moSPTxt(iCtr).Text = ""
                        moOUTxt(iCtr).Text = ""
                    End If
                End If
            Next

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILEONLY, "Error in frmTrend.ShowReadValues - " & "Read and Display - " & ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Captions come from the TrendView.LangStrings resources for the UI culture; a lookup failure
    ''' is logged, and labels set before it keep their new text.
    ''' </summary>
    Private Sub LocalizeForm()
        Dim oText As ResourceManager = New ResourceManager("TrendView.LangStrings", GetType(frmTrend).Assembly)
        Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

        ' Fixes the formatting culture of the calling thread to en-US, which governs how later
        ' code here, such as ShowReadValues, turns dates and numbers into text.
        Thread.CurrentThread.CurrentCulture = culture
        Try

            Label1.Text = oText.GetString("strSetup")
            Label2.Text = oText.GetString("strPV")
            Label3.Text = oText.GetString("strSP")
            Label4.Text = oText.GetString("strOU")
            lblEFT.Text = oText.GetString("strRdEFT")
            lblSpan.Text = oText.GetString("strSpan")

            btnSingle.Text = oText.GetString("strSingle")
            btnSummary.Text = oText.GetString("strSummary")
            btnEvent.Text = oText.GetString("strEvent")
            btnZoom.Text = oText.GetString("strZoom")
            btnZmOut.Text = oText.GetString("strZoomOut")
            btnRead.Text = oText.GetString("strRead")

        Catch ex As Exception
            If moErrLog IsNot Nothing Then moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILEONLY, "Error in frmTrend.LocalizeForm - " & ex.ToString)
        End Try
    End Sub

    Private Sub txtViewStart_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtViewStart.KeyPress
        ' Enter moves focus between the two view boxes; marking it handled stops the key from
        ' being processed further.
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            txtViewEnd.Select()
        End If

    End Sub

    Private Sub txtViewEnd_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtViewEnd.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            txtViewStart.Select()
        End If

    End Sub

    Private Sub txtViewStart_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtViewStart.LostFocus

        ' Losing focus redraws the whole form.
        Me.Refresh()
    End Sub
    Private Sub txtViewEnd_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtViewEnd.LostFocus

        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Example: "-1:30" gives sign -1, hours "1" and minutes "30", which returns -(3600 + 1800) =
    ''' -5400. Non-numeric hours return 0, and missing or non-numeric minutes count the hours only.
    ''' </summary>
    Private Function HHMMToSeconds(ByVal Time As String) As Integer
        Dim sTemp As String
        Dim sHours As String = ""
        Dim sMinutes As String = ""
        Dim iSign As Integer
        Dim iColon As Integer
        Dim iHoursSec As Integer
        Dim iMinutesSec As Integer

        If Microsoft.VisualBasic.Left(Time, 1) = "-" Then
            iSign = -1
            sTemp = Microsoft.VisualBasic.Right(Time, Len(Time) - 1)
        Else
            iSign = 1
            sTemp = Time
        End If

        ' instring (string, substring) gives position where 2nd string starts in first
        iColon = InStr(sTemp, ":")
        ' A colon in the first position is not split, so ":30" keeps the colon in sHours, fails
        ' IsNumeric and returns 0.
        If iColon > 1 Then
            sHours = Microsoft.VisualBasic.Left(sTemp, iColon - 1)
            sMinutes = Microsoft.VisualBasic.Right(sTemp, Len(sTemp) - iColon)
        Else
            sHours = sTemp
        End If

        If IsNumeric(sHours) = False Then
            Return 0
        Else
            If IsNumeric(sMinutes) Then
                iMinutesSec = CInt(sMinutes) * 60
                iHoursSec = CInt(sHours) * 3600
                Return (iSign * (iMinutesSec + iHoursSec))
            Else
                iHoursSec = CInt(sHours) * 3600
                Return (iSign * iHoursSec)
            End If

        End If

    End Function

    ''' <summary>
    ''' Example: "1.5" gives 5400 seconds. Non-numeric text returns 0, and the result is rounded by
    ''' CInt.
    ''' </summary>
    Private Function DecHToSeconds(ByVal Time As String) As Integer
        If IsNumeric(Time) Then
            Return CInt(CSng(Time) * 3600.0F)
        Else
            Return 0
        End If

    End Function

    Private Sub Label1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.DoubleClick

        ChangeSPDisplay()

    End Sub

    ''' <summary>
    ''' Draws the form title at (75, 75) and, below it at (75, 100), the bitmap btnPrint_Click
    ''' captured; it relies on memImage being set before PD.Print runs.
    ''' </summary>
    Private Sub PD_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PD.PrintPage
        Dim pbBrush As Brush = New SolidBrush(Color.Black)
        Dim gpFormFont As New Font("Arial", 8, FontStyle.Bold)

        e.Graphics.DrawString(Me.Text, gpFormFont, pbBrush, 75, 75)
        e.Graphics.DrawImage(memImage, 75, 100)

        gpFormFont.Dispose()
        pbBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Cancelling the dialog stores nothing. Otherwise the entered description is stamped with the
    ''' current local time and the user name, or "Unknown" without moGV.
    ''' </summary>
    Private Sub btnEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEvent.Click
        Dim dlgEv As frmEnterEv = New frmEnterEv()
        Dim sTime As Date

        dlgEv.ShowDialog()
        If dlgEv.DialogResult = Windows.Forms.DialogResult.Cancel Then
            dlgEv.Dispose()
            Exit Sub
        End If

        Dim oEvChg As DbSetup.UserDefinedEventLog
        oEvChg = New DbSetup.UserDefinedEventLog
        oEvChg.Comments = dlgEv.EventDescription
        dlgEv.Dispose()
        dlgEv = Nothing

        sTime = Now
        oEvChg.TimeStamp = sTime

        ' get operator ID
        If moGV IsNot Nothing Then
            oEvChg.UserName = moGV.UserName
        Else
            oEvChg.UserName = "Unknown"
        End If

        ' The record is passed to AddDb first, then its timestamp goes to AddEventDataLog, and
        ' ReadUserEvents is called last.
        moDB.AddDb(oEvChg, msDBName, "UserDefinedEventLog")
        AddEventDataLog(oEvChg.TimeStamp)
        ReadUserEvents()

    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        ' The captured strip runs the full client width from 16 px above picGraph to the bottom of
        ' txtViewStart. For example, a top of 40 and a box at 300 with height 20 give a height of
        ' 320 - 24 + 1 = 297.
        Dim iTop As Integer = picGraph.Top - 16
        Dim iBottom As Integer = txtViewStart.Top + txtViewStart.Height
        Dim ptScreen As Point = New Point(0, iTop)
        ptScreen = Me.PointToScreen(ptScreen)
        Dim gForm As Graphics = Me.CreateGraphics()
        Dim gImage As Graphics
        Dim szImage As Size = New Size(Me.ClientSize.Width, iBottom - iTop + 1)
        ' The earlier capture is released before replacing it; the new bitmap is handed to the
        ' clipboard and kept in memImage.
        If memImage IsNot Nothing Then memImage.Dispose()
        memImage = New Bitmap(Me.ClientSize.Width, iBottom - iTop + 1, gForm)
        gImage = Graphics.FromImage(memImage)
        gImage.CopyFromScreen(ptScreen.X, ptScreen.Y, 0, 0, szImage)
        My.Computer.Clipboard.SetImage(memImage)
        gImage.Dispose()
        gForm.Dispose()

    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Dim iTop As Integer = picGraph.Top - 16
        Dim iBottom As Integer = txtViewStart.Top + txtViewStart.Height
        Dim ptScreen As Point = New Point(0, iTop)
        ptScreen = Me.PointToScreen(ptScreen)
        Dim gForm As Graphics = Me.CreateGraphics()
        Dim gImage As Graphics
        Dim szImage As Size = New Size(Me.ClientSize.Width, iBottom - iTop + 1)
        ' Kept in a field so PD_PrintPage can draw this capture; the copy's image, which the clipboard may still
        ' hold, is left to the next copy.
        memImage = New Bitmap(Me.ClientSize.Width, iBottom - iTop + 1, gForm)
        gImage = Graphics.FromImage(memImage)
        gImage.CopyFromScreen(ptScreen.X, ptScreen.Y, 0, 0, szImage)

        ' Assigning the WithEvents field PD moves the PD_PrintPage handler onto the new document,
        ' so Print draws this capture.
        PD = New Printing.PrintDocument()
        PPD = New PrintDialog()
        PPD.Document = PD
        PPD.UseEXDialog = True
        If PPD.ShowDialog() = Windows.Forms.DialogResult.OK Then PD.Print()
        PD.Dispose()
        PPD.Dispose()
        gImage.Dispose()
        gForm.Dispose()
        ' The bitmap is released only after printing, since PD_PrintPage reads it during Print.
        memImage.Dispose()

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        Me.Close()
    End Sub

End Class

#Region "Versioning"

''' <summary>
''' Release text kept in a Friend module, so it can be read anywhere in the assembly.
''' </summary>
Friend Module VersionTracking
    Public RevisionString As String = "TrendView Release " & "1.0.0.13" & ", " & "December 29, 2015"
End Module

#End Region
