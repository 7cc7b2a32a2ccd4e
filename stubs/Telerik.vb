' Stand-in for the vendor Windows Forms controls of namespace Telerik.WinControls: a small
' stand-in for a vendor library that no registry here serves, built on System.Windows.Forms,
' with only the members the project calls.

Namespace Telerik.WinControls

   Public Enum RadDropDownStyle
      DropDown
      DropDownList
   End Enum

   Public Enum ElementVisibility
      Visible
      Hidden
      Collapsed
   End Enum

End Namespace

Namespace Telerik.WinControls.UI

   ''' <summary>
   ''' Drop-down list: a ComboBox whose DropDownStyle takes the vendor's values.
   ''' </summary>
   Public Class RadDropDownList
      Inherits ComboBox

      Public Shadows Property DropDownStyle As RadDropDownStyle
         Get
            Return If(MyBase.DropDownStyle = ComboBoxStyle.DropDownList, RadDropDownStyle.DropDownList, RadDropDownStyle.DropDown)
         End Get
         Set(ByVal value As RadDropDownStyle)
            MyBase.DropDownStyle = If(value = RadDropDownStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
         End Set
      End Property
   End Class

   ''' <summary>
   ''' Group box: a Panel with a frame, shown while GroupBoxElement.Visibility is Visible.
   ''' </summary>
   Public Class RadGroupBox
      Inherits Panel

      Public ReadOnly Property GroupBoxElement As CorniceGroupBox

      Public Sub New()
         GroupBoxElement = New CorniceGroupBox(Me)
      End Sub
   End Class

   ''' <summary>
   ''' The frame of a RadGroupBox.
   ''' </summary>
   Public Class CorniceGroupBox
      Private ReadOnly Contenitore As Panel
      Private _Visibility As ElementVisibility

      Friend Sub New(ByVal Contenitore As Panel)
         Me.Contenitore = Contenitore
         Me.Visibility = ElementVisibility.Visible
      End Sub

      Public Property Visibility As ElementVisibility
         Get
            Return _Visibility
         End Get
         Set(ByVal value As ElementVisibility)
            _Visibility = value
            Contenitore.BorderStyle = If(value = ElementVisibility.Visible, BorderStyle.FixedSingle, BorderStyle.None)
         End Set
      End Property
   End Class

End Namespace
