'หน้าค้นหาเอกสาร: รายการเอกสารประเภท DocumentTypeID ของ inventory เลือกแล้วเปิดเอกสารนั้นใน RequestFormID ของหน้าต่างที่เปิดมา
Partial Public Class Inventory_SearchDocument
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' lt and lh1 to lh3 receive language texts 0 to 3, and tr1 receives the generated table rows
    ''' as raw HTML.
    ''' </summary>
    Protected WithEvents lt As Label
    Protected WithEvents lh1 As Label
    Protected WithEvents lh2 As Label
    Protected WithEvents lh3 As Label
    Protected WithEvents tr1 As Literal
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Created unopened, so Page_Unload has an object to call Close on before EstablishConnection
    ''' has run.
    ''' </summary>
    Dim objCnn As New MySqlConnection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not User.Identity.IsAuthenticated Then Response.Redirect("../logout.aspx")
        ' All five identity values must be numeric; RequestFormID, DocumentID and DocumentShopID
        ' are not checked here and are copied into links as text.
        For Each key As String In {"LangID", "StaffID", "StaffRoleID", "InvenID", "DocumentTypeID"}
            If Not IsNumeric(Request.QueryString(key)) Then Response.Redirect("../logout.aspx")
        Next
        Dim langID As Integer = CInt(Request.QueryString("LangID"))
        ' Carries the caller's identity values into every link so the target form opens with the
        ' same context.
        Dim pms_url As String = "&LangID=" & langID & "&StaffID=" & Request.QueryString("StaffID") & "&StaffRoleID=" & Request.QueryString("StaffRoleID") & "&InvenID=" & Request.QueryString("InvenID")
        objCnn = objDB.EstablishConnection
        Dim staff As ClsWebInventory.Staff_Data, lsShop As New List(Of ClsWebInventory.Shop_Data)
        ' OrElse stops at the first failing check, so staff.LoginName is never read when StaffInfo
        ' has failed. The staff member must match the signed-in name and the role, and the role
        ' must include the requested inventory.
        If Not ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, CInt(Request.QueryString("StaffID")), staff, "") OrElse staff.LoginName <> User.Identity.Name OrElse staff.StaffRoleID <> CInt(Request.QueryString("StaffRoleID")) OrElse
            Not ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staff.StaffRoleID, lsShop, "") OrElse Not lsShop.Exists(Function(s) s.ProductLevelID = CInt(Request.QueryString("InvenID"))) Then Response.Redirect("../logout.aspx")

        ' Indexes 0 to 3 below require at least four Text elements under page 10020, group 1, in
        ' file order.
        Dim ListLangData As List(Of pRoMiSeLanguage.Language_Data) = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10020, 1, -1, langID, Request.PhysicalApplicationPath & "\Resources\Language02.xml")
        lt.Text = ListLangData(0).Lang
        lh1.Text = ListLangData(1).Lang
        lh2.Text = ListLangData(2).Lang
        lh3.Text = ListLangData(3).Lang

        Dim ListStatus As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
        Dim Str As New System.Text.StringBuilder
        Dim z As Integer = 0
        For Each r As DataRow In ClsWebInventory.Documents.SearchDocument(objDB, objCnn, CInt(Request.QueryString("InvenID")), CInt(Request.QueryString("DocumentTypeID"))).Rows
            ' The currently open document's ids are passed on as OldDocumentID and
            ' OldDocumentShopID.
            Dim url As String = Request.QueryString("RequestFormID") & ".aspx?Action=2&DocumentID=" & r("documentid") & "&DocumentShopID=" & r("shopid") &
                "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & pms_url
            ' A status code missing from the list yields Nothing and an empty cell.
            Dim status As ClsWebInventory.ListItem_Data = ListStatus.FirstOrDefault(Function(s) s.Value = CInt(r("documentstatus")))
            z += 1
            ' In a popup the click loads the link in the opener, closes the popup and cancels its
            ' own navigation; without an opener the link is followed normally.
            Str.Append("<tr><td>" & z & "</td><td><a href=""" & HttpUtility.HtmlAttributeEncode(url) & """ onclick=""if (window.opener) { window.opener.location.href = this.href; window.close(); return false; }"">" &
                HttpUtility.HtmlEncode(r("documentnumber")) & "</a></td><td>" & CDate(r("documentdate")).ToString("dd/MM/yyyy", New CultureInfo("en-US")) & "</td><td>" & If(status Is Nothing, "", status.Text) & "</td></tr>")
        Next
        tr1.Text = Str.ToString
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' Closes the connection opened in Page_Load.
        objCnn.Close()
    End Sub
End Class
