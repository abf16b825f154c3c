'Stand-in for the back office's sign-in, which is not part of this project:
'it signs out, then checks a user and password by Forms authentication against Web.config and returns to ReturnUrl, else to the defaultUrl of Web.config.
Public Class Logout
    Inherits System.Web.UI.Page
    Protected WithEvents txtUser As TextBox
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents btnSignIn As Button
    Protected WithEvents msgResponse As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then FormsAuthentication.SignOut()
    End Sub

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSignIn.Click
        If FormsAuthentication.Authenticate(txtUser.Text, txtPassword.Text) Then
            FormsAuthentication.SetAuthCookie(txtUser.Text, False)
            Response.Redirect(If(Request.QueryString("ReturnUrl"), FormsAuthentication.DefaultUrl))
        Else
            msgResponse.Text = "Wrong user or password."
        End If
    End Sub
End Class
