Namespace My

   ''' <summary>
   ''' The start of the program: Configura on the data folder named by the COLLEZIONI_DATI
   ''' environment variable, by default the folder Dati beside the program, created when missing.
   ''' With catalogues on file it starts with the catalogue search, whose new-catalogue choice
   ''' leads to a new one; otherwise with a new catalogue.
   ''' </summary>
   Partial Friend Class MyApplication

      <Global.System.Diagnostics.DebuggerStepThrough()>
      Public Sub New()
         MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
         Me.IsSingleInstance = False
         Me.EnableVisualStyles = True
         Me.SaveMySettingsOnExit = False
         Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
      End Sub

      Protected Overrides Sub OnCreateMainForm()
         Dim PercorsoDati As String = Environment.GetEnvironmentVariable("COLLEZIONI_DATI")
         If String.IsNullOrEmpty(PercorsoDati) Then PercorsoDati = IO.Path.Combine(Global.System.Windows.Forms.Application.StartupPath, "Dati")
         IO.Directory.CreateDirectory(PercorsoDati)
         Dim FormConfigura As New Global.Collezioni.Configura
         FormConfigura.ConfigurazioniSoftware = New Global.Configurazioni.ConfigurazioniSoftware(PercorsoDati)
         Dim Elenco As New Global.Configurazioni.Cataloghi With {.ConfigurazioniSoftware = FormConfigura.ConfigurazioniSoftware}
         Elenco.LoadTable()
         FormConfigura.RicercaDaMenu = Elenco.dtArchivio.Rows.Count > 0
         Me.MainForm = FormConfigura
      End Sub

   End Class

End Namespace
