Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Configura
    Inherits MyForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Configura"
    End Sub

    Private ReadOnly lblCatalogo As New MyLabel(1)
    Private ReadOnly lblDescrizione As New MyLabel(1)
    Private ReadOnly lblFoto As New MyLabel(1)
    Private ReadOnly lblCampi As New MyLabel(1)
    Private ReadOnly txtCatalogo As New MyTextBox(1)
    Private ReadOnly txtDescrizione As New MyTextBox(1)
    Private ReadOnly chkFoto As New MyCheckBox
    Private ReadOnly lblSfondo As New MyLabel(1)
    Private ReadOnly cmbSfondo As New MyComboBox(1)
    Private ReadOnly btnSfondo As New MyButton(1)
    Private ReadOnly lblShowID As New MyLabel(1)
    Private ReadOnly chkShowID As New MyCheckBox

    Private ReadOnly gridCampi As New MyDataGrid
    Private ReadOnly gridCampi_colCodice As New MyDataGridNumericColumn
    Private ReadOnly gridCampi_colOrdine As New MyDataGridNumericColumn
    Private ReadOnly gridCampi_colNome As New MyDataGridTextColumn
    Private ReadOnly gridCampi_colTipo As New MyDataGridTextColumn
    Private ReadOnly gridCampi_colCaratteristiche As New MyDataGridTextColumn
    Private ReadOnly gridCampi_colDeleteRow As New MyDataGridTextColumn
    Private ReadOnly btnOrdineUP As New MyButton(1)
    Private ReadOnly btnOrdineDW As New MyButton(1)
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnNuovo As New MyBubbleBarButton
    Private ReadOnly tlbBtnSalva As New MyBubbleBarButton
    Private ReadOnly tlbBtnAbbandona As New MyBubbleBarButton
    Private ReadOnly tlbBtnElimina As New MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly tlbBtnTrova As New MyBubbleBarButton
    Private ReadOnly tlbBtnClona As New MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New MyBubbleBarButton
    Private ReadOnly btnAnnulla As New MyButton(1)

End Class
