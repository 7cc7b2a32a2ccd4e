Imports FunzioniComuni

''' <summary>
''' A code: the name of a catalogue found by Cataloghi.GetCatalogo, or the code of a field type
''' stored in the Tipo column of a catalogue's structure.
''' </summary>
Public Class Codifica
    Public Property Codice As String = String.Empty
End Class

''' <summary>
''' The list of catalogues, kept in Cataloghi.xml in the data folder: one row a catalogue, with the
''' columns Catalogo, Descrizione, Foto, ShowID and Sfondo.
''' </summary>
Public Class Cataloghi

    Private Const NomeFileCataloghi As String = "Cataloghi.xml"

    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' The catalogue list as loaded by LoadTable; SaveTable writes it back.
    ''' </summary>
    Public dtArchivio As DataTable

    ''' <summary>
    ''' Reads Cataloghi.xml from the data folder into dtArchivio. With no file the list is empty,
    ''' with its columns ready for a first catalogue.
    ''' </summary>
    Public Sub LoadTable()
        Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & NomeFileCataloghi

        If FunzioniFiles.File.TestaEsistenza(NomeFile) Then
            ' The file carries its schema, so Foto and ShowID read back as Boolean.
            Dim dsCataloghi As New DataSet
            dsCataloghi.ReadXml(NomeFile)
            dtArchivio = dsCataloghi.Tables(0)
            dsCataloghi.Tables.Remove(dtArchivio)
        Else
            dtArchivio = New DataTable("Cataloghi")
            With dtArchivio.Columns
                .Add("Catalogo", GetType(String))
                .Add("Descrizione", GetType(String))
                .Add("Foto", GetType(Boolean)).DefaultValue = False
                .Add("ShowID", GetType(Boolean)).DefaultValue = False
                .Add("Sfondo", GetType(String))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes dtArchivio to Cataloghi.xml in the data folder, schema included.
    ''' </summary>
    Public Sub SaveTable()
        dtArchivio.WriteXml(ConfigurazioniSoftware.PercorsoFilesDB & NomeFileCataloghi, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Looks a name up in the list. Names are compared trimmed, ignoring case and with spaces taken
    ''' as underscores, since they become folder and file names: "Old Coins" finds "old_coins".
    ''' The result's Codice is the name as stored in the list, or an empty string when none matches.
    ''' </summary>
    Public Function GetCatalogo(ByVal Nome As String) As Codifica
        Dim Risultato As New Codifica
        Dim NomeCercato As String = NormalizzaNome(Nome)

        For Each RowCatalogo As DataRow In dtArchivio.Rows
            If NormalizzaNome(RowCatalogo("Catalogo").ToString) = NomeCercato Then
                Risultato.Codice = RowCatalogo("Catalogo").ToString
                Exit For
            End If
        Next
        Return Risultato
    End Function

    Private Shared Function NormalizzaNome(ByVal Nome As String) As String
        Return Nome.Trim.Replace(" ", "_").ToUpperInvariant
    End Function

End Class
