Imports System.IO
Imports FunzioniComuni

''' <summary>
''' Backups of a catalogue and the record of when each catalogue last changed.
''' </summary>
Public Class Backup

    Private Const CartellaBackup As String = "Backup"
    Private Const NomeFileUltimeModifiche As String = "UltimeModifiche.xml"

    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' Copies the catalogue into a new folder "&lt;Catalogo&gt;_yyyyMMdd_HHmmss" (with "_2", "_3"...
    ''' added when it already exists) inside Destinazione, or inside the Backup folder of the data
    ''' folder when Destinazione is empty. The copy holds the data folder with everything inside
    ''' it, the structure file and the definitions file, laid out as in the data folder; what is
    ''' missing is skipped.
    ''' </summary>
    Public Sub SalvataggioArchivi(ByVal Catalogo As String, ByVal Destinazione As String)
        Dim PercorsoDB As String = ConfigurazioniSoftware.PercorsoFilesDB
        If Destinazione.Trim.Length = 0 Then
            Destinazione = PercorsoDB & CartellaBackup
        End If

        Dim NomeCartella As String = Catalogo & "_" & Now.ToString("yyyyMMdd_HHmmss")
        Dim CartellaDestinazione As String = Path.Combine(Destinazione, NomeCartella)
        Dim Contatore As Integer = 1
        While FunzioniFiles.Directory.TestaEsistenza(CartellaDestinazione)
            Contatore += 1
            CartellaDestinazione = Path.Combine(Destinazione, NomeCartella & "_" & Contatore.ToString)
        End While
        Directory.CreateDirectory(CartellaDestinazione)

        If FunzioniFiles.Directory.TestaEsistenza(PercorsoDB & Catalogo) Then
            CopiaCartella(PercorsoDB & Catalogo, Path.Combine(CartellaDestinazione, Catalogo))
        End If
        For Each NomeFile As String In New String() {Catalogo & ".xml", Catalogo & " DefinizioneCampi.xml"}
            If FunzioniFiles.File.TestaEsistenza(PercorsoDB & NomeFile) Then
                File.Copy(PercorsoDB & NomeFile, Path.Combine(CartellaDestinazione, NomeFile))
            End If
        Next
    End Sub

    Private Shared Sub CopiaCartella(ByVal Origine As String, ByVal Destinazione As String)
        Directory.CreateDirectory(Destinazione)
        For Each NomeFile As String In Directory.GetFiles(Origine)
            File.Copy(NomeFile, Path.Combine(Destinazione, Path.GetFileName(NomeFile)))
        Next
        For Each Cartella As String In Directory.GetDirectories(Origine)
            CopiaCartella(Cartella, Path.Combine(Destinazione, Path.GetFileName(Cartella)))
        Next
    End Sub

    ''' <summary>
    ''' Records now as the date and time of the catalogue's last change, in UltimeModifiche.xml in
    ''' the Backup folder of the data folder: a table UltimeModifiche, one row a catalogue, with
    ''' Catalogo, DataModifica (DateTime) and BackupEseguito (Boolean: whether the change is already
    ''' in a backup). The catalogue's row is found ignoring case, and added when missing.
    ''' </summary>
    Public Sub SaveLastModify(ByVal Catalogo As String, ByVal BackupEseguito As Boolean)
        Dim Cartella As String = ConfigurazioniSoftware.PercorsoFilesDB & CartellaBackup
        Dim NomeFile As String = Path.Combine(Cartella, NomeFileUltimeModifiche)
        Dim dtModifiche As DataTable

        If FunzioniFiles.File.TestaEsistenza(NomeFile) Then
            Dim dsModifiche As New DataSet
            dsModifiche.ReadXml(NomeFile)
            dtModifiche = dsModifiche.Tables(0)
            dsModifiche.Tables.Remove(dtModifiche)
        Else
            Directory.CreateDirectory(Cartella)
            dtModifiche = New DataTable("UltimeModifiche")
            With dtModifiche.Columns
                .Add("Catalogo", GetType(String))
                .Add("DataModifica", GetType(DateTime))
                .Add("BackupEseguito", GetType(Boolean))
            End With
        End If

        Dim RowModifica As DataRow = Nothing
        For Each RowTemp As DataRow In dtModifiche.Rows
            If String.Equals(RowTemp("Catalogo").ToString, Catalogo, StringComparison.OrdinalIgnoreCase) Then
                RowModifica = RowTemp
                Exit For
            End If
        Next
        If RowModifica Is Nothing Then
            RowModifica = dtModifiche.Rows.Add()
            RowModifica("Catalogo") = Catalogo
        End If
        RowModifica("DataModifica") = Now
        RowModifica("BackupEseguito") = BackupEseguito

        dtModifiche.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
    End Sub

End Class
