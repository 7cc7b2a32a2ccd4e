Imports FunzioniComuni
Imports Configurazioni

Namespace Ricerca

    ''' <summary>
    ''' Ricerca dei cataloghi: elenca i cataloghi di dtCollezioni per sceglierne uno. La scelta di
    ''' una riga (OK o doppio click) imposta bSeleziona e RowCollezione; NUOVO CATALOGO imposta
    ''' bSeleziona con RowCollezione Nothing; Annulla o la chiusura della finestra lasciano
    ''' bSeleziona a False.
    ''' </summary>
    Public Class Collezione
        Inherits MyForm

        Private ReadOnly FunzioniFiles As New GestioneFiles

        Private ReadOnly gridCollezioni As New MyDataGrid
        Private ReadOnly gridCollezioni_colCatalogo As New MyDataGridTextColumn
        Private ReadOnly gridCollezioni_colDescrizione As New MyDataGridTextColumn

        Private ReadOnly btnNuovo As New MyButton(1)
        Private ReadOnly btnOK As New MyButton(1)
        Private ReadOnly btnAnnulla As New MyButton(1)

        ''' <summary>
        ''' Vista di dtCollezioni ordinata per Catalogo: le righe della griglia sono nel suo ordine.
        ''' </summary>
        Private dvCollezioni As DataView

        Private _dtCollezioni As DataTable
        Private _bSeleziona As Boolean
        Private _RowCollezione As DataRow

        ''' <summary>
        ''' Elenco dei cataloghi (colonne Catalogo, Descrizione, Foto, ShowID, Sfondo).
        ''' </summary>
        Public Property dtCollezioni() As DataTable
            Get
                Return _dtCollezioni
            End Get
            Set(ByVal Value As DataTable)
                _dtCollezioni = Value
            End Set
        End Property

        ''' <summary>
        ''' True quando e' stato scelto un catalogo o un catalogo nuovo.
        ''' </summary>
        Public Property bSeleziona() As Boolean
            Get
                Return _bSeleziona
            End Get
            Set(ByVal Value As Boolean)
                _bSeleziona = Value
            End Set
        End Property

        ''' <summary>
        ''' La riga di dtCollezioni scelta; Nothing per un catalogo nuovo.
        ''' </summary>
        Public Property RowCollezione() As DataRow
            Get
                Return _RowCollezione
            End Get
            Set(ByVal Value As DataRow)
                _RowCollezione = Value
            End Set
        End Property

#Region "EVENTI MAIN FORM"

        Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

            AddHandler btnNuovo.Click, AddressOf btnNuovo_Click
            AddHandler btnOK.Click, AddressOf btnOK_Click
            AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click
            AddHandler gridCollezioni.DoubleClick, AddressOf btnOK_Click

            ' Resta nascosto finche' disposizione e centratura non sono finite.
            Me.Visible = False

            With ConfigurazioniSoftware
                .DefinizioneObjStd(Me, "")
                Me.Text = .DescrizioniInLingua(950) 'Cerca catalogo
            End With

            '------------------------------
            'GRIGLIA
            '------------------------------
            With gridCollezioni_colCatalogo
                .IndiceDescrizione = GenericheDescrizione.Catalogo
                .DataField = "Catalogo"
                .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
                .Locked = True
                .Width = 250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            End With
            With gridCollezioni_colDescrizione
                .IndiceDescrizione = 951 'Descrizione
                .DataField = "Descrizione"
                .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
                .Locked = True
                .Width = 450 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            End With
            With gridCollezioni
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                .AllowAddNew = False
                .AllowDelete = False
                .MaxRow = 15
                .Columns.Add(gridCollezioni_colCatalogo)
                .Columns.Add(gridCollezioni_colDescrizione)
            End With
            Me.Controls.Add(gridCollezioni)

            dvCollezioni = New DataView(dtCollezioni, String.Empty, "Catalogo", DataViewRowState.CurrentRows)
            gridCollezioni.SetDataBinding(dvCollezioni, String.Empty, True)

            With btnNuovo
                .IndiceDescrizione = 952 'Nuovo catalogo
                .AutoSize = True
            End With
            Me.Controls.Add(btnNuovo)

            btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            Me.Controls.Add(btnAnnulla)

            btnOK.IndiceDescrizione = 49
            Me.Controls.Add(btnOK)

            ' La disposizione va fatta dopo l'aggiunta di tutti gli oggetti: i bottoni seguono la
            ' griglia.
            ConfiguraOggetti()

            gridCollezioni.Focus()

            Me.Visible = True
        End Sub

#End Region

#Region "CONFIGURAZIONE OGGETTI"

        Private Sub ConfiguraOggetti()
            ' Inizializzazione screen
            ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

            'posizione bottoni: Annulla allineato al bordo destro della griglia, OK alla sua
            'sinistra, Nuovo catalogo al bordo sinistro
            btnAnnulla.Top = gridCollezioni.Top + gridCollezioni.Height + (20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnAnnulla.Left = gridCollezioni.Left + gridCollezioni.Width - btnAnnulla.Width
            btnOK.Top = btnAnnulla.Top
            btnOK.Left = btnAnnulla.Left - btnOK.Width - (30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            btnNuovo.Top = btnAnnulla.Top
            btnNuovo.Left = gridCollezioni.Left

            'Posizionamento Form
            Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            'uso immagine come sfondo, se configurata e presente
            If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
                Me.BackgroundImage = System.Drawing.Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
            End If

            ' Centratura Form
            CenterToScreen()
        End Sub

#End Region

        ''' <summary>
        ''' Sceglie la riga corrente della griglia; senza righe non fa nulla.
        ''' </summary>
        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
            If gridCollezioni.Row < 0 OrElse gridCollezioni.Row >= dvCollezioni.Count Then Exit Sub
            RowCollezione = dvCollezioni(gridCollezioni.Row).Row
            bSeleziona = True
            Me.Close()
        End Sub

        Private Sub btnNuovo_Click(ByVal sender As Object, ByVal e As EventArgs)
            RowCollezione = Nothing
            bSeleziona = True
            Me.Close()
        End Sub

        Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Chiude senza toccare bSeleziona.
            Me.Close()
        End Sub

    End Class

End Namespace
