' Declares the designer-managed half of a Windows Forms window: disposal of the designer component
' container, the buttons, labels, panel, picture box and status strip bound with WithEvents, two
' public events, and private fields for database access, row arrays, tables, timing, zoom and
' printing state. None of these fields has an initializer here, so each starts as Nothing, zero,
' False or the default Date.
Imports QuavovexEventLogger

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTrend
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup runs only on an explicit Dispose, when disposing is True; the finalizer
        ' path leaves managed objects alone. The Nothing check covers a form that created no
        ' components.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs on both paths, so the form's own window resources are always
        ' released.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnEvent As System.Windows.Forms.Button
    Friend WithEvents lblEvDesc As System.Windows.Forms.Label
    Friend WithEvents picClose As System.Windows.Forms.PictureBox
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblEFTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents btnPrint As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Private msDBName As String
    Private msDBType As String
    Private moDB As DbSetup.DatabaseSetup
    Private moGV As GlobalVariables.GlobalVar
    Private moDataRows0() As DataRow
    Private moDataRows1() As DataRow
    Private moDataRows2() As DataRow
    Private moDataRows3() As DataRow
    Private moDataRows4() As DataRow
    Private moDataRows5() As DataRow
    Private moDataRows6() As DataRow
    Private moDataRows7() As DataRow
    Private moStatus As DataTable
    Private miRecipeID As Integer
    Private miTrendID As Integer

    Private moLpTbl As DataTable
    Private moTrTbl As DataTable

    Private moErrLog As QUAVOVEXEventLogger
    Private miTimeMode As Integer '0=Loc,1=GMT
    Private moZoomStack As Collection
    Private mdLogStartTime As Date
    Private mdBatchStartTime As Date
    Private msViewName As String
    Private mbNewTrendView As Boolean

    Public Event ParentNotify As ParentNotifyEventHandler
    Public Event FormRenamed As FormRenamedEventHandler
    Private memImage As Bitmap
    '*** Printing ***
    Private PPD As PrintDialog

    Private arUsrEv As ArrayList
    Private arAlmEv As ArrayList

End Class
