''' <summary>
''' Provides a modal dialog that gathers the settings for one trend: which loop, a colour, the Min
''' and Max values, a number format, and which parameter (PV, SP or OU). The caller builds it with a
''' logger, adds loop names with AddLoopsItem, sets the properties, shows the dialog and then reads
''' Cancel and the properties back. Most setters only select a control, and that control's change
''' handler then writes the backing field. Max and Min are the exception: they write their fields
''' directly. btnOK checks the Min and Max text before it clears the cancel flag and closes.
''' </summary>
Public Class frmSetup
    ''' <summary>
    ''' Starts True and only btnOK sets it False, so closing with Cancel or the window's close box
    ''' reports a cancel.
    ''' </summary>
    Private mbCancel As Boolean = True
    ''' <summary>
    ''' Holds "none" whenever index 0 of cmbLoops is chosen, otherwise the chosen loop name.
    ''' </summary>
    Private msLoop As String = ""
    ''' <summary>
    ''' Only cmbColor_SelectedIndexChanged writes this, so the Color setter changes it only if
    ''' selecting the item raises that event.
    ''' </summary>
    Private mColor As System.Drawing.Color
    Private mMax As Single
    Private mMin As Single
    Private msFormat As String = "0.0"
    Private msParam As String = "PV"
    Private moErrLog As QuavovexEventLogger.QUAVOVEXEventLogger

    Public Property LoopName() As String
        Get
            Return msLoop
        End Get
        Set(ByVal value As String)
            SetLoopName(value)
        End Set
    End Property

    ''' <summary>
    ''' An input of "none", or a name that is not in the list, selects index 0, the "none" entry
    ''' added in New. Loops must therefore be added before this is called, or the name falls back to
    ''' none.
    ''' </summary>
    Private Sub SetLoopName(ByVal Name As String)
        Try
            If Name = "none" Then
                cmbLoops.SelectedIndex = 0
            Else
                Dim lIndex As Integer = cmbLoops.FindStringExact(Name)
                If lIndex < 0 Then
                    cmbLoops.SelectedIndex = 0
                Else
                    cmbLoops.SelectedItem = Name
                End If
            End If
        Catch ex As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                    "Error in frmTrendSetup.SetLoopName - " + ex.ToString)
            End If
        End Try
    End Sub

    Public ReadOnly Property Cancel() As Boolean
        Get
            Cancel = mbCancel
        End Get
    End Property

    Public Property Color() As System.Drawing.Color
        Get
            Color = mColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Try
                ' Selects by the colour's Name, for example "Red", so the combo must hold that
                ' exact string for mColor to follow.
                cmbColor.SelectedItem = value.Name
            Catch ex As Exception
                If moErrLog IsNot Nothing Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                        "Error in frmTrendSetup.SetColor - " + ex.ToString)
                End If
            End Try
        End Set
    End Property

    Public Property Max() As Single
        Get
            Max = mMax
        End Get
        Set(ByVal value As Single)
            ' The field is set at once, so after a cancelled dialog Max still returns the caller's
            ' value.
            mMax = value
            txtMax.Text = mMax
        End Set
    End Property

    Public Property Min() As Single
        Get
            Min = mMin
        End Get
        Set(ByVal value As Single)
            mMin = value
            txtMin.Text = mMin
        End Set
    End Property

    Public Property Format() As String
        Get
            Return msFormat
        End Get
        Set(ByVal value As String)
            Try
                cmbFormat.SelectedItem = value
            Catch ex As Exception
                If moErrLog IsNot Nothing Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                        "Error in frmTrendSetup.SetFormat - " + ex.ToString)
                End If
            End Try
        End Set
    End Property

    Public Property Param() As String
        Get
            Return msParam
        End Get
        Set(ByVal value As String)
            ' Any value other than "SP" or "OU", including Nothing, selects PV; the CheckedChanged
            ' handler then sets msParam.
            If value = "SP" Then
                optSP.Checked = True
            ElseIf value = "OU" Then
                optOU.Checked = True
            Else
                optPV.Checked = True
            End If
        End Set
    End Property

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim oRm As New System.Resources.ResourceManager("TrendView.LangStrings", GetType(frmSetup).Assembly)
        ' Choosing "none" skips the Min and Max checks, and mMax and mMin keep their earlier
        ' values.
        If cmbLoops.SelectedIndex = 0 Then
            msLoop = "none"
            mbCancel = False
            ' Close ends ShowDialog (Mono re-enables the caller's window only on Close, not on Hide). A
            ' form shown with ShowDialog is not disposed by Close, and the properties read fields, so
            ' the caller can still read them afterwards.
            Me.Close()
            Exit Sub
        End If
        ' Text such as "12.5" passes and is converted implicitly to Single; "1,000" is rejected by
        ' IsThisNumeric.
        If IsThisNumeric(txtMax.Text) Then
            mMax = txtMax.Text
        Else
            ' After the message, Exit Sub leaves the form open with mbCancel still True, so the
            ' user can correct the value.
            MsgBox(oRm.GetString("strMaxNum"), MsgBoxStyle.OkOnly, "BioCommand Trend Setup")
            Exit Sub
        End If
        If IsThisNumeric(txtMin.Text) Then
            mMin = txtMin.Text
        Else
            MsgBox(oRm.GetString("strMinNum"), MsgBoxStyle.OkOnly, "BioCommand Trend Setup")
            Exit Sub
        End If
        ' If Max is valid but Min is not, mMax has already been updated while Cancel still reads
        ' True.
        mbCancel = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rejects any text containing a comma, even where IsNumeric would accept it as a group
    ''' separator. For example, "1.5" passes and "1,5" fails; an empty string fails because
    ''' IsNumeric returns False for it.
    ''' </summary>
    Private Function IsThisNumeric(ByVal Value As String) As Boolean
        ' InStr returns the comma's position, and any nonzero position converts to True.
        If InStr(Value, ",") Then Return False
        Return IsNumeric(Value)
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Leaves mbCancel untouched, so the caller sees Cancel as True.
        Me.Close()
    End Sub

    Private Sub cmbColor_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cmbColor.DrawItem
        Dim csColor As String
        Dim mybrush As System.Drawing.SolidBrush = Nothing
        Dim myfont As System.Drawing.Font = Nothing
        Dim myrect As New Rectangle
        Try

            ' The combo can raise DrawItem with index -1 when there is no item to draw, and there
            ' is nothing to paint then.
            If e.Index < 0 Then Exit Sub
            csColor = CType(cmbColor.Items(e.Index), String)
            ' An unknown name gives a colour with all-zero components instead of throwing.
            Dim newColor As System.Drawing.Color = Drawing.Color.FromName(csColor)
            mybrush = New System.Drawing.SolidBrush(newColor)
            myfont = New System.Drawing.Font("Arial", 8, FontStyle.Regular)
            myrect = e.Bounds
            ' Draws a 26x9 black outline, fills a 25x8 swatch one pixel inside it, and writes the
            ' name 32 pixels to the right.
            e.Graphics.DrawRectangle(Pens.Black, myrect.Left + 1, myrect.Top + 2, 26, 9)
            e.Graphics.FillRectangle(mybrush, myrect.Left + 2, myrect.Top + 3, 25, 8)
            e.Graphics.DrawString(csColor, myfont, Brushes.Black, CType(myrect.Left + 32, Single), CType(myrect.Top, Single))
            ' The font and brush are made for each item, so both are disposed on the normal path
            ' and also in the Catch.
            myfont.Dispose()
            mybrush.Dispose()
        Catch ex As Exception
            If Not myfont Is Nothing Then myfont.Dispose()
            If Not mybrush Is Nothing Then mybrush.Dispose()
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                    "Error in frmTrendSetup.cmbColor_DrawItem - " + ex.ToString)
            End If
        End Try
    End Sub

    Private Sub cmbColor_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbColor.SelectedIndexChanged
        Try
            ' SelectedItem is an Object holding the colour name and is converted implicitly to
            ' String here.
            mColor = Drawing.Color.FromName(cmbColor.SelectedItem)
        Catch ex As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                    "Error in frmTrendSetup.cmbColor_SelIndexChg - " + ex.ToString)
            End If
        End Try
    End Sub

    Private Sub cmbFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFormat.SelectedIndexChanged
        msFormat = cmbFormat.SelectedItem
    End Sub

    Private Sub optOU_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optOU.CheckedChanged
        If optOU.Checked Then msParam = "OU"
    End Sub

    Private Sub optPV_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPV.CheckedChanged
        If optPV.Checked Then msParam = "PV"
    End Sub

    Private Sub optSP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSP.CheckedChanged
        If optSP.Checked Then msParam = "SP"
    End Sub

    ''' <summary>
    ''' Putting "none" at index 0 is the rule that SetLoopName, btnOK_Click and
    ''' cmbLoops_SelectedIndexChanged all rely on.
    ''' </summary>
    Sub New(ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)

        InitializeComponent()
        moErrLog = ErrLog
        cmbLoops.Items.Clear()
        cmbLoops.Items.Add("none")
    End Sub

    ''' <summary>
    ''' Appends after "none" and does not check for duplicates; FindStringExact in SetLoopName finds
    ''' the first match.
    ''' </summary>
    Public Sub AddLoopsItem(ByVal LoopName As String)
        cmbLoops.Items.Add(LoopName)
    End Sub

    Private Sub cmbLoops_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbLoops.SelectedIndexChanged
        ' With no selection (index -1), the Else branch runs and msLoop receives Nothing.
        If cmbLoops.SelectedIndex = 0 Then
            msLoop = "none"
        Else
            msLoop = cmbLoops.SelectedItem
        End If
    End Sub

    Private Sub LocalizeForm()

        ' Reads the captions from the TrendView.LangStrings resources. A missing key makes
        ' GetString return Nothing, which leaves that caption empty.
        Dim oRM As New System.Resources.ResourceManager("TrendView.LangStrings", GetType(frmSetup).Assembly)
        Try
            optPV.Text = oRM.GetString("strPV")
            optSP.Text = oRM.GetString("strSP")
            optOU.Text = oRM.GetString("strOU")
            GroupBox1.Text = oRM.GetString("strLoop")
            Label1.Text = oRM.GetString("strMin")
            Label2.Text = oRM.GetString("strMax")
            Label3.Text = oRM.GetString("strFormat")
            Label4.Text = oRM.GetString("strColor")
        Catch ex As Exception
            If moErrLog IsNot Nothing Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.elError, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.Database, _
                    "Error in frmTrendSetup.LocalizeForm - " + ex.ToString)
            End If
        End Try
    End Sub

End Class
