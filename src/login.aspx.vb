' Stand-in for the back office's sign-in: forms authentication against the one user in Web.config,
' language 1, then on to defaultUrl, the promotion setup page.
Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents UserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Password As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents SignIn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Message As Global.System.Web.UI.WebControls.Label

    Protected Sub SignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SignIn.Click
        If FormsAuthentication.Authenticate(UserName.Text, Password.Text) Then
            Session("LangID") = 1
            FormsAuthentication.SetAuthCookie(UserName.Text, False)
            Response.Redirect(FormsAuthentication.DefaultUrl)
        Else
            Message.Text = "Wrong user name or password"
        End If
    End Sub

End Class
