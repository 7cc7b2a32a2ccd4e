''' <summary>
''' A control that ConfigurazioneStandardOggetti places by row and column (1-based; column 0 means
''' the left margin, left to the screen's own layout).
''' </summary>
Public Interface IMyControl
   Property PosizioneRiga As Integer
   Property PosizioneColonna As Integer
End Interface

''' <summary>
''' Label with its text from the descriptions (IndiceDescrizione). The style argument of the
''' constructor names the standard style, the only one the screens use.
''' </summary>
Public Class MyLabel
   Inherits DevComponents.DotNetBar.LabelX
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property IndiceDescrizione As Integer

   Public Sub New()
      Me.AutoSize = True
      Me.BackColor = Color.Transparent
   End Sub

   Public Sub New(ByVal Stile As Integer)
      Me.New()
   End Sub

   ''' <summary>
   ''' A label that stops sizing itself keeps the height of a line of text with its border.
   ''' </summary>
   Protected Overrides Sub OnAutoSizeChanged(ByVal e As EventArgs)
      If Not Me.AutoSize Then Me.Height = Me.Font.Height + 6
      MyBase.OnAutoSizeChanged(e)
   End Sub
End Class

''' <summary>
''' Text input bound to the DataField column of a data row.
''' </summary>
Public Class MyTextBox
   Inherits TextBox
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property DataField As String = String.Empty

   Public Sub New()
   End Sub

   Public Sub New(ByVal Stile As Integer)
      Me.New()
   End Sub

   ''' <summary>
   ''' A box disabled while it is the active control of its form passes the focus on to the next
   ''' input, as on Windows: under Mono it keeps it (a form hidden behind a dialog gives it back
   ''' when shown again), and the keys reach nothing. Done after the current event, when such a
   ''' form is shown again.
   ''' </summary>
   Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
      MyBase.OnEnabledChanged(e)
      If Not Me.Enabled AndAlso Me.IsHandleCreated Then Me.BeginInvoke(New MethodInvoker(AddressOf LasciaIlFuoco))
   End Sub

   Private Sub LasciaIlFuoco()
      Dim Schermo As Form = Me.FindForm()
      If Not Me.Enabled AndAlso Schermo IsNot Nothing AndAlso Schermo.ActiveControl Is Me Then Schermo.SelectNextControl(Me, True, True, True, True)
   End Sub

   ''' <summary>
   ''' Sets the maximum length and a width that shows up to 60 characters of it.
   ''' </summary>
   Public Sub Definisci_MaxLenght(ByVal Caratteri As Integer)
      Me.MaxLength = Caratteri
      Me.Width = CInt(Math.Min(Caratteri, 60) * 7 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) + 8
   End Sub
End Class

''' <summary>
''' Numeric input: only digits (and the decimal separator when decimals are allowed); on leaving
''' it the value (0 when empty) is kept within Minimum and Maximum.
''' </summary>
Public Class MyNumericBox
   Inherits TextBox
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property DataField As String = String.Empty
   Public Property Maximum As Double
   Private Minimo As Double
   Private Decimali As Integer

   Public Sub New()
      Me.TextAlign = HorizontalAlignment.Right
   End Sub

   Public Sub Definisci_Limiti(ByVal Massimo As Double, ByVal Minimo As Double, ByVal Decimali As Integer)
      Me.Maximum = Massimo
      Me.Minimo = Minimo
      Me.Decimali = Decimali
      Me.Width = CInt((Massimo.ToString.Length + Decimali + 3) * 9 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
   End Sub

   Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
      Dim Separatore As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
      If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) AndAlso Not (Decimali > 0 AndAlso e.KeyChar = Separatore AndAlso Not Me.Text.Contains(Separatore)) Then
         e.Handled = True
      End If
      MyBase.OnKeyPress(e)
   End Sub

   Protected Overrides Sub OnLeave(ByVal e As EventArgs)
      Me.Text = Math.Round(Math.Min(Math.Max(Val(Me.Text.Replace(","c, "."c)), Minimo), Maximum), Decimali).ToString
      MyBase.OnLeave(e)
   End Sub
End Class

Public Class MyCheckBox
   Inherits CheckBox
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property DataField As String = String.Empty

   Public Sub New()
      Me.AutoSize = True
      Me.BackColor = Color.Transparent
   End Sub
End Class

Public Class MyComboBox
   Inherits Telerik.WinControls.UI.RadDropDownList
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property DataField As String = String.Empty

   Public Sub New(ByVal Stile As Integer)
   End Sub

   ''' <summary>
   ''' Sets the maximum length of a typed text and a width that shows up to 60 characters of it.
   ''' </summary>
   Public Sub Definisci_MaxLenght(ByVal Caratteri As Integer)
      Me.MaxLength = Caratteri
      Me.Width = CInt(Math.Min(Caratteri, 60) * 7 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) + 24
   End Sub
End Class

Public Class MyButton
   Inherits Button
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property IndiceDescrizione As Integer

   Public Sub New()
   End Sub

   Public Sub New(ByVal Stile As Integer)
      Me.New()
   End Sub
End Class

''' <summary>
''' Group of controls laid out inside by their own rows and columns. Tag "NOBORDER" lays them
''' with no margin, "SPACEMIN" with the least space between them.
''' </summary>
Public Class MyPanel
   Inherits Telerik.WinControls.UI.RadGroupBox
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

   Public Sub New()
      Me.BackColor = Color.Transparent
   End Sub
End Class

''' <summary>
''' Grid of the screens. MaxRow is how many rows it shows; the settings of its MyDataGridTextColumn
''' columns are applied at each binding.
''' </summary>
Public Class MyDataGrid
   Inherits C1.Win.C1TrueDBGrid.C1TrueDBGrid
   Implements IMyControl

   Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
   Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
   Public Property MaxRow As Integer = 10

   Public Sub New()
      Me.AllowAddNew = True
      Me.AllowDelete = False
   End Sub

   Public Shadows Sub SetDataBinding(ByVal DataSource As Object, ByVal DataMember As String, ByVal HoldFields As Boolean)
      For Each Colonna As C1.Win.C1TrueDBGrid.C1DataColumn In Me.Columns
         If TypeOf Colonna Is MyDataGridTextColumn Then
            Dim Impostazioni As MyDataGridTextColumn = DirectCast(Colonna, MyDataGridTextColumn)
            With Me.Splits(0).DisplayColumns(Colonna)
               .Visible = Impostazioni.Visibile
               .Width = Impostazioni.LarghezzaEffettiva
               .Locked = Impostazioni.Locked
               If Impostazioni.ButtonStyle Then .ButtonAlways = True
               .Style.HorizontalAlignment = CType(Impostazioni.Allineamento, C1.Win.C1TrueDBGrid.AlignHorzEnum)
            End With
         End If
      Next
      MyBase.SetDataBinding(DataSource, DataMember, HoldFields)
   End Sub

   ''' <summary>
   ''' Sizes the grid to its visible columns and to MaxRow rows.
   ''' </summary>
   Friend Sub Dimensiona()
      Dim Larghezza As Integer = Me.RowHeadersWidth + SystemInformation.VerticalScrollBarWidth + 4
      For Each Colonna As C1.Win.C1TrueDBGrid.C1DataColumn In Me.Columns
         If TypeOf Colonna Is MyDataGridTextColumn AndAlso DirectCast(Colonna, MyDataGridTextColumn).Visibile Then
            Larghezza += DirectCast(Colonna, MyDataGridTextColumn).LarghezzaEffettiva
         End If
      Next
      Me.Width = Larghezza
      Me.Height = Me.ColumnHeadersHeight + Me.MaxRow * Me.RowTemplate.Height + 4
   End Sub
End Class

''' <summary>
''' Grid column with its caption from the descriptions and the settings the grid applies at
''' binding.
''' </summary>
Public Class MyDataGridTextColumn
   Inherits C1.Win.C1TrueDBGrid.C1DataColumn

   Public Enum valAllineamento
      Sinistra = C1.Win.C1TrueDBGrid.AlignHorzEnum.Near
      Centro = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
      Destra = C1.Win.C1TrueDBGrid.AlignHorzEnum.Far
   End Enum

   Public Property IndiceDescrizione As Integer
   Public Property Visibile As Boolean = True
   Public Property Allineamento As valAllineamento = valAllineamento.Sinistra
   Public Property ButtonStyle As Boolean
   Public Property Locked As Boolean
   Public Property Width As Integer

   Friend ReadOnly Property LarghezzaEffettiva As Integer
      Get
         Return If(Me.Width > 0, Me.Width, CInt(80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
      End Get
   End Property
End Class

Public Class MyDataGridNumericColumn
   Inherits MyDataGridTextColumn

   Public Sub New()
      Me.Allineamento = valAllineamento.Destra
   End Sub
End Class

''' <summary>
''' Grid column shown as a check box.
''' </summary>
Public Class MyDataGridCheckBoxColumn
   Inherits MyDataGridTextColumn

   Public Sub New()
      Me.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.CheckBox
      Me.Allineamento = valAllineamento.Centro
   End Sub
End Class

''' <summary>
''' Toolbar at the top of a screen: its buttons (MenuBarTab.Items) in a row from
''' MenuBarTab.DesiredLocation, and on the right the ToolTip label that shows the text of the
''' button under the mouse.
''' </summary>
Public Class MyBubbleBar
   Inherits Panel

   Public ReadOnly MenuBarTab As MyBubbleBarTab
   Public ReadOnly ToolTip As New Label

   Public Sub New()
      MenuBarTab = New MyBubbleBarTab(Me)
      Me.Dock = DockStyle.Top
      Me.Height = 48
      Me.MaximumSize = New Size(0, 48)
      Me.BackColor = Color.Transparent
      With ToolTip
         .AutoSize = False
         .Width = 300
         .TextAlign = ContentAlignment.MiddleRight
      End With
      Me.Controls.Add(ToolTip)
   End Sub

   Public Class MyBubbleBarTab
      Private ReadOnly Barra As MyBubbleBar
      Private Posizione As PointF = New PointF(8, 0)
      Public ReadOnly Items As New List(Of MyBubbleBarButton)

      Friend Sub New(ByVal Barra As MyBubbleBar)
         Me.Barra = Barra
      End Sub

      ''' <summary>
      ''' Where the first button goes; the others follow it to the right.
      ''' </summary>
      Public Property DesiredLocation As PointF
         Get
            Return Posizione
         End Get
         Set(ByVal value As PointF)
            Posizione = value
            Disponi()
         End Set
      End Property

      ''' <summary>
      ''' Puts the buttons on the bar, in a row from DesiredLocation.
      ''' </summary>
      Friend Sub Disponi()
         Dim Sinistra As Integer = CInt(Posizione.X)
         For Each Bottone As MyBubbleBarButton In Items
            If Bottone.Parent Is Nothing Then
               Barra.Controls.Add(Bottone)
               AddHandler Bottone.MouseEnter, Sub() Barra.ToolTip.Text = Bottone.ToolTipText
               AddHandler Bottone.MouseLeave, Sub() Barra.ToolTip.Text = String.Empty
            End If
            Bottone.Location = New Point(Sinistra, CInt(Posizione.Y) + 4)
            Sinistra += Barra.MaximumSize.Height
         Next
      End Sub
   End Class
End Class

Public Class MyBubbleBarButton
   Inherits Button

   Public Property ToolTipText As String

   Public Sub New()
      Me.Size = New Size(40, 40)
      Me.FlatStyle = FlatStyle.Flat
   End Sub
End Class
