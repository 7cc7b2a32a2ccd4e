Imports FunzioniComuni

''' <summary>
''' The structure of a catalogue: its field slots (dtArchivio, kept in "&lt;name&gt;.xml") and the
''' settings of each field (dtDefinizioniCampo, kept in "&lt;name&gt; DefinizioneCampi.xml", one table
''' a field, named by its key).
''' </summary>
Public Class CataloghiStruttura

    ''' <summary>
    ''' Slots in the base structure; the field grid shows 30 rows.
    ''' </summary>
    Private Const NumeroCampiBase As Integer = 30
    Private Const SuffissoDefinizioni As String = " DefinizioneCampi.xml"

    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    '******** TIPI DI CAMPO (valori della colonna Tipo) ********
    Public ReadOnly Property TipoTesto As New Codifica With {.Codice = "TESTO"}
    Public ReadOnly Property TipoNumero As New Codifica With {.Codice = "NUMERO"}
    Public ReadOnly Property TipoData As New Codifica With {.Codice = "DATA"}
    Public ReadOnly Property TipoTabella As New Codifica With {.Codice = "TABELLA"}
    Public ReadOnly Property TipoCombo As New Codifica With {.Codice = "COMBO"}
    Public ReadOnly Property TipoComboDropDown As New Codifica With {.Codice = "COMBO DROPDOWN"}
    Public ReadOnly Property TipoCheck As New Codifica With {.Codice = "CHECK"}
    Public ReadOnly Property TipoFile As New Codifica With {.Codice = "FILE"}
    Public ReadOnly Property TipoLink As New Codifica With {.Codice = "LINK"}
    Public ReadOnly Property TipoLibriOpenLibrary As New Codifica With {.Codice = "OPENLIBRARY"}

    ''' <summary>
    ''' The field slots: Codice (Integer, the slot's key), Ordine (Integer, its position),
    ''' Descrizione (the field name) and Tipo (a type Codice). Slots are never removed: a deleted
    ''' field keeps its row with Descrizione and Tipo null. The same table is refilled by every
    ''' LoadTable.
    ''' </summary>
    Public dtArchivio As DataTable = NuovaStruttura()

    ''' <summary>
    ''' Field settings by key: "C" and the slot's Codice ("C7"), or for a sub-field of a table field
    ''' "C", the table's Codice, "T" and the sub-field's Codice ("C7T2"). Each table is named by its
    ''' key.
    ''' </summary>
    Public dtDefinizioniCampo As New Dictionary(Of String, DataTable)

    Private Shared Function NuovaStruttura() As DataTable
        Dim dtStruttura As New DataTable("Campi")
        With dtStruttura.Columns
            .Add("Codice", GetType(Integer))
            .Add("Ordine", GetType(Integer))
            .Add("Descrizione", GetType(String))
            .Add("Tipo", GetType(String))
        End With
        Return dtStruttura
    End Function

    ''' <summary>
    ''' An empty Nome loads the base structure: 30 empty slots, Codice and Ordine 1 to 30, with no
    ''' definitions. With Template True the template Nome (templates folder) is laid over the
    ''' structure already loaded: its rows set Descrizione, Tipo and Ordine of the slots with the
    ''' same Codice, and its definitions are added. Otherwise the catalogue Nome is loaded from the
    ''' data folder in place of the current structure; a missing definitions file means no
    ''' definitions.
    ''' </summary>
    Public Sub LoadTable(ByVal Nome As String, ByVal Template As Boolean)
        If Nome.Trim.Length = 0 Then
            dtArchivio.Rows.Clear()
            dtDefinizioniCampo.Clear()
            For Codice As Integer = 1 To NumeroCampiBase
                dtArchivio.Rows.Add(Codice, Codice, DBNull.Value, DBNull.Value)
            Next

        ElseIf Template Then
            Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesModelli & Nome
            For Each RowModello As DataRow In LeggiTabella(NomeFile & ".xml").Rows
                Dim RowCampo As DataRow = Nothing
                For Each RowTemp As DataRow In dtArchivio.Rows
                    If RowTemp("Codice").ToString = RowModello("Codice").ToString Then
                        RowCampo = RowTemp
                        Exit For
                    End If
                Next
                If RowCampo Is Nothing Then
                    RowCampo = dtArchivio.Rows.Add()
                    RowCampo("Codice") = RowModello("Codice")
                End If
                RowCampo("Descrizione") = RowModello("Descrizione")
                RowCampo("Tipo") = RowModello("Tipo")
                RowCampo("Ordine") = RowModello("Ordine")
            Next
            CaricaDefinizioni(NomeFile & SuffissoDefinizioni)

        Else
            dtArchivio.Rows.Clear()
            dtDefinizioniCampo.Clear()
            For Each RowFile As DataRow In LeggiTabella(NomeFileCatalogo(Nome, ".xml")).Rows
                Dim RowCampo As DataRow = dtArchivio.Rows.Add()
                For Each dColumn As DataColumn In dtArchivio.Columns
                    If RowFile.Table.Columns.Contains(dColumn.ColumnName) Then
                        RowCampo(dColumn.ColumnName) = RowFile(dColumn.ColumnName)
                    End If
                Next
            Next
            CaricaDefinizioni(NomeFileCatalogo(Nome, SuffissoDefinizioni))
        End If

        dtArchivio.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Writes the structure to "&lt;Nome&gt;.xml" and every definition, one table each named by its
    ''' key, to "&lt;Nome&gt; DefinizioneCampi.xml" in the data folder, both with their schema so the
    ''' column types read back. The definitions file is written even when there is none.
    ''' </summary>
    Public Sub SaveCampi(ByVal Nome As String)
        Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & Nome

        dtArchivio.WriteXml(NomeFile & ".xml", XmlWriteMode.WriteSchema)

        ' A table can belong to one DataSet only, so copies go into the one written.
        Dim dsDefinizioni As New DataSet("DefinizioneCampi")
        For Each Definizione As KeyValuePair(Of String, DataTable) In dtDefinizioniCampo
            Dim dtCopia As DataTable = Definizione.Value.Copy()
            dtCopia.TableName = Definizione.Key
            dsDefinizioni.Tables.Add(dtCopia)
        Next
        dsDefinizioni.WriteXml(NomeFile & SuffissoDefinizioni, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Adds to dt the settings of a field of type Tipo, with their defaults:
    ''' text: CaratteriMax 50, RigheMax 1, NoDuplicati, NoDigit, WebCampo in one row;
    ''' combo: CaratteriMax 50, NoDuplicati, NoDigit, WebCampo in one row;
    ''' number: ValoreMax 999999999, DecimaliMax 0, NoDuplicati, NoDigit, ShowTotal, WebCampo in one
    ''' row; drop-down: the columns of its value list, Codice and Valore, and no row; table: the
    ''' columns of its sub-fields, Codice, Descrizione, Tipo and Ordina, and no row. Flags default to
    ''' False and WebCampo to an empty string. Other types have no settings and dt stays empty.
    ''' </summary>
    Public Sub GeneraCampiStandard(ByVal dt As DataTable, ByVal Tipo As String)
        With dt.Columns
            Select Case Tipo
                Case TipoTesto.Codice
                    .Add("CaratteriMax", GetType(Integer))
                    .Add("RigheMax", GetType(Integer))
                    .Add("NoDuplicati", GetType(Boolean))
                    .Add("NoDigit", GetType(Boolean))
                    .Add("WebCampo", GetType(String))
                    dt.Rows.Add(50, 1, False, False, String.Empty)
                Case TipoCombo.Codice
                    .Add("CaratteriMax", GetType(Integer))
                    .Add("NoDuplicati", GetType(Boolean))
                    .Add("NoDigit", GetType(Boolean))
                    .Add("WebCampo", GetType(String))
                    dt.Rows.Add(50, False, False, String.Empty)
                Case TipoNumero.Codice
                    .Add("ValoreMax", GetType(Double))
                    .Add("DecimaliMax", GetType(Integer))
                    .Add("NoDuplicati", GetType(Boolean))
                    .Add("NoDigit", GetType(Boolean))
                    .Add("ShowTotal", GetType(Boolean))
                    .Add("WebCampo", GetType(String))
                    dt.Rows.Add(999999999, 0, False, False, False, String.Empty)
                Case TipoComboDropDown.Codice
                    .Add("Codice", GetType(Integer))
                    .Add("Valore", GetType(String))
                Case TipoTabella.Codice
                    .Add("Codice", GetType(Integer))
                    .Add("Descrizione", GetType(String))
                    .Add("Tipo", GetType(String))
                    .Add("Ordina", GetType(Boolean))
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The first table of an XML file written with its schema.
    ''' </summary>
    Private Shared Function LeggiTabella(ByVal NomeFile As String) As DataTable
        Dim dsFile As New DataSet
        dsFile.ReadXml(NomeFile)
        Return dsFile.Tables(0)
    End Function

    ''' <summary>
    ''' Adds every table of a definitions file to dtDefinizioniCampo under its name, replacing an
    ''' entry with the same key. A missing file adds nothing.
    ''' </summary>
    Private Sub CaricaDefinizioni(ByVal NomeFile As String)
        If Not FunzioniFiles.File.TestaEsistenza(NomeFile) Then Exit Sub

        Dim dsDefinizioni As New DataSet
        dsDefinizioni.ReadXml(NomeFile)
        For Each dtDefinizione As DataTable In dsDefinizioni.Tables.Cast(Of DataTable).ToList
            dsDefinizioni.Tables.Remove(dtDefinizione)
            dtDefinizioniCampo(dtDefinizione.TableName) = dtDefinizione
        Next
    End Sub

    ''' <summary>
    ''' A catalogue's file in the data folder. As Configura does for the definitions, when the file
    ''' is missing under the name as given, the name with underscores turned into spaces is tried.
    ''' </summary>
    Private Function NomeFileCatalogo(ByVal Nome As String, ByVal Suffisso As String) As String
        Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & Nome & Suffisso
        If Not FunzioniFiles.File.TestaEsistenza(NomeFile) AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & Nome.Replace("_", " ") & Suffisso) Then
            NomeFile = ConfigurazioniSoftware.PercorsoFilesDB & Nome.Replace("_", " ") & Suffisso
        End If
        Return NomeFile
    End Function

End Class
