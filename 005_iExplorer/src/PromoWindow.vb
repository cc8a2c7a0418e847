Namespace iExplorer
''' <summary>
''' The window behind the toolbar's promotion buttons: a picture of what a companion program
''' does and a line about it. PromoP2P, PromoPD and PromoAF fill it in.
''' </summary>
Public Class PromoWindow

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
End Namespace
