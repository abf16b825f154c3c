'Stand-in for the back office's sign-in, which is not part of this project:
'it signs out, then checks a user and password by Forms authentication against Web.config and returns to ReturnUrl,
'else, as the back office's menu would, opens the count page of the staff who signs in with that name (staffs.loginname).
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
            Response.Redirect(If(Request.QueryString("ReturnUrl"), StaffPage(txtUser.Text)))
        Else
            msgResponse.Text = "Wrong user or password."
        End If
    End Sub

    'the staff's page in the first inventory of the staff's role; the defaultUrl of Web.config for a user who is no staff
    Private Function StaffPage(ByVal user As String) As String
        Dim objDB As New POSMySQL.POSControl.CDBUtil
        Using cnn As MySqlConnection = objDB.EstablishConnection
            Dim dt As DataTable = objDB.List("SELECT s.staffid, s.staffroleid, MIN(r.productlevelid) AS invid FROM staffs s INNER JOIN staffroleinventory r ON r.staffroleid=s.staffroleid WHERE s.loginname=@p0 GROUP BY s.staffid, s.staffroleid", cnn, user)
            If dt.Rows.Count = 0 Then Return FormsAuthentication.DefaultUrl
            Return "CountStockByAudit.aspx?LangID=1&StaffID=" & dt.Rows(0)("staffid") & "&StaffRoleID=" & dt.Rows(0)("staffroleid") & "&InvenID=" & dt.Rows(0)("invid")
        End Using
    End Function
End Class
