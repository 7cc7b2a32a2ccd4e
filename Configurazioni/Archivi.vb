Imports System.IO
Imports FunzioniComuni

''' <summary>
''' Work on the item data of a catalogue.
''' </summary>
Public Class Archivi

    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' Rebuilds the value list of every combo field of the catalogue, Valori\V&lt;Codice&gt;.xml in
    ''' its data folder, from the values its item files hold: the distinct non-empty values of
    ''' column C&lt;Codice&gt; in the first table of every file whose name starts with "A", sorted, in
    ''' a table Valori with one column Valore, written with its schema.
    ''' </summary>
    Public Sub GenerateAllComboValues(ByVal Catalogo As String)
        Dim PercorsoDB As String = ConfigurazioniSoftware.PercorsoFilesDB & Catalogo
        If Not FunzioniFiles.Directory.TestaEsistenza(PercorsoDB) Then Exit Sub

        Dim Struttura As New CataloghiStruttura
        Struttura.ConfigurazioniSoftware = ConfigurazioniSoftware
        Struttura.LoadTable(Catalogo, False)

        ' Item files are read once; each combo field then picks its column from every one.
        Dim dtArticoli As New List(Of DataTable)
        For Each NomeFile As String In Directory.GetFiles(PercorsoDB)
            If Path.GetFileName(NomeFile).ToUpper.StartsWith("A") Then
                Dim dsArticoli As New DataSet
                dsArticoli.ReadXml(NomeFile)
                If dsArticoli.Tables.Count > 0 Then dtArticoli.Add(dsArticoli.Tables(0))
            End If
        Next

        Dim PercorsoValori As String = Path.Combine(PercorsoDB, "Valori")
        Directory.CreateDirectory(PercorsoValori)

        For Each RowCampo As DataRow In Struttura.dtArchivio.Rows
            If RowCampo("Tipo").ToString = Struttura.TipoCombo.Codice Then
                Dim NomeColonna As String = "C" & RowCampo("Codice").ToString
                Dim Valori As New List(Of String)
                For Each dtArticolo As DataTable In dtArticoli
                    If dtArticolo.Columns.Contains(NomeColonna) Then
                        For Each RowArticolo As DataRow In dtArticolo.Rows
                            Dim Valore As String = RowArticolo(NomeColonna).ToString
                            If Valore.Trim.Length > 0 AndAlso Not Valori.Contains(Valore) Then
                                Valori.Add(Valore)
                            End If
                        Next
                    End If
                Next
                Valori.Sort()

                Dim dtValori As New DataTable("Valori")
                dtValori.Columns.Add("Valore", GetType(String))
                For Each Valore As String In Valori
                    dtValori.Rows.Add(Valore)
                Next
                dtValori.WriteXml(Path.Combine(PercorsoValori, "V" & RowCampo("Codice").ToString & ".xml"), XmlWriteMode.WriteSchema)
            End If
        Next
    End Sub

End Class
