Namespace iExplorer
Public Class PromoP2P
    Inherits PromoWindow

    ''' <summary>
    ''' Sets the shared window's title, picture and description; closing comes from the PromoWindow
    ''' base.
    ''' </summary>
    Public Sub New()
        Me.Text = "Copy Music"
        Me.PictureBox1.Image = Global.My.Resources.Resources.p2pFunctionality_2_
        Me.Label1.Text = "Copy the music, videos and playlists on your device to this computer and into your music library."
    End Sub

End Class
End Namespace
