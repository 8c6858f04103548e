Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' The batch report: the header (Text1, BatchName, Description, StartTime, EndTime, RecipeName and the formula
''' CountOfLoops), the table DataLogPV whose columns the process value sections show, and one section each for the
''' SP/PV items, the PI/deadband/totaliser values, the alarm log, the event log, the user events and the process
''' values of loops 1 to 104 in blocks of eight.
''' </summary>
Public Class CrystalReportMain
    Inherits ReportDocument

    Public Sub New()
        AddTextObject("Text1", "Batch Report")
        AddTextObject("BatchName", "")
        AddTextObject("Description", "")
        AddTextObject("StartTime", "")
        AddTextObject("EndTime", "")
        AddTextObject("RecipeName", "")
        AddFormulaField("CountOfLoops", "0")
        AddTable("DataLogPV")
        AddSection("DataLog SP, PV, Output, Mode and Units", "DataLog")
        AddSection("DataLog PI, DeadBand and Totalizer", "DataLog")
        AddSection("Batch Alarm Log", "AlarmLog")
        AddSection("Batch Event Log", "EventLog")
        AddSection("User Defined Event Log", "UDEvents")
        For first As Integer = 1 To 97 Step 8
            AddSubreport("DataLog Process Values( Loops " & first & " to " & (first + 7) & ")", New CrystalReportDisplayPV)
        Next
    End Sub

    'A section that lists the rows of its one table under its title Text1
    Private Sub AddSection(name As String, table As String)
        Dim section As New ReportDocument
        section.AddTextObject("Text1", name)
        section.AddTable(table)
        AddSubreport(name, section)
    End Sub
End Class
