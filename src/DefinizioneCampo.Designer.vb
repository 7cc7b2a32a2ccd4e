Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DefinizioneCampo
   Inherits MyForm

   <System.Diagnostics.DebuggerNonUserCode()> _
   Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
         If (Not (Me.components) Is Nothing) Then
            Me.components.Dispose()
         End If
      End If
      MyBase.Dispose(disposing)
   End Sub

   'Richiesto da Progettazione Windows Form
   Private components As System.ComponentModel.IContainer

   'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
   'Può essere modificata in Progettazione Windows Form.
   'Non modificarla nell'editor del codice.
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      components = New System.ComponentModel.Container
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.Text = "DefinizioneCampo"
   End Sub

   Private ReadOnly lblCampo As New MyLabel
   Private ReadOnly lblTipo As New MyLabel
   Private ReadOnly txtCampo As New MyLabel
   Private ReadOnly txtTipo As New MyLabel
   Private ReadOnly lblCaratteriMax As New MyLabel
   Private ReadOnly lblRigheMax As New MyLabel
   Private ReadOnly txtCaratteriMax As New MyNumericBox
   Private ReadOnly txtRigheMax As New MyNumericBox
   Private ReadOnly lblValoreMax As New MyLabel
   Private ReadOnly lblDecimaliMax As New MyLabel
   Private ReadOnly txtValoreMax As New MyNumericBox
   Private ReadOnly txtDecimaliMax As New MyNumericBox
   Private ReadOnly panelRow2 As New MyPanel
   Private ReadOnly panelRow3 As New MyPanel
   Private ReadOnly lblNonConsentireDublicati As New MyLabel
   Private ReadOnly lblNascondiDigitazione As New MyLabel
   Private ReadOnly chkNonConsentireDublicati As New MyCheckBox
   Private ReadOnly chkNascondiDigitazione As New MyCheckBox
   Private ReadOnly lblMostraTotale As New MyLabel
   Private ReadOnly chkMostraTotale As New MyCheckBox
   Private ReadOnly lblWebCampo As New MyLabel
   Private ReadOnly txtWebCampo As New MyTextBox
   Private ReadOnly lblGrid As New MyLabel
   Private ReadOnly gridCampo As New MyDataGrid
   Private ReadOnly gridCampo_Tabella_colCodice As New MyDataGridTextColumn
   Private ReadOnly gridCampo_Tabella_colDescrizione As New MyDataGridTextColumn
   Private ReadOnly gridCampo_Tabella_colTipo As New MyDataGridTextColumn
   Private ReadOnly gridCampo_Tabella_colCaratteristiche As New MyDataGridTextColumn
   Private ReadOnly gridCampo_Tabella_colOrdine As New MyDataGridCheckBoxColumn
   Private ReadOnly gridCampo_Combo_colCodice As New MyDataGridTextColumn
   Private ReadOnly gridCampo_Combo_colValori As New MyDataGridTextColumn
   Private ReadOnly tlbStandard As New MyBubbleBar
   Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
   Private ReadOnly btnOrdineUP As New MyButton
   Private ReadOnly btnOrdineDW As New MyButton
   Private ReadOnly btnOrdineAlfabetico As New MyButton
   Private ReadOnly btnOK As New MyButton
   Private ReadOnly btnAnnulla As New MyButton

End Class
