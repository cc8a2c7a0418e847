Namespace iExplorer
Public Class PromoPD
    Inherits PromoWindow

    ''' <summary>
    ''' Gives the base window its title, picture and text; the close button is PromoWindow's.
    ''' </summary>
    Public Sub New()
        Me.Text = "Mount iDevice"
        Me.PictureBox1.Image = Global.My.Resources.Resources.phonediskFunctionality_1_
        Me.Label1.Text = "Mount your device as a drive of this computer and open its files from any program."
    End Sub

End Class
End Namespace
