Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' The process value report of one block of eight loops: the title Text1, the column headers col1 to col8 and the
''' formula fields Loop0 (the time) to Loop8, each of which FrmReport points at a column of the main report's
''' table. A formula left empty shows nothing.
''' </summary>
Public Class CrystalReportDisplayPV
    Inherits ReportDocument

    Public Sub New()
        AddTextObject("Text1", "Data Log Only PV Items Report")
        For i As Integer = 1 To 8
            AddTextObject("col" & i, "")
        Next
        For i As Integer = 0 To 8
            AddFormulaField("Loop" & i, "")
        Next
    End Sub
End Class
