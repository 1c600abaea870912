''' <summary>
''' Help dialog whose button and link labels each hide the form first, then either open a web page
''' through PGoToUrl or open the basic template through nOther. Hiding rather than closing leaves
''' the form instance available to show again.
''' </summary>
Public Class fHelp

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        Me.Hide()
    End Sub

    Private Sub lShop_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lShop.LinkClicked
        Me.Hide()
        PGoToUrl("http://vendor.example/script", "")
    End Sub

    Private Sub lBasicTemplate_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lBasicTemplate.LinkClicked
        Me.Hide()
        nOther.POpenTheBasicTemplate()
    End Sub

    Private Sub lTemplatesFolderInternet_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lTemplatesFolderInternet.LinkClicked
        Me.Hide()
        PGoToUrl("http://vendor.example/script/samples", "")
    End Sub

    Private Sub lWww_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lWww.LinkClicked
        Me.Hide()
        ' Opens the same address as the shop link.
        PGoToUrl("http://vendor.example/script", "")
    End Sub
End Class
