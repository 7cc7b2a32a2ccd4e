Imports System.IO
Imports System.Reflection
Imports Configurazioni

''' <summary>
''' Test bench: a temporary data folder, Configura started on it as the program starts it, the
''' answers the test gives to the dialogs and questions the screens open, and the ways a user drives
''' a screen (toolbar buttons, keys, grid cells).
''' </summary>
Public Class Banco
   Implements IDisposable

   Public ReadOnly Radice As String = Path.Combine(Path.GetTempPath(), "collezioni-" & Guid.NewGuid.ToString("N"))
   Public ReadOnly Dati As String = Path.Combine(Radice, "Dati")
   ''' <summary>Each answer acts on the newest dialog and says whether it acted.</summary>
   Public ReadOnly Risposte As New Queue(Of Func(Of Form, Boolean))
   ''' <summary>The texts of the message boxes answered, in order.</summary>
   Public ReadOnly Messaggi As New List(Of String)
   Public Schermo As Configura
   Private WithEvents Orologio As New Timer With {.Interval = 20}

   Public Sub New(Optional ByVal Lingua As String = "ITALIANO")
      Directory.CreateDirectory(Dati)
      File.WriteAllText(Path.Combine(Radice, "Opzioni.xml"), "<Opzioni><Opzione><LinguaUtente>" & Lingua & "</LinguaUtente></Opzione></Opzioni>")
      Orologio.Start()
   End Sub

   Public Function Configurazione() As ConfigurazioniSoftware
      Return New ConfigurazioniSoftware(Dati)
   End Function

   ''' <summary>
   ''' Starts the program's main form as the application framework does, with the data folder
   ''' setting pointing here, and shows it.
   ''' </summary>
   Public Function Avvia() As Configura
      Environment.SetEnvironmentVariable("COLLEZIONI_DATI", Dati)
      Dim Applicazione As Object = Activator.CreateInstance(GetType(Configura).Assembly.GetType("Collezioni.My.MyApplication"), True)
      Chiama(Applicazione, "OnCreateMainForm")
      Schermo = DirectCast(Applicazione.GetType.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Applicazione), Configura)
      Schermo.Show()
      Attendi()
      Return Schermo
   End Function

   ''' <summary>
   ''' Lets the screens run until every answer is used (or 10 s pass), then a little more; an answer
   ''' that failed is thrown here.
   ''' </summary>
   Public Sub Attendi()
      Dim Limite As Date = Now.AddSeconds(10)
      Do While Prossima() IsNot Nothing AndAlso Now < Limite
         Application.DoEvents()
         Threading.Thread.Sleep(5)
      Loop
      For Giro As Integer = 1 To 5
         Application.DoEvents()
      Next
      If Errore IsNot Nothing Then
         Dim Fallita As Exception = Errore
         Errore = Nothing
         Throw New InvalidOperationException("An answer to a dialog failed: " & Fallita.Message, Fallita)
      End If
   End Sub

   ''' <summary>The answers acting now, with their dialogs: an answer may click in its dialog, or open another one that a later answer takes.</summary>
   Private ReadOnly InCorso As New Dictionary(Of Func(Of Form, Boolean), Form)
   ''' <summary>The failure of an answer; its dialog is closed and the failure is thrown by Attendi.</summary>
   Private Errore As Exception
   Private Inatteso As Form
   Private Dal As Date

   ''' <summary>The first answer not already acting.</summary>
   Private Function Prossima() As Func(Of Form, Boolean)
      Return Risposte.FirstOrDefault(Function(r) Not InCorso.ContainsKey(r))
   End Function

   Private Sub Orologio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Orologio.Tick
      Dim Risposta As Func(Of Form, Boolean) = Prossima()
      Dim Dialogo As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Enabled AndAlso f IsNot Schermo)
      If Dialogo Is Nothing OrElse Dialogo IsNot Inatteso Then Inatteso = Dialogo : Dal = Now
      If Dialogo Is Nothing OrElse InCorso.ContainsValue(Dialogo) Then Exit Sub
      If Risposta Is Nothing Then
         Rifiuta(Dialogo)
         Exit Sub
      End If
      InCorso.Add(Risposta, Dialogo)
      ' Mono fires no tick while one runs, so the answer runs after it: the dialogs it opens are answered too.
      Dialogo.BeginInvoke(New MethodInvoker(Sub() Esegui(Risposta, Dialogo)))
   End Sub

   Private Sub Esegui(ByVal Risposta As Func(Of Form, Boolean), ByVal Dialogo As Form)
      Dim Usata As Boolean
      Try
         Usata = Risposta(Dialogo)
      Catch Eccezione As Exception
         If Errore Is Nothing Then Errore = Eccezione
         Usata = True
         Dialogo.Close()
      Finally
         InCorso.Remove(Risposta)
      End Try
      If Not Usata Then
         Rifiuta(Dialogo)
      Else
         Dim Resto As List(Of Func(Of Form, Boolean)) = Risposte.Where(Function(r) r IsNot Risposta).ToList
         Risposte.Clear()
         Resto.ForEach(AddressOf Risposte.Enqueue)
      End If
   End Sub

   ''' <summary>A dialog that no answer takes for 3 s fails the test instead of waiting forever.</summary>
   Private Sub Rifiuta(ByVal Dialogo As Form)
      If InCorso.Count = 0 AndAlso Now > Dal.AddSeconds(3) Then
         If Errore Is Nothing Then Errore = New InvalidOperationException("Dialog with no answer: " & Dialogo.Text)
         Dialogo.Close()
      End If
   End Sub

   ''' <summary>Answers a message box with the button of that text (Yes, No, OK).</summary>
   Public Sub Rispondi(ByVal Bottone As String)
      Risposte.Enqueue(Function(Dialogo)
                          Dim Campo As FieldInfo = Dialogo.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                          If Campo Is Nothing Then Return False
                          Dim Scelta As Button = Dialogo.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = Bottone)
                          If Scelta Is Nothing Then Return False
                          Messaggi.Add(CStr(Campo.GetValue(Dialogo)))
                          Scelta.PerformClick()
                          Return True
                       End Function)
   End Sub

   ''' <summary>Acts on the next dialog of that type.</summary>
   Public Sub Dialogo(Of T As Form)(ByVal Azione As Action(Of T))
      Risposte.Enqueue(Function(Aperto)
                          If Not TypeOf Aperto Is T Then Return False
                          Azione(DirectCast(Aperto, T))
                          Return True
                       End Function)
   End Sub

   '---------------------------------------------------------------------------------------------
   '  COME UN UTENTE
   '---------------------------------------------------------------------------------------------

   Public Shared Function Campo(ByVal Oggetto As Object, ByVal Nome As String) As Object
      Return Oggetto.GetType.GetField(Nome, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Oggetto)
   End Function

   Public Shared Function Chiama(ByVal Oggetto As Object, ByVal Nome As String, ByVal ParamArray Argomenti() As Object) As Object
      Dim Tipo As Type = Oggetto.GetType
      Do
         Dim Metodo As MethodInfo = Tipo.GetMethod(Nome, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
         If Metodo IsNot Nothing Then Return Metodo.Invoke(Oggetto, Argomenti)
         Tipo = Tipo.BaseType
      Loop
   End Function

   ''' <summary>Clicks a control of the screen (a toolbar or form button) and lets it run.</summary>
   Public Sub Clic(ByVal Schermata As Form, ByVal NomeControllo As String)
      Chiama(Campo(Schermata, NomeControllo), "OnClick", EventArgs.Empty)
      Attendi()
   End Sub

   ''' <summary>Presses a key on the screen (its KeyDown, as with KeyPreview).</summary>
   Public Sub Tasto(ByVal Schermata As Form, ByVal Codice As Keys)
      Chiama(Schermata, "OnKeyDown", New KeyEventArgs(Codice))
      Attendi()
   End Sub

   ''' <summary>Clicks the button cell of a grid row (settings, delete) and lets it run.</summary>
   Public Sub Pulsante(ByVal Griglia As MyDataGrid, ByVal Riga As Integer, ByVal Colonna As C1.Win.C1TrueDBGrid.C1DataColumn)
      Spunta(Griglia, Riga, Colonna)
      Attendi()
   End Sub

   ''' <summary>Clicks the check box of a grid row, turning it on or off, and lets it run.</summary>
   Public Shared Sub Spunta(ByVal Griglia As MyDataGrid, ByVal Riga As Integer, ByVal Colonna As C1.Win.C1TrueDBGrid.C1DataColumn)
      Dim Vista As DataGridView = Griglia
      Dim Indice As Integer = Griglia.Columns.Cast(Of C1.Win.C1TrueDBGrid.C1DataColumn).ToList.IndexOf(Colonna)
      Vista.CurrentCell = Vista.Rows(Riga).Cells(Indice)
      Chiama(Griglia, "OnCellContentClick", New DataGridViewCellEventArgs(Indice, Riga))
      Application.DoEvents()
   End Sub

   ''' <summary>Types a value into a grid cell (for a list column, the displayed text) and commits it.</summary>
   Public Shared Sub Cella(ByVal Griglia As MyDataGrid, ByVal Riga As Integer, ByVal Colonna As C1.Win.C1TrueDBGrid.C1DataColumn, ByVal Valore As String)
      Dim Vista As DataGridView = Griglia
      Vista.CurrentCell = Vista.Rows(Riga).Cells(Griglia.Columns.Cast(Of C1.Win.C1TrueDBGrid.C1DataColumn).ToList.IndexOf(Colonna))
      Vista.BeginEdit(True)
      If TypeOf Vista.EditingControl Is ComboBox Then
         Dim Lista As ComboBox = DirectCast(Vista.EditingControl, ComboBox)
         Lista.SelectedIndex = Lista.FindStringExact(Valore)
      Else
         Vista.EditingControl.Text = Valore
         Vista.NotifyCurrentCellDirty(True)
      End If
      Vista.EndEdit()
      Application.DoEvents()
   End Sub

   ''' <summary>Answers Mono's file dialog: types the file name and presses Open.</summary>
   Public Shared Function ScegliFile(ByVal Dialogo As Form, ByVal NomeFile As String) As Boolean
      If Dialogo.GetType.Name <> "DialogForm" Then Return False
      Dialogo.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = NomeFile
      Dialogo.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
      Return True
   End Function

   Public Sub Dispose() Implements IDisposable.Dispose
      Orologio.Stop()
      For Each Aperto As Form In Application.OpenForms.Cast(Of Form).ToList
         Aperto.Dispose()
      Next
      Try
         Directory.Delete(Radice, True)
      Catch
      End Try
   End Sub
End Class
