''' <summary>
''' File and folder helpers used by the screens. Deleting what is not there does nothing.
''' </summary>
Public Class GestioneFiles

   Public ReadOnly File As New FunzioniFile
   Public ReadOnly Directory As New FunzioniDirectory

   Public Class FunzioniFile
      Public Function TestaEsistenza(ByVal NomeFile As String) As Boolean
         Return System.IO.File.Exists(NomeFile)
      End Function

      Public Sub Delete(ByVal NomeFile As String)
         If System.IO.File.Exists(NomeFile) Then System.IO.File.Delete(NomeFile)
      End Sub
   End Class

   Public Class FunzioniDirectory
      Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
         Return System.IO.Directory.Exists(Percorso)
      End Function

      ''' <summary>
      ''' Deletes the folder with everything inside it.
      ''' </summary>
      Public Sub Delete(ByVal Percorso As String)
         If System.IO.Directory.Exists(Percorso) Then System.IO.Directory.Delete(Percorso, True)
      End Sub
   End Class

End Class
