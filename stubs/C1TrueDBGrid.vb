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

      ' The row the user added last, while it may still be empty.
      Private RigaAggiunta As DataRow
      ' True once SetDataBinding has made the grid columns.
      Friend Legata As Boolean
      ' True while code, not the user, writes a cell.
      Friend ScritturaDaCodice As Boolean
      Private InCommitImmediato As Boolean
      ' The cell and its value when the edit began, then at each BeforeColUpdate of the edit: under
      ' Mono the end of an edit commits the value again, changed or not (a check cell committed at
      ' the click too).
      Private UltimoAggiornamento As Tuple(Of Integer, Integer, Object)

      Public Sub New()
         Columns = New C1DataColumnCollection(Me)
         Splits = New Splits(Me)
         HScrollBar = New ScrollBar(Me)
         VScrollBar = New ScrollBar(Me)
         MyBase.AutoGenerateColumns = False
         MyBase.AllowUserToAddRows = False
      End Sub

      Friend ReadOnly Property ColonneGriglia As DataGridViewColumnCollection
         Get
            Return MyBase.Columns
         End Get
      End Property

      ''' <summary>
      ''' Lets the user add rows: Down or Enter on the last row, or a click below the rows, adds an
      ''' empty row to the data source and makes it current; left empty, it is taken away again.
      ''' The DataGridView's own row for new records is not used: under Mono, entering it on a
      ''' bound grid throws or overflows the stack.
      ''' </summary>
      Public Property AllowAddNew As Boolean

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
      ''' Number of data rows (the grid has no row for a new record, see AllowAddNew).
      ''' </summary>
      Public Shadows ReadOnly Property RowCount As Integer
         Get
            Return MyBase.Rows.Count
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
      ''' Adds an empty row to the bound view and makes it current. Nothing is added while the row
      ''' added before is still empty.
      ''' </summary>
      Private Function AggiungiRiga() As Boolean
         If Not AllowAddNew Then Return False
         Dim Vista As DataView = TryCast(MyBase.DataSource, DataView)
         If Vista Is Nothing AndAlso TypeOf MyBase.DataSource Is DataTable Then Vista = DirectCast(MyBase.DataSource, DataTable).DefaultView
         If Vista Is Nothing Then Return False
         UpdateData()
         If RigaAggiunta IsNot Nothing AndAlso RigaAggiunta.RowState <> DataRowState.Detached AndAlso RigaVuota(RigaAggiunta) Then
            SelezionaRiga(RigaAggiunta)
            Return True
         End If
         ' The row goes straight into the table, and the grid is then rebuilt from the view: under
         ' Mono the grid puts a row the view adds at the end, whatever its place in the view.
         RigaAggiunta = Vista.Table.NewRow()
         Vista.Table.Rows.Add(RigaAggiunta)
         DirectCast(MyBase.BindingContext(MyBase.DataSource, MyBase.DataMember), CurrencyManager).Refresh()
         SelezionaRiga(RigaAggiunta)
         Return True
      End Function

      Private Shared Function RigaVuota(ByVal Riga As DataRow) As Boolean
         For Each Valore As Object In Riga.ItemArray
            If Valore IsNot DBNull.Value Then Return False
         Next
         Return True
      End Function

      Private Function RigaCorrente() As DataRow
         If MyBase.CurrentCell Is Nothing Then Return Nothing
         Dim Elemento As DataRowView = TryCast(MyBase.Rows(MyBase.CurrentCell.RowIndex).DataBoundItem, DataRowView)
         Return If(Elemento Is Nothing, Nothing, Elemento.Row)
      End Function

      Private Sub SelezionaRiga(ByVal Riga As DataRow)
         For Indice As Integer = 0 To MyBase.Rows.Count - 1
            Dim Elemento As DataRowView = TryCast(MyBase.Rows(Indice).DataBoundItem, DataRowView)
            If Elemento IsNot Nothing AndAlso Elemento.Row Is Riga Then
               Row = Indice
               Exit Sub
            End If
         Next
      End Sub

      ''' <summary>
      ''' Once the user has left the row he added, or the grid (Lasciata), drops the row if it is
      ''' still empty and keeps the row he went to current.
      ''' </summary>
      Private Sub ControllaRigaAggiunta(ByVal Lasciata As Boolean)
         If RigaAggiunta Is Nothing Then Exit Sub
         Dim Corrente As DataRow = RigaCorrente()
         If Corrente Is RigaAggiunta AndAlso Not Lasciata AndAlso (MyBase.ContainsFocus OrElse MyBase.IsCurrentCellInEditMode) Then Exit Sub
         Dim Riga As DataRow = RigaAggiunta
         RigaAggiunta = Nothing
         If Riga.RowState = DataRowState.Detached OrElse Not RigaVuota(Riga) Then Exit Sub
         If Riga.HasVersion(DataRowVersion.Proposed) Then Riga.CancelEdit()
         Riga.Delete()
         If Riga.RowState = DataRowState.Deleted Then Riga.AcceptChanges()
         If Corrente IsNot Nothing AndAlso Corrente IsNot Riga Then SelezionaRiga(Corrente)
      End Sub

      Private Sub RichiediControlloRigaAggiunta()
         If RigaAggiunta IsNot Nothing AndAlso MyBase.IsHandleCreated Then MyBase.BeginInvoke(New MethodInvoker(Sub() ControllaRigaAggiunta(False)))
      End Sub

      Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
         If (e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Enter) AndAlso e.Modifiers = Keys.None AndAlso Row >= RowCount - 1 AndAlso AggiungiRiga() Then Return True
         ' Escape cancels the edit; under Mono the focus then stays in the hidden box that edited the
         ' cell, where keys reach nothing: it goes back to the grid, as after an edit ended by Enter.
         If e.KeyCode = Keys.Escape AndAlso MyBase.IsCurrentCellInEditMode AndAlso MyBase.ProcessDataGridViewKey(e) Then
            MyBase.Focus()
            Return True
         End If
         Return MyBase.ProcessDataGridViewKey(e)
      End Function

      Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
         If (keyData = Keys.Down OrElse keyData = Keys.Enter) AndAlso Row >= RowCount - 1 AndAlso AggiungiRiga() Then Return True
         Return MyBase.ProcessDialogKey(keyData)
      End Function

      ''' <summary>
      ''' A key pressed in the box that edits a cell goes to the form first (KeyPreview), as on
      ''' Windows: under Mono the grid keeps every key the box wants from the form, and the screens'
      ''' command keys did nothing in an open cell. Control's ProcessKeyPreview, which hands the key
      ''' to the parent, is reached past the DataGridView's only by reflection.
      ''' </summary>
      Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
         Dim Casella As IDataGridViewEditingControl = TryCast(MyBase.EditingControl, IDataGridViewEditingControl)
         If m.Msg = &H100 AndAlso MyBase.IsCurrentCellInEditMode AndAlso Casella IsNot Nothing AndAlso MyBase.Parent IsNot Nothing AndAlso Casella.EditingControlWantsInputKey(CType(m.WParam.ToInt32, Keys) Or Control.ModifierKeys, False) Then
            Return CBool(GetType(Control).GetMethod("ProcessKeyPreview", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(MyBase.Parent, New Object() {m}))
         End If
         Return MyBase.ProcessKeyPreview(m)
      End Function

      Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
         If e.Button = MouseButtons.Left AndAlso MyBase.HitTest(e.X, e.Y).Type = DataGridViewHitTestType.None Then
            Dim Ultima As Rectangle = If(RowCount > 0, MyBase.GetRowDisplayRectangle(RowCount - 1, False), Rectangle.Empty)
            If (RowCount = 0 OrElse (Ultima.Height > 0 AndAlso e.Y >= Ultima.Bottom)) AndAlso AggiungiRiga() Then Exit Sub
         End If
         MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnCurrentCellChanged(ByVal e As EventArgs)
         MyBase.OnCurrentCellChanged(e)
         If RigaAggiunta IsNot Nothing AndAlso RigaCorrente() IsNot RigaAggiunta Then RichiediControlloRigaAggiunta()
      End Sub

      ''' <summary>
      ''' A row added and left empty goes at once when the grid loses the focus, before the control
      ''' that takes it acts (a button's click handler reads the table): under Mono the grid still
      ''' holds the focus here.
      ''' </summary>
      Protected Overrides Sub OnLeave(ByVal e As EventArgs)
         MyBase.OnLeave(e)
         ControllaRigaAggiunta(True)
      End Sub

      ''' <summary>
      ''' Binds the grid to a DataView or DataTable and makes one grid column for each column of
      ''' Columns, in order, from the settings of its display column.
      ''' </summary>
      Public Sub SetDataBinding(ByVal DataSource As Object, ByVal DataMember As String, ByVal HoldFields As Boolean)
         MyBase.DataSource = Nothing
         RigaAggiunta = Nothing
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
               .CellTemplate = New CellaCombo
               .DataSource = Scelte
               .DisplayMember = "DisplayValue"
               .ValueMember = "Value"
            End With
            Nuova = Combo
         ElseIf Colonna.ValueItems.Presentation = PresentationEnum.CheckBox Then
            Nuova = New DataGridViewCheckBoxColumn
         Else
            Nuova = New DataGridViewTextBoxColumn With {.CellTemplate = New CellaTesto}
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
      ''' A change of a combo or check cell is committed at once.
      ''' </summary>
      Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
         MyBase.OnCurrentCellDirtyStateChanged(e)
         If InCommitImmediato OrElse Not MyBase.IsCurrentCellDirty Then Exit Sub
         Dim Cella As DataGridViewCell = MyBase.CurrentCell
         If TypeOf Cella Is DataGridViewComboBoxCell OrElse TypeOf Cella Is DataGridViewCheckBoxCell Then CommitImmediato()
      End Sub

      ''' <summary>
      ''' Under Mono no edit marks the cell dirty: the choice the user picks in the combo that
      ''' edits a cell is committed here. The combo opens on the cell's own choice, none for an empty
      ''' cell: under Mono it keeps the choice of its last use, which the end of the edit would store.
      ''' No choice (-1) holds only when set from the first one: from another, the combo's binding to
      ''' its list puts the first one back.
      ''' </summary>
      Protected Overrides Sub OnEditingControlShowing(ByVal e As DataGridViewEditingControlShowingEventArgs)
         MyBase.OnEditingControlShowing(e)
         Dim Combo As ComboBox = TryCast(e.Control, ComboBox)
         If Combo IsNot Nothing Then
            Combo.SelectedIndex = 0
            Combo.SelectedIndex = Combo.FindStringExact(If(MyBase.CurrentCell.FormattedValue, String.Empty).ToString)
            RemoveHandler Combo.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
            AddHandler Combo.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
         End If
      End Sub

      Private Sub Combo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
         If MyBase.IsCurrentCellInEditMode AndAlso Not InCommitImmediato Then CommitImmediato()
      End Sub

      Private Sub CommitImmediato()
         InCommitImmediato = True
         Try
            MyBase.CommitEdit(DataGridViewDataErrorContexts.Commit)
         Finally
            InCommitImmediato = False
         End Try
      End Sub

      ''' <summary>
      ''' A value the user committed in the current cell raises BeforeColUpdate when it changed the
      ''' cell; values written by code do not.
      ''' </summary>
      Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
         MyBase.OnCellValueChanged(e)
         If ScritturaDaCodice OrElse Not MyBase.IsCurrentCellInEditMode OrElse e.RowIndex < 0 Then Exit Sub
         Dim Colonna As C1DataColumn = ColonnaDi(e.ColumnIndex)
         If Colonna Is Nothing Then Exit Sub
         Dim Aggiornamento As New Tuple(Of Integer, Integer, Object)(e.RowIndex, e.ColumnIndex, MyBase.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
         If Aggiornamento.Equals(UltimoAggiornamento) Then Exit Sub
         UltimoAggiornamento = Aggiornamento
         RaiseEvent BeforeColUpdate(Me, New BeforeColUpdateEventArgs(Colonna.Visualizzazione, e.ColumnIndex))
      End Sub

      Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
         MyBase.OnCellBeginEdit(e)
         UltimoAggiornamento = New Tuple(Of Integer, Integer, Object)(e.RowIndex, e.ColumnIndex, MyBase.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
      End Sub

      ''' <summary>
      ''' A click on a button raises ButtonClick; so does a click on a check box, once its value
      ''' has flipped and been committed (under Mono the flip does not mark the cell dirty).
      ''' </summary>
      Protected Overrides Sub OnCellContentClick(ByVal e As DataGridViewCellEventArgs)
         MyBase.OnCellContentClick(e)
         If e.RowIndex < 0 Then Exit Sub
         Dim Colonna As C1DataColumn = ColonnaDi(e.ColumnIndex)
         If Colonna Is Nothing Then Exit Sub
         If TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
            If MyBase.IsCurrentCellInEditMode Then CommitImmediato()
         ElseIf Not TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then
            Exit Sub
         End If
         RaiseEvent ButtonClick(Me, New ColEventArgs(Colonna.Visualizzazione, e.ColumnIndex))
      End Sub

      ''' <summary>
      ''' A combo cell shows the DisplayValue of the choice whose Value it holds. The combo column
      ''' knows the pairs, but under Mono it shows the stored value and stores the shown text.
      ''' </summary>
      Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
         MyBase.OnCellFormatting(e)
         Dim Scelta As ValueItem = SceltaCombo(e.ColumnIndex, e.Value, False)
         If Scelta IsNot Nothing Then
            e.Value = If(Scelta.DisplayValue, String.Empty).ToString
            e.FormattingApplied = True
         End If
      End Sub

      Friend Function SceltaCombo(ByVal Indice As Integer, ByVal Valore As Object, ByVal PerDescrizione As Boolean) As ValueItem
         Dim Colonna As C1DataColumn = ColonnaDi(Indice)
         If Colonna Is Nothing OrElse Valore Is Nothing OrElse Valore Is DBNull.Value Then Return Nothing
         If Not TypeOf MyBase.Columns(Indice) Is DataGridViewComboBoxColumn Then Return Nothing
         With Colonna.ValueItems.Values
            For Posizione As Integer = 0 To .Count - 1
               Dim Confronto As Object = If(PerDescrizione, .Item(Posizione).DisplayValue, .Item(Posizione).Value)
               If Confronto IsNot Nothing AndAlso Confronto.ToString = Valore.ToString Then Return .Item(Posizione)
            Next
         End With
         Return Nothing
      End Function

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

   ''' <summary>
   ''' Text cell that stores no value for an empty text, as on Windows: under Mono it stores the empty
   ''' text, and an empty cell only opened and left is changed.
   ''' </summary>
   Friend Class CellaTesto
      Inherits DataGridViewTextBoxCell

      Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, ByVal valueTypeConverter As System.ComponentModel.TypeConverter) As Object
         If String.IsNullOrEmpty(TryCast(formattedValue, String)) Then Return cellStyle.DataSourceNullValue
         Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
      End Function
   End Class

   ''' <summary>
   ''' Combo cell that stores the Value of the choice whose DisplayValue was picked: under Mono the
   ''' combo column stores the shown text. With no choice it stores no value, as on Windows, not the
   ''' empty text.
   ''' </summary>
   Friend Class CellaCombo
      Inherits DataGridViewComboBoxCell

      Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, ByVal valueTypeConverter As System.ComponentModel.TypeConverter) As Object
         Dim Griglia As C1TrueDBGrid = TryCast(Me.DataGridView, C1TrueDBGrid)
         If Griglia IsNot Nothing Then
            Dim Scelta As ValueItem = Griglia.SceltaCombo(Me.ColumnIndex, formattedValue, True)
            If Scelta IsNot Nothing Then Return Scelta.Value
         End If
         If String.IsNullOrEmpty(TryCast(formattedValue, String)) Then Return cellStyle.DataSourceNullValue
         Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
      End Function
   End Class

End Namespace
