' Shows a small form where the user picks a template file from the configured templates folder.
' Form_Load builds the controls and fills the combo with a blank first entry followed by file
' names, then ConfiguraOggetti sizes and places everything relative to the combo. OK sets
' bSeleziona and, unless the blank entry is chosen, copies the trimmed name into
' ModelloSelezionato before closing. Cancel closes without touching either value, so callers read
' both properties after the form closes. Help is reached by the toolbar button or the configured
' help key, and both route through FunzioniToolbar.
Imports C1.Win.C1TrueDBGrid

Imports System.Drawing
Imports System.Math

Imports System.IO
Imports Telerik.WinControls

Imports FunzioniComuni
Imports Configurazioni


Public Class Template
    Inherits MyForm


    ''' <summary>
    ''' Stays empty if the user cancels or confirms the blank first entry.
    ''' </summary>
    Private _ModelloSelezionato As String = String.Empty

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    Private ReadOnly lblTemplate As New MyLabel(1)
    Private ReadOnly cmbTemplate As New MyComboBox(1)
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    ''' <summary>
    ''' Only btnOK_Click sets this to True, so it stays False when the form is closed by Cancel or
    ''' by the window's close box.
    ''' </summary>
    Private _bSeleziona As Boolean

    Public Property bSeleziona() As Boolean
        Get
            bSeleziona = _bSeleziona
        End Get
        Set(ByVal Value As Boolean)

            _bSeleziona = Value
        End Set
    End Property

#Region "EVENTI MAIN FORM"

    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click


        ' Keeps the form hidden while controls are added and laid out. It is shown again at the
        ' end of Form_Load.
        Me.Visible = False

        With ConfigurazioniSoftware

            .DefinizioneObjStd(Me, "")

            Me.Text = .DescrizioniInLingua(75)

        End With

        'inizializzazione barra toolbar  
        With tlbBtnHelp
            .ToolTipText =
                ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) &
                " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        End With
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)

        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click


        Me.Controls.Add(tlbStandard)

        With lblTemplate
            .IndiceDescrizione = 76
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(lblTemplate)

        With cmbTemplate
            .PosizioneRiga = lblTemplate.PosizioneRiga
            .PosizioneColonna = 2
            .Definisci_MaxLenght(50)

            'prima scelta vuota
            .Items.Add(ConfigurazioniSoftware.DescrizioniInLingua(77))

            Dim scelta As String
            ' The check runs on the whole uppercased path, so a folder in the path containing that
            ' text would exclude every file.
            For Each File As String In Directory.GetFiles(ConfigurazioniSoftware.PercorsoFilesModelli)
                scelta = File
                If Not scelta.ToUpper.Contains("DEFINIZIONECAMPI") Then
                    ' Strips folder and extension from the full path, so "...\Fattura.docx"
                    ' becomes "Fattura" and a name with no extension stays as it is.
                    scelta = scelta.Substring(scelta.LastIndexOf(Path.DirectorySeparatorChar) + 1)
                    scelta = Path.GetFileNameWithoutExtension(scelta)
                    .Items.Add(scelta)
                End If
            Next

            ' Index 0 is the blank entry added above.
            .SelectedIndex = 0
            ' DropDownList blocks typing, so Text always matches one of the listed names.
            .DropDownStyle = RadDropDownStyle.DropDownList

        End With

        Me.Controls.Add(cmbTemplate)

        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Me.Controls.Add(btnAnnulla)

        btnOK.IndiceDescrizione = 49
        Me.Controls.Add(btnOK)

        ' Must run after every control is added, because it reads cmbTemplate's position and size.
        ConfiguraOggetti()

        cmbTemplate.Focus()

        Me.Visible = True
    End Sub

    Private Sub Form_KeyPress(ByVal sender As System.Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress

        ' Enter is turned into Tab so it moves focus to the next control instead of triggering a
        ' button.
        If e.KeyChar = ControlChars.Cr Then
            SendKeys.Send(ControlChars.Tab)
        End If

    End Sub

    Private Sub Form_KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")

        End If
    End Sub

#End Region

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

#Region "CONFIGURAZIONE OGGETTI"

    Private Sub ConfiguraOggetti()
        ' Inizializzazione screen

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        'posizione bottoni
        btnAnnulla.Top = cmbTemplate.Top + cmbTemplate.Height + (20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        ' Right-aligns Cancel with the combo. With combo Left 100, Width 200 and button Width 80,
        ' Cancel.Left is 220. With a scale factor of 1, OK.Left is 220 - 80 - 30 = 110.
        btnAnnulla.Left = cmbTemplate.Left + cmbTemplate.Width - btnAnnulla.Width
        btnOK.Top = btnAnnulla.Top
        btnOK.Left = btnAnnulla.Left - btnOK.Width - (30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        'Posizionamento Form
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        ' The background image is loaded only when a path is configured and the file exists.
        ' Otherwise the form keeps its default background.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            'uso immagine come sfondo
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
                Me.BackgroundImage = System.Drawing.Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
            End If

        End If

        ' Pins the toolbar tooltip to the form's right edge, so it must run after Me.Width is set.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        ' Centratura Form
        CenterToScreen()


    End Sub

#End Region

#Region "TOOLBAR SPECIFICO"

    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)

        Select Case CodiceFunzione
            Case "HELP" ' call help
                ' Only the exact string "ITALIANO" opens the Italian topic. Any other language
                ' opens "Templates".
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Modelli")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Templates")
                End If

        End Select
    End Sub

#End Region

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        'impostazione template selezionato
        bSeleziona = True
        ' Confirming the blank entry still leaves bSeleziona True, but ModelloSelezionato keeps
        ' its previous value.
        If cmbTemplate.SelectedIndex <> 0 Then
            ModelloSelezionato = cmbTemplate.Text.Trim
        End If

        Me.Close()

    End Sub

    Public Property ModelloSelezionato() As String
        Get
            ModelloSelezionato = _ModelloSelezionato
        End Get
        Set(value As String)
            ' Assigns only when the value changes. Setting the same name again has no effect.
            If value <> _ModelloSelezionato Then
                _ModelloSelezionato = value

            End If
        End Set
    End Property

End Class
