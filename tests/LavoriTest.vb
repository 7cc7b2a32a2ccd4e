Imports System.IO
Imports Configurazioni
Imports Xunit

''' <summary>
''' One test a job of the program, run through Configura as the program starts it.
''' </summary>
Public Class LavoriTest

   <Fact>
   Public Sub Avvio_SenzaCatalogoNeModello_MostraLaStrutturaBaseConIlNomeLibero()
      Using Prova As New Banco
         Dim Schermo As Configura = Prova.Avvia()
         Dim Griglia As MyDataGrid = Banco.Campo(Schermo, "gridCampi")
         Assert.True(Schermo.Visible)
         Assert.True(DirectCast(Banco.Campo(Schermo, "txtCatalogo"), Control).Enabled)
         Assert.Equal(30, Griglia.RowCount)
         Assert.Equal("Configura catalogo", Schermo.Text)
      End Using
   End Sub

End Class
