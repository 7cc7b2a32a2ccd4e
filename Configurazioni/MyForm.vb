''' <summary>
''' Base of the program's screens: it carries the software configuration that the screens read
''' their texts, folders and options from.
''' </summary>
Public Class MyForm
   Inherits Form

   Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

   ''' <summary>
   ''' The screens turn Enter into Tab with SendKeys. Under Mono that Tab reaches the form's keys
   ''' instead of moving the focus (a typed Tab never gets here), so the next input takes the focus;
   ''' inside a grid Tab stays the grid's.
   ''' </summary>
   Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
      MyBase.OnKeyDown(e)
      Dim Oggetto As Control = Me.ActiveControl
      Do While Oggetto IsNot Nothing AndAlso Not TypeOf Oggetto Is DataGridView
         Oggetto = Oggetto.Parent
      Loop
      If e.KeyCode = Keys.Tab AndAlso Oggetto Is Nothing Then Me.SelectNextControl(Me.ActiveControl, Not e.Shift, True, True, True)
   End Sub

   ''' <summary>
   ''' The background image a screen loads from its file goes with the screen, so the file is no
   ''' longer held.
   ''' </summary>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing AndAlso Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
      MyBase.Dispose(disposing)
   End Sub

   ''' <summary>
   ''' How many pixels a form of the given height runs past the working area of the primary
   ''' monitor; 0 when it fits.
   ''' </summary>
   Public Function HeightOverWorkingArea(ByVal Altezza As Integer) As Integer
      Return Math.Max(0, Altezza - Screen.PrimaryScreen.WorkingArea.Height)
   End Function

End Class

''' <summary>
''' Shared layout values: the scale factors of the primary monitor against the 1920 x 1080 screen
''' the pixel sizes in the screens were made for, and the input that has the focus.
''' </summary>
Public Class MyObjDefinition
   Public Shared MyGlobalScreen_Width_FattoreMoltiplicativo As Double = Screen.PrimaryScreen.Bounds.Width / 1920
   Public Shared MyGlobalScreen_Height_FattoreMoltiplicativo As Double = Screen.PrimaryScreen.Bounds.Height / 1080
   Public Shared ReadOnly objActiveControl As New OggettoAttivo

   ''' <summary>
   ''' The input that has the focus (Oggetto) and its text when it got it or the form was filled
   ''' (OldValue), so that a screen can tell a change.
   ''' </summary>
   Public Class OggettoAttivo
      Public Oggetto As Control = New Control
      Public OldValue As String = String.Empty
   End Class
End Class
