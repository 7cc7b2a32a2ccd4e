Imports System.IO
Imports Configurazioni
Imports Xunit

''' <summary>
''' One test a job of the program, run through Configura as the program starts it.
''' </summary>
Public Class LavoriTest

   ''' <summary>A template (or catalogue) structure of one text field "Titolo" at Codice 1.</summary>
   Friend Shared Sub ScriviStruttura(ByVal NomeFile As String, ByVal NomeCampo As String)
      ' WriteXml fails when the folder is missing, so the nested Templates folder is made first;
      ' if the folder already exists, this does nothing.
      Directory.CreateDirectory(Path.GetDirectoryName(NomeFile))
      Dim Struttura As New DataTable("Campi")
      Struttura.Columns.Add("Codice", GetType(Integer))
      Struttura.Columns.Add("Ordine", GetType(Integer))
      Struttura.Columns.Add("Descrizione", GetType(String))
      Struttura.Columns.Add("Tipo", GetType(String))
      ' The type is stored in upper case ("TESTO"), as the screen stores it. The grid shows
      ' "Numero" but the view holds "NUMERO" in the delete-key test.
      Struttura.Rows.Add(1, 1, NomeCampo, "TESTO")
      ' The ".xml" is appended to the given path, so "Templates/Libri" becomes
      ' "Templates/Libri.xml". The schema is written so that Codice and Ordine come back as
      ' integers rather than text.
      Struttura.WriteXml(NomeFile & ".xml", XmlWriteMode.WriteSchema)
      ' The companion file has a data set with no tables, so only its name and empty schema are
      ' written; it sits beside the structure as "<name> DefinizioneCampi.xml".
      Dim Definizioni As New DataSet("DefinizioneCampi")
      Definizioni.WriteXml(NomeFile & " DefinizioneCampi.xml", XmlWriteMode.WriteSchema)
   End Sub

   ''' <summary>Starts on an empty folder, names a catalogue with a text field "Titolo" and saves it.</summary>
   Friend Shared Function CreaCatalogo(ByVal Prova As Banco, ByVal Nome As String) As Configura
      ' Started on a folder with no catalogue and no template, no dialog opens, so nothing needs
      ' to be queued before the start.
      Dim Schermo As Configura = Prova.Avvia()
      Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
      DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text = Nome
      ' The type column is a list, so Cella selects the item whose text is exactly "Testo" rather
      ' than typing into it.
      Banco.Cella(Griglia, 0, Banco.Campo(Schermo, "gridCampi_colNome"), "Titolo")
      Banco.Cella(Griglia, 0, Banco.Campo(Schermo, "gridCampi_colTipo"), "Testo")
      ' The answer is queued before the click because Clic waits, through Attendi, only for
      ' answers already in the queue.
      Prova.Rispondi("OK")
      Prova.Clic(Schermo, "tlbBtnSalva")
      Return Schermo
   End Function

   ''' <summary>
   ''' A start with no catalogue shows the base structure; a start with catalogues on file shows
   ''' the search, and its new-catalogue choice, with the template choice cancelled, the base again.
   ''' </summary>
   <Fact>
   Public Sub Avvio_SenzaCataloghiLaStrutturaBase_ConCataloghiLaRicerca()
      ' Disposing the bench stops its timer, disposes every open form and deletes the temporary
      ' folder, even when an assertion fails.
      Using Prova As New Banco
         ' The first pass starts with no catalogue. It saves "Monete", so the second pass starts
         ' with one on file.
         For Each Cataloghi As Boolean In {False, True}
            Dim Schermo As Configura = Prova.Avvia()
            Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
            ' An empty queue proves each queued answer was taken; in the second pass that means
            ' both the search answer and the template answer.
            Assert.Empty(Prova.Risposte)
            Assert.True(Schermo.Visible)
            Assert.True(DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Enabled)
            Assert.Equal(30, Griglia.RowCount)
            Assert.Equal("Configura catalogo", Schermo.Text)
            ' The second pass stops after its checks, before anything is saved again.
            If Cataloghi Then Exit For
            DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text = "Monete"
            Prova.Rispondi("OK")
            Prova.Clic(Schermo, "tlbBtnSalva")
            ' The timer treats every visible, enabled form other than the current screen as a
            ' dialog. Once the next start replaces the screen, a leftover one would count as an
            ' unanswered dialog and fail after 3 s.
            Schermo.Dispose()
            ' A template is written so that the new-catalogue choice has something to offer and
            ' opens the template dialog.
            ScriviStruttura(Path.Combine(Prova.Dati, "Templates", "Libri"), "Titolo")
            ' The queue is served front first: an answer that does not match the newest dialog
            ' stays at the front. The two answers are therefore queued in the order their dialogs
            ' open, search then template.
            Prova.Dialogo(Of Ricerca.Collezione)(Sub(Dialogo) Prova.Clic(Dialogo, "btnNuovo"))
            ' This answer runs while the search answer is still acting, because the click inside
            ' the search dialog waits and the timer keeps answering the dialogs it opens.
            Prova.Dialogo(Of Template)(Sub(Dialogo) Prova.Clic(Dialogo, "btnAnnulla"))
         Next
      End Using
   End Sub

   <Fact>
   Public Sub Modello_SceltoAllAvvio_ElencaIModelliESiPosaSullaBase()
      Using Prova As New Banco
         ' A stray file without an extension is added next to the template pair; the test expects
         ' the chooser to list it too.
         ScriviStruttura(Path.Combine(Prova.Dati, "Templates", "Libri"), "Titolo")
         File.WriteAllText(Path.Combine(Prova.Dati, "Templates", "LEGGIMI"), "")
         ' The answer fills this list inside the dialog; it is read only after the start returns.
         Dim Scelte As List(Of String) = Nothing
         Prova.Dialogo(Of Template)(Sub(Dialogo)
                                       Dim Lista As MyComboBox = Banco.Campo(Dialogo, "cmbTemplate")
                                       Scelte = Lista.Items.Cast(Of Object).Select(Function(v) v.ToString).ToList
                                       Lista.SelectedIndex = Lista.Items.IndexOf("Libri")
                                       Prova.Clic(Dialogo, "btnOK")
                                    End Sub)
         ' The template dialog opens during the start, and Avvia waits for the queued answer to
         ' act on it.
         Dim Schermo As Configura = Prova.Avvia()
         Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
         ' Any entry starting with "(" is counted as "". Ordinal order puts "LEGGIMI" before
         ' "Libri" because "E" (0x45) sorts before "i" (0x69).
         Assert.Equal({"", "LEGGIMI", "Libri"}, Scelte.Select(Function(s) If(s.StartsWith("("), "", s)).OrderBy(Function(s) s, StringComparer.Ordinal))
         Assert.Equal(30, Griglia.RowCount)
         ' The name column shows the first row's value, so "Titolo" proves the template was laid
         ' on the 30-row base.
         Assert.Equal("Titolo", DirectCast(Banco.Campo(Schermo, "gridCampi_colNome"), MyDataGridTextColumn).Text)
      End Using
   End Sub

   <Fact>
   Public Sub NuovoCatalogo_Salva_ScriveElencoStrutturaEDefinizioni()
      Using Prova As New Banco
         Dim Schermo As Configura = CreaCatalogo(Prova, "Monete")
         Dim Elenco As New DataSet
         ' The list of catalogues is read back with an inferred schema; its first table, first row
         ' holds the saved name.
         Elenco.ReadXml(Path.Combine(Prova.Dati, "Cataloghi.xml"))
         Assert.Equal("Monete", Elenco.Tables(0).Rows(0)("Catalogo"))
         Dim Struttura As New DataSet
         Struttura.ReadXml(Path.Combine(Prova.Dati, "Monete.xml"))
         ' Select finds the field by its code, whatever the row order in the file.
         Assert.Equal("Titolo", Struttura.Tables(0).Select("Codice = 1")(0)("Descrizione"))
         Dim Definizioni As New DataSet
         Definizioni.ReadXml(Path.Combine(Prova.Dati, "Monete DefinizioneCampi.xml"))
         ' The definitions table is named after the field code ("C1" for Codice 1). 50 is the
         ' limit a text field gets when no setting was given.
         Assert.Equal(50, CInt(Definizioni.Tables("C1").Rows(0)("CaratteriMax")))
         Assert.False(DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Enabled)
      End Using
   End Sub

   <Fact>
   Public Sub GrigliaCampi_TastoCanc_ChiedeEPoiSvuotaNomeETipo()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
         Banco.Cella(Griglia, 1, Banco.Campo(Schermo, "gridCampi_colNome"), "Anno")
         Banco.Cella(Griglia, 1, Banco.Campo(Schermo, "gridCampi_colTipo"), "Numero")
         ' The view bound to the grid holds the stored values, not the displayed ones.
         Dim Vista As DataView = Banco.Campo(Schermo, "dvCampi")
         Assert.Equal("NUMERO", Vista(1)("Tipo").ToString)
         Prova.Rispondi("Yes")
         ' OnKeyDown is called on the grid itself, not on the form as Tasto does. Chiama does not
         ' wait, so Attendi follows to let the question be answered.
         Banco.Chiama(Griglia, "OnKeyDown", New KeyEventArgs(Keys.Delete))
         Prova.Attendi()
         ' Exactly one message box proves a single question was asked before the row was cleared.
         Assert.Single(Prova.Messaggi)
         Assert.Equal(DBNull.Value, Vista(1)("Descrizione"))
         Assert.Equal(DBNull.Value, Vista(1)("Tipo"))
      End Using
   End Sub

   <Fact>
   Public Sub DefinizioneCampo_DalBottoneDellaRiga_OKTieneLeImpostazioni()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
         Banco.Cella(Griglia, 0, Banco.Campo(Schermo, "gridCampi_colNome"), "Titolo")
         Banco.Cella(Griglia, 0, Banco.Campo(Schermo, "gridCampi_colTipo"), "Testo")
         Prova.Dialogo(Of DefinizioneCampo)(Sub(Dialogo)
                                               DirectCast(Banco.Campo(Dialogo, "txtCaratteriMax"), Control).Text = "30"
                                               Prova.Clic(Dialogo, "btnOK")
                                            End Sub)
         ' Column 4, row 0 is clicked directly, without setting the current cell as Spunta does.
         Banco.Chiama(Griglia, "OnCellContentClick", New DataGridViewCellEventArgs(4, 0))
         Prova.Attendi()
         Dim Struttura As CataloghiStruttura = Banco.Campo(Schermo, "GestioneCatalogoStruttura")
         ' The value typed in the dialog (30) replaces the default 50 in the screen's in-memory
         ' definitions for field 1.
         Assert.Equal(30, CInt(Struttura.dtDefinizioniCampo("C1").Rows(0)("CaratteriMax")))
      End Using
   End Sub

   ''' <summary>Restarts with the search option and picks the catalogue at that row of the list.</summary>
   Friend Shared Function Apri(ByVal Prova As Banco, ByVal Riga As Integer) As Configura
      ' The current screen is disposed for the same reason as in the first test: a leftover screen
      ' would count as an unanswered dialog.
      If Prova.Schermo IsNot Nothing Then Prova.Schermo.Dispose()
      ' The answer is queued before the start, because a start with catalogues on file opens the
      ' search while Avvia waits.
      Prova.Dialogo(Of Ricerca.Collezione)(Sub(Dialogo)
                                              DirectCast(Banco.Campo(Dialogo, "gridCollezioni"), MyDataGrid).Row = Riga
                                              Prova.Clic(Dialogo, "btnOK")
                                           End Sub)
      Return Prova.Avvia()
   End Function

   ''' <summary>An item file of the catalogue: a first table with the given columns (name, value) and one row.</summary>
   Friend Shared Sub ScriviVoce(ByVal Prova As Banco, ByVal Catalogo As String, ByVal NomeFile As String, ByVal ParamArray Colonne() As Object)
      Dim Cartella As String = Path.Combine(Prova.Dati, Catalogo)
      Directory.CreateDirectory(Cartella)
      Dim Voci As New DataSet("Archivio")
      Dim Tabella As DataTable = Voci.Tables.Add("Voci")
      ' The arguments come in name–value pairs; "C1", "Aureo" gives one String column C1. An odd
      ' count fails on the missing value, and a Nothing value fails on GetType.
      For Indice As Integer = 0 To Colonne.Length - 1 Step 2
         Tabella.Columns.Add(CStr(Colonne(Indice)), Colonne(Indice + 1).GetType)
      Next
      Dim Riga As DataRow = Tabella.NewRow
      For Indice As Integer = 0 To Colonne.Length - 1 Step 2
         Riga(CStr(Colonne(Indice))) = Colonne(Indice + 1)
      Next
      Tabella.Rows.Add(Riga)
      ' The schema is written so each column keeps the type of the value given.
      Voci.WriteXml(Path.Combine(Cartella, NomeFile), XmlWriteMode.WriteSchema)
   End Sub

   Friend Shared Function Leggi(ByVal NomeFile As String) As DataTable
      Dim Dati As New DataSet
      Dati.ReadXml(NomeFile)
      ' Only the first table is returned; for these files it is the data table.
      Return Dati.Tables(0)
   End Function

   <Fact>
   Public Sub StrutturaCambiata_ConDati_BackupConversioneValoriEUltimaModifica()
      Using Prova As New Banco
         CreaCatalogo(Prova, "Monete")
         ScriviVoce(Prova, "Monete", "A001.xml", "C1", "Aureo")
         Dim Schermo As Configura = Apri(Prova, 0)
         ' Changing field 1 from Testo to Combo while an item file holds data is what makes the
         ' save back up and convert.
         Banco.Cella(Banco.Campo(Schermo, "gridCampi"), 0, Banco.Campo(Schermo, "gridCampi_colTipo"), "Combo")
         ' Two answers are queued for this save: first Yes, then OK.
         Prova.Rispondi("Yes")
         Prova.Rispondi("OK")
         Prova.Clic(Schermo, "tlbBtnSalva")
         ' The catalogue's creation already logged one message box, so 3 means two more for this
         ' save.
         Assert.Equal(3, Prova.Messaggi.Count)
         ' Single fails unless the save made exactly one backup folder.
         Dim Copia As String = Directory.GetDirectories(Path.Combine(Prova.Dati, "Backup")).Single
         Assert.True(File.Exists(Path.Combine(Copia, "Monete", "A001.xml")))
         Assert.Equal("Aureo", Leggi(Path.Combine(Prova.Dati, "Monete", "A001.xml")).Rows(0)("C1"))
         ' The text value of field 1 is expected in the list of values for field 1 (V1.xml), in
         ' the catalogue's Valori folder.
         Assert.Equal("Aureo", Leggi(Path.Combine(Prova.Dati, "Monete", "Valori", "V1.xml")).Rows(0)("Valore"))
         ' The name is compared in upper case, so the case the program writes does not matter.
         Assert.Equal("MONETE", Leggi(Path.Combine(Prova.Dati, "Backup", "UltimeModifiche.xml")).Rows(0)("Catalogo").ToString.ToUpper)
      End Using
   End Sub

   <Fact>
   Public Sub Trova_ScegliUnCatalogo_NeCaricaDatiEStrutturaColNomeBloccato()
      Using Prova As New Banco
         CreaCatalogo(Prova, "Monete")
         Dim Schermo As Configura = Apri(Prova, 0)
         Assert.Equal("Monete", DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text)
         Assert.False(DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Enabled)
         Assert.Equal("Titolo", DirectCast(Banco.Campo(Schermo, "gridCampi_colNome"), MyDataGridTextColumn).Text)
      End Using
   End Sub

   ''' <summary>TROVA, then a new catalogue: the templates are offered, and with none chosen the base structure is there.</summary>
   <Fact>
   Public Sub Trova_NuovoCatalogo_OffreIModelliSullaStrutturaBase()
      Using Prova As New Banco
         Dim Schermo As Configura = CreaCatalogo(Prova, "Monete")
         ' The template has the field "Autore", so a blank first row shows it was cancelled rather
         ' than applied.
         ScriviStruttura(Path.Combine(Prova.Dati, "Templates", "Libri"), "Autore")
         Prova.Dialogo(Of Ricerca.Collezione)(Sub(Dialogo) Prova.Clic(Dialogo, "btnNuovo"))
         Prova.Dialogo(Of Template)(Sub(Dialogo) Prova.Clic(Dialogo, "btnAnnulla"))
         ' The search answer and the template answer are both taken while this click waits.
         Prova.Clic(Schermo, "tlbBtnTrova")
         Assert.Empty(Prova.Risposte)
         Assert.True(DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Enabled)
         Assert.Equal("", DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text)
         Assert.Equal(30, DirectCast(Banco.Campo(Schermo, "gridCampi"), MyDataGrid).RowCount)
         ' The base structure has 30 rows with an empty first name; the saved catalogue's "Titolo"
         ' is gone.
         Assert.Equal("", DirectCast(Banco.Campo(Schermo, "gridCampi_colNome"), MyDataGridTextColumn).Text)
      End Using
   End Sub

   <Fact>
   Public Sub Clona_NuovoNome_SalvaUnNuovoCatalogoConGliStessiCampi()
      Using Prova As New Banco
         CreaCatalogo(Prova, "Monete")
         Dim Schermo As Configura = Apri(Prova, 0)
         Prova.Clic(Schermo, "tlbBtnClona")
         DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text = "Medaglie"
         Prova.Rispondi("OK")
         Prova.Clic(Schermo, "tlbBtnSalva")
         ' The clone is added to the list beside the original, giving 2 rows.
         Assert.Equal(2, Leggi(Path.Combine(Prova.Dati, "Cataloghi.xml")).Rows.Count)
         Assert.Equal("Titolo", Leggi(Path.Combine(Prova.Dati, "Medaglie.xml")).Select("Codice = 1")(0)("Descrizione"))
      End Using
   End Sub

   <Fact>
   Public Sub Abbandona_RicaricaIlCatalogoEsistenteESvuotaIlNuovo()
      Using Prova As New Banco
         CreaCatalogo(Prova, "Monete")
         Dim Schermo As Configura = Apri(Prova, 0)
         Banco.Cella(Banco.Campo(Schermo, "gridCampi"), 0, Banco.Campo(Schermo, "gridCampi_colNome"), "Altro")
         ' No answer is queued, so any question here would be closed as unanswered after 3 s and
         ' fail the test through Attendi.
         Prova.Clic(Schermo, "tlbBtnAbbandona")
         Assert.Equal("Titolo", DirectCast(Banco.Campo(Schermo, "gridCampi_colNome"), MyDataGridTextColumn).Text)
         Prova.Clic(Schermo, "tlbBtnNuovo")
         DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text = "Medaglie"
         ' A new catalogue that was never saved has nothing to reload, so abandoning it is
         ' expected to empty the name.
         Prova.Clic(Schermo, "tlbBtnAbbandona")
         Assert.Equal("", DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text)
      End Using
   End Sub

   <Fact>
   Public Sub Elimina_DueDomande_TolgonoCartellaStrutturaDefinizioniEdElenco()
      Using Prova As New Banco
         CreaCatalogo(Prova, "Monete")
         ScriviVoce(Prova, "Monete", "A001.xml", "C1", "Aureo")
         Dim Schermo As Configura = Apri(Prova, 0)
         ' A new catalogue, not saved, under the name on file: nothing is asked or deleted.
         Prova.Clic(Schermo, "tlbBtnNuovo")
         DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Text = "Monete"
         Prova.Rispondi("Yes")
         Prova.Rispondi("Yes")
         Prova.Clic(Schermo, "tlbBtnElimina")
         Assert.Equal(2, Prova.Risposte.Count)
         Assert.True(Directory.Exists(Path.Combine(Prova.Dati, "Monete")))
         ' The unused answers must go. Apri queues its search answer behind them, and an unused
         ' Yes would stay at the front and be tried on the search dialog, which it refuses, so the
         ' search would never be answered.
         Prova.Risposte.Clear()
         Schermo = Apri(Prova, 0)
         Prova.Rispondi("Yes")
         Prova.Rispondi("Yes")
         Prova.Clic(Schermo, "tlbBtnElimina")
         ' One message box comes from the catalogue's creation and two from the delete questions,
         ' 3 in all.
         Assert.Equal(3, Prova.Messaggi.Count)
         Assert.False(Directory.Exists(Path.Combine(Prova.Dati, "Monete")))
         Assert.False(File.Exists(Path.Combine(Prova.Dati, "Monete.xml")))
         Assert.False(File.Exists(Path.Combine(Prova.Dati, "Monete DefinizioneCampi.xml")))
         ' With its only catalogue gone, the list file itself is expected to be removed, not left
         ' empty.
         Assert.False(File.Exists(Path.Combine(Prova.Dati, "Cataloghi.xml")))
         Assert.Equal(0, DirectCast(Banco.Campo(Schermo, "GestioneCataloghi"), Cataloghi).dtArchivio.Rows.Count)
      End Using
   End Sub

   <Fact>
   Public Sub Sfondo_IlBottoneCopiaLImmagineNegliSfondiELaSceglie()
      Using Prova As New Banco
         ' The image is made outside the backgrounds folder, so the test can see it copied in.
         Dim Immagine As String = Path.Combine(Prova.Radice, "carta.png")
         Using Disegno As New Bitmap(4, 4)
            Disegno.Save(Immagine, Imaging.ImageFormat.Png)
         End Using
         Dim Schermo As Configura = Prova.Avvia()
         ' ScegliFile refuses any dialog that is not Mono's file dialog, leaving the answer queued
         ' for it.
         Prova.Risposte.Enqueue(Function(Dialogo) Banco.ScegliFile(Dialogo, Immagine))
         Prova.Clic(Schermo, "btnSfondo")
         ' The Sfondi folder is under the bench root, beside Dati, not inside it.
         Assert.True(File.Exists(Path.Combine(Prova.Radice, "Sfondi", "carta.png")))
         Assert.Equal("carta.png", DirectCast(Banco.Campo(Schermo, "cmbSfondo"), Control).Text)
      End Using
   End Sub

   <Fact>
   Public Sub Aiuto_F1_ApreLaPaginaDellArgomentoNellaLinguaDellUtente()
      Using Prova As New Banco("INGLESE")
         Dim Registro As String = Path.Combine(Prova.Radice, "help.log")
         ' The environment variable is process-wide and stays set after this test; the screen
         ' writes the page it opens to this file.
         Environment.SetEnvironmentVariable("COLLEZIONI_HELP_LOG", Registro)
         Dim Schermo As Configura = Prova.Avvia()
         Prova.Tasto(Schermo, Keys.F1)
         ' The log appears with a delay, so it is polled for up to 10 s; if it never appears,
         ' ReadAllText throws and the test fails.
         Dim Limite As Date = Now.AddSeconds(10)
         Do Until File.Exists(Registro) OrElse Now > Limite
            Threading.Thread.Sleep(50)
         Loop
         ' Path.Combine uses the platform's separator, so the ending matches on any system; Trim
         ' drops the line end.
         Assert.EndsWith(Path.Combine("Help", "File Configuration.html"), File.ReadAllText(Registro).Trim)
      End Using
   End Sub

   <Fact>
   Public Sub ModificheNonSalvate_NoAllaDomanda_TieneIlLavoro()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Banco.Cella(Banco.Campo(Schermo, "gridCampi"), 0, Banco.Campo(Schermo, "gridCampi_colNome"), "Titolo")
         ' No to the unsaved-changes question must leave the edited row in place.
         Prova.Rispondi("No")
         Prova.Clic(Schermo, "tlbBtnNuovo")
         Assert.Equal("Titolo", DirectCast(Banco.Campo(Schermo, "gridCampi_colNome"), MyDataGridTextColumn).Text)
         Prova.Rispondi("No")
         Schermo.Close()
         Prova.Attendi()
         ' The second No, asked on closing, keeps the screen open and undisposed.
         Assert.False(Schermo.IsDisposed)
         Assert.Equal(2, Prova.Messaggi.Count)
      End Using
   End Sub

   <Fact>
   Public Sub Tasti_InvioPassaAlCampoSeguenteEIComandiHannoIlLoroTasto()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Nome As Control = Banco.Campo(Schermo, "txtCatalogo")
         ' The screen is activated first so that Focus can move the focus inside it.
         Schermo.Activate()
         Nome.Focus()
         ' ChrW(Keys.Enter) is character 13, the Enter key press.
         Banco.Chiama(Schermo, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
         Prova.Attendi()
         Assert.Same(Banco.Campo(Schermo, "txtDescrizione"), Schermo.ActiveControl)
         Nome.Text = "Monete"
         Prova.Rispondi("OK")
         ' F3 goes through the form's KeyDown and is expected to save, writing the structure file.
         Prova.Tasto(Schermo, Keys.F3)
         Assert.True(File.Exists(Path.Combine(Prova.Dati, "Monete.xml")))
      End Using
   End Sub

   <Fact>
   Public Sub Lingua_Inglese_OgniTestoDalleDescrizioni()
      Using Prova As New Banco("INGLESE")
         Dim Schermo As Configura = Prova.Avvia()
         Assert.Equal("Catalogue configuration", Schermo.Text)
         ' In English the list column takes the English text "Number".
         Banco.Cella(Banco.Campo(Schermo, "gridCampi"), 0, Banco.Campo(Schermo, "gridCampi_colTipo"), "Number")
         Assert.Equal("Number", DirectCast(Banco.Campo(Schermo, "gridCampi_colTipo"), MyDataGridTextColumn).Text)
      End Using
   End Sub

   <Fact>
   Public Sub Sfondo_DelleOpzioniDisegnatoEElencoDegliSfondi()
      Using Prova As New Banco
         Directory.CreateDirectory(Path.Combine(Prova.Radice, "Sfondi"))
         Using Disegno As New Bitmap(4, 4)
            Disegno.Save(Path.Combine(Prova.Radice, "Sfondi", "carta.png"), Imaging.ImageFormat.Png)
         End Using
         ' This overwrites the options file the bench wrote, adding a background file name.
         File.WriteAllText(Path.Combine(Prova.Radice, "Opzioni.xml"), "<Opzioni><Opzione><LinguaUtente>ITALIANO</LinguaUtente><FileSfondo>carta.png</FileSfondo></Opzione></Opzioni>")
         Dim Schermo As Configura = Prova.Avvia()
         Assert.NotNull(Schermo.BackgroundImage)
         ' The background list holds an empty first entry and then each file in Sfondi.
         Assert.Equal({"", "carta.png"}, DirectCast(Banco.Campo(Schermo, "cmbSfondo"), ComboBox).Items.Cast(Of Object).Select(Function(v) v.ToString))
      End Using
   End Sub

   <Fact>
   Public Sub Aiuto_SugliAltriSchermi_TastoEBottoneAprononoLaLoroPagina()
      Using Prova As New Banco
         Dim Registro As String = Path.Combine(Prova.Radice, "help.log")
         Environment.SetEnvironmentVariable("COLLEZIONI_HELP_LOG", Registro)
         ScriviStruttura(Path.Combine(Prova.Dati, "Templates", "Libri"), "Titolo")
         Prova.Dialogo(Of Template)(Sub(Dialogo)
                                       ' The selection is made and F1 pressed while the template
                                       ' dialog is open during the start.
                                       DirectCast(Banco.Campo(Dialogo, "cmbTemplate"), MyComboBox).SelectedIndex = 1
                                       Prova.Tasto(Dialogo, Keys.F1)
                                       Prova.Clic(Dialogo, "btnOK")
                                    End Sub)
         Dim Schermo As Configura = Prova.Avvia()
         Prova.Dialogo(Of DefinizioneCampo)(Sub(Dialogo)
                                               ' The toolbar help button is clicked, then the
                                               ' dialog is cancelled, so the settings are left
                                               ' unchanged.
                                               Prova.Clic(Dialogo, "tlbBtnHelp")
                                               Prova.Clic(Dialogo, "btnAnnulla")
                                            End Sub)
         Prova.Pulsante(Banco.Campo(Schermo, "gridCampi"), 0, Banco.Campo(Schermo, "gridCampi_colCaratteristiche"))
         Dim Limite As Date = Now.AddSeconds(10)
         ' Both screens append to the same log, so the wait is for two lines.
         Do Until (File.Exists(Registro) AndAlso File.ReadAllLines(Registro).Length = 2) OrElse Now > Limite
            Threading.Thread.Sleep(50)
         Loop
         ' The lines may come quoted and in any order, so quotes are trimmed, the file names taken
         ' and the names sorted.
         Assert.Equal({"Configura Archivio.html", "Modelli.html"}, File.ReadAllLines(Registro).Select(Function(r) Path.GetFileName(r.Trim(""""c))).OrderBy(Function(r) r))
      End Using
   End Sub

   <Fact>
   Public Sub Trova_AnnullataAllAvvio_ChiudeLaFinestra()
      Using Prova As New Banco
         ' The first screen is disposed so that the next start does not take it for a dialog.
         CreaCatalogo(Prova, "Monete").Dispose()
         Prova.Dialogo(Of Ricerca.Collezione)(Sub(Dialogo) Prova.Clic(Dialogo, "btnAnnulla"))
         Dim Schermo As Configura = Prova.Avvia()
         ' Either outcome counts as the window being closed.
         Assert.True(Schermo.IsDisposed OrElse Not Schermo.Visible)
      End Using
   End Sub

   ' ---- REAL KEYS, AND EDITS THAT CHANGE NOTHING

   ''' <summary>
   ''' Presses a function key as the keyboard does, on the control with the focus, and lets it run.
   ''' Mono's SendKeys has no X key for the function keys (it types the letter of the same code):
   ''' it is given the one of this key first.
   ''' </summary>
   Friend Shared Sub Premi(ByVal Prova As Banco, ByVal Tasto As Keys)
      ' The reflected array is Mono's table of key symbols for non-character keys, indexed by Keys
      ' code.
      Dim Simboli() As Integer = GetType(Form).Assembly.GetType("System.Windows.Forms.X11Keyboard").GetField("nonchar_vkey_key", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
      ' The function keys are consecutive, so F3, two past F1, gets the base value plus 2.
      Simboli(Tasto) = &HFFBE + Tasto - Keys.F1
      ' Keys.F3.ToString gives "F3", so SendKeys receives "{F3}".
      SendKeys.SendWait("{" & Tasto.ToString & "}")
      Prova.Attendi()
   End Sub

   <Fact>
   Public Sub Tasti_DopoSalvaColNomeBloccato_IComandiRispondono()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Nome As Control = Banco.Campo(Schermo, "txtCatalogo")
         Nome.Text = "Monete"
         Nome.Focus()
         ' OK once the box has the focus, as a user: the screen takes it back when the box closes.
         Prova.Risposte.Enqueue(Function(Dialogo) Dialogo.ContainsFocus)
         ' The OK answer is queued after the focus check, so it acts only once the box holds the
         ' focus.
         Prova.Rispondi("OK")
         Premi(Prova, Keys.F3)
         ' After the save the name box is expected to be locked.
         Assert.False(Nome.Enabled)
         Premi(Prova, Keys.F5)
         ' F5, pressed through the keyboard, is expected to unlock the name again.
         Assert.True(Nome.Enabled)
      End Using
   End Sub

   <Fact>
   Public Sub ModificheNonSalvate_CellaApertaELasciataUguale_NessunaDomanda()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Griglia As DataGridView = Banco.Campo(Schermo, "gridCampi")
         ' Column 2 of the first row is opened for editing and closed with its value unchanged.
         Griglia.CurrentCell = Griglia.Rows(0).Cells(2)
         Griglia.BeginEdit(True)
         Griglia.EndEdit()
         Prova.Clic(Schermo, "tlbBtnNuovo")
         ' An edit that changed nothing must not count as unsaved, so no question is asked.
         Assert.Empty(Prova.Messaggi)
      End Using
   End Sub

End Class
