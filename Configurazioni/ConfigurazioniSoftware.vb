''' <summary>
''' The software configuration handed to every screen: the folders, the options, the texts in the
''' user's language, the images and keys of the commands, and the standard handling of the screens'
''' controls.
''' The data folder holds the catalogues (with Templates and Backup inside it); beside it are the
''' backgrounds folder Sfondi and the options file Opzioni.xml.
''' </summary>
Public Class ConfigurazioniSoftware

   Public ReadOnly Property PercorsoFilesDB As String
   Public ReadOnly Property PercorsoFilesModelli As String
   Public ReadOnly Property PercorsoFilesSfondi As String
   Public ReadOnly Property CurrentOptions As New Opzioni
   Public ReadOnly Constants As New Costanti
   Public ReadOnly imlOrdina As ImageList = ImmaginiVuote(16, "UP", "DW")
   Public ReadOnly imlStandard As ImageList = ImmaginiVuote(16, "APRI", "ELIMINA")
   Public ReadOnly imlCheck As ImageList = ImmaginiVuote(16, "ON", "OFF")
   Private ReadOnly imlToolbar As ImageList = ImmaginiVuote(32, "HELP", "NUOVO", "CLONA", "SALVA", "ABBANDONA", "TROVA", "ELIMINA", "HOME")
   Private Descrizioni As DataTable
   ''' <summary>The program's folder, where its descriptions and help pages are.</summary>
   Private ReadOnly CartellaProgramma As String = IO.Path.GetDirectoryName(GetType(ConfigurazioniSoftware).Assembly.Location)

   ''' <summary>
   ''' The folders are created when missing, and the options are read from Opzioni.xml beside the
   ''' data folder (defaults when it is missing).
   ''' </summary>
   Public Sub New(ByVal PercorsoDati As String)
      Dim Separatore As String = IO.Path.DirectorySeparatorChar
      Dim Cartella As String = IO.Path.GetFullPath(PercorsoDati).TrimEnd(IO.Path.DirectorySeparatorChar)
      Dim Radice As String = IO.Path.GetDirectoryName(Cartella) & Separatore
      PercorsoFilesDB = Cartella & Separatore
      PercorsoFilesModelli = PercorsoFilesDB & "Templates" & Separatore
      PercorsoFilesSfondi = Radice & "Sfondi" & Separatore
      IO.Directory.CreateDirectory(PercorsoFilesModelli)
      IO.Directory.CreateDirectory(PercorsoFilesSfondi)
      If IO.File.Exists(Radice & "Opzioni.xml") Then
         Dim dsOpzioni As New DataSet
         dsOpzioni.ReadXml(Radice & "Opzioni.xml")
         With dsOpzioni.Tables(0)
            If .Columns.Contains("LinguaUtente") Then CurrentOptions.LinguaUtente = .Rows(0)("LinguaUtente").ToString.Trim.ToUpper
            If .Columns.Contains("FileSfondo") Then CurrentOptions.FileSfondo = .Rows(0)("FileSfondo").ToString.Trim
            If .Columns.Contains("HasDifferentPathForEachItem") Then CurrentOptions.HasDifferentPathForEachItem = CBool(.Rows(0)("HasDifferentPathForEachItem"))
         End With
         ' A background given by name alone is taken from the backgrounds folder.
         If CurrentOptions.FileSfondo.Length > 0 AndAlso Not IO.Path.IsPathRooted(CurrentOptions.FileSfondo) Then
            CurrentOptions.FileSfondo = PercorsoFilesSfondi & CurrentOptions.FileSfondo
         End If
      End If
   End Sub

   Public Class Opzioni
      ''' <summary>ITALIANO, else English.</summary>
      Public Property LinguaUtente As String = "ITALIANO"
      Public Property FileSfondo As String = String.Empty
      Public Property HasDifferentPathForEachItem As Boolean
   End Class

   Public Class Costanti
      Public ReadOnly Key As New Tasti
      Public ReadOnly StandardDescriptions As New DescrizioniStandard
      Public ReadOnly Messages As New Messaggi

      ''' <summary>The key of each command.</summary>
      Public Class Tasti
         Public ReadOnly Help As Keys = Keys.F1
         Public ReadOnly Salva As Keys = Keys.F3
         Public ReadOnly Nuovo As Keys = Keys.F5
         Public ReadOnly Clona As Keys = Keys.F6
         Public ReadOnly Abbandona As Keys = Keys.F7
         Public ReadOnly Ricerca As Keys = Keys.F8
         Public ReadOnly Elimina As Keys = Keys.F9
      End Class

      ''' <summary>Indices of the commands' descriptions.</summary>
      Public Class DescrizioniStandard
         Public ReadOnly Help As Integer = 3
         Public ReadOnly Nuovo As Integer = 4
         Public ReadOnly Salva As Integer = 5
         Public ReadOnly Abbandona As Integer = 6
         Public ReadOnly Elimina As Integer = 7
         Public ReadOnly Trova As Integer = 8
         Public ReadOnly Annulla As Integer = 9
         Public ReadOnly Clona As Integer = 10
      End Class

      Public Class Messaggi
         Public ReadOnly Attenzione As Integer = 11
      End Class
   End Class

   ''' <summary>
   ''' The toolbar images by command (HELP, NUOVO, CLONA, SALVA, ABBANDONA, TROVA, ELIMINA, HOME).
   ''' </summary>
   Public ReadOnly Property ToolbarImageList As ImageList.ImageCollection
      Get
         Return imlToolbar.Images
      End Get
   End Property

   ''' <summary>
   ''' Blank placeholder images under the given keys.
   ''' </summary>
   Private Shared Function ImmaginiVuote(ByVal Lato As Integer, ByVal ParamArray Chiavi() As String) As ImageList
      Dim Immagini As New ImageList With {.ImageSize = New Size(Lato, Lato)}
      For Each Chiave As String In Chiavi
         Immagini.Images.Add(Chiave, New Bitmap(Lato, Lato))
      Next
      Return Immagini
   End Function

   ''' <summary>
   ''' The description of that index in the user's language, from the program's Descrizioni.xml;
   ''' an empty text for an index it does not hold.
   ''' </summary>
   Public Function DescrizioniInLingua(ByVal Indice As Integer) As String
      If Descrizioni Is Nothing Then
         Dim dsDescrizioni As New DataSet
         dsDescrizioni.ReadXml(IO.Path.Combine(CartellaProgramma, "Descrizioni.xml"))
         Descrizioni = dsDescrizioni.Tables(0)
      End If
      Dim Righe() As DataRow = Descrizioni.Select("Indice = '" & Indice & "'")
      If Righe.Length = 0 Then Return String.Empty
      Return Righe(0)(If(CurrentOptions.LinguaUtente = "ITALIANO", "Italiano", "Inglese")).ToString
   End Function

   ''' <summary>
   ''' Opens the program's help page of the topic.
   ''' </summary>
   Public Sub Help_Avvia(ByVal Argomento As String)
      Help.ShowHelp(Form.ActiveForm, IO.Path.Combine(CartellaProgramma, "Help", Argomento & ".html"))
   End Sub

   ''' <summary>
   ''' The standard settings of a screen: its keys reach the form first (KeyPreview), it keeps its
   ''' size and is placed by CenterToScreen. The second argument is not used by the screens.
   ''' </summary>
   Public Sub DefinizioneObjStd(ByVal Form As Form, ByVal Parametri As String)
      With Form
         .KeyPreview = True
         .FormBorderStyle = FormBorderStyle.FixedSingle
         .MaximizeBox = False
         .StartPosition = FormStartPosition.Manual
         .BackgroundImageLayout = ImageLayout.Stretch
      End With
   End Sub

   '==============================================================================================
   '   DISPOSIZIONE DEGLI OGGETTI
   '==============================================================================================

   ''' <summary>
   ''' Sets every text from its IndiceDescrizione (labels, buttons, grid captions), sizes the grids
   ''' and places the controls by row and column, below the toolbar, inside the panels too. Every
   ''' input records itself in MyObjDefinition.objActiveControl when it takes the focus.
   ''' </summary>
   Public Sub ConfigurazioneStandardOggetti(ByVal Form As Form, ByVal Contenitore As Control)
      Dim Inizio As Integer = CInt(12 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
      For Each Oggetto As Control In Form.Controls
         If TypeOf Oggetto Is MyBubbleBar Then
            DirectCast(Oggetto, MyBubbleBar).MenuBarTab.Disponi()
            Inizio += Oggetto.Height
         End If
      Next
      Dispone(If(Contenitore, Form), Inizio, CInt(12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo), CInt(10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
   End Sub

   Private Sub Dispone(ByVal Contenitore As Control, ByVal Inizio As Integer, ByVal Margine As Integer, ByVal Spazio As Integer)
      Dim Posizionati As New List(Of Control)
      For Each Oggetto As Control In Contenitore.Controls
         ImpostaOggetto(Oggetto)
         If TypeOf Oggetto Is IMyControl AndAlso DirectCast(Oggetto, IMyControl).PosizioneRiga > 0 Then Posizionati.Add(Oggetto)
      Next

      ' Column lefts from the widest control of each column before it; a control of column 0 takes
      ' the left margin and leaves the columns as they are.
      Dim Colonne As New SortedDictionary(Of Integer, Integer)
      For Each Oggetto As Control In Posizionati
         Dim Colonna As Integer = DirectCast(Oggetto, IMyControl).PosizioneColonna
         If Colonna > 0 Then Colonne(Colonna) = Math.Max(If(Colonne.ContainsKey(Colonna), Colonne(Colonna), 0), Oggetto.Width)
      Next
      Dim Sinistre As New Dictionary(Of Integer, Integer) From {{0, Margine}}
      Dim Sinistra As Integer = Margine
      For Each Colonna As KeyValuePair(Of Integer, Integer) In Colonne
         Sinistre(Colonna.Key) = Sinistra
         Sinistra += Colonna.Value + Spazio
      Next

      ' Row tops from the tallest control of each row before it; a control lower than a standard
      ' input is centred on it.
      Dim Righe As New SortedDictionary(Of Integer, Integer)
      For Each Oggetto As Control In Posizionati
         Dim Riga As Integer = DirectCast(Oggetto, IMyControl).PosizioneRiga
         Righe(Riga) = Math.Max(If(Righe.ContainsKey(Riga), Righe(Riga), 0), Oggetto.Height)
      Next
      Dim AltezzaStandard As Integer = CInt(26 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
      Dim Sopra As Integer = Inizio
      For Each Riga As KeyValuePair(Of Integer, Integer) In Righe
         For Each Oggetto As Control In Posizionati
            With DirectCast(Oggetto, IMyControl)
               If .PosizioneRiga = Riga.Key Then
                  Oggetto.Left = Sinistre(If(Sinistre.ContainsKey(.PosizioneColonna), .PosizioneColonna, 0))
                  Oggetto.Top = Sopra + Math.Max(0, (Math.Min(Riga.Value, AltezzaStandard) - Oggetto.Height) \ 2)
               End If
            End With
         Next
         Sopra += Riga.Value + Spazio
      Next
   End Sub

   ''' <summary>
   ''' Text, size and focus handling of one control; a panel is laid out inside and sized to what
   ''' it holds.
   ''' </summary>
   Private Sub ImpostaOggetto(ByVal Oggetto As Control)
      If TypeOf Oggetto Is MyLabel AndAlso DirectCast(Oggetto, MyLabel).IndiceDescrizione > 0 Then
         Oggetto.Text = DescrizioniInLingua(DirectCast(Oggetto, MyLabel).IndiceDescrizione)
      ElseIf TypeOf Oggetto Is MyButton AndAlso DirectCast(Oggetto, MyButton).IndiceDescrizione > 0 Then
         Oggetto.Text = DescrizioniInLingua(DirectCast(Oggetto, MyButton).IndiceDescrizione)
      ElseIf TypeOf Oggetto Is MyDataGrid Then
         For Each Colonna As C1.Win.C1TrueDBGrid.C1DataColumn In DirectCast(Oggetto, MyDataGrid).Columns
            If TypeOf Colonna Is MyDataGridTextColumn AndAlso DirectCast(Colonna, MyDataGridTextColumn).IndiceDescrizione > 0 Then
               Colonna.Caption = DescrizioniInLingua(DirectCast(Colonna, MyDataGridTextColumn).IndiceDescrizione)
            End If
         Next
         DirectCast(Oggetto, MyDataGrid).Dimensiona()
      ElseIf TypeOf Oggetto Is MyPanel Then
         Dim Tag As String = If(Oggetto.Tag, String.Empty).ToString
         Dim Margine As Integer = If(Tag.Contains("NOBORDER"), 0, CInt(12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
         Dispone(Oggetto, Margine, Margine, CInt(If(Tag.Contains("SPACEMIN"), 4, 10) * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
         Dim Destra, Basso As Integer
         For Each Interno As Control In Oggetto.Controls
            Destra = Math.Max(Destra, Interno.Right)
            Basso = Math.Max(Basso, Interno.Bottom)
         Next
         Oggetto.Size = New Size(Destra + Margine, Basso + Margine)
      End If
      If Not String.IsNullOrEmpty(CampoDati(Oggetto)) Then
         RemoveHandler Oggetto.Enter, AddressOf Ingresso_Enter
         AddHandler Oggetto.Enter, AddressOf Ingresso_Enter
      End If
   End Sub

   Private Sub Ingresso_Enter(ByVal sender As Object, ByVal e As EventArgs)
      MyObjDefinition.objActiveControl.Oggetto = DirectCast(sender, Control)
      MyObjDefinition.objActiveControl.OldValue = DirectCast(sender, Control).Text
   End Sub

   '==============================================================================================
   '   DATI DEL FORM
   '==============================================================================================

   ''' <summary>
   ''' The DataField of an input (text, number, combo, check box), Nothing for other controls.
   ''' </summary>
   Private Shared Function CampoDati(ByVal Oggetto As Control) As String
      If TypeOf Oggetto Is MyTextBox OrElse TypeOf Oggetto Is MyNumericBox OrElse TypeOf Oggetto Is MyComboBox OrElse TypeOf Oggetto Is MyCheckBox Then
         Return CObj(Oggetto).DataField
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Every input with a DataField, inside panels too.
   ''' </summary>
   Private Shared Iterator Function Ingressi(ByVal Contenitore As Control) As IEnumerable(Of Control)
      For Each Oggetto As Control In Contenitore.Controls
         If Not String.IsNullOrEmpty(CampoDati(Oggetto)) Then Yield Oggetto
         For Each Interno As Control In Ingressi(Oggetto)
            Yield Interno
         Next
      Next
   End Function

   ''' <summary>
   ''' Empties every input with a DataField; the text of the input with the focus is its OldValue
   ''' again, so a change is told from there.
   ''' </summary>
   Public Sub AzzeraForm(ByVal Form As Form)
      For Each Oggetto As Control In Ingressi(Form)
         If TypeOf Oggetto Is MyCheckBox Then
            DirectCast(Oggetto, MyCheckBox).Checked = False
         Else
            Oggetto.Text = String.Empty
         End If
      Next
      MyObjDefinition.objActiveControl.OldValue = MyObjDefinition.objActiveControl.Oggetto.Text
   End Sub

   ''' <summary>
   ''' Fills every input with a DataField from that column of the row; the text of the input with
   ''' the focus is its OldValue again, so a change is told from there.
   ''' </summary>
   Public Sub RiempiForm(ByVal Form As Form, ByVal Riga As DataRow)
      For Each Oggetto As Control In Ingressi(Form)
         Dim Campo As String = CampoDati(Oggetto)
         If Riga.Table.Columns.Contains(Campo) Then
            If TypeOf Oggetto Is MyCheckBox Then
               DirectCast(Oggetto, MyCheckBox).Checked = Riga(Campo) IsNot DBNull.Value AndAlso CBool(Riga(Campo))
            Else
               Oggetto.Text = Riga(Campo).ToString
            End If
         End If
      Next
      MyObjDefinition.objActiveControl.OldValue = MyObjDefinition.objActiveControl.Oggetto.Text
   End Sub

   ''' <summary>
   ''' Writes every input with a DataField back to that column of the row. Returns True once the
   ''' row holds the form's values; False when there is no row.
   ''' </summary>
   Public Function SalvataggioDati(ByVal Form As Form, ByVal Riga As DataRow) As Boolean
      If Riga Is Nothing Then Return False
      For Each Oggetto As Control In Ingressi(Form)
         Dim Campo As String = CampoDati(Oggetto)
         If Riga.Table.Columns.Contains(Campo) Then
            If TypeOf Oggetto Is MyCheckBox Then
               Riga(Campo) = DirectCast(Oggetto, MyCheckBox).Checked
            Else
               Riga(Campo) = Oggetto.Text.Trim
            End If
         End If
      Next
      Return True
   End Function

End Class
