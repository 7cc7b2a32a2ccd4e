Imports System.IO
Imports C1.Win.C1TrueDBGrid
Imports Configurazioni
Imports Xunit

''' <summary>
''' The rules the jobs rest on, driven through the screens as a user drives them: the name rules of
''' SALVA, the conversion of the item files when a structure changes, the up and down moves of both
''' grids, what the field settings write, the template laid over the base, the value files rebuilt.
''' </summary>
Public Class RegoleTest

   Private Const Nome As String = "Monete"

   ' ---- THE NAME RULES OF SALVA

   ''' <summary>After Old_Coins is saved, NUOVO and SALVA with a name: refused, or saved under its cleaned name.</summary>
   <Theory>
   <InlineData("", Nothing, GenericheDescrizione.Definire_Nome_Catalogo)>
   <InlineData("templates", Nothing, GenericheDescrizione.Nome_non_ammesso)>
   <InlineData("Backup", Nothing, GenericheDescrizione.Nome_non_ammesso)>
   <InlineData("CATALOGHI", Nothing, GenericheDescrizione.Nome_non_ammesso)>
   <InlineData("old coins", Nothing, GenericheDescrizione.gia_creato)>
   <InlineData("Old Coins/EU", "Old_Coins_EU", GenericheDescrizione.CHIUDI_CARTELLA_DB)>
   <InlineData("Mio\Album d'Oro", "Mio_Album_d_Oro", GenericheDescrizione.CHIUDI_CARTELLA_DB)>
   Public Sub Salva_RegoleDelNome(Digitato As String, Salvato As String, Messaggio As GenericheDescrizione)
      Using Prova As New Banco
         Dim Schermo As Configura = Nuovo(Prova, "Old_Coins")
         Prova.Clic(Schermo, "tlbBtnNuovo")
         Casella(Schermo, "txtCatalogo").Text = Digitato
         Prova.Rispondi("OK")
         Prova.Clic(Schermo, "tlbBtnSalva")

         Dim Elenco As List(Of String) = Leggi(Path.Combine(Prova.Dati, "Cataloghi.xml")).Rows.Cast(Of DataRow).Select(Function(r) r("Catalogo").ToString).ToList
         Assert.Contains(Prova.Configurazione.DescrizioniInLingua(Messaggio), Prova.Messaggi.Last)
         If Salvato Is Nothing Then
            Assert.Equal({"Old_Coins"}, Elenco)
            Assert.True(Casella(Schermo, "txtCatalogo").Enabled)
         Else
            Assert.Equal({"Old_Coins", Salvato}, Elenco)
            Assert.True(File.Exists(Path.Combine(Prova.Dati, Salvato & ".xml")))
            Assert.Equal(Salvato, Casella(Schermo, "txtCatalogo").Text)
         End If
      End Using
   End Sub

   ' ---- THE CONVERSION OF THE ITEM FILES (RidefinisciCampo), THROUGH SALVA OF A CHANGED STRUCTURE

   <Fact>
   Public Sub Testo_CaratteriMaxAbbassato_TagliaIValori()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"abcdefghij"}), ("Titolo", "TESTO"))
         Impostazioni(Prova, Schermo, 0, Sub(f) Casella(f, "txtCaratteriMax").Text = "4")
         SalvaModifiche(Prova, Schermo)
         Assert.Equal("abcd", Articolo(Prova).Rows(0)("C1"))
      End Using
   End Sub

   ''' <summary>After another catalogue (its text cut to 4) was saved in the session, 50 down to 8 is compared with this catalogue's own 50.</summary>
   <Fact>
   Public Sub Testo_DopoUnAltroCatalogo_ConfrontaColProprioLimite()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Titolo", "TESTO")
         Impostazioni(Prova, Schermo, 0, Sub(f) Casella(f, "txtCaratteriMax").Text = "4")
         Casella(Schermo, "txtCatalogo").Text = "Corto"
         Prova.Rispondi("OK")
         Prova.Clic(Schermo, "tlbBtnSalva")
         Prova.Clic(Schermo, "tlbBtnNuovo")
         Campo(Schermo, 0, "Titolo", "TESTO")
         Casella(Schermo, "txtCatalogo").Text = Nome
         Prova.Rispondi("OK")
         Prova.Clic(Schermo, "tlbBtnSalva")
         Scrivi(Path.Combine(Prova.Dati, Nome, "A001.xml"), Articoli({"abcdefghij"}))
         Impostazioni(Prova, Schermo, 0, Sub(f) Casella(f, "txtCaratteriMax").Text = "8")
         SalvaModifiche(Prova, Schermo)
         Assert.Equal("abcdefgh", Articolo(Prova).Rows(0)("C1"))
      End Using
   End Sub

   <Fact>
   Public Sub Numero_LimitiAbbassati_ArrotondaELimitaIValori()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({12.3456}, {5000.0}), ("Valore", "NUMERO"))
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Casella(f, "txtValoreMax").Text = "100"
                                            Casella(f, "txtDecimaliMax").Text = "2"
                                         End Sub)
         SalvaModifiche(Prova, Schermo)
         Assert.Equal({12.35, 100.0}, Articolo(Prova).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("C1"))))
      End Using
   End Sub

   ''' <summary>A value matching an entry of the list (trimmed, any case) takes its spelling; any other is emptied.</summary>
   <Fact>
   Public Sub TestoInListaValori_TieneSoloIValoriDellaLista()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"  red"}, {"yellow"}), ("Colore", "TESTO"))
         ScegliTipo(Schermo, 0, "COMBO DROPDOWN")
         Impostazioni(Prova, Schermo, 0, Sub(f) Valori(f, "Red", "Blue"))
         SalvaModifiche(Prova, Schermo)
         Dim Righe As DataRowCollection = Articolo(Prova).Rows
         Assert.Equal("Red", Righe(0)("C1"))
         Assert.Equal(DBNull.Value, Righe(1)("C1"))
      End Using
   End Sub

   ''' <summary>A text field given another type in the grid: its column takes the new type, and the old values are not carried over.</summary>
   <Theory>
   <InlineData("NUMERO", 0.0, GetType(Double))>
   <InlineData("DATA", Nothing, GetType(Date))>
   <InlineData("CHECK", False, GetType(Boolean))>
   <InlineData("FILE", "", GetType(String))>
   Public Sub TestoCambiatoDiTipo_ColonnaConvertita(Tipo As String, Atteso As Object, TipoColonna As Type)
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"dodici"}), ("Campo", "TESTO"))
         ScegliTipo(Schermo, 0, Tipo)
         SalvaModifiche(Prova, Schermo)
         Dim Tabella As DataTable = Articolo(Prova)
         Assert.Equal(TipoColonna, Tabella.Columns("C1").DataType)
         Assert.Equal(If(Atteso, DBNull.Value), Tabella.Rows(0)("C1"))
      End Using
   End Sub

   <Fact>
   Public Sub CampoEliminato_ColonnaTolta()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"a", "b"}), ("Uno", "TESTO"), ("Due", "TESTO"))
         Prova.Rispondi("Yes")
         Prova.Pulsante(Griglia(Schermo), 0, Colonna(Schermo, "gridCampi_colDeleteRow"))
         SalvaModifiche(Prova, Schermo)
         Dim Tabella As DataTable = Articolo(Prova)
         Assert.False(Tabella.Columns.Contains("C1"))
         Assert.Equal("b", Tabella.Rows(0)("C2"))
      End Using
   End Sub

   ''' <summary>A sub-field added to a table field gets its column in that table's file under Tabelle, and only there.</summary>
   <Fact>
   Public Sub Tabella_SottocampoAggiunto_ColonnaNeiFileTabelle()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"x"}), ("Titolo", "TESTO"), ("Prestiti", "TABELLA"), ("Soci", "TABELLA"))
         Dim FileTabella As String = Path.Combine(Prova.Dati, Nome, "Tabelle", "T2.xml")
         Dim AltraTabella As String = Path.Combine(Prova.Dati, Nome, "Tabelle", "T3.xml")
         Scrivi(FileTabella, Testi("Righe", "Articolo", "A001"))
         Scrivi(AltraTabella, Testi("Righe", "Articolo", "A001"))
         Impostazioni(Prova, Schermo, 1, Sub(f) Sottocampo(f, 0, "Anno", "NUMERO"))
         SalvaModifiche(Prova, Schermo)
         Assert.Equal(GetType(Double), Leggi(FileTabella).Columns("C1").DataType)
         Assert.False(Leggi(AltraTabella).Columns.Contains("C1"))
      End Using
   End Sub

   ''' <summary>The item files have Foto and no Foto2: with the Foto flag both are there after SALVA, without it neither.</summary>
   <Theory>
   <InlineData(True)>
   <InlineData(False)>
   Public Sub FotoEFoto2_SeguonoIlFlagFoto(Foto As Boolean)
      Using Prova As New Banco
         Dim Dati As DataTable = Articoli({"x"})
         Dati.Columns.Remove("Foto2")
         Dim Schermo As Configura = ConDati(Prova, Dati, ("Titolo", "TESTO"))
         DirectCast(Banco.Campo(Schermo, "chkFoto"), CheckBox).Checked = Foto
         SalvaModifiche(Prova, Schermo)
         Dim Tabella As DataTable = Articolo(Prova)
         Assert.Equal(Foto, Tabella.Columns.Contains("Foto"))
         Assert.Equal(Foto, Tabella.Columns.Contains("Foto2"))
      End Using
   End Sub

   ' ---- UP, DOWN AND A -> Z

   <Fact>
   Public Sub GrigliaCampi_SuEGiu_ScambianoLOrdineMaNonOltreLeEstremita()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim G As MyDataGrid = Griglia(Schermo)
         Campo(Schermo, 0, "A", "TESTO")
         Campo(Schermo, 1, "B", "TESTO")
         Campo(Schermo, 2, "C", "TESTO")

         Dim Nomi As Func(Of String()) = Function() Mostrati(G, Colonna(Schermo, "gridCampi_colNome"), 3)
         G.Row = 1
         Prova.Clic(Schermo, "btnOrdineUP")
         Assert.Equal({"B", "A", "C"}, Nomi())
         Assert.Equal(0, G.Row)
         Assert.Equal({1, 2}, {Ordine(Schermo, 2), Ordine(Schermo, 1)})

         Prova.Clic(Schermo, "btnOrdineUP")
         G.Row = G.RowCount - 1
         Prova.Clic(Schermo, "btnOrdineDW")
         Assert.Equal({"B", "A", "C"}, Nomi())
         Assert.Equal({1, 2, 3, 30}, {Ordine(Schermo, 2), Ordine(Schermo, 1), Ordine(Schermo, 3), Ordine(Schermo, 30)})

         G.Row = 1
         Prova.Clic(Schermo, "btnOrdineDW")
         Assert.Equal({"B", "C", "A"}, Nomi())
         Assert.Equal(2, G.Row)
      End Using
   End Sub

   ''' <summary>The values of a drop-down list (from a template) move up and down in its settings, not past either end; OK keeps the order shown.</summary>
   <Fact>
   Public Sub ListaValori_SuEGiu_ScambianoMaNonOltreLeEstremita()
      Using Prova As New Banco
         Dim Schermo As Configura = AvviaConModello(Prova, {Lista("Mela", "Kiwi", "Banana")}, (1, 1, "Frutta", "COMBO DROPDOWN"))
         Dim Visti As New List(Of String())
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Dim G As MyDataGrid = Griglia(f)
                                            Dim C As C1DataColumn = Colonna(f, "gridCampo_Combo_colValori")
                                            G.Row = 2
                                            Prova.Clic(f, "btnOrdineUP")
                                            Visti.Add(Mostrati(G, C, 3))
                                            Visti.Add({G.Row.ToString})
                                            G.Row = 0
                                            Prova.Clic(f, "btnOrdineUP")
                                            G.Row = 2
                                            Prova.Clic(f, "btnOrdineDW")
                                            Visti.Add(Mostrati(G, C, 3))
                                            G.Row = 0
                                            Prova.Clic(f, "btnOrdineDW")
                                            Visti.Add(Mostrati(G, C, 3))
                                         End Sub)
         Assert.Equal({"Mela", "Banana", "Kiwi"}, Visti(0))
         Assert.Equal({"1"}, Visti(1))
         Assert.Equal({"Mela", "Banana", "Kiwi"}, Visti(2))
         Assert.Equal({"Banana", "Mela", "Kiwi"}, Visti(3))
         Assert.Equal({"Banana", "Mela", "Kiwi"}, ValoriScritti(Schermo, "C1"))
      End Using
   End Sub

   ''' <summary>A -> Z sorts the values; OK keeps that order, each value with its code.</summary>
   <Fact>
   Public Sub ListaValori_AZ_OrdinaAlfabeticamente()
      Using Prova As New Banco
         Dim Schermo As Configura = AvviaConModello(Prova, {Lista("Mela", "Kiwi", "Banana")}, (1, 1, "Frutta", "COMBO DROPDOWN"))
         Impostazioni(Prova, Schermo, 0, Sub(f) Prova.Clic(f, "btnOrdineAlfabetico"))
         Assert.Equal({"Banana", "Kiwi", "Mela"}, ValoriScritti(Schermo, "C1"))
         Assert.Equal({3, 2, 1}, Definizione(Schermo, "C1").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Codice"))))
      End Using
   End Sub

   ' ---- WHAT THE FIELD SETTINGS WRITE

   ''' <summary>Inputs set ("name=text", or a check box to tick) and what OK writes ("column=value").</summary>
   <Theory>
   <InlineData("TESTO", "txtCaratteriMax=20 txtRigheMax=3 chkNonConsentireDublicati chkNascondiDigitazione", "CaratteriMax=20 RigheMax=3 NoDuplicati=True NoDigit=True")>
   <InlineData("NUMERO", "txtValoreMax=500 txtDecimaliMax=2 chkNonConsentireDublicati chkMostraTotale chkNascondiDigitazione", "ValoreMax=500 DecimaliMax=2 NoDuplicati=True ShowTotal=True NoDigit=True")>
   <InlineData("COMBO", "txtCaratteriMax=15 chkNascondiDigitazione", "CaratteriMax=15 NoDuplicati=False NoDigit=True")>
   Public Sub Impostazioni_OK_ScriveLaDefinizione(Tipo As String, Inserito As String, Atteso As String)
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Campo", Tipo)
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            For Each Voce As String In Inserito.Split(" "c)
                                               Dim Parti() As String = Voce.Split("="c)
                                               If Parti.Length = 2 Then Casella(f, Parti(0)).Text = Parti(1) Else DirectCast(Casella(f, Voce), CheckBox).Checked = True
                                            Next
                                         End Sub)
         Dim Riga As DataRow = Definizione(Schermo, "C1").Rows(0)
         Assert.Equal(Atteso.Split(" "c), Atteso.Split(" "c).Select(Function(v) v.Split("="c)(0) & "=" & Riga(v.Split("="c)(0)).ToString))
      End Using
   End Sub

   <Fact>
   Public Sub ListaValori_OK_ScriveIValoriCodificati()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Colore", "COMBO DROPDOWN")
         Impostazioni(Prova, Schermo, 0, Sub(f) Valori(f, "Rosso", "Verde"))
         Dim Tabella As DataTable = Definizione(Schermo, "C1")
         Assert.Equal("C1", Tabella.TableName)
         Assert.Equal({"1 Rosso", "2 Verde"}, Tabella.Rows.Cast(Of DataRow).Select(Function(r) r("Codice").ToString & " " & r("Valore").ToString))
      End Using
   End Sub

   ''' <summary>OK keeps the named sub-fields only, with their standard settings; ticking Ordina on a second row clears the first.</summary>
   <Fact>
   Public Sub Tabella_OK_ScriveISottocampiConUnSoloOrdina()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Prestiti", "TABELLA")
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Sottocampo(f, 0, "Data", "DATA")
                                            Sottocampo(f, 1, "Persona", "TESTO")
                                            Banco.Spunta(Griglia(f), 0, Colonna(f, "gridCampo_Tabella_colOrdine"))
                                            Banco.Spunta(Griglia(f), 1, Colonna(f, "gridCampo_Tabella_colOrdine"))
                                         End Sub)
         Assert.Equal({"1 Data DATA False", "2 Persona TESTO True"}, Definizione(Schermo, "C1").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
         Assert.Equal(50, Definizione(Schermo, "C1T2").Rows(0)("CaratteriMax"))
         Assert.Equal(0, Definizione(Schermo, "C1T1").Columns.Count)
      End Using
   End Sub

   ''' <summary>Stored sub-fields coded 1 and 3: the rows added below them take new codes, so a sub-field named there keeps a definition of its own.</summary>
   <Fact>
   Public Sub Tabella_CodiciConUnVuoto_LeRigheNuoveNonLiRiusano()
      Using Prova As New Banco
         Dim Sottocampi As New DataTable("C1")
         Call New CataloghiStruttura().GeneraCampiStandard(Sottocampi, "TABELLA")
         Sottocampi.Rows.Add(1, "Data", "DATA", False)
         Sottocampi.Rows.Add(3, "Persona", "TESTO", False)
         Dim Schermo As Configura = AvviaConModello(Prova, {Sottocampi}, (1, 1, "Prestiti", "TABELLA"))
         Impostazioni(Prova, Schermo, 0, Sub(f) Sottocampo(f, 2, "Luogo", "NUMERO"))
         Assert.Equal({"1 Data", "3 Persona", "4 Luogo"}, Definizione(Schermo, "C1").Rows.Cast(Of DataRow).Select(Function(r) r("Codice").ToString & " " & r("Descrizione").ToString))
         Assert.True(Definizione(Schermo, "C1T4").Columns.Contains("ValoreMax"))
      End Using
   End Sub

   ''' <summary>
   ''' A value deleted in the grid, after A -> Z (the row stays in the working table as Deleted) or
   ''' not (the row goes), and another added: OK keeps the others, and the new value takes a code
   ''' that no other value has.
   ''' </summary>
   <Theory>
   <InlineData(True, "Blues Jazz Rock")>
   <InlineData(False, "Blues Pop Rock")>
   Public Sub ListaValori_CancellatoEAggiunto_OKTieneGliAltriConCodiciDiversi(AZ As Boolean, Attesi As String)
      Using Prova As New Banco
         Dim Schermo As Configura = AvviaConModello(Prova, {Lista("Rock", "Jazz", "Pop")}, (1, 1, "Genere", "COMBO DROPDOWN"))
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            If AZ Then Prova.Clic(f, "btnOrdineAlfabetico")
                                            DirectCast(Griglia(f), DataGridView).Rows(1).Selected = True
                                            Banco.Chiama(Griglia(f), "ProcessDeleteKey", Keys.Delete)
                                            Valori(f, "Blues")
                                         End Sub)
         Assert.Equal(Attesi, String.Join(" ", ValoriScritti(Schermo, "C1").OrderBy(Function(v) v)))
         Assert.Equal(3, Definizione(Schermo, "C1").Rows.Cast(Of DataRow).Select(Function(r) r("Codice").ToString).Distinct.Count)
      End Using
   End Sub

   ''' <summary>A text field while a field is of the OpenLibrary type: the web field stands above OK and is written.</summary>
   <Fact>
   Public Sub Testo_ConOpenLibrary_CampoWebSopraIBottoni()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Titolo", "TESTO")
         Campo(Schermo, 1, "Libro", "OPENLIBRARY")
         Dim Sotto As Boolean
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Casella(f, "txtWebCampo").Text = "title"
                                            Sotto = Casella(f, "btnOK").Top >= Casella(f, "txtWebCampo").Parent.Bottom
                                         End Sub)
         Assert.True(Sotto)
         Assert.Equal("title", Definizione(Schermo, "C1").Rows(0)("WebCampo"))
      End Using
   End Sub

   ''' <summary>The settings of a sub-field, reopened before the table's OK, show what was just set (number and drop-down list).</summary>
   <Fact>
   Public Sub Sottocampo_ImpostazioniRiaperte_MostranoLeUltime()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Libro", "TABELLA")
         Dim Viste As New List(Of String)
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Sottocampo(f, 0, "Pagine", "NUMERO")
                                            Sottocampo(f, 1, "Genere", "COMBO DROPDOWN")
                                            Dim Apri = Sub(Riga As Integer, Azione As Action(Of DefinizioneCampo))
                                                          Prova.Dialogo(Of DefinizioneCampo)(Azione)
                                                          Prova.Pulsante(Griglia(f), Riga, Colonna(f, "gridCampo_Tabella_colCaratteristiche"))
                                                       End Sub
                                            Dim NoDigit = Function(n As DefinizioneCampo) DirectCast(Casella(n, "chkNascondiDigitazione"), CheckBox)
                                            Apri(0, Sub(n)
                                                       Casella(n, "txtValoreMax").Text = "900"
                                                       NoDigit(n).Checked = True
                                                       Prova.Clic(n, "btnOK")
                                                    End Sub)
                                            Apri(1, Sub(n)
                                                       Valori(n, "Rock")
                                                       Prova.Clic(n, "btnOK")
                                                    End Sub)
                                            Apri(0, Sub(n)
                                                       Viste.Add(Casella(n, "txtValoreMax").Text & " " & NoDigit(n).Checked)
                                                       Prova.Clic(n, "btnAnnulla")
                                                    End Sub)
                                            Apri(1, Sub(n)
                                                       Viste.Add(String.Join(" ", Mostrati(Griglia(n), Colonna(n, "gridCampo_Combo_colValori"), Griglia(n).RowCount)))
                                                       Prova.Clic(n, "btnAnnulla")
                                                    End Sub)
                                         End Sub)
         Assert.Equal({"900 True", "Rock"}, Viste)
      End Using
   End Sub

   ''' <summary>A sub-field's type corrected from text to number gets the settings of a number.</summary>
   <Fact>
   Public Sub Sottocampo_TipoCambiato_PrendeLeImpostazioniDelNuovoTipo()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Libro", "TABELLA")
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Sottocampo(f, 0, "Pagine", "TESTO")
                                            ScegliTipo(f, 0, "NUMERO", "gridCampo_Tabella_colTipo")
                                         End Sub)
         Dim Definita As DataTable = Definizione(Schermo, "C1T1")
         Assert.True(Definita.Columns.Contains("ValoreMax"))
         Assert.False(Definita.Columns.Contains("CaratteriMax"))
      End Using
   End Sub

   <Fact>
   Public Sub Impostazioni_Annulla_NonScriveNulla()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Titolo", "TESTO")
         Prova.Dialogo(Of DefinizioneCampo)(Sub(f)
                                               Casella(f, "txtCaratteriMax").Text = "7"
                                               Prova.Clic(f, "btnAnnulla")
                                            End Sub)
         Prova.Pulsante(Griglia(Schermo), 0, Colonna(Schermo, "gridCampi_colCaratteristiche"))
         Assert.Equal(50, Definizione(Schermo, "C1").Rows(0)("CaratteriMax"))
      End Using
   End Sub

   ' ---- A TEMPLATE LAID OVER THE BASE

   ''' <summary>The template's rows take their slots and order among the 30 of the base; its settings come with them.</summary>
   <Fact>
   Public Sub Modello_SceltoAllAvvio_SiPosaSullaBase()
      Using Prova As New Banco
         Dim Titolo As New DataTable("C1")
         Call New CataloghiStruttura().GeneraCampiStandard(Titolo, "TESTO")
         Titolo.Rows(0)("CaratteriMax") = 120
         Dim Schermo As Configura = AvviaConModello(Prova, {Titolo}, (1, 2, "Titolo", "TESTO"), (2, 1, "Autore", "TESTO"))
         Dim G As MyDataGrid = Griglia(Schermo)
         Assert.Equal(30, G.RowCount)
         Assert.Equal({"Autore", "Titolo", ""}, Mostrati(G, Colonna(Schermo, "gridCampi_colNome"), 3))
         Assert.Equal(120, Definizione(Schermo, "C1").Rows(0)("CaratteriMax"))
         Assert.True(Casella(Schermo, "txtCatalogo").Enabled)
      End Using
   End Sub

   ' ---- THE VALUE FILES REBUILT

   ''' <summary>A combo field cut to 3 characters: its value file is rebuilt from the cut values, distinct, sorted, without empties.</summary>
   <Fact>
   Public Sub Combo_DopoSalva_FileValoriRifattoDaiDati()
      Using Prova As New Banco
         Dim Schermo As Configura = ConDati(Prova, Articoli({"Rosso"}, {"Rossa"}, {"Blu"}, {""}), ("Colore", "COMBO"))
         Dim FileValori As String = Path.Combine(Prova.Dati, Nome, "Valori", "V1.xml")
         Scrivi(FileValori, Testi("Valori", "Valore", "Verde"))
         Impostazioni(Prova, Schermo, 0, Sub(f) Casella(f, "txtCaratteriMax").Text = "3")
         SalvaModifiche(Prova, Schermo)
         Assert.Equal({"Blu", "Ros"}, Leggi(FileValori).Rows.Cast(Of DataRow).Select(Function(r) r("Valore").ToString))
      End Using
   End Sub

   ' ---- COME UN UTENTE

   ''' <summary>Starts the program, gives the fields (name, type code) in the first rows and saves the catalogue under that name.</summary>
   Private Shared Function Nuovo(Prova As Banco, Catalogo As String, ParamArray Campi() As (String, String)) As Configura
      Dim Schermo As Configura = Prova.Avvia()
      For Riga As Integer = 0 To Campi.Length - 1
         Campo(Schermo, Riga, Campi(Riga).Item1, Campi(Riga).Item2)
      Next
      Casella(Schermo, "txtCatalogo").Text = Catalogo
      Prova.Rispondi("OK")
      Prova.Clic(Schermo, "tlbBtnSalva")
      Return Schermo
   End Function

   ''' <summary>A saved catalogue with one item file A001.xml in its data folder, reloaded by ABBANDONA.</summary>
   Private Shared Function ConDati(Prova As Banco, Dati As DataTable, ParamArray Campi() As (String, String)) As Configura
      Dim Schermo As Configura = Nuovo(Prova, Nome, Campi)
      Scrivi(Path.Combine(Prova.Dati, Nome, "A001.xml"), Dati)
      Prova.Clic(Schermo, "tlbBtnAbbandona")
      Return Schermo
   End Function

   ''' <summary>SALVA of an existing catalogue with data: no backup, then the closing message.</summary>
   Private Shared Sub SalvaModifiche(Prova As Banco, Schermo As Configura)
      Prova.Rispondi("No")
      Prova.Rispondi("OK")
      Prova.Clic(Schermo, "tlbBtnSalva")
   End Sub

   Private Shared Sub Campo(Schermo As Configura, Riga As Integer, NomeCampo As String, Tipo As String)
      Banco.Cella(Griglia(Schermo), Riga, Colonna(Schermo, "gridCampi_colNome"), NomeCampo)
      ScegliTipo(Schermo, Riga, Tipo)
   End Sub

   ''' <summary>Picks a type in the grid's list by the text it shows for the type code.</summary>
   Private Shared Sub ScegliTipo(Schermo As Form, Riga As Integer, Tipo As String, Optional NomeColonna As String = "gridCampi_colTipo")
      Dim C As C1DataColumn = Colonna(Schermo, NomeColonna)
      Dim Scelta As ValueItem = Enumerable.Range(0, C.ValueItems.Values.Count).Select(Function(i) C.ValueItems.Values(i)).First(Function(v) v.Value.ToString = Tipo)
      Banco.Cella(Griglia(Schermo), Riga, C, Scelta.DisplayValue.ToString)
   End Sub

   ''' <summary>Name and type of a sub-field in the table grid of the settings.</summary>
   Private Shared Sub Sottocampo(f As DefinizioneCampo, Riga As Integer, NomeCampo As String, Tipo As String)
      Banco.Cella(Griglia(f), Riga, Colonna(f, "gridCampo_Tabella_colDescrizione"), NomeCampo)
      ScegliTipo(f, Riga, Tipo, "gridCampo_Tabella_colTipo")
   End Sub

   ''' <summary>Opens the settings of a grid row as the settings button does, sets them and clicks OK.</summary>
   Private Shared Sub Impostazioni(Prova As Banco, Schermo As Configura, Riga As Integer, Inserisci As Action(Of DefinizioneCampo))
      Prova.Dialogo(Of DefinizioneCampo)(Sub(f)
                                            Inserisci(f)
                                            Prova.Clic(f, "btnOK")
                                         End Sub)
      Prova.Pulsante(Griglia(Schermo), Riga, Colonna(Schermo, "gridCampi_colCaratteristiche"))
   End Sub

   ''' <summary>Types each value of a drop-down list in the grid's row for a new value, as a user does, then clicks the first row.</summary>
   Private Shared Sub Valori(f As DefinizioneCampo, ParamArray Testi() As String)
      Dim G As MyDataGrid = Griglia(f)
      For Each Testo As String In Testi
         ' A new value: Down on the last row adds one and makes it current.
         If G.RowCount > 0 Then G.Row = G.RowCount - 1
         Banco.Chiama(G, "ProcessDialogKey", Keys.Down)
         Banco.Cella(G, G.Row, Colonna(f, "gridCampo_Combo_colValori"), Testo)
      Next
      G.Row = 0
      Application.DoEvents()
   End Sub

   ''' <summary>
   ''' Writes the template Libri, its fields (Codice, Ordine, name, type) and their settings (one
   ''' table each, named by its key), and starts the program choosing it in the Template dialog.
   ''' </summary>
   Private Shared Function AvviaConModello(Prova As Banco, Definizioni() As DataTable, ParamArray Campi() As (Integer, Integer, String, String)) As Configura
      Dim Struttura As DataTable = New CataloghiStruttura().dtArchivio.Clone
      For Each Riga As (Integer, Integer, String, String) In Campi
         Struttura.Rows.Add(Riga.Item1, Riga.Item2, Riga.Item3, Riga.Item4)
      Next
      Scrivi(Path.Combine(Prova.Dati, "Templates", "Libri.xml"), Struttura)
      Scrivi(Path.Combine(Prova.Dati, "Templates", "Libri DefinizioneCampi.xml"), Definizioni)
      Prova.Dialogo(Of Template)(Sub(f)
                                    DirectCast(Banco.Campo(f, "cmbTemplate"), ComboBox).SelectedIndex = 1
                                    Prova.Clic(f, "btnOK")
                                 End Sub)
      Return Prova.Avvia()
   End Function

   ''' <summary>The settings of drop-down list C1: its values, coded 1, 2...</summary>
   Private Shared Function Lista(ParamArray Valori() As String) As DataTable
      Dim Tabella As New DataTable("C1")
      Call New CataloghiStruttura().GeneraCampiStandard(Tabella, "COMBO DROPDOWN")
      For Indice As Integer = 0 To Valori.Length - 1
         Tabella.Rows.Add(Indice + 1, Valori(Indice))
      Next
      Return Tabella
   End Function

   ' ---- CIO' CHE SI VEDE E CIO' CHE E' SCRITTO

   Private Shared Function Casella(Schermo As Form, NomeControllo As String) As Control
      Return DirectCast(Banco.Campo(Schermo, NomeControllo), Control)
   End Function

   Private Shared Function Griglia(Schermo As Form) As MyDataGrid
      Return DirectCast(Banco.Campo(Schermo, If(TypeOf Schermo Is Configura, "gridCampi", "gridCampo")), MyDataGrid)
   End Function

   Private Shared Function Colonna(Schermo As Form, NomeColonna As String) As C1DataColumn
      Return DirectCast(Banco.Campo(Schermo, NomeColonna), C1DataColumn)
   End Function

   ''' <summary>The texts the first rows of a grid show in a column.</summary>
   Private Shared Function Mostrati(G As MyDataGrid, C As C1DataColumn, Righe As Integer) As String()
      Dim Indice As Integer = G.Columns.Cast(Of C1DataColumn).ToList.IndexOf(C)
      Return Enumerable.Range(0, Righe).Select(Function(r) If(DirectCast(G, DataGridView).Rows(r).Cells(Indice).Value, String.Empty).ToString).ToArray
   End Function

   Private Shared Function Definizione(Schermo As Configura, Chiave As String) As DataTable
      Return Struttura(Schermo).dtDefinizioniCampo(Chiave)
   End Function

   Private Shared Function ValoriScritti(Schermo As Configura, Chiave As String) As String()
      Return Definizione(Schermo, Chiave).Rows.Cast(Of DataRow).Select(Function(r) r("Valore").ToString).ToArray
   End Function

   ''' <summary>The Ordine of the field slot with that Codice.</summary>
   Private Shared Function Ordine(Schermo As Configura, Codice As Integer) As Integer
      Return CInt(Struttura(Schermo).dtArchivio.Select("Codice = " & Codice)(0)("Ordine"))
   End Function

   Private Shared Function Struttura(Schermo As Configura) As CataloghiStruttura
      Return DirectCast(Banco.Campo(Schermo, "GestioneCatalogoStruttura"), CataloghiStruttura)
   End Function

   ''' <summary>An item table: one row for each array, in columns C1, C2... typed by the first row, then Foto and Foto2.</summary>
   Private Shared Function Articoli(ParamArray Righe() As IList) As DataTable
      Dim Tabella As New DataTable("Articoli")
      For Indice As Integer = 0 To Righe(0).Count - 1
         Tabella.Columns.Add("C" & (Indice + 1), Righe(0)(Indice).GetType)
      Next
      Tabella.Columns.Add("Foto", GetType(String))
      Tabella.Columns.Add("Foto2", GetType(String))
      For Each Riga As IList In Righe
         Tabella.Rows.Add(Riga.Cast(Of Object).Concat({"f1.jpg", "f2.jpg"}).ToArray)
      Next
      Return Tabella
   End Function

   ''' <summary>Writes tables as the program does: in a DataSet, with their schema.</summary>
   Private Shared Sub Scrivi(NomeFile As String, ParamArray Tabelle() As DataTable)
      Directory.CreateDirectory(Path.GetDirectoryName(NomeFile))
      Dim Insieme As New DataSet("Archivio")
      Insieme.Tables.AddRange(Tabelle)
      Insieme.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
   End Sub

   ''' <summary>A table of one text column.</summary>
   Private Shared Function Testi(NomeTabella As String, NomeColonna As String, ParamArray Valori() As String) As DataTable
      Dim Tabella As New DataTable(NomeTabella)
      Tabella.Columns.Add(NomeColonna, GetType(String))
      Array.ForEach(Valori, Sub(v) Tabella.Rows.Add(v))
      Return Tabella
   End Function

   Private Shared Function Leggi(NomeFile As String) As DataTable
      Dim Insieme As New DataSet
      Insieme.ReadXml(NomeFile)
      Return Insieme.Tables(0)
   End Function

   Private Shared Function Articolo(Prova As Banco) As DataTable
      Return Leggi(Path.Combine(Prova.Dati, Nome, "A001.xml"))
   End Function

   <Fact>
   Public Sub SalvaDueVolte_IlSecondoConfrontaConLaStrutturaSalvata()
      Using Prova As New Banco
         LavoriTest.CreaCatalogo(Prova, "Monete")
         LavoriTest.ScriviVoce(Prova, "Monete", "A001.xml", "C1", "Aureo")
         Dim Schermo As Configura = LavoriTest.Apri(Prova, 0)
         Campo(Schermo, 1, "Anno", "NUMERO")
         For Volta As Integer = 1 To 2
            Prova.Rispondi("No")
            Prova.Rispondi("OK")
            Prova.Clic(Schermo, "tlbBtnSalva")
         Next
         Assert.Equal(5, Prova.Messaggi.Count)
         Assert.Equal(GetType(Double), LavoriTest.Leggi(Path.Combine(Prova.Dati, "Monete", "A001.xml")).Columns("C2").DataType)
      End Using
   End Sub

   ' ---- A ROW ADDED AND NEVER TYPED INTO

   ''' <summary>Enter on the last value adds a row; OK, which takes the focus from the grid, does not see it.</summary>
   <Fact>
   Public Sub ListaValori_RigaAggiuntaVuota_NonEUnValore()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Campo(Schermo, 0, "Genere", "COMBO DROPDOWN")
         Impostazioni(Prova, Schermo, 0, Sub(f)
                                            Valori(f, "Rock", "Jazz")
                                            Dim G As MyDataGrid = Griglia(f)
                                            G.Focus()
                                            G.Row = G.RowCount - 1
                                            Banco.Chiama(G, "ProcessDialogKey", Keys.Enter)
                                            Casella(f, "btnOK").Focus()
                                         End Sub)
         Assert.Equal({"Rock", "Jazz"}, ValoriScritti(Schermo, "C1"))
      End Using
   End Sub

End Class
