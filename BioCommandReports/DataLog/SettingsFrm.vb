Imports QuavovexEventLogger

Namespace Global.DataLog

    ''' <summary>
    ''' Asks for the report's time range and time format and leaves them in the data log on OK. The range starts
    ''' at the data log's start time; an unticked end time means up to the last row.
    ''' </summary>
    Public Class SettingsFrm
        Private ReadOnly dataLog As DataLogFrm
        Private ReadOnly errorLogger As QUAVOVEXEventLogger

        ''' <summary>
        ''' Only ButtonOK_Click writes back to the data log, so closing the dialog any other way
        ''' leaves its range and format as they were.
        ''' </summary>
        Public Sub New(batchName As String, dLog As DataLogFrm, errLog As QUAVOVEXEventLogger)
            InitializeComponent()
            dataLog = dLog
            errorLogger = errLog
            Text = batchName & ": Report Settings"
            ' Setting Value below the picker's MinDate throws, so a start time below MinDate is
            ' skipped and the picker keeps its own value.
            If dataLog.UserStartTime >= DateTimePickerStart.MinDate Then DateTimePickerStart.Value = dataLog.UserStartTime
            ' An end time equal to NoEndTime (no upper bound) shows as an unticked end picker, and
            ' any other end time shows ticked with that value.
            DateTimePickerEnd.Checked = dataLog.UserEndTime <> DataLogFrm.NoEndTime
            If DateTimePickerEnd.Checked Then DateTimePickerEnd.Value = dataLog.UserEndTime
            RadioButtonEFT.Checked = dataLog.timeFrmt = DataLogFrm.TimeFormat.EFT
            RadioButtonMilitary.Checked = dataLog.timeFrmt = DataLogFrm.TimeFormat.Military
            RadioButtonNumeric.Checked = dataLog.timeFrmt = DataLogFrm.TimeFormat.Numeric
        End Sub

        Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
            Try
                dataLog.UserStartTime = DateTimePickerStart.Value
                ' An unticked end is stored as NoEndTime, which DisplayPV and the report queries
                ' read as no upper bound.
                dataLog.UserEndTime = If(DateTimePickerEnd.Checked, DateTimePickerEnd.Value, DataLogFrm.NoEndTime)
                If RadioButtonMilitary.Checked Then
                    dataLog.timeFrmt = DataLogFrm.TimeFormat.Military
                ElseIf RadioButtonNumeric.Checked Then
                    dataLog.timeFrmt = DataLogFrm.TimeFormat.Numeric
                Else
                    dataLog.timeFrmt = DataLogFrm.TimeFormat.EFT
                End If
                ' An exception above skips this Close, so the dialog stays open.
                Close()
            Catch ex As Exception
                errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "SettingsFrm.ButtonOK_Click -  " & ex.ToString())
            End Try
        End Sub
    End Class

End Namespace
