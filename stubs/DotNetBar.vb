' Stand-in for the vendor Windows Forms controls of namespace DevComponents.DotNetBar: a small
' stand-in for a vendor library that no registry here serves, built on System.Windows.Forms,
' with only the members the project calls.

Namespace DevComponents.DotNetBar

   Public Enum eStyleBorderType
      None
      Solid
   End Enum

   ''' <summary>
   ''' Label whose BackgroundStyle.Border draws a single line around it (Solid) or none.
   ''' </summary>
   Public Class LabelX
      Inherits Label

      Public ReadOnly Property BackgroundStyle As StileSfondo

      Public Sub New()
         BackgroundStyle = New StileSfondo(Me)
      End Sub
   End Class

   ''' <summary>
   ''' The background style of a LabelX: only its border.
   ''' </summary>
   Public Class StileSfondo
      Private ReadOnly Etichetta As Label
      Private _Border As eStyleBorderType

      Friend Sub New(ByVal Etichetta As Label)
         Me.Etichetta = Etichetta
      End Sub

      Public Property Border As eStyleBorderType
         Get
            Return _Border
         End Get
         Set(ByVal value As eStyleBorderType)
            _Border = value
            Etichetta.BorderStyle = If(value = eStyleBorderType.Solid, BorderStyle.FixedSingle, BorderStyle.None)
         End Set
      End Property
   End Class

End Namespace
