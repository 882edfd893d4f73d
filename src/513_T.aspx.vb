' Page code-behind whose Load handler is empty, so loading the page runs no logic of its own.
Partial Public Class _513_TC
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
