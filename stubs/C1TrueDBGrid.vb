' Stand-in for the vendor data grid of namespace C1.Win.C1TrueDBGrid: a small stand-in for a
' vendor Windows Forms library that no registry here serves, built on the DataGridView of
' System.Windows.Forms, with only the members the project calls.

Namespace C1.Win.C1TrueDBGrid

   Public Enum PresentationEnum
      Normal
      ComboBox
      CheckBox
   End Enum

   Public Enum ScrollBarStyleEnum
      None
      Always
      Automatic
      OutlookStyle
   End Enum

   Public Enum AlignHorzEnum
      General
      Near
      Center
      Far
   End Enum

   ''' <summary>
   ''' One choice of a column: the stored Value and the DisplayValue shown for it.
   ''' </summary>
   Public Class ValueItem
      Public Property Value As Object
      Public Property DisplayValue As Object
   End Class

   Public Class ValueItemCollection
      Private ReadOnly Elenco As New List(Of ValueItem)

      Public Sub Add(ByVal Elemento As ValueItem)
         Elenco.Add(Elemento)
      End Sub

      Public ReadOnly Property Count As Integer
         Get
            Return Elenco.Count
         End Get
      End Property

      Default Public ReadOnly Property Item(ByVal Indice As Integer) As ValueItem
         Get
            Return Elenco(Indice)
         End Get
      End Property
   End Class

   ''' <summary>
   ''' The choices of a column and how the cell shows them. With Translate on, Text gives the
   ''' DisplayValue of the choice whose Value the cell holds.
   ''' </summary>
   Public Class ValueItems
      Public Property Presentation As PresentationEnum = PresentationEnum.Normal
      Public Property Translate As Boolean
      Public ReadOnly Property Values As New ValueItemCollection
   End Class

   Public Class GridStyle
      Public Property ForegroundImage As Image
      Public Property HorizontalAlignment As AlignHorzEnum = AlignHorzEnum.General
   End Class

   ''' <summary>
   ''' A column of the grid: the field it shows and, through Value and Text, the cell of the
   ''' grid's current row.
   ''' </summary>
   Public Class C1DataColumn
      Private _Caption As String = String.Empty

      ' The grid the column was added to and the settings of its display column.
      Friend Griglia As C1TrueDBGrid
      Friend ReadOnly Visualizzazione As C1DisplayColumn

      Public Sub New()
         Visualizzazione = New C1DisplayColumn(Me)
      End Sub

      Public Property DataField As String = String.Empty
      Public ReadOnly Property ValueItems As New ValueItems

      Public Property Caption As String
         Get
            Return _Caption
         End Get
         Set(ByVal value As String)
            _Caption = value
            Dim Colonna As DataGridViewColumn = ColonnaGriglia()
            If Colonna IsNot Nothing Then Colonna.HeaderText = value
         End Set
      End Property

      ''' <summary>
      ''' The value of the cell in the current row; DBNull.Value when it is empty or there is no
      ''' current row. Setting it writes the cell, and so the bound data row.
      ''' </summary>
      Public Property Value As Object
         Get
            Dim Cella As DataGridViewCell = CellaCorrente()
            If Cella Is Nothing Then Return DBNull.Value
            Dim Riga As DataRowView = TryCast(Cella.OwningRow.DataBoundItem, DataRowView)
            Dim Valore As Object
            If Riga IsNot Nothing AndAlso DataField.Length > 0 AndAlso Riga.Row.Table.Columns.Contains(DataField) Then
               Valore = Riga.Item(DataField)
            Else
               Valore = Cella.Value
            End If
            Return If(Valore, DBNull.Value)
         End Get
         Set(ByVal value As Object)
            Dim Cella As DataGridViewCell = CellaCorrente()
            If Cella Is Nothing Then Exit Property
            Griglia.ScritturaDaCodice = True
            Try
               Dim Riga As DataRowView = TryCast(Cella.OwningRow.DataBoundItem, DataRowView)
               If Riga IsNot Nothing AndAlso DataField.Length > 0 AndAlso Riga.Row.Table.Columns.Contains(DataField) Then
                  Riga.Item(DataField) = If(value, DBNull.Value)
                  Griglia.InvalidateCell(Cella)
               Else
                  Cella.Value = value
               End If
            Finally
               Griglia.ScritturaDaCodice = False
            End Try
         End Set
      End Property

      ''' <summary>
      ''' The text of the cell in the current row: the DisplayValue of the matching choice when
      ''' ValueItems.Translate is on, otherwise the value as text ("" when empty).
      ''' </summary>
      Public Property Text As String
         Get
            Dim Valore As Object = Me.Value
            If Valore Is DBNull.Value Then Return String.Empty
            If ValueItems.Translate Then
               Dim Scelta As ValueItem = CercaScelta(Valore.ToString, False)
               If Scelta IsNot Nothing Then Return If(Scelta.DisplayValue, String.Empty).ToString
            End If
            Return Valore.ToString
         End Get
         Set(ByVal value As String)
            If ValueItems.Translate Then
               Dim Scelta As ValueItem = CercaScelta(value, True)
               If Scelta IsNot Nothing Then
                  Me.Value = Scelta.Value
                  Exit Property
               End If
            End If
            Me.Value = value
         End Set
      End Property

      ''' <summary>
      ''' The choice whose Value (or DisplayValue) reads as the given text.
      ''' </summary>
      Private Function CercaScelta(ByVal Testo As String, ByVal PerDescrizione As Boolean) As ValueItem
         For Indice As Integer = 0 To ValueItems.Values.Count - 1
            Dim Scelta As ValueItem = ValueItems.Values(Indice)
            Dim Confronto As Object = If(PerDescrizione, Scelta.DisplayValue, Scelta.Value)
            If Confronto IsNot Nothing AndAlso Confronto.ToString = Testo Then Return Scelta
         Next
         Return Nothing
      End Function

      ''' <summary>
      ''' The DataGridView column that shows this column, once the grid has made it.
      ''' </summary>
      Friend Function ColonnaGriglia() As DataGridViewColumn
         If Griglia Is Nothing Then Return Nothing
         Dim Indice As Integer = Griglia.Columns.IndiceDi(Me)
         If Indice < 0 OrElse Indice >= Griglia.ColonneGriglia.Count Then Return Nothing
         Return Griglia.ColonneGriglia(Indice)
      End Function

      Private Function CellaCorrente() As DataGridViewCell
         Dim Colonna As DataGridViewColumn = ColonnaGriglia()
         If Colonna Is Nothing OrElse Griglia.CurrentCell Is Nothing Then Return Nothing
         Return Griglia.Rows(Griglia.CurrentCell.RowIndex).Cells(Colonna.Index)
      End Function
   End Class

   ''' <summary>
   ''' How a column is shown. Its settings are applied when the grid makes its columns, at binding.
   ''' </summary>
   Public Class C1DisplayColumn
      Public ReadOnly Property DataColumn As C1DataColumn
      Public Property Visible As Boolean = True
      Public Property Width As Integer
      Public Property Locked As Boolean
      Public Property ButtonAlways As Boolean
      Public ReadOnly Property Style As New GridStyle

      Friend Sub New(ByVal Colonna As C1DataColumn)
         DataColumn = Colonna
      End Sub
   End Class

   Public Class C1DataColumnCollection
      Implements IEnumerable(Of C1DataColumn)

      Private ReadOnly Griglia As C1TrueDBGrid
      Private ReadOnly Elenco As New List(Of C1DataColumn)

      Friend Sub New(ByVal Griglia As C1TrueDBGrid)
         Me.Griglia = Griglia
      End Sub

      ''' <summary>
      ''' Adds the column at the end; on a bound grid its grid column is made at once.
      ''' </summary>
      Public Function Add(ByVal Colonna As C1DataColumn) As Integer
         Elenco.Add(Colonna)
         Colonna.Griglia = Griglia
         If Griglia.Legata Then Griglia.ColonneGriglia.Add(Griglia.CreaColonnaGriglia(Colonna))
         Return Elenco.Count - 1
      End Function

      Default Public ReadOnly Property Item(ByVal Indice As Integer) As C1DataColumn
         Get
            Return Elenco(Indice)
         End Get
      End Property

      Public ReadOnly Property Count As Integer
         Get
            Return Elenco.Count
         End Get
      End Property

      Friend Function IndiceDi(ByVal Colonna As C1DataColumn) As Integer
         Return Elenco.IndexOf(Colonna)
      End Function

      Public Function GetEnumerator() As IEnumerator(Of C1DataColumn) Implements IEnumerable(Of C1DataColumn).GetEnumerator
         Return Elenco.GetEnumerator
      End Function

      Private Function GetEnumeratorNonTipizzato() As IEnumerator Implements IEnumerable.GetEnumerator
         Return Elenco.GetEnumerator
      End Function
   End Class

   Public Class C1DisplayColumnCollection
      Private ReadOnly Griglia As C1TrueDBGrid

      Friend Sub New(ByVal Griglia As C1TrueDBGrid)
         Me.Griglia = Griglia
      End Sub

      Default Public ReadOnly Property Item(ByVal Colonna As C1DataColumn) As C1DisplayColumn
         Get
            Return Colonna.Visualizzazione
         End Get
      End Property

      Default Public ReadOnly Property Item(ByVal Indice As Integer) As C1DisplayColumn
         Get
            Return Griglia.Columns(Indice).Visualizzazione
         End Get
      End Property
   End Class

   Public Class Split
      Public ReadOnly Property DisplayColumns As C1DisplayColumnCollection

      Friend Sub New(ByVal Griglia As C1TrueDBGrid)
         DisplayColumns = New C1DisplayColumnCollection(Griglia)
      End Sub
   End Class

   ''' <summary>
   ''' The splits of the grid: only split 0, the whole grid, exists.
   ''' </summary>
   Public Class Splits
      Private ReadOnly Unica As Split

      Friend Sub New(ByVal Griglia As C1TrueDBGrid)
         Unica = New Split(Griglia)
      End Sub

      Default Public ReadOnly Property Item(ByVal Indice As Integer) As Split
         Get
            If Indice <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(Indice))
            Return Unica
         End Get
      End Property
   End Class

   ''' <summary>
   ''' A scroll bar of the grid: None hides it, the other styles show it when the rows or columns
   ''' do not fit.
   ''' </summary>
   Public Class ScrollBar
      Private ReadOnly Griglia As C1TrueDBGrid
      Private _Style As ScrollBarStyleEnum = ScrollBarStyleEnum.Automatic

      Friend Sub New(ByVal Griglia As C1TrueDBGrid)
         Me.Griglia = Griglia
      End Sub

      Public Property Style As ScrollBarStyleEnum
         Get
            Return _Style
         End Get
         Set(ByVal value As ScrollBarStyleEnum)
            _Style = value
            Griglia.AggiornaBarre()
         End Set
      End Property
   End Class

   Public Class ColEventArgs
      Inherits EventArgs

      Public ReadOnly Property Column As C1DisplayColumn
      Public ReadOnly Property ColIndex As Integer

      Friend Sub New(ByVal Colonna As C1DisplayColumn, ByVal Indice As Integer)
         Column = Colonna
         ColIndex = Indice
      End Sub
   End Class

   Public Class BeforeColUpdateEventArgs
      Inherits ColEventArgs

      Friend Sub New(ByVal Colonna As C1DisplayColumn, ByVal Indice As Integer)
         MyBase.New(Colonna, Indice)
      End Sub
   End Class

   ''' <summary>
   ''' Data grid on a DataGridView. Column i of Columns is the DataGridView column i. Row and Col
   ''' are the current cell. BeforeColUpdate follows a cell edit of the user, once the new value is
   ''' in the cell; ButtonClick follows a click in a button cell and the change of a check cell.
   ''' </summary>
   Public Class C1TrueDBGrid
      Inherits DataGridView

      Public Event BeforeColUpdate As EventHandler(Of BeforeColUpdateEventArgs)
      Public Event ButtonClick As EventHandler(Of ColEventArgs)

      Public Shadows ReadOnly Property Columns As C1DataColumnCollection
      Public ReadOnly Property Splits As Splits
      Public ReadOnly Property HScrollBar As ScrollBar
      Public ReadOnly Property VScrollBar As ScrollBar

      ' True once SetDataBinding has made the grid columns.
      Friend Legata As Boolean
      ' True while code, not the user, writes a cell.
      Friend ScritturaDaCodice As Boolean
      Private InCommitImmediato As Boolean

      Public Sub New()
         Columns = New C1DataColumnCollection(Me)
         Splits = New Splits(Me)
         HScrollBar = New ScrollBar(Me)
         VScrollBar = New ScrollBar(Me)
         MyBase.AutoGenerateColumns = False
      End Sub

      Friend ReadOnly Property ColonneGriglia As DataGridViewColumnCollection
         Get
            Return MyBase.Columns
         End Get
      End Property

      Public Property AllowAddNew As Boolean
         Get
            Return MyBase.AllowUserToAddRows
         End Get
         Set(ByVal value As Boolean)
            MyBase.AllowUserToAddRows = value
         End Set
      End Property

      Public Property AllowDelete As Boolean
         Get
            Return MyBase.AllowUserToDeleteRows
         End Get
         Set(ByVal value As Boolean)
            MyBase.AllowUserToDeleteRows = value
         End Set
      End Property

      ''' <summary>
      ''' Index of the current row, 0 when there is none. Setting it makes that row current and
      ''' keeps the current column.
      ''' </summary>
      Public Property Row As Integer
         Get
            If MyBase.CurrentCell Is Nothing Then Return 0
            Return MyBase.CurrentCell.RowIndex
         End Get
         Set(ByVal value As Integer)
            Dim Colonna As Integer
            If MyBase.CurrentCell IsNot Nothing Then
               Colonna = MyBase.CurrentCell.ColumnIndex
            Else
               Dim Prima As DataGridViewColumn = MyBase.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
               If Prima Is Nothing Then Exit Property
               Colonna = Prima.Index
            End If
            MyBase.CurrentCell = MyBase.Rows(value).Cells(Colonna)
         End Set
      End Property

      ''' <summary>
      ''' Index of the current column, 0 when there is none.
      ''' </summary>
      Public ReadOnly Property Col As Integer
         Get
            If MyBase.CurrentCell Is Nothing Then Return 0
            Return MyBase.CurrentCell.ColumnIndex
         End Get
      End Property

      ''' <summary>
      ''' Number of data rows, without the row for a new record.
      ''' </summary>
      Public Shadows ReadOnly Property RowCount As Integer
         Get
            Dim Totale As Integer = MyBase.Rows.Count
            If Totale > 0 AndAlso MyBase.Rows(Totale - 1).IsNewRow Then Totale -= 1
            Return Totale
         End Get
      End Property

      Public Sub MoveFirst()
         If RowCount > 0 Then Row = 0
      End Sub

      Public Sub MoveLast()
         If RowCount > 0 Then Row = RowCount - 1
      End Sub

      Public Sub MoveNext()
         If Row < RowCount - 1 Then Row = Row + 1
      End Sub

      Public Sub MovePrevious()
         If Row > 0 Then Row = Row - 1
      End Sub

      ''' <summary>
      ''' Commits the cell being edited and ends the edit of its row, so the data source holds it.
      ''' </summary>
      Public Sub UpdateData()
         If MyBase.IsCurrentCellInEditMode Then MyBase.EndEdit()
         If MyBase.DataSource IsNot Nothing AndAlso MyBase.BindingContext IsNot Nothing Then
            MyBase.BindingContext(MyBase.DataSource, MyBase.DataMember).EndCurrentEdit()
         End If
      End Sub

      ''' <summary>
      ''' Binds the grid to a DataView or DataTable and makes one grid column for each column of
      ''' Columns, in order, from the settings of its display column.
      ''' </summary>
      Public Sub SetDataBinding(ByVal DataSource As Object, ByVal DataMember As String, ByVal HoldFields As Boolean)
         MyBase.DataSource = Nothing
         MyBase.Columns.Clear()
         MyBase.AutoGenerateColumns = False
         For Each Colonna As C1DataColumn In Columns
            MyBase.Columns.Add(CreaColonnaGriglia(Colonna))
         Next
         Legata = True
         MyBase.DataMember = DataMember
         MyBase.DataSource = DataSource
      End Sub

      ''' <summary>
      ''' The DataGridView column for a column: a combo box (showing DisplayValue, storing Value),
      ''' a check box, an unbound button, or text.
      ''' </summary>
      Friend Function CreaColonnaGriglia(ByVal Colonna As C1DataColumn) As DataGridViewColumn
         Dim Visualizzazione As C1DisplayColumn = Colonna.Visualizzazione
         Dim Nuova As DataGridViewColumn
         If Visualizzazione.ButtonAlways Then
            Nuova = New DataGridViewButtonColumn
         ElseIf Colonna.ValueItems.Presentation = PresentationEnum.ComboBox Then
            Dim Scelte As New List(Of ValueItem)
            For Indice As Integer = 0 To Colonna.ValueItems.Values.Count - 1
               Scelte.Add(Colonna.ValueItems.Values(Indice))
            Next
            Dim Combo As New DataGridViewComboBoxColumn
            With Combo
               .DataSource = Scelte
               .DisplayMember = "DisplayValue"
               .ValueMember = "Value"
            End With
            Nuova = Combo
         ElseIf Colonna.ValueItems.Presentation = PresentationEnum.CheckBox Then
            Nuova = New DataGridViewCheckBoxColumn
         Else
            Nuova = New DataGridViewTextBoxColumn
         End If

         With Nuova
            If Not Visualizzazione.ButtonAlways Then .DataPropertyName = Colonna.DataField
            .HeaderText = Colonna.Caption
            .Visible = Visualizzazione.Visible
            If Visualizzazione.Width > 0 Then .Width = Visualizzazione.Width
            .ReadOnly = Visualizzazione.Locked
            .SortMode = DataGridViewColumnSortMode.NotSortable
            Select Case Visualizzazione.Style.HorizontalAlignment
               Case AlignHorzEnum.Near
                  .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
               Case AlignHorzEnum.Center
                  .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
               Case AlignHorzEnum.Far
                  .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
         End With
         Return Nuova
      End Function

      Friend Sub AggiornaBarre()
         Dim Orizzontale As Boolean = HScrollBar.Style <> ScrollBarStyleEnum.None
         Dim Verticale As Boolean = VScrollBar.Style <> ScrollBarStyleEnum.None
         If Orizzontale AndAlso Verticale Then
            MyBase.ScrollBars = ScrollBars.Both
         ElseIf Orizzontale Then
            MyBase.ScrollBars = ScrollBars.Horizontal
         ElseIf Verticale Then
            MyBase.ScrollBars = ScrollBars.Vertical
         Else
            MyBase.ScrollBars = ScrollBars.None
         End If
      End Sub

      Private Function ColonnaDi(ByVal Indice As Integer) As C1DataColumn
         If Indice < 0 OrElse Indice >= Columns.Count Then Return Nothing
         Return Columns(Indice)
      End Function

      ''' <summary>
      ''' A change of a combo or check cell is committed at once; a check cell then raises
      ''' ButtonClick.
      ''' </summary>
      Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
         MyBase.OnCurrentCellDirtyStateChanged(e)
         If InCommitImmediato OrElse Not MyBase.IsCurrentCellDirty Then Exit Sub
         Dim Cella As DataGridViewCell = MyBase.CurrentCell
         If TypeOf Cella Is DataGridViewComboBoxCell OrElse TypeOf Cella Is DataGridViewCheckBoxCell Then
            InCommitImmediato = True
            Try
               MyBase.CommitEdit(DataGridViewDataErrorContexts.Commit)
            Finally
               InCommitImmediato = False
            End Try
            Dim Colonna As C1DataColumn = ColonnaDi(Cella.ColumnIndex)
            If TypeOf Cella Is DataGridViewCheckBoxCell AndAlso Colonna IsNot Nothing Then
               RaiseEvent ButtonClick(Me, New ColEventArgs(Colonna.Visualizzazione, Cella.ColumnIndex))
            End If
         End If
      End Sub

      ''' <summary>
      ''' A value the user committed in the current cell raises BeforeColUpdate; values written by
      ''' code do not.
      ''' </summary>
      Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
         MyBase.OnCellValueChanged(e)
         If ScritturaDaCodice OrElse Not MyBase.IsCurrentCellInEditMode OrElse e.RowIndex < 0 Then Exit Sub
         Dim Colonna As C1DataColumn = ColonnaDi(e.ColumnIndex)
         If Colonna IsNot Nothing Then
            RaiseEvent BeforeColUpdate(Me, New BeforeColUpdateEventArgs(Colonna.Visualizzazione, e.ColumnIndex))
         End If
      End Sub

      Protected Overrides Sub OnCellClick(ByVal e As DataGridViewCellEventArgs)
         MyBase.OnCellClick(e)
         If e.RowIndex < 0 Then Exit Sub
         Dim Colonna As C1DataColumn = ColonnaDi(e.ColumnIndex)
         If Colonna IsNot Nothing AndAlso TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then
            RaiseEvent ButtonClick(Me, New ColEventArgs(Colonna.Visualizzazione, e.ColumnIndex))
         End If
      End Sub

      ''' <summary>
      ''' Paints the ForegroundImage of a button column centred in its buttons.
      ''' </summary>
      Protected Overrides Sub OnCellPainting(ByVal e As DataGridViewCellPaintingEventArgs)
         MyBase.OnCellPainting(e)
         If e.Handled OrElse e.RowIndex < 0 Then Exit Sub
         Dim Colonna As C1DataColumn = ColonnaDi(e.ColumnIndex)
         If Colonna Is Nothing OrElse Not TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then Exit Sub
         Dim Immagine As Image = Colonna.Visualizzazione.Style.ForegroundImage
         If Immagine Is Nothing Then Exit Sub
         e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
         Dim Larghezza As Integer = Math.Min(Immagine.Width, e.CellBounds.Width - 4)
         Dim Altezza As Integer = Math.Min(Immagine.Height, e.CellBounds.Height - 4)
         e.Graphics.DrawImage(Immagine, e.CellBounds.X + (e.CellBounds.Width - Larghezza) \ 2, e.CellBounds.Y + (e.CellBounds.Height - Altezza) \ 2, Larghezza, Altezza)
         e.Handled = True
      End Sub
   End Class

End Namespace
