' Runs the window where the user creates, clones, finds, deletes and restructures catalogues. Each
' catalogue is a row of the list held by GestioneCataloghi. Its fields are rows of
' GestioneCatalogoStruttura.dtArchivio, edited in gridCampi, and each field's definition table
' sits in dtDefinizioniCampo under "C" plus the field's Codice. The toolbar command buttons and
' the shortcut keys all run through FunzioniToolbar, and the bModifica flag decides whether
' closing or switching catalogue asks first. AggiornaGrid snapshots the loaded structure, and on
' save FunzioniToolbar compares every field against that snapshot and calls RidefinisciCampo to
' add, drop or convert the matching column in each data file of the catalogue's folder.
Imports FunzioniComuni
Imports Configurazioni

Public Class Configura
    Private _RicercaDaMenu As Boolean
    ''' <summary>
    ''' File and folder helpers behind every existence check and every delete this form performs on
    ''' disk.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles
    ''' <summary>
    ''' Read only in Configura_Load, so it must be set before the form is shown. True with
    ''' catalogues present starts with the catalogue search, and the form closes if that search is
    ''' cancelled; False starts with the template dialog.
    ''' </summary>
    Public Property RicercaDaMenu() As Boolean
        Get
            Return _RicercaDaMenu
        End Get
        Set(ByVal value As Boolean)
            _RicercaDaMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the catalogue list in dtArchivio, one row per catalogue; RowCatalogo points at the row
    ''' being edited, and SaveTable writes the list back.
    ''' </summary>
    Private ReadOnly GestioneCataloghi As New Cataloghi
    ''' <summary>
    ''' Holds the fields of the catalogue on screen in dtArchivio (the grid binds its Codice,
    ''' Ordine, Descrizione and Tipo columns) and the per-field definition tables in
    ''' dtDefinizioniCampo, looked up by key with ContainsKey, Add and Remove.
    ''' </summary>
    Private ReadOnly GestioneCatalogoStruttura As New CataloghiStruttura

    ''' <summary>
    ''' The list row of the catalogue on screen, or Nothing for a catalogue not yet saved. Save
    ''' passes it to SalvataggioDati and reads its Foto flag, ABBANDONA refills the form from it,
    ''' and ELIMINA removes it from the list.
    ''' </summary>
    Dim RowCatalogo As DataRow
    ''' <summary>
    ''' View of the field rows sorted by Ordine then Codice; the grid is bound to it, so
    ''' gridCampi.Row is an index into this view, which btnOrdine_Click and the type count in
    ''' gridCampi_ButtonClick rely on.
    ''' </summary>
    Dim dvCampi As New DataView
    ''' <summary>
    ''' Value copy of the field rows as last loaded or saved, taken by AggiornaGrid. At save each
    ''' field's current Tipo is compared with its row here to tell new, changed and deleted fields
    ''' apart.
    ''' </summary>
    Dim dtCampi_Old As DataTable
    ''' <summary>
    ''' The catalogue's definition file as AggiornaGrid last read it, one table per field key. At
    ''' save it supplies the old CaratteriMAX, ValoreMax and DecimaliMax values, so a shrunk limit
    ''' can be told from a widened one.
    ''' </summary>
    Dim dsDefinizioni_Old As New DataSet
    ''' <summary>
    ''' True once the catalogue list has at least one row. RicercaCatalogo returns at once without
    ''' it, and save checks a new name for duplicates only when it is set.
    ''' </summary>
    Dim bEsisteArchivio As Boolean
    ''' <summary>
    ''' Unsaved-change flag. Closing, NUOVO, CLONA and TROVA ask for confirmation while it is set;
    ''' save, ABBANDONA, ELIMINA and the commands that load another catalogue clear it.
    ''' </summary>
    Dim bModifica As Boolean

    ''' <summary>
    ''' Builds the toolbar and controls while the form is hidden, then picks the starting catalogue.
    ''' Depending on RicercaDaMenu and on whether catalogues exist, it starts with the search
    ''' dialog, the template dialog or the base structure, or it closes the form.
    ''' </summary>
    Private Sub Configura_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The grid and button events are attached here rather than through Handles, so they fire
        ' only from the time the form loads.
        AddHandler gridCampi.BeforeColUpdate, AddressOf Me.gridCampi_BeforeColUpdate
        AddHandler gridCampi.KeyPress, AddressOf Me.gridCampi_KeyPress
        AddHandler gridCampi.KeyDown, AddressOf Me.gridCampi_KeyDown
        AddHandler gridCampi.ButtonClick, AddressOf Me.gridCampi_ButtonClick
        AddHandler btnSfondo.Click, AddressOf Me.btnSfondo_Click
        AddHandler btnOrdineUP.Click, AddressOf Me.btnOrdine_Click
        AddHandler btnOrdineDW.Click, AddressOf Me.btnOrdine_Click
        AddHandler btnAnnulla.Click, AddressOf Me.btnAnnulla_Click

        ' Stays hidden while controls are built and a catalogue is chosen; each branch at the end
        ' shows the form, leaves that to RicercaCatalogo, or closes it.
        Me.Visible = False

        '---------------------
        'Comandi barra menu
        '---------------------
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Configura_archivio)

        ' Each toolbar button shows its localised caption plus its shortcut key, and its click
        ' runs a one-line handler that passes the same code to FunzioniToolbar that
        ' Configura_KeyDown passes for the key.
        tlbBtnHelp.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnNuovo.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Nuovo) & " (" & ConfigurazioniSoftware.Constants.Key.Nuovo.ToString & ")"
        tlbBtnNuovo.Image = ConfigurazioniSoftware.ToolbarImageList("NUOVO")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnNuovo)
        AddHandler tlbBtnNuovo.Click, AddressOf Me.tlbBtnNuovo_Click

        tlbBtnClona.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Clona) & " (" & ConfigurazioniSoftware.Constants.Key.Clona.ToString & ")"
        tlbBtnClona.Image = ConfigurazioniSoftware.ToolbarImageList("CLONA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnClona)
        AddHandler tlbBtnClona.Click, AddressOf tlbBtnClona_Click

        tlbBtnSalva.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
        tlbBtnSalva.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnSalva)
        AddHandler tlbBtnSalva.Click, AddressOf Me.tlbBtnSalva_Click

        tlbBtnAbbandona.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
        tlbBtnAbbandona.Image = ConfigurazioniSoftware.ToolbarImageList("ABBANDONA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnAbbandona)
        AddHandler tlbBtnAbbandona.Click, AddressOf Me.tlbBtnAbbandona_Click

        tlbBtnTrova.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Trova) & " (" & ConfigurazioniSoftware.Constants.Key.Ricerca.ToString & ")"
        tlbBtnTrova.Image = ConfigurazioniSoftware.ToolbarImageList("TROVA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnTrova)
        AddHandler tlbBtnTrova.Click, AddressOf Me.tlbBtnTrova_Click

        tlbBtnElimina.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Elimina) & " (" & ConfigurazioniSoftware.Constants.Key.Elimina.ToString & ")"
        tlbBtnElimina.Image = ConfigurazioniSoftware.ToolbarImageList("ELIMINA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnElimina)
        AddHandler tlbBtnElimina.Click, AddressOf Me.tlbBtnElimina_Click

        tlbBtnHome.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHome)
        ' The home button shares btnAnnulla_Click, so it closes the form and goes through the same
        ' unsaved-changes prompt in Configura_FormClosing.
        AddHandler tlbBtnHome.Click, AddressOf Me.btnAnnulla_Click

        Me.Controls.Add(tlbStandard)

        '------------------------------
        'CATALOGO
        '------------------------------
        With lblCatalogo
            ' PosizioneRiga and PosizioneColonna give each control a slot counted from 1. Later
            ' rows are chained as the row above plus one, so a row added in the middle of the
            ' chain moves every row after it.
            .IndiceDescrizione = GenericheDescrizione.Denominazione_collezione
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(lblCatalogo)

        With txtCatalogo
            .PosizioneRiga = lblCatalogo.PosizioneRiga
            .PosizioneColonna = 2
            .DataField = "Catalogo"
            .Definisci_MaxLenght(50)
            ' Locked until a new catalogue is being made. Its Enabled state is what SALVA and
            ' ELIMINA read to tell a catalogue not yet saved from one loaded from the list.
            .Enabled = False
        End With
        Me.Controls.Add(txtCatalogo)

        '------------------------------
        'DESCRIZIONE
        '------------------------------
        With lblDescrizione
            .IndiceDescrizione = GenericheDescrizione.Nome_completo_descrizione
            .PosizioneRiga = lblCatalogo.PosizioneRiga + 1
            .PosizioneColonna = lblCatalogo.PosizioneColonna
        End With
        Me.Controls.Add(lblDescrizione)

        With txtDescrizione
            .PosizioneRiga = lblDescrizione.PosizioneRiga
            .PosizioneColonna = txtCatalogo.PosizioneColonna
            .DataField = "Descrizione"
            .Definisci_MaxLenght(100)
        End With
        Me.Controls.Add(txtDescrizione)

        '------------------------------
        'FOTO
        '------------------------------
        With lblFoto
            .IndiceDescrizione = GenericheDescrizione.Foto
            .PosizioneRiga = lblDescrizione.PosizioneRiga + 1
        End With
        Me.Controls.Add(lblFoto)

        With chkFoto
            .PosizioneRiga = lblFoto.PosizioneRiga
            .PosizioneColonna = txtCatalogo.PosizioneColonna
            .DataField = "Foto"
        End With
        Me.Controls.Add(chkFoto)
        '------------------------------
        'SHOWID
        '------------------------------
        With lblFoto
            .IndiceDescrizione = GenericheDescrizione.Foto
            .PosizioneRiga = lblDescrizione.PosizioneRiga + 1
        End With
        Me.Controls.Add(lblFoto)

        ' Sits on the photo row; its Left, and lblShowID's after it, are computed in
        ' ConfiguraOggetti from the photo label's final width.
        With chkShowID
            .PosizioneRiga = lblFoto.PosizioneRiga
            .DataField = "ShowID"
        End With
        Me.Controls.Add(chkShowID)

        With lblShowID
            .IndiceDescrizione = GenericheDescrizione.Mostra_Colonna_ID
            .PosizioneRiga = chkShowID.PosizioneRiga
            .AutoSize = False
            ' Fixed width of 30% of the screen, so on a 1920-pixel-wide screen the label is 576
            ' pixels wide.
            .Width = My.Computer.Screen.Bounds.Width * 0.3
        End With
        Me.Controls.Add(lblShowID)

        '------------------------------
        'CARTELLA
        '------------------------------
        With lblCampi
            ' The grid takes this label's row in DefinizioneGrid, and lblSfondo and btnAnnulla
            ' take the grid's row plus one, so this label must be positioned before
            ' DefinizioneGrid runs.
            .IndiceDescrizione = GenericheDescrizione.Campi
            .PosizioneRiga = lblShowID.PosizioneRiga + 1
            .PosizioneColonna = lblCatalogo.PosizioneColonna
        End With
        Me.Controls.Add(lblCampi)

        '-------------------
        'GRID
        '-------------------
        DefinizioneGrid()

        '------------------
        'BTN ORDINA
        '------------------
        With btnOrdineUP
            .AutoSize = True
            ' The order buttons get no row or column; ConfiguraOggetti places them beside the grid
            ' once its final height is known.
            .Image = Me.ConfigurazioniSoftware.imlOrdina.Images.Item("UP")
        End With
        Me.Controls.Add(btnOrdineUP)

        With btnOrdineDW
            .AutoSize = True
            .Image = Me.ConfigurazioniSoftware.imlOrdina.Images.Item("DW")
        End With
        Me.Controls.Add(btnOrdineDW)

        '----------------------------
        'SFONDO
        '----------------------------
        With lblSfondo
            .IndiceDescrizione = GenericheDescrizione.Immagine_sfondo
            .PosizioneRiga = gridCampi.PosizioneRiga + 1
            .PosizioneColonna = lblCatalogo.PosizioneColonna
        End With
        Me.Controls.Add(lblSfondo)

        With cmbSfondo
            .PosizioneRiga = lblSfondo.PosizioneRiga
            .PosizioneColonna = txtCatalogo.PosizioneColonna
            .DataField = "Sfondo"

            ' DropDownList limits the choice to the listed file names, and the empty first entry
            ' lets the choice be cleared.
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            .Items.Add(String.Empty)
            ' Only file names are listed, not full paths; btnSfondo_Click copies any new image
            ' into this same folder so its name is found there as well.
            For Each FileSfondo As String In System.IO.Directory.GetFiles(Me.ConfigurazioniSoftware.PercorsoFilesSfondi)
                .Items.Add(System.IO.Path.GetFileName(FileSfondo))
            Next
        End With
        Me.Controls.Add(cmbSfondo)

        With btnSfondo
            .IndiceDescrizione = GenericheDescrizione.Nuova_immagine
            .AutoSize = True
        End With
        Me.Controls.Add(btnSfondo)

        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            ' Shares the row below the grid with the background combo; ConfiguraOggetti aligns its
            ' right edge with the order buttons and sizes the form from it.
            .PosizioneRiga = gridCampi.PosizioneRiga + 1
        End With
        Me.Controls.Add(btnAnnulla)

        ' Must follow every Controls.Add above, because it places controls from the final sizes of
        ' their neighbours and sizes the form from the cancel button.
        ConfiguraOggetti()

        '----------------------------------
        'CARICAMENTO CATALOGHI
        '----------------------------------
        GestioneCataloghi.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
        GestioneCatalogoStruttura.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
        GestioneCataloghi.LoadTable()
        If GestioneCataloghi.dtArchivio.Rows.Count > 0 Then
            bEsisteArchivio = True
        End If
        ' Opened for a search with catalogues present: a cancelled search closes the form, while
        ' picking the entry for a new catalogue, which leaves RowCatalogo Nothing, goes on to the
        ' template dialog. When something is picked, RicercaCatalogo shows the form itself.
        If RicercaDaMenu Then
            If GestioneCataloghi.dtArchivio.Rows.Count > 0 Then
                If RicercaCatalogo() Then
                    If RowCatalogo Is Nothing Then
                        If CaricaModello() Then
                            txtCatalogo.Enabled = True
                            txtCatalogo.Focus()
                        End If
                    End If
                Else
                    Me.Close()
                End If
            Else
                ' With no catalogue to search yet, the template dialog is offered straight away.
                If CaricaModello() Then
                    txtCatalogo.Enabled = True
                    txtCatalogo.Focus()
                End If
            End If
        Else
            ' Normal opening. A picked template unlocks the name for a new catalogue.
            ' CaricaModello returns False both when no template exists, after loading the base
            ' structure, and when the dialog is cancelled. The form then closes if catalogues
            ' exist, and otherwise shows the base structure so a first catalogue can be made.
            If CaricaModello() Then
                txtCatalogo.Enabled = True
                txtCatalogo.Focus()
                Me.Visible = True
            Else
                If bEsisteArchivio Then
                    Me.Close()
                Else
                    'CARICA IL MODELLO PER 'CATALOGHI' E VISUALIZZA IL FORM
                    GestioneCatalogoStruttura.LoadTable(String.Empty, False)
                    AggiornaGrid()
                    txtCatalogo.Enabled = True
                    txtCatalogo.Focus()
                    Me.Visible = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns Enter into Tab so it moves to the next control. It also marks the catalogue changed
    ''' when the focused control's text no longer matches its recorded OldValue, comparing trimmed
    ''' and upper-cased text, so "abc " against "ABC" is not a change. Grid edits are left to
    ''' gridCampi_BeforeColUpdate.
    ''' </summary>
    Private Sub Configura_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            SendKeys.Send(vbTab)
            Exit Sub
        End If
        ' Once the flag is set, the comparison is skipped until something clears the flag again.
        If bModifica = False Then
            If TypeOf Me.ActiveControl Is MyDataGrid Then
            Else
                If MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
                    bModifica = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the configured shortcut keys to the same codes the toolbar buttons pass, so both routes
    ''' run identical code in FunzioniToolbar. The chain stops at the first key code that matches.
    ''' </summary>
    Private Sub Configura_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Nuovo Then
            FunzioniToolbar("NUOVO")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Clona Then
            FunzioniToolbar("CLONA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar("SALVA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            FunzioniToolbar("ABBANDONA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Elimina Then
            FunzioniToolbar("ELIMINA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Ricerca Then
            FunzioniToolbar("TROVA")
        End If
    End Sub

    ''' <summary>
    ''' With unsaved changes a Yes/No prompt appears with No as the default. Answering No cancels
    ''' the close and keeps the form open, and any other answer disposes it. Without changes the
    ''' form is disposed at once.
    ''' </summary>
    Private Sub Configura_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If bModifica Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.In_seguito_alle_modifiche_apportate) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Vuoi_salvare_ora), ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.DomandaChiusura), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                e.Cancel = True
            Else
                Me.Dispose()
            End If
        Else
            Me.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Once the form is gone, drops the references to the current row and to both snapshots and
    ''' disposes the grid's view.
    ''' </summary>
    Private Sub Configura_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        RowCatalogo = Nothing
        dvCampi.Dispose()
        dtCampi_Old = Nothing
        dsDefinizioni_Old = Nothing
    End Sub

    ''' <summary>
    ''' Both the Annulla button and the home toolbar button end here, and the close still passes
    ''' through the FormClosing prompt.
    ''' </summary>
    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lays out the form after the standard placement. Controls on the same row are set side by
    ''' side from their neighbours' widths, the form is sized from the cancel button, and the grid
    ''' is shortened when the form would be too tall. Gaps are in pixels multiplied by the screen
    ''' factors, so with a width factor of 1 the gaps between the check boxes are 5 and 15 pixels.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Each Left is computed from the previous control's Left plus Width, so the order matters:
        ' lblFoto is placed before chkShowID, and chkShowID before lblShowID.
        lblFoto.Left = chkFoto.Left + chkFoto.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        chkShowID.Left = lblFoto.Left + lblFoto.Width + 15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        lblShowID.Left = chkShowID.Left + chkShowID.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        btnOrdineUP.Left = gridCampi.Left + gridCampi.Width + 15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        btnOrdineDW.Left = btnOrdineUP.Left
        ' The combo gives up the button's width plus a 10-unit gap, so the pair spans the width of
        ' txtCatalogo. With the box 400 wide, the button 90 and a factor of 1, the combo is 300
        ' wide and the button starts 10 past it, ending where the box ends.
        cmbSfondo.Width = txtCatalogo.Width - btnSfondo.Width - 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        ' Centres the button vertically on the combo: a 30-high combo and a 24-high button put the
        ' button 3 pixels below the combo's top.
        btnSfondo.Top = cmbSfondo.Top + (cmbSfondo.Height - btnSfondo.Height) / 2
        btnSfondo.Left = cmbSfondo.Left + cmbSfondo.Width + 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        ' Right-aligns the cancel button with the order buttons' right edge, and the form width
        ' then adds a 20-unit margin past it.
        btnAnnulla.Left = btnOrdineDW.Left + btnOrdineDW.Width - btnAnnulla.Width
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

        Dim HeightForm As Integer = btnAnnulla.Top + btnAnnulla.Height + 45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
        Me.Height = HeightForm

        ' The amount to cut is the smaller of HeightOverWorkingArea's result and the grid height
        ' less 150 scaled pixels, never below 0, so the grid keeps at least 150. With a factor of
        ' 1, a 400-high grid and a result of 300, the cut is min(300, 250) = 250 and the grid ends
        ' 150 high. A result of 0 or less changes nothing.
        Dim NewHeightForm As Integer = Math.Min(HeightOverWorkingArea(HeightForm), Math.Max(0, gridCampi.Height - CInt(150 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)))
        If NewHeightForm > 0 Then
            ' Taken before the grid shrinks, because afterwards its Bottom no longer marks where
            ' the controls below it begin.
            Dim yPosOverControls As Integer = gridCampi.Bottom
            With gridCampi
                .Height -= NewHeightForm    'RIDUCE IL DATAGRID
            End With
            ' Everything at or below the grid's old bottom moves up by the same amount, so the
            ' gaps under the grid stay as they were and the form loses exactly that height.
            For Each ControlToMove As Control In Me.Controls
                If ControlToMove.Top >= yPosOverControls Then
                    With ControlToMove
                        .Top -= NewHeightForm   'SPOSTA TUTTO CIO' CHE STA SOTTO IL DATAGRID
                    End With
                End If
            Next
            Me.Height = HeightForm - NewHeightForm
        End If

        ' With a grid whose top is 100 and height 300, 30-high buttons and a factor of 1, the up
        ' button's top is (100 + 300 - 60 + 10) / 2 = 175, and the down button's top is 175 + 30 +
        ' 10 = 215.
        btnOrdineUP.Top = (gridCampi.Top + gridCampi.Height - btnOrdineUP.Height * 2 + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo) / 2
        btnOrdineDW.Top = btnOrdineUP.Top + btnOrdineUP.Height + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        'set Immagine 'sfondo
        If Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            Me.BackgroundImage = Bitmap.FromFile(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If
        With tlbStandard
            ' The tooltip area is right-aligned, and the button bar is centred by treating each
            ' item as a square as wide as the toolbar's maximum height: a form 800 wide with 8
            ' items and a maximum height of 40 starts the bar at (800 - 320) / 2 = 240.
            .ToolTip.Left = Me.Width - .ToolTip.Width
            .ToolTip.Height = .Height
            .MenuBarTab.DesiredLocation = New System.Drawing.PointF(CInt((Me.Width - .MaximumSize.Height * .MenuBarTab.Items.Count) / 2), .Location.Y)
        End With
        ' Centring comes last, once the final width and height are known.
        CenterToScreen()
    End Sub

    ''' <summary>
    ''' Builds gridCampi's columns: hidden Codice and Ordine that key and order each field, the
    ''' editable name and type, and two button columns, one for the field definition and one for
    ''' clearing a field. Rows can be neither added nor deleted from the grid, so DeleteCampo blanks
    ''' a field's name and type instead, and save recognises the field as deleted by its empty Tipo.
    ''' </summary>
    Private Sub DefinizioneGrid()
        'CODICE------------------------------
        With gridCampi_colCodice
            .DataField = "Codice"
            ' Hidden but bound, because every definition key is built as "C" plus this column's
            ' text, so Codice 7 gives "C7".
            .Visibile = False
        End With
        'ORDINE------------------------------
        With gridCampi_colOrdine
            ' Hidden sort key: dvCampi orders by it, and btnOrdine_Click moves a field by swapping
            ' its value with a neighbour's.
            .DataField = "Ordine"
            .Visibile = False
        End With
        'NOME---------------------------------
        With gridCampi_colNome
            .IndiceDescrizione = GenericheDescrizione.Nome
            .DataField = "Descrizione"
            .Allineamento = MyDataGridTextColumn.valAllineamento.Centro
            .Width = My.Computer.Screen.Bounds.Width * 0.3
        End With
        '------------------------------
        'CARATTERISTICHE------------------
        '------------------------------
        With gridCampi_colCaratteristiche
            .IndiceDescrizione = GenericheDescrizione.Caratteristiche
            .Allineamento = MyDataGridTextColumn.valAllineamento.Destra
            ' A button-style column that is also locked cannot be typed into, so its only action
            ' is the button, handled in gridCampi_ButtonClick.
            .ButtonStyle = True
            .Locked = True
            .Width = My.Computer.Screen.Bounds.Width * 0.1
        End With
        '------------------------------
        'CANCELLA------------------
        '------------------------------
        With gridCampi_colDeleteRow
            .Allineamento = MyDataGridTextColumn.valAllineamento.Destra
            .ButtonStyle = True
            .Locked = True
            .Width = 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
        '------------------------------
        'GRIGLIA------------------------------
        '------------------------------
        With gridCampi
            .PosizioneRiga = lblCampi.PosizioneRiga
            .PosizioneColonna = txtDescrizione.PosizioneColonna
            .AllowAddNew = False
            .AllowDelete = False
            .HScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic
            .MaxRow = 30
            ' The type column is added here and given its list of values further down; both steps
            ' work on the same column object.
            .Columns.Add(gridCampi_colCodice)
            .Columns.Add(gridCampi_colOrdine)
            .Columns.Add(gridCampi_colNome)
            .Columns.Add(gridCampi_colTipo)
            .Columns.Add(gridCampi_colCaratteristiche)
            .Columns.Add(gridCampi_colDeleteRow)
            ' ButtonAlways shows the button on every row, not just the current one, with the
            ' images taken from the standard image list.
            .Splits(0).DisplayColumns.Item(gridCampi_colCaratteristiche).ButtonAlways = True
            .Splits(0).DisplayColumns.Item(gridCampi_colCaratteristiche).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images.Item("APRI")
            .Splits(0).DisplayColumns.Item(gridCampi_colDeleteRow).ButtonAlways = True
            .Splits(0).DisplayColumns.Item(gridCampi_colDeleteRow).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images.Item("ELIMINA")
        End With
        Me.Controls.Add(gridCampi)

        '------------------------------
        'TIPO---------------------------
        '------------------------------
        Dim ValueTipoTesto As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoNumero As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoData As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoTabella As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoCombo As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoComboDropDown As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoCheck As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoFile As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoLink As New C1.Win.C1TrueDBGrid.ValueItem
        Dim ValueTipoOpenLibrary As New C1.Win.C1TrueDBGrid.ValueItem

        ValueTipoTesto.Value = GestioneCatalogoStruttura.TipoTesto.Codice
        ValueTipoTesto.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Testo)
        ValueTipoNumero.Value = GestioneCatalogoStruttura.TipoNumero.Codice
        ValueTipoNumero.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Numero)
        ValueTipoData.Value = GestioneCatalogoStruttura.TipoData.Codice
        ValueTipoData.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Data)
        ValueTipoTabella.Value = GestioneCatalogoStruttura.TipoTabella.Codice
        ValueTipoTabella.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Tabella)
        ValueTipoCombo.Value = GestioneCatalogoStruttura.TipoCombo.Codice
        ValueTipoCombo.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Combo)
        ValueTipoComboDropDown.Value = GestioneCatalogoStruttura.TipoComboDropDown.Codice
        ValueTipoComboDropDown.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.ComboDropDown)
        ValueTipoCheck.Value = GestioneCatalogoStruttura.TipoCheck.Codice
        ValueTipoCheck.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Check)
        ValueTipoFile.Value = GestioneCatalogoStruttura.TipoFile.Codice
        ValueTipoFile.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.File)
        ValueTipoLink.Value = GestioneCatalogoStruttura.TipoLink.Codice
        ValueTipoLink.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Link)
        ValueTipoOpenLibrary.Value = GestioneCatalogoStruttura.TipoLibriOpenLibrary.Codice
        ValueTipoOpenLibrary.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Libri_Selezione_OpenLibrary)

        ' Translate makes the grid show DisplayValue while keeping Value in the row, so Tipo holds
        ' the type code whatever the interface language; the ComboBox presentation lists the types
        ' in the order they are added here.
        With gridCampi_colTipo
            .IndiceDescrizione = GenericheDescrizione.Tipo
            .DataField = "Tipo"
            With .ValueItems
                .Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
                .Values.Add(ValueTipoTesto)
                .Values.Add(ValueTipoNumero)
                .Values.Add(ValueTipoData)
                .Values.Add(ValueTipoCombo)
                .Values.Add(ValueTipoTabella)
                .Values.Add(ValueTipoComboDropDown)
                .Values.Add(ValueTipoCheck)
                .Values.Add(ValueTipoFile)
                .Values.Add(ValueTipoLink)
                .Values.Add(ValueTipoOpenLibrary)
                .Translate = True
            End With
            .Width = 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
    End Sub

    ''' <summary>
    ''' Rebinds the grid to the structure now in GestioneCatalogoStruttura and, for a named
    ''' catalogue, first snapshots it as the baseline for the next save. It is called after each
    ''' LoadTable and after a save; without the call the grid would keep the old view and save would
    ''' compare against an older baseline.
    ''' </summary>
    Private Sub AggiornaGrid()
        Dim rowCampo As DataRow
        Dim dcampo As DataRow

        ' With no name, as for a catalogue not yet saved, the previous snapshot is left as it was.
        If txtCatalogo.Text.Trim.Length > 0 Then
            Dim dColumn As DataColumn
            ' A copy taken value by value, so later grid edits to dtArchivio do not change the
            ' baseline that save compares against.
            dtCampi_Old = New DataTable
            With dtCampi_Old
                For Each dColumn In GestioneCatalogoStruttura.dtArchivio.Columns
                    .Columns.Add(dColumn.ToString, dColumn.DataType)
                Next
                For Each rowCampo In GestioneCatalogoStruttura.dtArchivio.Rows
                    dcampo = .Rows.Add()
                    ' The copy's columns were created in the source's order, so an index names the
                    ' same column in both tables.
                    For CounterColumn As Integer = 0 To .Columns.Count - 1
                        dcampo(CounterColumn) = rowCampo(CounterColumn)
                    Next
                Next
            End With
            ' The definition file is looked for under the name as typed, then with underscores
            ' turned back into spaces, so "Old_Books" also finds "Old Books DefinizioneCampi.xml".
            dsDefinizioni_Old = New DataSet
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim & " DefinizioneCampi.xml") Then
                dsDefinizioni_Old.ReadXml(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim & " DefinizioneCampi.xml")
            Else
                dsDefinizioni_Old.ReadXml(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim.Replace("_", " ") & " DefinizioneCampi.xml")
            End If
        End If

        ' A structure table with no columns yet keeps the previous view rather than building one
        ' that sorts on columns the table lacks.
        If GestioneCatalogoStruttura.dtArchivio.Columns.Count > 0 Then
            dvCampi = New DataView(GestioneCatalogoStruttura.dtArchivio, String.Empty, "Ordine,Codice", DataViewRowState.CurrentRows)
        End If
        gridCampi.SetDataBinding(dvCampi, String.Empty, True)
    End Sub

    ''' <summary>
    ''' Empties the field rows and every definition table before another catalogue or template is
    ''' loaded, so no definition keyed by an old Codice is carried into the next structure.
    ''' </summary>
    Private Sub AzzeraCampiGrid()
        GestioneCatalogoStruttura.dtArchivio.Rows.Clear()
        GestioneCatalogoStruttura.dtDefinizioniCampo.Clear()
    End Sub

    ''' <summary>
    ''' Marks the catalogue changed when a field's name or type is edited. On a type change an
    ''' existing definition is replaced by GeneraCampiStandard's defaults for the type now in the
    ''' column, because limits such as CaratteriMAX or ValoreMax belong to one type. When no
    ''' definition exists yet, none is made here; the definition button or the save creates it.
    ''' </summary>
    Private Sub gridCampi_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs)
        If e.Column.DataColumn Is gridCampi_colNome OrElse e.Column.DataColumn Is gridCampi_colTipo Then
            bModifica = True
            If e.Column.DataColumn Is gridCampi_colTipo Then
                Dim CodiceCampo As String = "C" & gridCampi_colCodice.Text
                If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CodiceCampo) Then
                    GestioneCatalogoStruttura.dtDefinizioniCampo.Remove(CodiceCampo)
                    Dim dtCampiDefinizione As New DataTable
                    GestioneCatalogoStruttura.GeneraCampiStandard(dtCampiDefinizione, gridCampi_colTipo.Value.ToString)
                    dtCampiDefinizione.TableName = CodiceCampo
                    GestioneCatalogoStruttura.dtDefinizioniCampo.Add(CodiceCampo, dtCampiDefinizione)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Delete key clears the current field with the same confirmation as the delete button.
    ''' </summary>
    Private Sub gridCampi_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Delete Then
            DeleteCampo()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Every key typed in the type column is swallowed, so a type can only be picked from the list
    ''' and Tipo always holds one of its codes.
    ''' </summary>
    Private Sub gridCampi_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If gridCampi.Columns(gridCampi.Col) Is gridCampi_colTipo Then
            e.KeyChar = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles both button columns. The delete button needs nothing else. Past it a field name is
    ''' required, and clicks outside the type column stop while no type has been chosen.
    ''' </summary>
    Private Sub gridCampi_ButtonClick(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs)
        Dim bHasSearchFromWeb As Boolean
        If e.Column.DataColumn Is gridCampi_colDeleteRow Then
            'ELIMINA LA RIGA
            DeleteCampo()
            Exit Sub
        End If
        If gridCampi_colNome.Text.Trim.Length = 0 OrElse gridCampi_colNome.Text Is DBNull.Value Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Definire_il_nome_del_Campo), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If e.Column.DataColumn IsNot gridCampi_colTipo AndAlso gridCampi_colTipo.Value Is DBNull.Value Then
            Exit Sub
        End If
        If gridCampi_colTipo.Value IsNot DBNull.Value Then
            ' Only text, number, table, combo and drop-down combo fields have characteristics to
            ' edit; date, check, file, link and the OpenLibrary type open nothing. The click must
            ' also come from the Caratteristiche column.
            If gridCampi_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoData.Codice AndAlso gridCampi_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoLibriOpenLibrary.Codice AndAlso gridCampi_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoCheck.Codice AndAlso gridCampi_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoFile.Codice AndAlso gridCampi_colTipo.Value.ToString <> GestioneCatalogoStruttura.TipoLink.Codice AndAlso e.Column.DataColumn Is gridCampi_colCaratteristiche Then
                'crea lo schema della definizione del campo, se manca
                Dim CodiceCampo As String = "C" & gridCampi_colCodice.Text
                ' The dialog works on the definition stored under this key in the
                ' GestioneCatalogoStruttura it is given, so the key must exist before the dialog
                ' opens.
                If Not GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CodiceCampo) Then
                    Dim dtCampiDefinizione As New DataTable
                    GestioneCatalogoStruttura.GeneraCampiStandard(dtCampiDefinizione, gridCampi_colTipo.Value.ToString)
                    dtCampiDefinizione.TableName = CodiceCampo
                    GestioneCatalogoStruttura.dtDefinizioniCampo.Add(CodiceCampo, dtCampiDefinizione)
                End If
                Dim ConfiguraCampo As New DefinizioneCampo
                With ConfiguraCampo
                    .ConfigurazioniSoftware = Me.ConfigurazioniSoftware
                    .FormChiamante = "CONFIGURA_CAMPI"
                    .GestioneCatalogoStruttura = Me.GestioneCatalogoStruttura
                    .CampoCodice = "C" & gridCampi_colCodice.Text
                    .CampoNome = gridCampi_colNome.Text
                    .CampoTipoCodice = gridCampi_colTipo.Value.ToString
                    .CampoTipoDescrizione = gridCampi_colTipo.Text

                    ' The filter is swapped only to count the fields of the OpenLibrary type and
                    ' is restored straight after, so the grid shows the same rows when the dialog
                    ' opens; the dialog is only told whether such a field exists.
                    Dim FilterCampoTopPrecedente As String = dvCampi.RowFilter
                    dvCampi.RowFilter = String.Format("Tipo = '{0}'", GestioneCatalogoStruttura.TipoLibriOpenLibrary.Codice)
                    If dvCampi.Count > 0 Then
                        bHasSearchFromWeb = True
                    End If
                    dvCampi.RowFilter = FilterCampoTopPrecedente
                    .HasSearchFromWeb = bHasSearchFromWeb

                    ' Modal. Nothing is read back from the dialog after it closes; any change it
                    ' makes goes through the GestioneCatalogoStruttura it was given.
                    .ShowDialog()   'set struttura campo
                    .Dispose()
                End With
                ' Set after every visit to the dialog, whether or not anything was changed there.
                bModifica = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blanks a field instead of removing its row, because the grid allows no deletes and save
    ''' needs the row to see that a field that had a type now has none. A field with no name is
    ''' ignored. The prompt defaults to No and only Yes goes on; the field's definition is then
    ''' dropped at once, before any save.
    ''' </summary>
    Private Sub DeleteCampo()
        If gridCampi_colNome.Value IsNot DBNull.Value Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Vuoi_eliminare_il_campo) & " '" & gridCampi_colNome.Value.ToString & "' ?", ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then
                'elimina lo schema(xml) della definizione del campo
                GestioneCatalogoStruttura.dtDefinizioniCampo.Remove("C" & gridCampi_colCodice.Text)
                gridCampi_colNome.Value = DBNull.Value
                gridCampi_colTipo.Value = DBNull.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the current field one place up or down by swapping its Ordine with the neighbouring
    ''' row's, using 0 as a temporary value over three passes. Each pass stops at its first match,
    ''' so the swap relies on Ordine values being distinct and none being 0. Moving up a field with
    ''' Ordine 3 past one with 2 turns 3 into 0, 2 into 3, then 0 into 2.
    ''' </summary>
    Private Sub btnOrdine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If dvCampi.Count = 0 Then Exit Sub

        Dim CodiciOrdine(1) As Integer
        CodiciOrdine(0) = dvCampi.Item(gridCampi.Row).Item("Ordine")
        If sender Is btnOrdineUP Then
            ' The top row cannot move up nor the last row down; those clicks, and clicks on an
            ' empty view, do nothing.
            If gridCampi.Row = 0 Then Exit Sub
            gridCampi.MovePrevious()
        Else
            If gridCampi.Row = gridCampi.RowCount - 1 Then Exit Sub
            gridCampi.MoveNext()
        End If
        CodiciOrdine(1) = dvCampi.Item(gridCampi.Row).Item("Ordine")

        ' Each pass leaves right after its change. Changing Ordine reorders the sorted view, and
        ' leaving at once avoids walking a view that has just reordered.
        For Each dvRow As DataRowView In dvCampi
            If CInt(dvRow.Item("Ordine")) = CodiciOrdine(0) Then
                dvRow.Item("Ordine") = 0
                Exit For
            End If
        Next
        For Each dvRow As DataRowView In dvCampi
            If CInt(dvRow.Item("Ordine")) = CodiciOrdine(1) Then
                dvRow.Item("Ordine") = CodiciOrdine(0)
                Exit For
            End If
        Next
        For Each dvRow As DataRowView In dvCampi
            If CInt(dvRow.Item("Ordine")) = 0 Then
                dvRow.Item("Ordine") = CodiciOrdine(1)
                Exit For
            End If
        Next

        dvCampi.Sort = "Ordine,Codice"
        gridCampi.MoveLast()
        gridCampi.MoveFirst()

        ' The moved field now holds the neighbour's old Ordine, CodiciOrdine(1), so its position
        ' in the sorted view is counted to put the selection back on it; in the example above that
        ' is the row now holding Ordine 2.
        Dim RowInizialCounter As Integer = 0
        For Each dvRow As DataRowView In dvCampi
            If CInt(dvRow.Item("Ordine")) = CodiciOrdine(1) Then
                gridCampi.Row = RowInizialCounter
                Exit For
            End If
            RowInizialCounter += 1
        Next
    End Sub

    ''' <summary>
    ''' Adds a picture to the background list. Loading it as a Bitmap checks that the file is an
    ''' image, and disposing it at once releases the file before the copy. A file already in the
    ''' backgrounds folder under the same name is not overwritten. Any failure, from a file that is
    ''' not an image to a failed copy, shows the warning and leaves the list as it was.
    ''' </summary>
    Private Sub btnSfondo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim OpenFile As New OpenFileDialog
        With OpenFile
            .Title = ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Scegli_immagine)
            .InitialDirectory = ConfigurazioniSoftware.PercorsoFilesSfondi
            If .ShowDialog = DialogResult.OK AndAlso .FileName <> String.Empty Then
                Try
                    Dim NewImage As Image = Bitmap.FromFile(.FileName)
                    NewImage.Dispose()
                    Dim NameImage As String = System.IO.Path.GetFileName(.FileName)

                    'copia il file nella cartella Sfondi
                    If Not FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesSfondi & NameImage) Then
                        System.IO.File.Copy(.FileName, ConfigurazioniSoftware.PercorsoFilesSfondi & NameImage)
                    End If
                    cmbSfondo.Items.Add(NameImage)
                    cmbSfondo.Text = NameImage
                Catch ex As Exception
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.File_non_presente_), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            End If
        End With
        OpenFile.Dispose()
    End Sub

    '-----------------------------------------------------------------------
    'TOOLBAR
    '-----------------------------------------------------------------------
    Private Sub tlbBtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub tlbBtnNuovo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("NUOVO")
    End Sub

    Private Sub tlbBtnClona_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("CLONA")
    End Sub

    Private Sub tlbBtnSalva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("SALVA")
    End Sub

    Private Sub tlbBtnAbbandona_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("ABBANDONA")
    End Sub

    Private Sub tlbBtnElimina_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("ELIMINA")
    End Sub

    Private Sub tlbBtnTrova_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("TROVA")
    End Sub

    ''' <summary>
    ''' Runs each form command by its code, whether it came from a toolbar button or from a shortcut
    ''' key. NUOVO, CLONA and TROVA first ask about unsaved changes, and answering No abandons the
    ''' command. SALVA and ELIMINA use txtCatalogo.Enabled to tell a catalogue not yet saved from
    ''' one loaded from the list.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "HELP"
                ' The help topic follows the user's language; any language other than ITALIANO
                ' gets the English topic.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Configura Archivio")
                Else
                    ConfigurazioniSoftware.Help_Avvia("File Configuration")
                End If

            Case "NUOVO"
                With ConfigurazioniSoftware
                    If bModifica Then
                        If MessageBox.Show(.DescrizioniInLingua(GenericheDescrizione.In_seguito_alle_modifiche_apportate) & Environment.NewLine & .DescrizioniInLingua(GenericheDescrizione.Vuoi_salvare_ora), .DescrizioniInLingua(GenericheDescrizione.DomandaChiusura), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                            Exit Select
                        End If
                    End If
                End With
                ' With no templates folder, or an empty one, the base structure goes straight into
                ' the grid. Otherwise the template dialog decides, and a cancelled dialog leaves
                ' the current catalogue on screen untouched.
                If Not FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesModelli) OrElse My.Computer.FileSystem.GetFiles(ConfigurazioniSoftware.PercorsoFilesModelli).Count = 0 Then
                    'VISUALIZZA IL MODELLO PER 'CATALOGHI'
                    Me.Cursor = Cursors.WaitCursor
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    GestioneCatalogoStruttura.LoadTable(String.Empty, False)
                    AggiornaGrid()
                    txtCatalogo.Enabled = True
                    txtCatalogo.Focus()
                    bModifica = False
                    Me.Cursor = Cursors.Default
                Else
                    'CARICA IL MODELLO 'TEMPLATES'
                    If CaricaModello() Then
                        Me.Cursor = Cursors.WaitCursor
                        ConfigurazioniSoftware.AzzeraForm(Me)
                        txtCatalogo.Enabled = True
                        txtCatalogo.Focus()
                        bModifica = False
                        Me.Cursor = Cursors.Default
                    End If
                End If

            ' Keeps the loaded structure and the other fields and only empties and unlocks the
            ' name, so the next save takes the new-catalogue path and writes this structure under
            ' the new name.
            Case "CLONA"
                With ConfigurazioniSoftware
                    If bModifica Then
                        If MessageBox.Show(.DescrizioniInLingua(GenericheDescrizione.In_seguito_alle_modifiche_apportate) & Environment.NewLine & .DescrizioniInLingua(GenericheDescrizione.Vuoi_salvare_ora), .DescrizioniInLingua(GenericheDescrizione.DomandaChiusura), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                            Exit Select
                        End If
                    End If
                End With

                Me.Cursor = Cursors.WaitCursor

                txtCatalogo.Text = String.Empty
                txtCatalogo.Enabled = True
                txtCatalogo.Focus()
                bModifica = False
                Me.Cursor = Cursors.Default

            Case "SALVA"
                ' An enabled name box means a catalogue not yet saved: its name is checked and
                ' normalised, and a new list row is added. Otherwise, when the existing
                ' catalogue's data folder is present, a backup is offered first, with Yes as the
                ' default.
                If txtCatalogo.Enabled = True Then
                    If txtCatalogo.Text.Trim.Length = 0 Then
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Definire_Nome_Catalogo), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    ElseIf (txtCatalogo.Text.Trim.ToUpper = "TEMPLATES") OrElse (txtCatalogo.Text.Trim.ToUpper = "BACKUP") OrElse (txtCatalogo.Text.Trim.ToUpper = "CATALOGHI") Then
                        MessageBox.Show("'" & txtCatalogo.Text.Trim & "' " & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Nome_non_ammesso), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    Else
                        ' Spaces, backslashes, slashes and apostrophes become underscores, so "Old
                        ' Books/Rare" is saved as "Old_Books_Rare", and the name box shows the
                        ' result.
                        txtCatalogo.Text = txtCatalogo.Text.Trim.Replace(" ", "_").Replace("\", "_").Replace("/", "_").Replace("'", "_")
                    End If
                    If bEsisteArchivio Then
                        ' A duplicate is any list entry that GetCatalogo returns with a non-empty
                        ' Codice for the normalised name.
                        If GestioneCataloghi.GetCatalogo(txtCatalogo.Text.Trim).Codice.Length > 0 Then
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Catalogo) & " '" & txtCatalogo.Text.Trim & "' " & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.gia_creato), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        End If
                    End If
                    ' The new row joins the list before SalvataggioDati runs, and SalvataggioDati
                    ' is given that row.
                    RowCatalogo = GestioneCataloghi.dtArchivio.Rows.Add()
                ElseIf FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim) Then
                    If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Sono_state_effettuate_modifiche_struttura) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Effettuare_Backup_Archivio_collegato), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                        Dim FunzioneBackup As New Backup
                        FunzioneBackup.ConfigurazioniSoftware = ConfigurazioniSoftware
                        FunzioneBackup.SalvataggioArchivi(txtCatalogo.Text.Trim, String.Empty)
                    End If
                End If

                Me.Cursor = Cursors.WaitCursor
                ' Commits the cell still being edited, so the last value typed reaches dtArchivio
                ' before the definitions and the data files are processed.
                gridCampi.UpdateData()
                ' Marks the field rows as unchanged; the comparison further down uses the
                ' dtCampi_Old snapshot rather than row versions.
                GestioneCatalogoStruttura.dtArchivio.AcceptChanges()

                ' Each field with a type gets at least the standard definition before saving, so
                ' every lookup by key further down finds a table for a typed field.
                For Each RowCampo As DataRow In GestioneCatalogoStruttura.dtArchivio.Rows
                    If Not RowCampo("Tipo") Is DBNull.Value AndAlso RowCampo("Tipo").ToString.Length > 0 Then
                        Dim CodiceCampo As String = "C" & RowCampo("Codice").ToString
                        If Not GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(CodiceCampo) Then
                            Dim dtCampiDefinizione As New DataTable
                            GestioneCatalogoStruttura.GeneraCampiStandard(dtCampiDefinizione, RowCampo("Tipo").ToString)
                            dtCampiDefinizione.TableName = CodiceCampo
                            GestioneCatalogoStruttura.dtDefinizioniCampo.Add(CodiceCampo, dtCampiDefinizione)
                        End If
                    End If
                Next

                ' Everything up to the final AggiornaGrid runs only when SalvataggioDati reports
                ' success: the list and the structure are saved, then the catalogue's data files
                ' are brought in line with the new structure.
                If ConfigurazioniSoftware.SalvataggioDati(Me, RowCatalogo) Then
                    'salva il catalogo nuovo
                    GestioneCataloghi.SaveTable()

                    'modifica la struttura, se modificata
                    GestioneCatalogoStruttura.SaveCampi(txtCatalogo.Text.Trim)

                    ' The data folder is looked for under the name as saved, then with spaces as
                    ' underscores.
                    Dim PercorsoDB As String = ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text
                    If FunzioniFiles.Directory.TestaEsistenza(PercorsoDB) Then
                    ElseIf FunzioniFiles.Directory.TestaEsistenza(PercorsoDB.Replace(" ", "_")) Then
                        PercorsoDB = PercorsoDB.Replace(" ", "_")
                    End If
                    If FunzioniFiles.Directory.TestaEsistenza(PercorsoDB) Then

                        ' Each field's current Tipo is compared with its row in the snapshot. A
                        ' type now with no old row or no old type is a new field, a type both now
                        ' and before is an existing field, and no type now with one before is a
                        ' deleted field. Field columns are rewritten only in folder files whose
                        ' name starts with "A", and table sub-fields in files under the Tabelle
                        ' subfolder.
                        Dim KeyTemp As String
                        For Each RowCampo As DataRow In GestioneCatalogoStruttura.dtArchivio.Rows
                            Dim dvCampo_Old As New DataView(dtCampi_Old, "Codice = '" & RowCampo("Codice").ToString & "'", String.Empty, DataViewRowState.CurrentRows)
                            ' The field whose Codice is FOTO, in any case, keeps the bare key
                            ' FOTO; every other field is keyed "C" plus its Codice, such as "C12".
                            If RowCampo("Codice").ToString.ToUpper <> "FOTO" Then
                                KeyTemp = "C" & RowCampo("Codice").ToString
                            Else
                                KeyTemp = "FOTO"
                            End If

                            If Not RowCampo("Tipo") Is DBNull.Value Then    'CASO CAMPO ESISTENTE O NUOVO

                                ' A new field gets an empty column of its type in each file. Table
                                ' fields add nothing at this level, and types not listed, such as
                                ' the OpenLibrary type, add nothing either.
                                If dvCampo_Old.Count = 0 OrElse dvCampo_Old(0)("Tipo") Is DBNull.Value Then  'caso CAMPO NUOVO
                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                        Select Case RowCampo("Tipo").ToString
                                            Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoCombo.Codice, GestioneCatalogoStruttura.TipoComboDropDown.Codice, GestioneCatalogoStruttura.TipoNumero.Codice, GestioneCatalogoStruttura.TipoCheck.Codice, GestioneCatalogoStruttura.TipoData.Codice, GestioneCatalogoStruttura.TipoFile.Codice, GestioneCatalogoStruttura.TipoLink.Codice
                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                    If RowCampo("Codice").ToString.ToUpper <> "FOTO" Then
                                                        RidefinisciCampo(NomeFile, KeyTemp, False, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                    Else
                                                        RidefinisciCampo(NomeFile, KeyTemp, False, "FOTO", GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                    End If
                                                End If
                                            Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                '-----------------------
                                                'LA MODIFICA AGISCE SOLO A LIVELLO DI 'CODICE' E ' 'NOME'
                                                '-----------------------
                                        End Select
                                    Next
                                Else                                'caso CAMPO ESISTENTE
                                    ' An existing field is converted when its type changed or one
                                    ' of its limits shrank; a widened limit, or a check or date
                                    ' field left unchanged, leaves the files as they are. No
                                    ' branch here handles a field now of the link or OpenLibrary
                                    ' type, so those leave the files unchanged.
                                    Select Case RowCampo("Tipo").ToString
                                        Case GestioneCatalogoStruttura.TipoTesto.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoTesto.Codice
                                                    ' Text kept as text is rebuilt only when a
                                                    ' definition exists and either the old one lacks
                                                    ' CaratteriMAX or the new maximum is lower: cutting
                                                    ' 50 to 30 trims longer values, while raising it to
                                                    ' 80 leaves the files untouched.
                                                    If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(KeyTemp) AndAlso (Not dsDefinizioni_Old.Tables(KeyTemp).Columns.Contains("CaratteriMAX") OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows(0)("CaratteriMAX")) < CInt(dsDefinizioni_Old.Tables(KeyTemp).Rows(0)("CaratteriMAX"))) Then
                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                                RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                            End If
                                                        Next
                                                    End If
                                                ' This change from a combo first deletes the field's
                                                ' stored list of values, Valori\V plus its Codice,
                                                ' such as Valori\V12.xml, then converts the column
                                                ' under the same length rule as text.
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    'Elimina tutto il file 'Valori'
                                                    FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                    If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(KeyTemp) AndAlso (Not dsDefinizioni_Old.Tables(KeyTemp).Columns.Contains("CaratteriMAX") OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows(0)("CaratteriMAX")) < CInt(dsDefinizioni_Old.Tables(KeyTemp).Rows(0)("CaratteriMAX"))) Then
                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                                RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                            End If
                                                        Next
                                                    End If
                                                Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoNumero.Codice, GestioneCatalogoStruttura.TipoCheck.Codice, GestioneCatalogoStruttura.TipoData.Codice, GestioneCatalogoStruttura.TipoFile.Codice, GestioneCatalogoStruttura.TipoLink.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                ' A former table field only has the column added,
                                                ' with no conversion of values.
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, False, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        ' A combo kept as a combo is rebuilt only when its maximum
                                        ' length shrank, and then its values file is deleted
                                        ' first. From a table the column is only added, and from
                                        ' any other type it is converted.
                                        Case GestioneCatalogoStruttura.TipoCombo.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(KeyTemp) AndAlso (Not dsDefinizioni_Old.Tables(KeyTemp).Columns.Contains("CaratteriMAX") OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows(0)("CaratteriMAX")) < CInt(dsDefinizioni_Old.Tables(KeyTemp).Rows(0)("CaratteriMAX"))) Then
                                                        'Elimina tutto il file 'Valori'
                                                        FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                                RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                            End If
                                                        Next
                                                    End If
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, False, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case Else
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        ' A drop-down combo is always rebuilt, whatever its old
                                        ' type, so its stored values are matched against the
                                        ' current list of Valore entries.
                                        Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                    RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                End If
                                            Next
                                        Case GestioneCatalogoStruttura.TipoNumero.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoNumero.Codice
                                                    ' Number kept as number is rebuilt when ValoreMax or
                                                    ' DecimaliMax went down: lowering DecimaliMax from 3
                                                    ' to 2 rounds stored values to 2 places. If the old
                                                    ' definitions have no table for this key, nothing is
                                                    ' done.
                                                    If GestioneCatalogoStruttura.dtDefinizioniCampo.ContainsKey(KeyTemp) AndAlso dsDefinizioni_Old.Tables.Contains(KeyTemp) AndAlso (CDbl(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows(0)("ValoreMax")) < CDbl(dsDefinizioni_Old.Tables(KeyTemp).Rows(0)("ValoreMax")) OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows(0)("DecimaliMax")) < CInt(dsDefinizioni_Old.Tables(KeyTemp).Rows(0)("DecimaliMax"))) Then
                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                                RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                            End If
                                                        Next
                                                    End If
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    'Elimina il file 'Valori'
                                                    FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoComboDropDown.Codice, GestioneCatalogoStruttura.TipoCheck.Codice, GestioneCatalogoStruttura.TipoData.Codice, GestioneCatalogoStruttura.TipoFile.Codice, GestioneCatalogoStruttura.TipoLink.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, False, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        ' A check kept as a check needs no work; from any other
                                        ' type every value becomes False.
                                        Case GestioneCatalogoStruttura.TipoCheck.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoCheck.Codice
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    'Elimina il file 'Valori'
                                                    FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case Else
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        Case GestioneCatalogoStruttura.TipoFile.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoFile.Codice
                                                    ' File kept as file is rebuilt only when
                                                    ' HasDifferentPathForEachItem is on, which also adds
                                                    ' the _Path column if it is missing; the rebuild
                                                    ' empties the stored file names.
                                                    If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                                RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                            End If
                                                        Next
                                                    End If
                                                Case GestioneCatalogoStruttura.TipoCheck.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    'Elimina il file 'Valori'
                                                    FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case Else
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        ' A date kept as a date needs no work; from any other type
                                        ' every value becomes empty (DBNull).
                                        Case GestioneCatalogoStruttura.TipoData.Codice
                                            Select Case dvCampo_Old(0)("Tipo").ToString
                                                Case GestioneCatalogoStruttura.TipoData.Codice
                                                Case GestioneCatalogoStruttura.TipoCombo.Codice
                                                    'Elimina il file 'Valori'
                                                    FunzioniFiles.File.Delete(PercorsoDB & "\Valori\V" & RowCampo("Codice").ToString & ".xml")
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case GestioneCatalogoStruttura.TipoTabella.Codice
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                                Case Else
                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                            RidefinisciCampo(NomeFile, KeyTemp, True, RowCampo("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                        End If
                                                    Next
                                            End Select
                                        ' A table kept as a table is compared one sub-field at a
                                        ' time against the old table definition. Any other field
                                        ' turned into a table has its column dropped from the data
                                        ' files.
                                        Case GestioneCatalogoStruttura.TipoTabella.Codice
                                            If dvCampo_Old(0)("Tipo").ToString = GestioneCatalogoStruttura.TipoTabella.Codice Then
                                                For Each RowCampoT As DataRow In GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp).Rows
                                                    ' KeyTempT keys the sub-field's own definition, such
                                                    ' as "C4T2" for sub-field 2 of table field C4, while
                                                    ' CodiceCampoTabella, "C2" there, is the column name
                                                    ' inside the table file.
                                                    Dim KeyTempT As String = KeyTemp & "T" & RowCampoT("Codice").ToString
                                                    Dim CodiceCampoTabella As String = "C" & RowCampoT("Codice").ToString
                                                    ' The old sub-field row with the same Codice, taken
                                                    ' from the table's definition as last read.
                                                    Dim dvCampoT_Old As New DataView(dsDefinizioni_Old.Tables(KeyTemp), "Codice = " & RowCampoT("Codice").ToString, String.Empty, DataViewRowState.CurrentRows)
                                                    If Not RowCampoT("Tipo") Is DBNull.Value AndAlso RowCampoT("Tipo").ToString.Trim.Length > 0 Then   'Caso Campo esistente o Nuovo
                                                        ' A new sub-field, or one with no old type, gets an
                                                        ' empty column of its type in each matching table
                                                        ' file.
                                                        If dvCampoT_Old.Count = 0 OrElse dvCampoT_Old(0)("Tipo") Is DBNull.Value OrElse dvCampoT_Old(0)("Tipo").ToString.Trim.Length = 0 Then  'caso CAMPO NUOVO
                                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                ' Only files starting with "T" under Tabelle are
                                                                ' table files, and "T" plus the table's Codice
                                                                ' (T4.xml for C4) holds this table's rows.
                                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                    RidefinisciCampo(NomeFile, CodiceCampoTabella, False, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTemp))
                                                                End If
                                                            Next
                                                        Else                                'caso CAMPO ESISTENTE
                                                            ' Existing sub-fields are handled by old type first.
                                                            ' Text is rebuilt when CaratteriMAX shrank, numbers
                                                            ' when ValoreMax or DecimaliMax shrank, and other
                                                            ' type changes always; a check kept as a check is
                                                            ' left alone. Old types with no case here, such as
                                                            ' combo or date, leave the table files untouched.
                                                            Select Case dvCampoT_Old(0)("Tipo").ToString
                                                                Case GestioneCatalogoStruttura.TipoTesto.Codice
                                                                    Select Case RowCampoT("Tipo").ToString
                                                                        Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoCombo.Codice
                                                                            If Not dsDefinizioni_Old.Tables(KeyTempT).Columns.Contains("CaratteriMAX") OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT).Rows(0)("CaratteriMAX")) < CInt(dsDefinizioni_Old.Tables(KeyTempT).Rows(0)("CaratteriMAX")) Then
                                                                                For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                                    If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                        RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                                    End If
                                                                                Next
                                                                            End If
                                                                        Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
                                                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                    RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                                End If
                                                                            Next
                                                                        Case GestioneCatalogoStruttura.TipoNumero.Codice, GestioneCatalogoStruttura.TipoCheck.Codice, GestioneCatalogoStruttura.TipoData.Codice
                                                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                    RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                                End If
                                                                            Next
                                                                    End Select
                                                                Case GestioneCatalogoStruttura.TipoNumero.Codice
                                                                    Select Case RowCampoT("Tipo").ToString
                                                                        Case GestioneCatalogoStruttura.TipoNumero.Codice
                                                                            If CDbl(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT).Rows(0)("ValoreMax")) < CDbl(dsDefinizioni_Old.Tables(KeyTempT).Rows(0)("ValoreMax")) OrElse CInt(GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT).Rows(0)("DecimaliMax")) < CInt(dsDefinizioni_Old.Tables(KeyTempT).Rows(0)("DecimaliMax")) Then
                                                                                For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                                    If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                        RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                                    End If
                                                                                Next
                                                                            End If
                                                                        Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoComboDropDown.Codice, GestioneCatalogoStruttura.TipoCheck.Codice, GestioneCatalogoStruttura.TipoData.Codice, GestioneCatalogoStruttura.TipoCombo.Codice
                                                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                    RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                                End If
                                                                            Next
                                                                    End Select
                                                                Case GestioneCatalogoStruttura.TipoComboDropDown.Codice
                                                                    For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                        If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                            RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                        End If
                                                                    Next
                                                                Case GestioneCatalogoStruttura.TipoCheck.Codice
                                                                    If Not RowCampoT("Tipo").ToString = GestioneCatalogoStruttura.TipoCheck.Codice Then
                                                                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                                RidefinisciCampo(NomeFile, CodiceCampoTabella, True, RowCampoT("Tipo").ToString, GestioneCatalogoStruttura.dtDefinizioniCampo(KeyTempT))
                                                                            End If
                                                                        Next
                                                                    End If
                                                            End Select
                                                        End If
                                                    Else        'caso CAMPO ELIMINATO
                                                        ' A sub-field whose type was cleared, and that had
                                                        ' one before, has its column dropped from the
                                                        ' matching table files.
                                                        If dvCampoT_Old.Count > 0 AndAlso Not dvCampoT_Old(0)("Tipo") Is DBNull.Value Then
                                                            For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB & "\Tabelle")
                                                                If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "T" AndAlso KeyTemp = "C" & System.IO.Path.GetFileNameWithoutExtension(NomeFile).Substring(1) Then 'TABELLE
                                                                    RidefinisciCampo(NomeFile, CodiceCampoTabella, True, String.Empty)
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                                    If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                                        RidefinisciCampo(NomeFile, KeyTemp, True, String.Empty)
                                                    End If
                                                Next
                                            End If
                                    End Select
                                End If

                            ElseIf Not dvCampo_Old(0)("Tipo") Is DBNull.Value Then     'CASO CAMPO ELIMINATO
                                For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                                    If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then 'AZIENDE
                                        'elimina il campo preesistente(Codice) se la tabella 'AZIENDE'
                                        If RowCampo("Codice").ToString.ToUpper = "FOTO" Then
                                            RidefinisciCampo(NomeFile, RowCampo("Codice").ToString, True, String.Empty)
                                        Else
                                            RidefinisciCampo(NomeFile, KeyTemp, True, String.Empty)
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' The catalogue's Foto flag decides the two picture columns. When it is
                        ' set, Foto and Foto2 are added if missing, plus their _Path columns when
                        ' HasDifferentPathForEachItem is on; when it is cleared, both are dropped.
                        For Each NomeFile As String In System.IO.Directory.GetFiles(PercorsoDB)
                            If Mid(System.IO.Path.GetFileName(NomeFile), 1, 1).ToUpper = "A" Then
                                If CBool(RowCatalogo("Foto")) Then
                                    RidefinisciCampo(NomeFile, "Foto", False, "FOTO")
                                    RidefinisciCampo(NomeFile, "Foto2", False, "FOTO")
                                Else
                                    RidefinisciCampo(NomeFile, "Foto", True, String.Empty)
                                    RidefinisciCampo(NomeFile, "Foto2", True, String.Empty)
                                End If
                            End If
                        Next

                        'ricrea i files 'hVAL'
                        Dim HelperArchivio As New Archivi
                        ' The combo value files are rebuilt for the whole catalogue only after all
                        ' data files have been rewritten.
                        HelperArchivio.ConfigurazioniSoftware = ConfigurazioniSoftware
                        HelperArchivio.GenerateAllComboValues(txtCatalogo.Text)

                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Modifiche_apportate_soluzione_affidabile), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Dim BackupApp As New Backup
                        BackupApp.ConfigurazioniSoftware = ConfigurazioniSoftware
                        BackupApp.SaveLastModify(txtCatalogo.Text.ToUpper, False)
                    Else
                        ' When no data folder is found under either spelling, only this message is
                        ' shown and no data file is touched.
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.CHIUDI_CARTELLA_DB), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' The snapshot follows the saved structure, so the next save compares
                    ' against it. The unsaved-changes flag is cleared only when SalvataggioDati
                    ' succeeded.
                    AggiornaGrid()
                    bModifica = False
                End If

                ' From here the catalogue counts as saved: its name is locked and the next save
                ' follows the existing-catalogue path.
                bEsisteArchivio = True
                txtCatalogo.Enabled = False
                Me.Cursor = Cursors.Default
            ' Discards unsaved edits. An existing catalogue is refilled from its list row and its
            ' structure is reloaded from disk, which also retakes the snapshot; a catalogue not
            ' yet saved is emptied and its name cleared.
            Case "ABBANDONA"
                Me.Cursor = Cursors.WaitCursor
                If Not txtCatalogo.Enabled Then
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    ConfigurazioniSoftware.RiempiForm(Me, RowCatalogo)
                    GestioneCatalogoStruttura.LoadTable(txtCatalogo.Text.Trim, False)
                    AggiornaGrid()
                Else
                    RowCatalogo = Nothing
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    txtCatalogo.Text = String.Empty
                    txtCatalogo.Focus()
                End If
                bModifica = False
                Me.Cursor = Cursors.Default

            Case "ELIMINA"
                ' An empty name, or the name of a new catalogue not saved yet, stops here without
                ' asking. Both confirmations default to No. The data folder, the catalogue file and
                ' its definition file are then deleted.
                If txtCatalogo.Text.Trim.Length = 0 OrElse txtCatalogo.Enabled OrElse MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Questo_eliminera_archivio) & " '" & txtCatalogo.Text.Trim & "'" & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Eliminare_catalogo_), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Exit Sub
                If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Operazione_implica_completa_cancellazione) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Sicuro_eliminare_archivio), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Exit Sub
                Me.Cursor = Cursors.WaitCursor
                ' The data folder and both catalogue files go before the list row is removed.
                FunzioniFiles.Directory.Delete(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text)
                FunzioniFiles.File.Delete(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim & ".xml")
                FunzioniFiles.File.Delete(ConfigurazioniSoftware.PercorsoFilesDB & txtCatalogo.Text.Trim & " DefinizioneCampi.xml")
                ' For the only catalogue, the whole list file is deleted instead of saving an
                ' empty list. Either way RowCatalogo must be a row of dtArchivio for Remove.
                If GestioneCataloghi.dtArchivio.Rows.Count = 1 Then
                    FunzioniFiles.File.Delete(ConfigurazioniSoftware.PercorsoFilesDB & "Cataloghi.xml")
                    GestioneCataloghi.dtArchivio.Rows.Remove(RowCatalogo)
                Else
                    'Elimina catalogo dalla tabella 'Catalogo'
                    GestioneCataloghi.dtArchivio.Rows.Remove(RowCatalogo)
                    'Salva la tabella 'Catalogo'
                    GestioneCataloghi.SaveTable()
                End If
                ' The form is left ready for a new catalogue: fields cleared, no current row and
                ' the name unlocked.
                ConfigurazioniSoftware.AzzeraForm(Me)
                txtCatalogo.Text = String.Empty
                AggiornaGrid()
                RowCatalogo = Nothing
                bModifica = False
                txtCatalogo.Enabled = True
                txtCatalogo.Focus()
                Me.Cursor = Cursors.Default
            Case "TROVA"
                ' No cancels the search, as for the other commands. RicercaCatalogo hides the
                ' form, so it is shown again whatever the outcome. A new catalogue is offered the
                ' templates, as at start.
                If bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.In_seguito_alle_modifiche_apportate) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.Vuoi_salvare_ora), ConfigurazioniSoftware.DescrizioniInLingua(GenericheDescrizione.DomandaChiusura), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Exit Sub
                If RicercaCatalogo() Then
                    bModifica = False
                    ' Choosing the new-catalogue entry in the search leads to the template dialog,
                    ' and its result is not checked here.
                    If RowCatalogo Is Nothing Then CaricaModello()
                End If
                Me.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites one XML data file so that column NomeCampo matches a field's new structure. An
    ''' empty Struttura with EliminaCampo True drops the column. EliminaCampo False adds the column
    ''' without filling it. EliminaCampo True with a type rebuilds the column and converts every
    ''' stored value. dtDefinizione is the field's definition table, read for CaratteriMax,
    ''' DecimaliMax, ValoreMax or the list of Valore entries. The file is written back in every
    ''' case, even when nothing changed.
    ''' </summary>
    Private Sub RidefinisciCampo(ByVal NomeFile As String, ByVal NomeCampo As String, ByVal EliminaCampo As Boolean, Optional ByVal Struttura As String = "", Optional ByVal dtDefinizione As DataTable = Nothing)
        ' The whole file is loaded, and its first table is the one changed and written back.
        Dim Ds_Archivio As New DataSet
        Ds_Archivio.ReadXml(NomeFile)
        Dim Dt_Archivio As DataTable = Ds_Archivio.Tables(0)

        ' Dropping a column the file does not have does nothing, so a deletion can run again
        ' without error.
        If Struttura.Length = 0 AndAlso EliminaCampo Then
            If Dt_Archivio.Columns.Contains(NomeCampo) Then
                Dt_Archivio.Columns.Remove(NomeCampo)
            End If
        ElseIf Struttura.Length > 0 Then
            ' Adding a column: the FOTO case adds only what is missing, so it can run on every
            ' save, while the other types add their column unconditionally.
            If EliminaCampo = False Then
                Select Case Struttura
                    Case "FOTO"
                        If Not Dt_Archivio.Columns.Contains(NomeCampo) Then
                            Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        End If
                        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso Not Dt_Archivio.Columns.Contains(NomeCampo & "_Path") Then
                            Dt_Archivio.Columns.Add(NomeCampo & "_Path", GetType(System.String))
                        End If
                    Case GestioneCatalogoStruttura.TipoTesto.Codice, GestioneCatalogoStruttura.TipoCombo.Codice, GestioneCatalogoStruttura.TipoComboDropDown.Codice, GestioneCatalogoStruttura.TipoLink.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                    Case GestioneCatalogoStruttura.TipoFile.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                            Dt_Archivio.Columns.Add(NomeCampo & "_Path", GetType(System.String))
                        End If
                    Case GestioneCatalogoStruttura.TipoNumero.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.Double))
                    Case GestioneCatalogoStruttura.TipoData.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.DateTime))
                    Case GestioneCatalogoStruttura.TipoCheck.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.Boolean))
                End Select
            Else
                ' The old column, or an empty one when the file lacks it, is renamed to the
                ' placeholder @@@, so the rebuilt column can take the original name with its new
                ' data type; the placeholder is dropped at the end.
                If Not Dt_Archivio.Columns.Contains(NomeCampo) Then
                    Dt_Archivio.Columns.Add("@@@", GetType(System.String))
                Else
                    Dt_Archivio.Columns(NomeCampo).ColumnName = "@@@"
                End If
                Select Case Struttura
                    Case GestioneCatalogoStruttura.TipoTesto.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            ' Boolean and DateTime sources and nulls become an empty string rather
                            ' than "True" or a date text. Values longer than CaratteriMax are cut:
                            ' a 40-character value with CaratteriMax 30 keeps its first 30
                            ' characters. The cut is applied only when dtDefinizione has rows.
                            If Dt_Archivio.Columns("@@@").DataType Is GetType(System.Boolean) OrElse RowArchivio("@@@") Is DBNull.Value Then
                                RowArchivio(NomeCampo) = String.Empty
                            ElseIf Dt_Archivio.Columns("@@@").DataType Is GetType(System.DateTime) Then
                                RowArchivio(NomeCampo) = String.Empty
                            Else
                                RowArchivio(NomeCampo) = RowArchivio("@@@").ToString
                                If dtDefinizione.Rows.Count > 0 AndAlso RowArchivio(NomeCampo).ToString.Length > CInt(dtDefinizione.Rows(0)("CaratteriMax")) Then
                                    RowArchivio(NomeCampo) = RowArchivio(NomeCampo).ToString.Substring(0, CInt(dtDefinizione.Rows(0)("CaratteriMax")))
                                End If
                            End If
                        Next
                    Case GestioneCatalogoStruttura.TipoCombo.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            ' Same conversion as text, but CaratteriMax is read from the first
                            ' definition row with no row count check, so dtDefinizione must hold at
                            ' least one row here.
                            If Dt_Archivio.Columns("@@@").DataType Is GetType(System.Boolean) OrElse RowArchivio("@@@") Is DBNull.Value Then
                                RowArchivio(NomeCampo) = String.Empty
                            ElseIf Dt_Archivio.Columns("@@@").DataType Is GetType(System.DateTime) Then
                                RowArchivio(NomeCampo) = String.Empty
                            Else
                                RowArchivio(NomeCampo) = RowArchivio("@@@").ToString
                                If RowArchivio(NomeCampo).ToString.Length > CInt(dtDefinizione.Rows(0)("CaratteriMax")) Then
                                    RowArchivio(NomeCampo) = RowArchivio(NomeCampo).ToString.Substring(0, CInt(dtDefinizione.Rows(0)("CaratteriMax")))
                                End If
                            End If
                        Next
                    Case GestioneCatalogoStruttura.TipoComboDropDown.Codice, GestioneCatalogoStruttura.TipoLink.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        ' A value is kept only when it equals one of the Valore entries, ignoring
                        ' case and outer spaces, and it is then stored with the entry's own
                        ' spelling, so " red " becomes "Red" when the list holds "Red". Booleans
                        ' and nulls become empty strings, and values with no match stay DBNull.
                        Dim valoretemp As String
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            If Dt_Archivio.Columns("@@@").DataType Is GetType(System.Boolean) OrElse RowArchivio("@@@") Is DBNull.Value Then
                                RowArchivio(NomeCampo) = String.Empty
                            Else
                                For Each RowTemp As DataRow In dtDefinizione.Rows
                                    valoretemp = RowTemp("Valore").ToString
                                    If RowArchivio("@@@").ToString.Trim.ToUpper = valoretemp.Trim.ToUpper Then
                                        RowArchivio(NomeCampo) = valoretemp
                                    End If
                                Next
                            End If
                        Next
                    Case GestioneCatalogoStruttura.TipoNumero.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.Double))
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            ' Booleans, nulls and text that IsNumeric rejects become 0. Other
                            ' values are rounded to DecimaliMax places and capped at ValoreMax, so
                            ' 7.256 with DecimaliMax 1 and ValoreMax 5 rounds to 7.3 and is stored
                            ' as 5.
                            If Dt_Archivio.Columns("@@@").DataType Is GetType(System.Boolean) OrElse RowArchivio("@@@") Is DBNull.Value OrElse Not IsNumeric(RowArchivio("@@@").ToString) Then
                                RowArchivio(NomeCampo) = 0
                            Else
                                RowArchivio(NomeCampo) = Math.Round(System.Convert.ToDouble(RowArchivio("@@@")), CInt(dtDefinizione.Rows(0)("DecimaliMax")))
                                If CDbl(RowArchivio(NomeCampo)) > CDbl(dtDefinizione.Rows(0)("ValoreMax")) Then
                                    RowArchivio(NomeCampo) = dtDefinizione.Rows(0)("ValoreMax")
                                End If
                            End If
                        Next
                    ' Dates are not converted: every row starts empty.
                    Case GestioneCatalogoStruttura.TipoData.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.DateTime))
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            RowArchivio(NomeCampo) = DBNull.Value
                        Next
                    ' Every row starts as False, whatever it held before.
                    Case GestioneCatalogoStruttura.TipoCheck.Codice
                        Dt_Archivio.Columns.Add(NomeCampo, GetType(System.Boolean))
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            RowArchivio(NomeCampo) = False
                        Next
                    ' Stored file names are reset to empty strings, and the _Path column, when
                    ' added here, starts empty too.
                    Case GestioneCatalogoStruttura.TipoFile.Codice
                        If Not Dt_Archivio.Columns.Contains(NomeCampo) Then
                            Dt_Archivio.Columns.Add(NomeCampo, GetType(System.String))
                        End If
                        For Each RowArchivio As DataRow In Dt_Archivio.Rows
                            RowArchivio(NomeCampo) = String.Empty
                        Next
                        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso Not Dt_Archivio.Columns.Contains(NomeCampo & "_Path") Then
                            Dt_Archivio.Columns.Add(NomeCampo & "_Path", GetType(System.String))
                            For Each RowArchivio As DataRow In Dt_Archivio.Rows
                                RowArchivio(NomeCampo & "_Path") = String.Empty
                            Next
                        End If
                End Select
                ' Removing the placeholder discards the old values, so a Struttura with no case
                ' above, such as the table type, ends with the column gone and nothing in its
                ' place.
                Dt_Archivio.Columns.Remove("@@@")
            End If
        End If

        ' Written with its schema, so the new column types are read back as the same types the
        ' next time the file is loaded.
        Ds_Archivio.WriteXml(NomeFile, System.Data.XmlWriteMode.WriteSchema)
        Dt_Archivio.Dispose()
        Ds_Archivio.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the catalogue search dialog over the list and loads the chosen entry into the form. It
    ''' returns False at once when no catalogue exists, and otherwise returns the dialog's
    ''' bSeleziona. The form stays hidden unless something is chosen, so after a cancel the caller
    ''' decides whether to show or close it. A returned row of Nothing is treated as a new
    ''' catalogue.
    ''' </summary>
    Private Function RicercaCatalogo() As Boolean
        If bEsisteArchivio = False Then Exit Function

        Me.Visible = False
        Dim FrmRicerca As New Ricerca.Collezione
        Dim bSelezionato As Boolean
        With FrmRicerca
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .dtCollezioni = GestioneCataloghi.dtArchivio
            .ShowDialog()
            bSelezionato = .bSeleziona
            If bSelezionato Then
                RowCatalogo = .RowCollezione
                ' Form and lists are cleared first, so nothing from the previous catalogue
                ' survives into the one being loaded.
                ConfigurazioniSoftware.AzzeraForm(Me)
                AzzeraCampiGrid()
                txtCatalogo.Text = String.Empty
                If Not RowCatalogo Is Nothing Then
                    ' RiempiForm fills txtCatalogo from the row, and the structure is then loaded
                    ' under that name, so these two calls must stay in this order.
                    ConfigurazioniSoftware.RiempiForm(Me, RowCatalogo)
                    GestioneCatalogoStruttura.LoadTable(txtCatalogo.Text.Trim, False)
                    ' Locking the name marks the catalogue as existing for SALVA and ELIMINA.
                    txtCatalogo.Enabled = False
                Else
                    ' A new catalogue starts from the base structure; the callers then offer the
                    ' templates over it.
                    GestioneCatalogoStruttura.LoadTable(String.Empty, False)
                    txtCatalogo.Enabled = True
                    txtCatalogo.Focus()
                End If
                AggiornaGrid()
                Me.Visible = True
            End If
            .Dispose()
        End With
        FrmRicerca = Nothing
        Return bSelezionato
    End Function

    ''' <summary>
    ''' Offers the template dialog for a new catalogue. With no templates folder, or no files in it,
    ''' the base structure is loaded and False returned without a dialog. Otherwise the result is
    ''' the dialog's bSeleziona, so False also means the user cancelled, and then nothing is loaded.
    ''' </summary>
    Private Function CaricaModello() As Boolean
        If FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesModelli) = False OrElse My.Computer.FileSystem.GetFiles(ConfigurazioniSoftware.PercorsoFilesModelli).Count = 0 Then
            'VISUALIZZA IL MODELLO PER 'CATALOGHI'
            GestioneCatalogoStruttura.LoadTable(String.Empty, False)
            AggiornaGrid()
            Return False
        End If

        Dim FrmCaricaModello As New Template
        Dim bSelezionato As Boolean
        With FrmCaricaModello
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .ShowDialog()
            If .bSeleziona Then
                txtCatalogo.Text = String.Empty
                AzzeraCampiGrid()
                ' The base structure is always loaded first. A chosen template is then loaded with
                ' the second argument True, and an empty template name keeps the base structure
                ' alone.
                GestioneCatalogoStruttura.LoadTable(String.Empty, False)
                If .ModelloSelezionato.Length > 0 Then                                       'carica il modello
                    GestioneCatalogoStruttura.LoadTable(.ModelloSelezionato, True)
                End If
                ' The name was cleared above, so no snapshot is taken here; the grid is only
                ' rebound.
                AggiornaGrid()
            End If
            bSelezionato = .bSeleziona
            .Dispose()
        End With
        FrmCaricaModello = Nothing
        Return bSelezionato
    End Function

End Class
