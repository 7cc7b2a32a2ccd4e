' Edits the settings of one catalogue field according to its type: length and flags for text and
' combo fields, bounds and decimals for numbers, an ordered value list for drop-down combos, and a
' grid of sub-fields for table fields. Load builds only the controls the type needs and fills them
' from the stored definition. ConfiguraOggetti then fixes pixel positions and the form's size.
' Edits stay in the controls and in private copies until btnOK_Click writes them back and sets
' bSeleziona. A sub-field's settings open a second instance in the "TABELLA_CAMPI" mode, which
' shares the parent's dictionary of sub-field definitions and saves there instead of to the
' catalogue.
Imports FunzioniComuni
Imports Configurazioni

Public Class DefinizioneCampo

   '******** DATI PASSATI ***********************
   Public Property FormChiamante As String
   Public Property CampoCodice As String
   Public Property CampoNome As String
   Public Property CampoTipoCodice As String
   Public Property CampoTipoDescrizione As String
   ''' <summary>
   ''' When set, text and combo fields show a WebCampo box in a third panel row, filled from the
   ''' catalogue definition. In the catalogue mode btnOK_Click stores the box's text.
   ''' </summary>
   Public Property HasSearchFromWeb As Boolean
   '*********************************************

   Private ReadOnly FunzioniFiles As New GestioneFiles
   ''' <summary>
   ''' Holds the catalogue definitions and the type codes that every branch compares against. It is
   ''' public so a parent instance can hand its own object to a nested one.
   ''' </summary>
   Public GestioneCatalogoStruttura As New Configurazioni.CataloghiStruttura
   ''' <summary>
   ''' Row of dtCampiTabella whose Ordina flag is set. It is tracked so that marking another row can
   ''' clear it first, and it is Nothing when no row is marked.
   ''' </summary>
   Private Tabella_CampoOrdine As DataRow
   ''' <summary>
   ''' Private copy of the drop-down values being edited, with an extra Ordine column that holds
   ''' each value's position in the list.
   ''' </summary>
   Private ReadOnly dtValoriCombo As New DataTable
   ''' <summary>
   ''' View of dtValoriCombo, sorted by Ordine and limited to current rows. The grid shows it, the
   ''' move buttons renumber it and btnOK_Click copies it, so its order is the saved order.
   ''' </summary>
   Private dvValoriCombo As New DataView
   ''' <summary>
   ''' Private copy of a table field's sub-field rows, plus blank rows for new ones. It has the
   ''' catalogue table's columns in the same order, which the index-based copies in both directions
   ''' rely on.
   ''' </summary>
   Private ReadOnly dtCampiTabella As New DataTable
   ''' <summary>
   ''' Sub-field definitions keyed by the table field's code, "T" and the sub-field's Codice, so
   ''' field F3 with sub-field 2 gives F3T2. A nested instance receives the parent's dictionary
   ''' object and edits it in place.
   ''' </summary>
   Public dtDefinizioniCampo_Tabella As New Dictionary(Of String, DataTable)
   ''' <summary>
   ''' The definitions the settings are read from: in the nested mode the sub-fields' ones just
   ''' edited, otherwise the catalogue's.
   ''' </summary>
   Private ReadOnly Property Definizioni As Dictionary(Of String, DataTable)
      Get
         ' Any FormChiamante other than "TABELLA_CAMPI" reads from the catalogue here.
         Return If(FormChiamante = "TABELLA_CAMPI", dtDefinizioniCampo_Tabella, GestioneCatalogoStruttura.dtDefinizioniCampo)
      End Get
   End Property
   ''' <summary>
   ''' Set once the user changes a control's text, a sub-field's name or type, the Ordina mark or a
   ''' nested definition. Nothing in this form resets it.
   ''' </summary>
   Private bModifica As Boolean

   Private _bSeleziona As Boolean
   ''' <summary>
   ''' True only after btnOK_Click has written the definition. A parent instance reads it after
   ''' ShowDialog to tell an OK apart from a cancel or a closed window.
   ''' </summary>
   Public Property bSeleziona() As Boolean
      Get
         Return _bSeleziona
      End Get
      Set(ByVal value As Boolean)
         _bSeleziona = value
      End Set
   End Property

   ''' <summary>
   ''' Builds the form from the inputs. It places fixed rows for the name and the type, then the
   ''' type's own controls, then the two buttons. Each control is placed by row and column index and
   ''' filled from the definition. Types with no case below, such as date, check or file, get only
   ''' the name, the type and the buttons.
   ''' </summary>
   Private Sub DefinizioneCampo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' Pos1_Riga and Pos1_Colonna track the next free slot inside panelRow2, so the optional
      ' checkboxes pack from left to right. Pos2_Riga tracks the next free row of the form for the
      ' panels below.
      Dim Pos1_Riga, Pos1_Colonna As Integer
      Dim Pos2_Riga As Integer

      AddHandler gridCampo.BeforeColUpdate, AddressOf gridCampo_BeforeColUpdate
      AddHandler gridCampo.KeyPress, AddressOf gridCampo_KeyPress
      AddHandler gridCampo.ButtonClick, AddressOf gridCampo_ButtonClick
      AddHandler btnOK.Click, AddressOf btnOK_Click
      AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

      Me.Visible = False

      '****** CONFIGURAZIONE OBJ STANDARD *************
      With ConfigurazioniSoftware
         ' DefinizioneObjStd runs before any control is added. The captions below come from the
         ' same configuration object's language table.
         .DefinizioneObjStd(Me, "")
         Me.Text = .DescrizioniInLingua(41) 'Definizione campo
      End With

      With tlbBtnHelp
         .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
         .Image = ConfigurazioniSoftware.ToolbarImageList.Item("HELP")
      End With
      tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
      AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
      Me.Controls.Add(tlbStandard)
      '*************************************************

      '****** CALCOLO POSIZIONE ********************
      With lblCampo
         .IndiceDescrizione = 24 'Campo
         .PosizioneRiga = 1
         .PosizioneColonna = 1
         Me.Controls.Add(lblCampo)
      End With
      With txtCampo
         .PosizioneRiga = lblCampo.PosizioneRiga
         .PosizioneColonna = 2
         .AutoSize = False
         .Text = CampoNome
         ' Widths scale with the global screen factor, so at a factor of 1.5 the name box is 750
         ' pixels wide.
         .Width = 500 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
         .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
         Me.Controls.Add(txtCampo)
      End With

      With lblTipo
         .IndiceDescrizione = GenericheDescrizione.Tipo
         .PosizioneRiga = lblCampo.PosizioneRiga + 1
         .PosizioneColonna = lblCampo.PosizioneColonna
         Me.Controls.Add(lblTipo)
      End With
      With txtTipo
         .PosizioneRiga = lblTipo.PosizioneRiga
         .PosizioneColonna = txtCampo.PosizioneColonna
         .AutoSize = False
         .Text = CampoTipoDescrizione
         .Width = 300 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
         .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
         Me.Controls.Add(txtTipo)
      End With

      ' Default slot for the hide-typing checkbox: the first column of panelRow2, used when
      ' nothing comes before it.
      Pos1_Riga = 1
      Pos1_Colonna = 1
      ' Text and combo share one layout, while number, drop-down combo and table each have their
      ' own.
      Select Case CampoTipoCodice
         Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoCombo.Codice
            With lblCaratteriMax
               .IndiceDescrizione = 44 'Caratteri max
               .PosizioneRiga = lblTipo.PosizioneRiga + 1
               .PosizioneColonna = lblCampo.PosizioneColonna
               Me.Controls.Add(lblCaratteriMax)
            End With
            With txtCaratteriMax
               .PosizioneRiga = lblCaratteriMax.PosizioneRiga
               .PosizioneColonna = txtCampo.PosizioneColonna
               .DataField = "CaratteriMax"
               ' The catalogue mode reads the stored length directly. The nested mode reads it
               ' only if the sub-field definition has a CaratteriMax column, so a definition
               ' without that column leaves the box empty. Both paths expect the entry to exist,
               ' because the Dictionary indexer throws KeyNotFoundException on a missing key. The
               ' parent creates the nested entry before it opens this form.
               If FormChiamante = "CONFIGURA_CAMPI" Then
                  .Definisci_Limiti(99999, 0, 0)
                  .Text = GestioneCatalogoStruttura.dtDefinizioniCampo.Item(CampoCodice).Rows(0).Item(.DataField).ToString
               Else
                  .Definisci_Limiti(9999, 0, 0)
                  If dtDefinizioniCampo_Tabella.Item(CampoCodice).Columns.Contains(.DataField) = True Then
                     .Text = dtDefinizioniCampo_Tabella.Item(CampoCodice).Rows(0).Item(.DataField).ToString
                  End If
               End If
               Me.Controls.Add(txtCaratteriMax)
            End With
            ' panelRow2 sits in the row after the length box. It is a borderless container whose
            ' inner controls use their own rows and columns, starting at 1.
            Pos2_Riga = lblCaratteriMax.PosizioneRiga
            With panelRow2
               .PosizioneRiga = Pos2_Riga + 1
               .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden
               .Tag = "NOBORDER-SPACEMIN"
               Me.Controls.Add(panelRow2)
            End With
            ' Max rows and the no-duplicates flag appear only for text fields in the catalogue
            ' mode. A combo field or a nested text field skips them, and the hide-typing checkbox
            ' takes the first slot.
            If CampoTipoCodice = GestioneCatalogoStruttura.TipoTesto.Codice AndAlso FormChiamante = "CONFIGURA_CAMPI" Then
               With lblRigheMax
                  .IndiceDescrizione = 45 'Righe max
                  ' Same row as the length box. No column is set because ConfiguraOggetti places
                  ' this pair to the right of txtCaratteriMax in pixels.
                  .PosizioneRiga = lblCaratteriMax.PosizioneRiga
                  Me.Controls.Add(lblRigheMax)
               End With
               With txtRigheMax
                  .PosizioneRiga = lblRigheMax.PosizioneRiga
                  .DataField = "RigheMax"
                  .Definisci_Limiti(10, 0, 0)
                  .Text = GestioneCatalogoStruttura.dtDefinizioniCampo.Item(CampoCodice).Rows(0).Item(.DataField).ToString
                  Me.Controls.Add(txtRigheMax)
               End With

               Pos2_Riga = lblRigheMax.PosizioneRiga
               panelRow2.PosizioneRiga = Pos2_Riga + 1

               With lblNonConsentireDublicati
                  .PosizioneRiga = 1
                  .PosizioneColonna = 1
                  .IndiceDescrizione = 755 '755 Non consentire duplicati
                  panelRow2.Controls.Add(lblNonConsentireDublicati)
               End With
               With chkNonConsentireDublicati
                  .PosizioneRiga = lblNonConsentireDublicati.PosizioneRiga
                  .PosizioneColonna = lblNonConsentireDublicati.PosizioneColonna + 1
                  .DataField = "NoDuplicati"
                  ' A definition saved before this column existed leaves the box unchecked.
                  If GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns.Contains(.DataField) = True Then
                     .Checked = CBool(GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0).Item(.DataField))
                  End If
                  panelRow2.Controls.Add(chkNonConsentireDublicati)
               End With
               ' Moves the next free slot past this pair, so the hide-typing label lands in column
               ' 3 and its checkbox in column 4.
               Pos1_Riga = chkNonConsentireDublicati.PosizioneRiga
               Pos1_Colonna = chkNonConsentireDublicati.PosizioneColonna + 1
            End If
            With lblNascondiDigitazione
               .PosizioneRiga = Pos1_Riga
               .PosizioneColonna = Pos1_Colonna
               .IndiceDescrizione = 809 'Nascondi digitazione
               panelRow2.Controls.Add(lblNascondiDigitazione)
            End With
            With chkNascondiDigitazione
               .PosizioneRiga = lblNascondiDigitazione.PosizioneRiga
               .PosizioneColonna = lblNascondiDigitazione.PosizioneColonna + 1
               .DataField = "NoDigit"
               ' Read through Definizioni, so this flag follows the mode. A missing entry or
               ' column leaves it unchecked.
               If Definizioni.ContainsKey(CampoCodice) = True Then
                  If Definizioni(CampoCodice).Columns.Contains(.DataField) = True Then
                     .Checked = CBool(Definizioni(CampoCodice).Rows(0).Item(.DataField))
                  End If
               End If
               panelRow2.Controls.Add(chkNascondiDigitazione)
            End With
            ' Next form row after panelRow2, where the web panel goes when HasSearchFromWeb is
            ' set.
            Pos2_Riga = panelRow2.PosizioneRiga + 1

            'TESTO CHE ACCETTA SOLO I RISULTATI DELLE RICERCHE SU WEB
            If HasSearchFromWeb = True Then
               With panelRow3
                  .PosizioneRiga = Pos2_Riga
                  .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden
                  .Tag = "NOBORDER-SPACEMIN"
                  Me.Controls.Add(panelRow3)
               End With

               With lblWebCampo
                  .PosizioneRiga = 1
                  .PosizioneColonna = 1
                  .IndiceDescrizione = 836 ' Campo WEB 
                  panelRow3.Controls.Add(lblWebCampo)
               End With
               With txtWebCampo
                  .PosizioneRiga = lblWebCampo.PosizioneRiga
                  .PosizioneColonna = lblWebCampo.PosizioneColonna + 1
                  .DataField = "WebCampo"
                  ' 15% of the screen's width: 288 pixels on a 1920-pixel screen.
                  .Width = My.Computer.Screen.Bounds.Width * 0.15
                  ' Read from the catalogue only, and both the entry and the column are optional.
                  If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CampoCodice) = True Then
                     If GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns.Contains(.DataField) = True Then
                        .Text = GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0).Item(.DataField).ToString
                     End If
                  End If
                  panelRow3.Controls.Add(txtWebCampo)
               End With
               Pos2_Riga = panelRow3.PosizioneRiga + 1
            End If
         ' Number fields show the maximum value and the decimals on one row. panelRow2 follows,
         ' with no-duplicates and show-total in the catalogue mode and then hide-typing.
         Case GestioneCatalogoStruttura.TipoNumero.Codice
            With lblValoreMax
               .IndiceDescrizione = 57 'Valore max
               .PosizioneRiga = lblTipo.PosizioneRiga + 1
               .PosizioneColonna = lblCampo.PosizioneColonna
               Me.Controls.Add(lblValoreMax)
            End With
            With txtValoreMax
               .PosizioneRiga = lblValoreMax.PosizioneRiga
               .PosizioneColonna = txtCampo.PosizioneColonna
               .DataField = "ValoreMax"
               .Definisci_Limiti(999999999, 0, 0)
               ' A field with no definition yet shows the control's own Maximum as its starting
               ' value.
               If Definizioni.ContainsKey(CampoCodice) = True Then
                  .Text = Definizioni.Item(CampoCodice).Rows(0).Item(.DataField).ToString
               Else
                  .Text = .Maximum.ToString
               End If
               Me.Controls.Add(txtValoreMax)
            End With
            With lblDecimaliMax
               .IndiceDescrizione = 58 'Decimali max
               .PosizioneRiga = lblValoreMax.PosizioneRiga
               Me.Controls.Add(lblDecimaliMax)
            End With
            With txtDecimaliMax
               .PosizioneRiga = lblDecimaliMax.PosizioneRiga
               .DataField = "DecimaliMax"
               .Definisci_Limiti(9, 0, 0)
               ' Unlike the maximum value, the decimals are read with the indexer in both modes,
               ' so the entry must exist.
               If FormChiamante = "CONFIGURA_CAMPI" Then
                  .Text = GestioneCatalogoStruttura.dtDefinizioniCampo.Item(CampoCodice).Rows(0).Item(.DataField).ToString
               Else
                  .Text = dtDefinizioniCampo_Tabella.Item(CampoCodice).Rows(0).Item(.DataField).ToString
               End If
               Me.Controls.Add(txtDecimaliMax)
            End With
            Pos2_Riga = lblDecimaliMax.PosizioneRiga

            With panelRow2
               .PosizioneRiga = Pos2_Riga + 1
               .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden
               .Tag = "NOBORDER-SPACEMIN"
               Me.Controls.Add(panelRow2)
            End With
            ' In the catalogue mode the checkboxes fill slots 1–2, 3–4 and 5–6 of panelRow2. In
            ' the nested mode only hide-typing appears, in slots 1–2.
            If FormChiamante = "CONFIGURA_CAMPI" Then
               With lblNonConsentireDublicati
                  .PosizioneRiga = Pos1_Riga
                  .PosizioneColonna = 1
                  .IndiceDescrizione = 755 '755 Non consentire duplicati
                  panelRow2.Controls.Add(lblNonConsentireDublicati)
               End With
               With chkNonConsentireDublicati
                  .PosizioneRiga = lblNonConsentireDublicati.PosizioneRiga
                  .PosizioneColonna = lblNonConsentireDublicati.PosizioneColonna + 1
                  .DataField = "NoDuplicati"
                  If GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns.Contains(.DataField) = True Then
                     .Checked = CBool(GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0).Item(.DataField))
                  End If
                  panelRow2.Controls.Add(chkNonConsentireDublicati)
               End With
               Pos1_Riga = chkNonConsentireDublicati.PosizioneRiga
               Pos1_Colonna = chkNonConsentireDublicati.PosizioneColonna + 1
               With lblMostraTotale
                  .PosizioneRiga = Pos1_Riga
                  .PosizioneColonna = Pos1_Colonna
                  .IndiceDescrizione = 811 '811 Mostra Totale
                  panelRow2.Controls.Add(lblMostraTotale)
               End With
               With chkMostraTotale
                  .PosizioneRiga = lblMostraTotale.PosizioneRiga
                  .PosizioneColonna = lblMostraTotale.PosizioneColonna + 1
                  .DataField = "ShowTotal"
                  If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CampoCodice) = True Then
                     If GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns.Contains(.DataField) = True Then
                        .Checked = CBool(GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0).Item(.DataField))
                     End If
                  End If
                  panelRow2.Controls.Add(chkMostraTotale)
               End With
               Pos1_Riga = chkMostraTotale.PosizioneRiga
               Pos1_Colonna = chkMostraTotale.PosizioneColonna + 1
            End If
            With lblNascondiDigitazione
               .PosizioneRiga = Pos1_Riga
               .PosizioneColonna = Pos1_Colonna
               .IndiceDescrizione = 809 'Nascondi digitazione
               panelRow2.Controls.Add(lblNascondiDigitazione)
            End With
            With chkNascondiDigitazione
               .PosizioneRiga = lblNascondiDigitazione.PosizioneRiga
               .PosizioneColonna = lblNascondiDigitazione.PosizioneColonna + 1
               .DataField = "NoDigit"
               If Definizioni.ContainsKey(CampoCodice) = True Then
                  If Definizioni(CampoCodice).Columns.Contains(.DataField) = True Then
                     .Checked = CBool(Definizioni(CampoCodice).Rows(0).Item(.DataField))
                  End If
               End If
               panelRow2.Controls.Add(chkNascondiDigitazione)
            End With
            Pos2_Riga = panelRow2.PosizioneRiga + 1

         ' Drop-down combos show an editable value list instead of single settings.
         ' DefinizioneGrid_Combo builds it below lblGrid.
         Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
            With lblGrid
               .IndiceDescrizione = 47 'Lista valori
               .PosizioneRiga = lblTipo.PosizioneRiga + 1
               .PosizioneColonna = lblCampo.PosizioneColonna
               Me.Controls.Add(lblGrid)
            End With

            DefinizioneGrid_Combo()
         ' Table fields show the sub-field grid. DefinizioneGrid_Tabella builds it and copies the
         ' sub-field definitions.
         Case GestioneCatalogoStruttura.TipoTabella.Codice
            With lblGrid
               .IndiceDescrizione = GenericheDescrizione.Campi
               .PosizioneRiga = lblTipo.PosizioneRiga + 1
               .PosizioneColonna = lblCampo.PosizioneColonna
               Me.Controls.Add(lblGrid)
            End With

            DefinizioneGrid_Tabella()
      End Select

      btnOK.IndiceDescrizione = 46
      Me.Controls.Add(btnOK)
      btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
      Me.Controls.Add(btnAnnulla)
      '****************************************************

      ConfiguraOggetti()
   End Sub

   ''' <summary>
   ''' Enter is turned into Tab, so it moves focus the way Tab does. For other keys, until bModifica
   ''' is set, each key outside the grid compares the active control's text with its stored old
   ''' value, both trimmed and upper-cased. A change only in letter case or in surrounding spaces
   ''' therefore does not count as a change.
   ''' </summary>
   Private Sub DefinizioneCampo_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
      If e.KeyChar = Chr(13) Then
         SendKeys.Send(vbTab)
      ElseIf bModifica = False Then
         If TypeOf Me.ActiveControl Is MyDataGrid = False Then
            If MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
               bModifica = True
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' The help key opens the same help topic as the toolbar button.
   ''' </summary>
   Private Sub DefinizioneCampo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
      If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
         FunzioniToolbar("HELP")
      End If
   End Sub

   '==============================================================================================================
   '   BOTTONI
   '==============================================================================================================
   Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      ' Closing here leaves bSeleziona False. The catalogue stays as it was, since edits so far
      ' live only in controls and private copies.
      Me.Close()
   End Sub

   '==============================================================================================================
   '   FUNZIONI GENERICHE
   '==============================================================================================================
   Private Sub ConfiguraOggetti()
      ' The placements below read Left, Top, Width and Height as they stand after this call, so
      ' the call must come first.
      ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

      Dim Top2 As Integer
      Dim LeftMax As Integer

      ' Nothing gives 0 for an Integer, and types with no case below keep that value.
      Top2 = Nothing
      LeftMax = txtCampo.Left + txtCampo.Width
      If LeftMax < txtTipo.Left + txtTipo.Width Then LeftMax = txtTipo.Left + txtTipo.Width

      Select Case CampoTipoCodice
         Case GestioneCatalogoStruttura.TipoTesto.Codice
            ' Text fields put the max-rows pair 20 scaled pixels to the right of the length box.
            ' The width check below then widens the form to cover it.
            lblRigheMax.Left = txtCaratteriMax.Left + txtCaratteriMax.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            txtRigheMax.Left = lblRigheMax.Left + lblRigheMax.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

            Top2 = panelRow2.Top + panelRow2.Height
            ' When the web panel is shown, the buttons go under panelRow3 instead of panelRow2.
            If HasSearchFromWeb = True Then Top2 = panelRow3.Top + panelRow3.Height
            If LeftMax < txtRigheMax.Left + txtRigheMax.Width Then LeftMax = txtRigheMax.Left + txtRigheMax.Width

         Case GestioneCatalogoStruttura.TipoNumero.Codice
            lblDecimaliMax.Left = txtValoreMax.Left + txtValoreMax.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            txtDecimaliMax.Left = lblDecimaliMax.Left + lblDecimaliMax.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

            Top2 = panelRow2.Top + panelRow2.Height
            If LeftMax < txtDecimaliMax.Left + txtDecimaliMax.Width Then LeftMax = txtDecimaliMax.Left + txtDecimaliMax.Width

         Case GestioneCatalogoStruttura.TipoCombo.Codice
            Top2 = panelRow2.Top + panelRow2.Height
            If HasSearchFromWeb = True Then Top2 = panelRow3.Top + panelRow3.Height
            If LeftMax < txtCaratteriMax.Left + txtCaratteriMax.Width Then LeftMax = txtCaratteriMax.Left + txtCaratteriMax.Width

         Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
            btnOrdineUP.Left = gridCampo.Left + gridCampo.Width + (15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            ' Stacks UP, DW and A -> Z beside the grid. With the grid's top at 100, a height of
            ' 300, buttons 30 high and factor 1, UP goes to (400 − 60 + 10) / 2 = 175, DW to 175 +
            ' 30 + 10 = 215 and A -> Z to 215 + 30 + 25 = 270.
            btnOrdineUP.Top = ((gridCampo.Top + gridCampo.Height - (btnOrdineUP.Height * 2) + (10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)) / 2)
            btnOrdineDW.Left = btnOrdineUP.Left
            btnOrdineDW.Top = btnOrdineUP.Top + btnOrdineUP.Height + (10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnOrdineAlfabetico.Left = btnOrdineUP.Left
            btnOrdineAlfabetico.Top = btnOrdineDW.Top + btnOrdineDW.Height + (25 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            Top2 = gridCampo.Top + gridCampo.Height
            If LeftMax < gridCampo.Left + gridCampo.Width Then LeftMax = gridCampo.Left + gridCampo.Width

         Case GestioneCatalogoStruttura.TipoTabella.Codice
            Top2 = gridCampo.Top + gridCampo.Height

            If LeftMax < gridCampo.Left + gridCampo.Width Then LeftMax = gridCampo.Left + gridCampo.Width
      End Select

      btnAnnulla.Top = Top2 + (20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
      btnAnnulla.Left = LeftMax - btnAnnulla.Width
      btnOK.Top = btnAnnulla.Top
      btnOK.Left = btnAnnulla.Left - btnOK.Width - (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

      ' Width adds a 20-pixel margin to the right of Annulla, and Height adds 45 pixels below it,
      ' both scaled.
      Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
      Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

      ' A background image is applied only when a file name is configured and that file exists.
      If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
         Me.BackgroundImage = System.Drawing.Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
      End If

      ' Keeps the toolbar's tooltip pinned to the form's right edge and as tall as the toolbar,
      ' now that the form's width is known.
      tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
      tlbStandard.ToolTip.Height = tlbStandard.Height

      CenterToScreen()
   End Sub

   '==============================================================================================================
   '   GRID
   '==============================================================================================================
   Private Sub DefinizioneGrid_Combo()
      Dim x As Integer
      Dim dr As DataRow

      '******** Colonne della griglia ********
      With gridCampo_Combo_colCodice
         ' Codice is hidden but kept for each value. btnOK_Click gives one to rows added in the
         ' grid.
         .DataField = "Codice"
         .Visibile = False
      End With
      With gridCampo_Combo_colValori
         .IndiceDescrizione = 48 'Valore
         .DataField = "Valore"
         .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
         .Width = 250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
      End With

      '******** Definizioni della griglia *************
      With gridCampo
         .PosizioneRiga = lblGrid.PosizioneRiga
         .PosizioneColonna = txtCampo.PosizioneColonna
         .AllowDelete = True ' permette la cancellazione nella griglia incorporata
         .MaxRow = 15
         .Columns.Add(gridCampo_Combo_colCodice)
         .Columns.Add(gridCampo_Combo_colValori)
         Me.Controls.Add(gridCampo)
      End With
      '*****************************************************

      '******** TRASCRIVO IL CONTENUTO DEL CAMPO SELEZIONATO IN UNA DATATABLE LOCALE ********
      If Definizioni.ContainsKey(CampoCodice) = True Then
         With dtValoriCombo
            For Each dctemp As DataColumn In Definizioni(CampoCodice).Columns
               .Columns.Add(dctemp.ToString, dctemp.DataType)
            Next

            For Each drTemp As DataRow In Definizioni(CampoCodice).Rows
               dr = .Rows.Add()
               For x = 0 To .Columns.Count - 1
                  dr.Item(x) = drTemp.Item(x)
               Next
            Next
         End With
      Else
         ' A field with no definition yet starts from the standard empty layout for drop-down
         ' combos, named after the field's code.
         GestioneCatalogoStruttura.GeneraCampiStandard(dtValoriCombo, "COMBO DROPDOWN")
         dtValoriCombo.TableName = CampoCodice
      End If

      ' A stored table that already carries an Ordine column keeps it, and the renumbering below
      ' overwrites its values.
      If dtValoriCombo.Columns.Contains("Ordine") = False Then
         dtValoriCombo.Columns.Add("Ordine", GetType(Integer))
      End If
      ' Numbers the rows 1, 2, 3… in table order, so three stored values get 1, 2 and 3 and the
      ' view sorted on Ordine matches the stored order.
      x = 1
      For Each drTemp As DataRow In dtValoriCombo.Rows
         drTemp.Item("Ordine") = x
         x = x + 1
      Next
      ' CurrentRows hides deleted rows, so a value deleted in the grid drops out of the view and
      ' therefore out of what btnOK_Click saves.
      dvValoriCombo = New DataView(dtValoriCombo, String.Empty, "Ordine", DataViewRowState.CurrentRows)

      gridCampo.SetDataBinding(dvValoriCombo, String.Empty, True)
      '***********************************************************************************

      With btnOrdineUP
         .AutoSize = True
         .Image = ConfigurazioniSoftware.imlOrdina.Images.Item("UP")
         Me.Controls.Add(btnOrdineUP)
      End With
      With btnOrdineDW
         .AutoSize = True
         .Image = ConfigurazioniSoftware.imlOrdina.Images.Item("DW")
         Me.Controls.Add(btnOrdineDW)
      End With
      With btnOrdineAlfabetico
         .AutoSize = True
         .Text = "A -> Z"
         Me.Controls.Add(btnOrdineAlfabetico)
      End With

      ' Both move buttons share one handler, which tells them apart by sender.
      AddHandler btnOrdineUP.Click, AddressOf btnOrdine_Click
      AddHandler btnOrdineDW.Click, AddressOf btnOrdine_Click
      AddHandler btnOrdineAlfabetico.Click, AddressOf btnOrdineAlfabetico_Click
   End Sub

   ''' <summary>
   ''' Builds the sub-field grid for a table field: a hidden code, the name, a type picked from a
   ''' fixed list, the Ordina flag and a Caratteristiche button on each row. It copies the stored
   ''' sub-field rows into dtCampiTabella and each stored sub-field definition into
   ''' dtDefinizioniCampo_Tabella, then pads the grid to ten rows. It expects a catalogue entry for
   ''' CampoCodice, since every access goes through the Dictionary indexer.
   ''' </summary>
   Private Sub DefinizioneGrid_Tabella()
      Dim c1ValoreTesto As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreNumero As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreData As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreComboDropDown As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreCombo As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreCheck As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreFile As New C1.Win.C1TrueDBGrid.ValueItem
      Dim Riga As Integer
      Dim dr As DataRow

      With gridCampo_Tabella_colCodice
         .DataField = "Codice"
         .Visibile = False
      End With
      With gridCampo_Tabella_colDescrizione
         .IndiceDescrizione = GenericheDescrizione.Nome
         .DataField = "Descrizione"
         .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
         .Width = 300 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
      End With
      With gridCampo_Tabella_colCaratteristiche
         .IndiceDescrizione = GenericheDescrizione.Caratteristiche
         .Allineamento = MyDataGridTextColumn.valAllineamento.Centro
         .ButtonStyle = True
         ' Locked so the cell cannot be typed into. The button is what gridCampo_ButtonClick
         ' reacts to.
         .Locked = True
         .Width = 150 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
      End With

      '******** Definizioni della griglia *************
      With gridCampo
         .PosizioneRiga = lblGrid.PosizioneRiga
         .PosizioneColonna = txtCampo.PosizioneColonna
         ' Rows can be neither added nor deleted in the grid, so the blank rows added below are
         ' the only room for new sub-fields.
         .AllowDelete = False
         .AllowAddNew = False
         .VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.OutlookStyle
         .MaxRow = 10
         .Columns.Add(gridCampo_Tabella_colCodice)
         .Columns.Add(gridCampo_Tabella_colDescrizione)
         .Columns.Add(gridCampo_Tabella_colTipo)
         .Columns.Add(gridCampo_Tabella_colOrdine)
         .Columns.Add(gridCampo_Tabella_colCaratteristiche)
         .Splits.Item(0).DisplayColumns.Item(gridCampo_Tabella_colCaratteristiche).ButtonAlways = True
         .Splits.Item(0).DisplayColumns.Item(gridCampo_Tabella_colCaratteristiche).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images("APRI")

         Me.Controls.Add(gridCampo)
      End With
      '*****************************************************

      With c1ValoreTesto
         .Value = GestioneCatalogoStruttura.TipoTesto.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Testo)
      End With
      With c1ValoreNumero
         .Value = GestioneCatalogoStruttura.TipoNumero.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Numero)
      End With
      With c1ValoreData
         .Value = GestioneCatalogoStruttura.TipoData.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Data)
      End With
      With c1ValoreCombo
         .Value = GestioneCatalogoStruttura.TipoCombo.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Combo)
      End With
      With c1ValoreComboDropDown
         .Value = GestioneCatalogoStruttura.TipoComboDropDown.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.ComboDropDown)
      End With
      With c1ValoreCheck
         .Value = GestioneCatalogoStruttura.TipoCheck.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Check)
      End With
      With c1ValoreFile
         .Value = GestioneCatalogoStruttura.TipoFile.Codice
         .DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.File)
      End With
      With gridCampo_Tabella_colTipo
         .IndiceDescrizione = 53 'Tipo
         .DataField = "Tipo"
         With .ValueItems
            .Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
            .Values.Add(c1ValoreTesto)
            .Values.Add(c1ValoreNumero)
            .Values.Add(c1ValoreData)
            .Values.Add(c1ValoreCombo)
            .Values.Add(c1ValoreComboDropDown)
            .Values.Add(c1ValoreCheck)
            .Values.Add(c1ValoreFile)
            ' Translate shows each stored type code as its description in the user's language,
            ' while the cell keeps the code.
            .Translate = True
         End With
         .Width = 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
      End With

      ' Ordina values are the strings "True" and "False", displayed as on and off images.
      Dim c1ValoreTrue As New C1.Win.C1TrueDBGrid.ValueItem
      Dim c1ValoreFalse As New C1.Win.C1TrueDBGrid.ValueItem
      c1ValoreTrue.Value = "True"
      c1ValoreTrue.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
      c1ValoreFalse.Value = "False"
      c1ValoreFalse.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
      With gridCampo_Tabella_colOrdine
         .IndiceDescrizione = 72 '72 Ordina
         .DataField = "Ordina"
         .ValueItems.Values.Add(c1ValoreTrue)
         .ValueItems.Values.Add(c1ValoreFalse)
      End With

      '******** TRASCRIVO IL CONTENUTO DEL CAMPO SELEZIONATO IN UNA DATATABLE LOCALE ********
      With dtCampiTabella
         For Each dctemp As DataColumn In GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns
            .Columns.Add(dctemp.ToString, dctemp.DataType)
         Next

         ' Counts the stored rows so the padding loop below knows how many blank rows to add.
         Dim IndiceRiga As Integer = 0
         '******** GENERAZIONE RIGHE PRESENTI ********
         For Each drTemp As DataRow In GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows
            dr = .Rows.Add()
            IndiceRiga += 1

            '******** Parte dedicata a creare/leggere eventuale tabella con definizione del singolo campo della tabella *******
            Dim TabellaTemporanea As DataTable
            ' Key of this sub-field's own definition, such as F3T2 for field F3 and sub-field 2.
            ' The grid handlers and btnOK_Click use the same scheme.
            Dim CodiceTemporaneo As String = CampoCodice & "T" & drTemp.Item("Codice").ToString

            ' Only sub-fields with stored settings are copied here. The others get defaults later,
            ' when their button is clicked or when OK is pressed.
            If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CodiceTemporaneo) = True Then
               TabellaTemporanea = New DataTable
               With TabellaTemporanea
                  For Each dctemp As DataColumn In GestioneCatalogoStruttura.dtDefinizioniCampo(CodiceTemporaneo).Columns
                     .Columns.Add(dctemp.ToString, dctemp.DataType)
                  Next

                  Dim drTabTemp As DataRow
                  For Each drTemp_Scorri As DataRow In GestioneCatalogoStruttura.dtDefinizioniCampo(CodiceTemporaneo).Rows
                     drTabTemp = .Rows.Add()
                     For x As Integer = 0 To .Columns.Count - 1
                        drTabTemp.Item(x) = drTemp_Scorri.Item(x)
                     Next
                  Next
                  .TableName = CodiceTemporaneo
               End With
               ' Dictionary.Add throws on a key that is already present, so this relies on the
               ' dictionary starting without this field's sub-field entries.
               dtDefinizioniCampo_Tabella.Add(CodiceTemporaneo, TabellaTemporanea)
            End If
            '***************************************************

            For x As Integer = 0 To dtCampiTabella.Columns.Count - 1
               ' Copies cells by index, relying on dtCampiTabella having been built from this same
               ' catalogue table.
               dr.Item(x) = drTemp.Item(x)

               ' The DBNull test comes first because CBool on DBNull throws. When several rows are
               ' marked, the last one read is the one tracked.
               If dtCampiTabella.Columns.Item(x).ColumnName.ToUpper = "ORDINA" AndAlso drTemp.Item(x) IsNot System.DBNull.Value AndAlso CBool(drTemp.Item(x)) = True Then
                  Tabella_CampoOrdine = dr
               End If
            Next
         Next

         ' Pads the table to ten rows. Each blank row gets the code after the greatest one so it
         ' already has a key of its own if a type is chosen. With four stored rows coded 1 to 4,
         ' rows with codes 5 to 10 are added; with 1, 2, 4 and 5, codes 6 to 11. With ten or more
         ' rows, none are added.
         For Riga = IndiceRiga + 1 To 10
            dr = .Rows.Add()
            dr.Item("Codice") = Val(.Compute("MAX(Codice)", String.Empty).ToString) + 1
         Next
      End With
      '***********************************************************************************

      gridCampo.SetDataBinding(dtCampiTabella, String.Empty, True)
   End Sub

   ''' <summary>
   ''' Toolbar help button, which takes the same path as the help key.
   ''' </summary>
   Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
      FunzioniToolbar("HELP")
   End Sub

   ''' <summary>
   ''' Controlla l'evento sui bottoni di toolbar
   ''' </summary>
   ''' <param name="CodiceFunzione">dà il codice della funzione associata al bottone</param>
   ''' <remarks></remarks>
   Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
      ' Only HELP is handled, and any other code does nothing. The help topic name follows the
      ' user's language: the Italian topic for Italian, the English one for any other language.
      Select Case CodiceFunzione
         Case "HELP"
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
               ConfigurazioniSoftware.Help_Avvia("Configura Archivio")
            Else
               ConfigurazioniSoftware.Help_Avvia("File Configuration")
            End If
      End Select

   End Sub

   ''' <summary>
   ''' Runs when a cell edit is committed, and name or type edits mark the form as changed. The
   ''' definition key comes from the row's hidden Codice, which every row has, whether stored or
   ''' added as padding.
   ''' </summary>
   Private Sub gridCampo_BeforeColUpdate(sender As Object, e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs)
      If e.Column.DataColumn Is gridCampo_Tabella_colDescrizione OrElse e.Column.DataColumn Is gridCampo_Tabella_colTipo Then
         bModifica = True

         If e.Column.DataColumn Is gridCampo_Tabella_colTipo Then
            Dim CodiceTemporaneo As String = CampoCodice & "T" & gridCampo_Tabella_colCodice.Value.ToString

            ' A type change replaces the definition with the defaults of the new type, as for a
            ' top-level field, so settings of the old type never reach the save.
            dtDefinizioniCampo_Tabella.Remove(CodiceTemporaneo)
            Dim TabellaTemporanea As New DataTable
            GestioneCatalogoStruttura.GeneraCampiStandard(TabellaTemporanea, gridCampo_Tabella_colTipo.Value.ToString)
            TabellaTemporanea.TableName = CodiceTemporaneo
            dtDefinizioniCampo_Tabella.Add(CodiceTemporaneo, TabellaTemporanea)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Swallows typed characters in the Tipo column, so a type can only be picked from its list of
   ''' seven values and never typed as free text.
   ''' </summary>
   Private Sub gridCampo_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
      If gridCampo.Columns.Item(gridCampo.Col) Is gridCampo_Tabella_colTipo Then
         e.Handled = True
      End If
   End Sub

   ''' <summary>
   ''' Handles the buttons in the sub-field grid, and a row must have a name first. A click in the
   ''' Ordina column moves the single order mark to this row. A click on Caratteristiche, for a row
   ''' whose type is set and is not check, date or file, opens a nested instance of this form on
   ''' that sub-field.
   ''' </summary>
   Private Sub gridCampo_ButtonClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs)
      Dim TabellaTemporanea As DataTable
      Dim DefinizioneCampo_Temp As DefinizioneCampo
      Dim CodiceTemporaneo As String

      If gridCampo_Tabella_colDescrizione.Text.Trim.Length = 0 OrElse gridCampo_Tabella_colDescrizione.Text Is DBNull.Value Then
         MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Definire_il_nome_del_Campo), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Else
         If e.Column.DataColumn Is gridCampo_Tabella_colOrdine Then
            ' Clearing the previously marked row first keeps at most one row marked for ordering.
            If Tabella_CampoOrdine IsNot Nothing Then
               Tabella_CampoOrdine.Item("Ordina") = False
            End If

            If gridCampo_Tabella_colOrdine.Value IsNot DBNull.Value AndAlso CBool(gridCampo_Tabella_colOrdine.Value) = True Then
               ' Takes the row of dtCampiTabella at the grid's current row index.
               Tabella_CampoOrdine = DirectCast(gridCampo.DataSource, DataTable).Rows.Item(gridCampo.Row)
            Else
               Tabella_CampoOrdine = Nothing
            End If

            bModifica = True
         ElseIf (e.Column.DataColumn Is gridCampo_Tabella_colTipo) OrElse (gridCampo_Tabella_colTipo.Value IsNot DBNull.Value) Then
            If gridCampo_Tabella_colTipo.Value IsNot DBNull.Value Then
               ' Check, date and file sub-fields have no settings of their own in this form, so
               ' their button does nothing.
               If gridCampo_Tabella_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoCheck.Codice _
                     AndAlso gridCampo_Tabella_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoData.Codice _
                     AndAlso gridCampo_Tabella_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoFile.Codice Then
                  If e.Column.DataColumn Is gridCampo_Tabella_colCaratteristiche Then
                     CodiceTemporaneo = CampoCodice & "T" & gridCampo_Tabella_colCodice.Value.ToString

                     ' A sub-field opened for the first time gets the standard layout for its
                     ' type, so the nested form finds an entry to read.
                     If dtDefinizioniCampo_Tabella.ContainsKey(CodiceTemporaneo) = False Then
                        TabellaTemporanea = New DataTable
                        GestioneCatalogoStruttura.GeneraCampiStandard(TabellaTemporanea, gridCampo_Tabella_colTipo.Value.ToString)
                        TabellaTemporanea.TableName = CodiceTemporaneo
                        dtDefinizioniCampo_Tabella.Add(CodiceTemporaneo, TabellaTemporanea)
                     End If

                     ' The nested instance shares this form's configuration, catalogue object and
                     ' sub-field dictionary. It runs in the "TABELLA_CAMPI" mode, so its OK writes
                     ' into that dictionary and not into the catalogue.
                     DefinizioneCampo_Temp = New DefinizioneCampo
                     DefinizioneCampo_Temp.ConfigurazioniSoftware = ConfigurazioniSoftware
                     DefinizioneCampo_Temp.FormChiamante = "TABELLA_CAMPI"
                     DefinizioneCampo_Temp.dtDefinizioniCampo_Tabella = dtDefinizioniCampo_Tabella
                     DefinizioneCampo_Temp.GestioneCatalogoStruttura = GestioneCatalogoStruttura
                     DefinizioneCampo_Temp.CampoCodice = CodiceTemporaneo
                     DefinizioneCampo_Temp.CampoNome = gridCampo_Tabella_colDescrizione.Text
                     DefinizioneCampo_Temp.CampoTipoCodice = gridCampo_Tabella_colTipo.Value.ToString
                     DefinizioneCampo_Temp.CampoTipoDescrizione = gridCampo_Tabella_colTipo.Text
                     DefinizioneCampo_Temp.ShowDialog()
                     If DefinizioneCampo_Temp.bSeleziona = True Then
                        ' The dictionary object was shared with the nested form, so its edits are
                        ' already visible here, and the assignment hands back the same object.
                        dtDefinizioniCampo_Tabella = DefinizioneCampo_Temp.dtDefinizioniCampo_Tabella
                     End If
                     DefinizioneCampo_Temp.Dispose()
                     DefinizioneCampo_Temp = Nothing

                     ' Set even when the nested form was cancelled.
                     bModifica = True
                  End If
               End If
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Writes the form back into the definition chosen by mode and type, then sets bSeleziona and
   ''' closes. Single-setting types write into row 0 of the field's table, first adding the entry
   ''' and any missing flag columns. Drop-down combos and table fields replace the stored rows as a
   ''' whole.
   ''' </summary>
   Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Dim drDefinizione As DataRow
      Dim TemporaneoTable As DataTable

      Select Case CampoTipoCodice
         Case GestioneCatalogoStruttura.TipoTesto.Codice
            If FormChiamante = "TABELLA_CAMPI" Then
               With dtDefinizioniCampo_Tabella
                  ' A new entry is created with one empty row, so the row read below exists. The
                  ' columns added here let older definitions take the newer flags.
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
               End With
               ' In the nested mode, an existing definition with no rows gets one here.
               If dtDefinizioniCampo_Tabella(CampoCodice).Rows.Count > 0 Then
                  drDefinizione = dtDefinizioniCampo_Tabella(CampoCodice).Rows(0)
               Else
                  drDefinizione = dtDefinizioniCampo_Tabella(CampoCodice).Rows.Add()
               End If
            Else
               With GestioneCatalogoStruttura.dtDefinizioniCampo
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDuplicati") = False Then
                     .Item(CampoCodice).Columns.Add("NoDuplicati", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("WebCampo") = False Then
                     .Item(CampoCodice).Columns.Add("WebCampo", GetType(String))
                  End If
               End With

               drDefinizione = GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0)

               ' The web box is written only when it was shown.
               If HasSearchFromWeb = True Then
                  drDefinizione.Item("WebCampo") = txtWebCampo.Text
               End If
            End If
            drDefinizione.Item("CaratteriMax") = txtCaratteriMax.Text
            drDefinizione.Item("NoDigit") = chkNascondiDigitazione.Checked

            ' Max rows and no-duplicates are written only in the catalogue mode, the only mode in
            ' which Load shows them for text.
            If FormChiamante = "CONFIGURA_CAMPI" Then
               drDefinizione.Item("RigheMax") = txtRigheMax.Text
               drDefinizione.Item("NoDuplicati") = chkNonConsentireDublicati.Checked
            End If

         Case GestioneCatalogoStruttura.TipoNumero.Codice
            If FormChiamante = "TABELLA_CAMPI" Then
               With dtDefinizioniCampo_Tabella
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDuplicati") = False Then
                     .Item(CampoCodice).Columns.Add("NoDuplicati", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
               End With
               drDefinizione = dtDefinizioniCampo_Tabella(CampoCodice).Rows(0)
            Else
               With GestioneCatalogoStruttura.dtDefinizioniCampo
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDuplicati") = False Then
                     .Item(CampoCodice).Columns.Add("NoDuplicati", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("ShowTotal") = False Then
                     .Item(CampoCodice).Columns.Add("ShowTotal", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("WebCampo") = False Then
                     .Item(CampoCodice).Columns.Add("WebCampo", GetType(String))
                  End If
               End With

               drDefinizione = GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0)
               ' Show-total is kept only in the catalogue, where its checkbox is shown.
               drDefinizione.Item("ShowTotal") = chkMostraTotale.Checked

               If HasSearchFromWeb = True Then
                  drDefinizione.Item("WebCampo") = txtWebCampo.Text
               End If
            End If

            drDefinizione.Item("ValoreMax") = txtValoreMax.Text
            drDefinizione.Item("DecimaliMax") = txtDecimaliMax.Text
            drDefinizione.Item("NoDuplicati") = chkNonConsentireDublicati.Checked
            drDefinizione.Item("NoDigit") = chkNascondiDigitazione.Checked

         Case GestioneCatalogoStruttura.TipoCombo.Codice
            If FormChiamante = "TABELLA_CAMPI" Then
               With dtDefinizioniCampo_Tabella
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDuplicati") = False Then
                     .Item(CampoCodice).Columns.Add("NoDuplicati", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
               End With
               drDefinizione = dtDefinizioniCampo_Tabella(CampoCodice).Rows(0)
            Else
               With GestioneCatalogoStruttura.dtDefinizioniCampo
                  If .ContainsKey(CampoCodice) = False Then
                     .Add(CampoCodice, New DataTable)
                     .Item(CampoCodice).Rows.Add()
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDuplicati") = False Then
                     .Item(CampoCodice).Columns.Add("NoDuplicati", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("NoDigit") = False Then
                     .Item(CampoCodice).Columns.Add("NoDigit", GetType(Boolean))
                  End If
                  If .Item(CampoCodice).Columns.Contains("WebCampo") = False Then
                     .Item(CampoCodice).Columns.Add("WebCampo", GetType(String))
                  End If
               End With

               drDefinizione = GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows(0)

               If HasSearchFromWeb = True Then
                  drDefinizione.Item("WebCampo") = txtWebCampo.Text
               End If
            End If
            drDefinizione.Item("CaratteriMax") = txtCaratteriMax.Text
            drDefinizione.Item("NoDuplicati") = chkNonConsentireDublicati.Checked
            drDefinizione.Item("NoDigit") = chkNascondiDigitazione.Checked

         Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
            ' Rows added in the grid have no Codice. Each gets the greatest code plus its position
            ' in the table, so no two values share a code: with values coded 1 and 3, a third row
            ' without one gets 6. The counter advances on every row, coded or not, deleted rows
            ' (kept as Deleted after the AcceptChanges of A -> Z) included.
            Dim Codice As Long = Val(dtValoriCombo.Compute("MAX(Codice)", String.Empty).ToString) + 1
            For Each drTemp As DataRow In dtValoriCombo.Rows
               If drTemp.RowState <> DataRowState.Deleted AndAlso drTemp.Item("Codice") Is DBNull.Value Then
                  drTemp.Item("Codice") = Codice
               End If
               Codice = Codice + 1
            Next

            ' The saved table is built from the sorted view, not from dtValoriCombo, so rows come
            ' out in Ordine order and deleted ones are left out. It takes every column of the
            ' copy, Ordine included, since the copy still has that column at this point.
            TemporaneoTable = New DataTable
            With TemporaneoTable
               For Each dctemp As DataColumn In dtValoriCombo.Columns
                  .Columns.Add(dctemp.ToString, dctemp.DataType)
               Next

               Dim drTemp As DataRow
               For Each drValoreCombo As DataRowView In dvValoriCombo
                  drTemp = .Rows.Add()
                  For x As Integer = 0 To .Columns.Count - 1
                     drTemp.Item(x) = drValoreCombo.Item(x)
                  Next
               Next

               .TableName = CampoCodice
            End With

            ' Ordine is dropped from the working copy only after the saved table has been built.
            dtValoriCombo.Columns.Remove("Ordine")

            ' The stored table is replaced, not merged, so values deleted in the grid disappear
            ' from the definition.
            If FormChiamante = "TABELLA_CAMPI" Then
               If dtDefinizioniCampo_Tabella.ContainsKey(CampoCodice) = True Then
                  dtDefinizioniCampo_Tabella.Remove(CampoCodice)
               End If
               dtDefinizioniCampo_Tabella.Add(CampoCodice, TemporaneoTable)
            Else
               If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CampoCodice) = True Then
                  GestioneCatalogoStruttura.dtDefinizioniCampo.Remove(CampoCodice)
               End If
               GestioneCatalogoStruttura.dtDefinizioniCampo.Add(CampoCodice, TemporaneoTable)
            End If

         Case GestioneCatalogoStruttura.TipoTabella.Codice
            Dim NewRow As DataRow
            ' The stored sub-field rows are rebuilt from the grid. Rows without a type or with a
            ' blank name, such as unused padding rows, are not written back.
            GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows.Clear()

            For Each drTemp As DataRow In dtCampiTabella.Rows
               If drTemp.Item("Tipo") IsNot DBNull.Value AndAlso drTemp.Item("Descrizione") IsNot DBNull.Value AndAlso drTemp.Item("Descrizione").ToString.Trim.Length > 0 Then
                  NewRow = GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Rows.Add()
                  ' Copies by index across the catalogue table's columns, which dtCampiTabella
                  ' mirrors because Load built it from them.
                  For x As Integer = 0 To GestioneCatalogoStruttura.dtDefinizioniCampo(CampoCodice).Columns.Count - 1
                     NewRow.Item(x) = drTemp.Item(x)
                  Next

                  '******** Parte dedicata a creare/leggere eventuale tabella con definizione del singolo campo della tabella *******
                  Dim TabellaTemporanea As DataTable
                  Dim CodiceTemporaneo As String = CampoCodice & "T" & NewRow.Item("Codice").ToString

                  ' A sub-field saved without its settings ever being opened still gets the
                  ' standard layout for its type.
                  If dtDefinizioniCampo_Tabella.ContainsKey(CodiceTemporaneo) = False Then
                     TabellaTemporanea = New DataTable
                     GestioneCatalogoStruttura.GeneraCampiStandard(TabellaTemporanea, drTemp.Item("Tipo").ToString)
                     TabellaTemporanea.TableName = CodiceTemporaneo
                     dtDefinizioniCampo_Tabella.Add(CodiceTemporaneo, TabellaTemporanea)
                  End If

                  ' The catalogue entry is replaced by the very table held in
                  ' dtDefinizioniCampo_Tabella. A sub-field's settings reach the catalogue only
                  ' through this step.
                  If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CodiceTemporaneo) = True Then
                     GestioneCatalogoStruttura.dtDefinizioniCampo.Remove(CodiceTemporaneo)
                  End If

                  If dtDefinizioniCampo_Tabella.ContainsKey(CodiceTemporaneo) Then
                     GestioneCatalogoStruttura.dtDefinizioniCampo.Add(CodiceTemporaneo, dtDefinizioniCampo_Tabella(CodiceTemporaneo))
                  End If
                  '***************************************************
               End If
            Next
      End Select

      ' Tells the caller that the OK path ran; a parent instance reads this after ShowDialog.
      bSeleziona = True
      Me.Close()
   End Sub

   ''' <summary>
   ''' Moves the selected value one place up or down by swapping its Ordine with its neighbour's,
   ''' using 0 as a free marker. Example: A, B, C with order 1, 2, 3 and B selected, then UP.
   ''' Ordine(0) = 2, and the cursor goes to A, so Ordine(1) = 1. B becomes 0, A becomes 2, then the
   ''' row at 0 becomes 1, giving B, A, C.
   ''' </summary>
   Private Sub btnOrdine_Click(sender As Object, e As EventArgs)
      Dim x As Integer
      Dim RigaCursore As Integer

      If dvValoriCombo.Count <> 0 Then
         '****** Rimetto l'ordine a monte delle eventuali modifiche fatte
         x = 1
         ' Renumbering by view position gives each visible row a distinct order from 1 up. It
         ' closes gaps left by deletions and fills the empty order of added rows, so the swap
         ' below finds each number once, 0 is unused and the casts never meet DBNull.
         For Each drTempInterno As DataRowView In dvValoriCombo
            drTempInterno.Item("Ordine") = x
            x = x + 1
         Next

         Dim Ordine(1) As Integer
         Ordine(0) = CInt(dvValoriCombo.Item(gridCampo.Row).Item("Ordine"))
         If sender Is btnOrdineUP Then
            ' There is nothing to swap at the first row for UP or the last row for DW. The
            ' renumbering above still stands.
            If gridCampo.Row = 0 Then
               Exit Sub
            End If

            gridCampo.MovePrevious()
         Else
            If gridCampo.Row = gridCampo.RowCount - 1 Then
               Exit Sub
            End If

            gridCampo.MoveNext()
         End If
         Ordine(1) = CInt(dvValoriCombo.Item(gridCampo.Row).Item("Ordine"))

         ' Each loop changes one row and stops. With the numbers distinct, there is exactly one
         ' match.
         For Each drTrasferimentoOrdine As DataRowView In dvValoriCombo
            If DirectCast(drTrasferimentoOrdine.Item("Ordine"), Integer) = Ordine(0) Then
               drTrasferimentoOrdine.Item("Ordine") = 0
               Exit For
            End If
         Next
         For Each drTrasferimentoOrdine As DataRowView In dvValoriCombo
            If DirectCast(drTrasferimentoOrdine.Item("Ordine"), Integer) = Ordine(1) Then
               drTrasferimentoOrdine.Item("Ordine") = Ordine(0)
               Exit For
            End If
         Next
         For Each drTrasferimentoOrdine As DataRowView In dvValoriCombo
            If DirectCast(drTrasferimentoOrdine.Item("Ordine"), Integer) = 0 Then
               drTrasferimentoOrdine.Item("Ordine") = Ordine(1)
               Exit For
            End If
         Next
         ' Re-sorting shows the swapped pair in its new order.
         dvValoriCombo.Sort = "Ordine"

         '****** Questo codice serve per riposizionare il cursore
         gridCampo.MoveLast()
         ' Moves the cursor to the row that now holds Ordine(1), which is the moved value, so it
         ' stays selected. In the example, B ends at index 0.
         gridCampo.MoveFirst()
         For Each drTrasferimentoOrdine As DataRowView In dvValoriCombo
            If DirectCast(drTrasferimentoOrdine.Item("Ordine"), Integer) = Ordine(1) Then
               gridCampo.Row = RigaCursore
               Exit For
            End If
            RigaCursore = RigaCursore + 1
         Next
      End If
   End Sub

   ''' <summary>
   ''' Sorts the values alphabetically by rewriting Ordine along a view sorted on Valore, then
   ''' returns the view to the Ordine sort. The move buttons and btnOK_Click thus keep working on
   ''' Ordine alone.
   ''' </summary>
   Private Sub btnOrdineAlfabetico_Click(sender As System.Object, e As EventArgs)
      Dim x As Integer

      gridCampo.Visible = False
      dvValoriCombo.Sort = "Valore"

      x = 1
      For Each drTemp As DataRowView In dvValoriCombo
         drTemp.Item("Ordine") = x
         x = x + 1
      Next

      ' Commits all pending changes in the copy. Rows already deleted are removed for good, and
      ' rows added so far become unchanged, so later deletions stay in the table marked Deleted,
      ' which the code loop in btnOK_Click skips.
      dtValoriCombo.AcceptChanges()
      dvValoriCombo.Sort = "Ordine"

      gridCampo.Visible = True
   End Sub

End Class
