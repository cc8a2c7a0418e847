Namespace iExplorer
Public Class PromoAF
    Inherits PromoWindow

    ''' <summary>
    ''' Fills in PromoWindow's title, picture and line of text; PromoWindow's own button closes it.
    ''' </summary>
    Public Sub New()
        Me.Text = "View Files using Device"
        Me.PictureBox1.Image = Global.My.Resources.Resources.awesomefiles_Functionality_1_
        Me.Label1.Text = "View the files of this computer on your device, over your wireless network."
    End Sub

End Class
End Namespace
