Imports System
Imports System.IO
Imports System.Globalization
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data
Imports pRoMiSeLanguage
Imports System.Configuration
Imports System.Web.UI.Page

Partial Class Inventory_CountStockByAudit
    Inherits System.Web.UI.Page
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Connection opened in Page_Load on every request and closed in Page_Unload. The approve
    ''' handler begins its transaction on it, so all the work of one request shares this connection.
    ''' </summary>
    Dim objCnn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Document on show, filled by LoadNewDocument or CheckDocument. Page fields do not survive
    ''' between requests, so each button handler reloads the document from the query string before
    ''' acting on it.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.Document_Data
    Dim xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    ''' <summary>
    ''' Number formats filled by FormatParam in Page_Load for the current language. ShowReport uses
    ''' its MaterialQtyFormat for every quantity cell it writes.
    ''' </summary>
    Dim formatObject As New POSMySQL.POSControl.FormatClass
    Dim Zero As Decimal = 0
    ''' <summary>
    ''' Built in Page_Load from the staff, inventory and language, after the access checks. Every
    ''' save, approve, cancel and load call, and every staff permission flag that DisableButton
    ''' reads, goes through it.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Set to en-US in Page_Load and passed to every date and number ToString. Because of this,
    ''' temp table names, file names and shown dates do not change with the server culture.
    ''' </summary>
    Dim InvC As System.Globalization.CultureInfo
    ''' <summary>
    ''' Inventory (shop) the page works on, read from InvenID. The default is replaced on every
    ''' authenticated request, and that request must name a shop the staff role can reach.
    ''' </summary>
    Dim InvId As Integer = 1
    ''' <summary>
    ''' These defaults never reach the page logic: Page_Load either overwrites each one from the
    ''' query string or ends the request with a logout redirect.
    ''' </summary>
    Dim langID As Integer = 1
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    ''' <summary>
    ''' Reused by SetLanguage for each language section in turn, so it only ever holds the last
    ''' section read.
    ''' </summary>
    Dim ListLangData As New List(Of pRoMiSeLanguage.Language_Data)
    ''' <summary>
    ''' Query-string tail carrying the language, staff, role and inventory ids. It is appended to
    ''' every redirect and pop-up URL so that the next page passes the same checks in Page_Load.
    ''' </summary>
    Dim pms_url As String = ""

    ''' <summary>
    ''' SetLanguage fills these from section 5 of entry 10007, in a fixed order. DisableButton
    ''' writes them into confirm prompts, so SetLanguage has to run before DisableButton.
    ''' </summary>
    Dim msgSave As String = "" 'เพื่อดึงข้อความที่อยู่ใน xml ใช้สำหรับใส่ใน confirm message กรณี save
    Dim msgApprove As String = "" 'เพื่อดึงข้อความที่อยู่ใน xml ใช้สำหรับใส่ใน confirm message กรณี approve
    Dim msgCancel As String = "" 'เพื่อดึงข้อความที่อยู่ใน xml ใช้สำหรับใส่ใน confirm message กรณี cancel
    Dim msgDelete As String = "" 'เพื่อดึงข้อความที่อยู่ใน xml ใช้สำหรับใส่ใน confirm message กรณี delete
    Dim msgCheckMaterial As String = "" 'เพื่อดึงข้อความที่อยู่ใน xml ใช้สำหรับใส่ใน confirm message กรณี check material
    ''' <summary>
    ''' Document type used by the working-document search, the search pop-up, today's-document
    ''' lookup and the new count document. The add and reduce documents made on approval are created
    ''' with their own type values.
    ''' </summary>
    Dim DocumentTypeID As Integer = 57
    ''' <summary>
    ''' Message buffer shared by the create, upload and download handlers. Helper calls write their
    ''' error text into it by reference.
    ''' </summary>
    Dim resultText As String = ""

    ''' <summary>
    ''' Passed to ShowReport to say why the table is being drawn. Every caller in this page passes
    ''' Initail.
    ''' </summary>
    Enum FocusControl
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Runs before any button handler. It checks identity and query string, builds objInv and the
    ''' language texts, and, only on the first request, shows either the document named in the URL
    ''' (Action=2) or the staff's working document.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated Then
            objCnn = objDB.EstablishConnection
            ' Each id must be present and numeric. A missing or non-numeric one sends the user to
            ' logout, and Response.Redirect ends the request, so no later step runs with the
            ' default ids.
            If Request.QueryString("LangID") IsNot Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            Else
                Response.Redirect("../logout.aspx")
            End If
            If Request.QueryString("StaffID") IsNot Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            Else
                Response.Redirect("../logout.aspx")
            End If
            If Request.QueryString("StaffRoleID") IsNot Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            Else
                Response.Redirect("../logout.aspx")
            End If
            Dim staff As ClsWebInventory.Staff_Data
            ' A failed staff lookup also logs the user out, as does a mismatch with the signed-in
            ' login name or with the role in the URL.
            If Not ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffID, staff, "") OrElse staff.LoginName <> User.Identity.Name OrElse staff.StaffRoleID <> staffRoleID Then
                Response.Redirect("../logout.aspx") 'staff และ role ต้องเป็นของผู้ที่ sign in อยู่
            End If
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")
            Dim msg As String = ""
            Dim lsShop As New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, lsShop, msg) 'ตรวจสอบสิทธิ์การเข้าถึงของ staff คนปัจจุบัน
            InvId = CInt(Request.QueryString("InvenID")) 'InvId ใช้ในการดึงข้อมูล Inventory ใด
            If Not lsShop.Exists(Function(s) s.ProductLevelID = InvId) Then Response.Redirect("../logout.aspx")
            docData = New POSInventoryPOROModule.Document_Data
            Call ClsWebInventory.Shops.ClearCurrentStaffAccessDocument(objDB, objCnn, 0, DocumentTypeID)
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            ' SetLanguage must run before DisableButton below, because the confirm texts it fills
            ' are written into the buttons' click handlers there.
            SetLanguage() 'เปลี่ยนแปลงภาษา
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)

            InvC = New System.Globalization.CultureInfo("en-US")

            ' Postbacks skip this block. On a postback, the clicked button's handler reloads and
            ' redraws whatever it needs.
            If Not Page.IsPostBack Then
                ' Action=2 opens the document named by DocumentShopID and DocumentID; every
                ' redirect in this page uses this form. If that load fails, the load error is
                ' shown and the page falls back to the staff's working document.
                If CDbl(Request.QueryString("Action")) = 2 Then
                    If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), msg) Then
                        DisableButton(docData)
                        ShowReport(docData, FocusControl.Initail)
                        ' When ModeEdit is present, focus is left alone; otherwise the cursor goes
                        ' to the code box.
                        If Request.QueryString("ModeEdit") IsNot Nothing Then

                        Else
                            txtCode.Focus()
                        End If
                    Else
                        msgResponse.Text = msg
                        Dim FoundDocument As Boolean = False

                        ' The search result is not checked here; whatever docData holds after it
                        ' decides the buttons and table.
                        Call CheckDocument(staffID, msg, FoundDocument, docData)
                        DisableButton(docData)
                        ShowReport(docData, FocusControl.Initail)
                    End If
                Else
                    ' Without Action=2 the page looks for the document this staff is working on. A
                    ' failed search is shown in a browser alert, and the buttons and table are
                    ' still drawn from whatever docData holds.
                    Dim FoundDocument As Boolean = False
                    If CheckDocument(staffID, msg, FoundDocument, docData) = False Then
                        ClientScript.RegisterStartupScript(Me.GetType, "myalert", String.Format("alert('{0}');", msg), True)
                    End If
                    DisableButton(docData)
                    ShowReport(docData, FocusControl.Initail)
                End If
            End If
        Else
            Response.Redirect("../logout.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Labels come from Resources\Language02.xml under the application's physical path. Each
    ''' ListLangInfo call returns one section and its items are taken by position, so the XML order
    ''' must match the controls. A section with fewer items throws; the catch shows the message and
    ''' leaves any later labels and confirm texts empty.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim langFileName As String = "Language02.xml"
            Dim langFile As String = Request.PhysicalApplicationPath
            langFile = langFile & "\Resources\"
            langFile = langFile & langFileName

            'Label
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10019, 1, -1, langID, langFile)

            ' Section 1 of entry 10019 holds the seven toolbar button captions, in this order.
            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnUploadFile.InnerText = ListLangData(2).Lang
            btnDownloadFile.InnerText = ListLangData(3).Lang
            btnAppove.InnerText = ListLangData(4).Lang
            btnCancelDocment.InnerText = ListLangData(5).Lang
            btnLoadStockCountConfig.InnerHtml = ListLangData(6).Lang

            ' Section 2 holds the title and the three header captions.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10019, 2, -1, langID, langFile)
            lt.Text = ListLangData(0).Lang
            lb1.Text = ListLangData(1).Lang
            lb2.Text = ListLangData(2).Lang
            lb3.Text = ListLangData(3).Lang


            ' Section 3 holds the six table column headings.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10019, 3, -1, langID, langFile)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            lh4.Text = ListLangData(3).Lang
            lh5.Text = ListLangData(4).Lang
            lh6.Text = ListLangData(5).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10007, 5, -1, langID, langFile)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            msgCheckMaterial = ListLangData(4).Lang

        Catch ex As Exception
            msgResponse.Text = ex.Message

        End Try
    End Sub
    ''' <summary>
    ''' Draws the header (status, date, number), the detail rows and the footer with staff names
    ''' into literal controls. Button visibility follows Action: 3 shows Cancel and hides Delete,
    ''' while any other value shows Delete and hides Cancel.
    ''' </summary>
    Sub ShowReport(ByVal objDocData As POSInventoryPOROModule.Document_Data, ByVal actionBy As FocusControl)
        Dim indexList As Integer = 0
        Dim CTranferStylebg As String = ""
        Dim CStyleDiff As String = ""
        Dim CStyle As String = ""
        Dim DiffAmount As Decimal = 0


        If Request.QueryString("Action") IsNot Nothing Then
            If CDbl(Request.QueryString("Action")) = 2 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = False
                btnCancelMaterial.Visible = True
            Else
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            End If
        End If
        ' Status -1 is a document not yet created, so no status text is shown. Other statuses look
        ' up their text in Documents.Status for the language; a status missing from that list
        ' leaves the label unchanged.
        If objDocData.DocumentStatus = -1 Then
            lbd1.Text = ""
        Else
            Dim ListStatus As List(Of ClsWebInventory.ListItem_Data)
            Dim q As Integer
            ListStatus = ClsWebInventory.Documents.Status(langID)
            If ListStatus.Count > 0 Then
                For q = 0 To ListStatus.Count - 1
                    If ListStatus(q).Value = objDocData.DocumentStatus Then
                        lbd1.Text = ListStatus(q).Text
                        Exit For
                    End If
                Next
            End If
        End If
        ' Comparing a Date with Nothing compares it with the default Date value. A document
        ' without a date therefore leaves the label as it was.
        If objDocData.DocumentDate <> Nothing Then
            lbd2.Text = objDocData.DocumentDate.ToString("dd/MM/yyyy", InvC)
        End If
        lbd3.Text = objDocData.DocumentNumber


        ' Rebuilt on each render because it embeds the current hidden document ids, the Action
        ' value and pms_url. The pop-up opens SearchMaterials with RequestFormID
        ' ReceiveFromTransfer.
        bts.InnerHtml = "<button id=""btnSearchMaterial"" type=""button"" runat=""server"" style=""width: 100%;"" onclick=""JavaScript: " & "newWindow = window.open( '../Inventory/SearchMaterials.aspx?" & _
                                     "Action=" & Request.QueryString("Action") & "&RequestFormID=ReceiveFromTransfer&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "', '', " & _
                                     "'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">...</button>"
        Dim StrDocDetailAdd As New System.Text.StringBuilder
        Dim StrDocDetailEdit As New System.Text.StringBuilder
        Dim Str As New System.Text.StringBuilder
        ' Delete is enabled only while the document has detail rows.
        If objDocData.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If

        '-----------------------------------------
        If objDocData.DocDetailList.Count > 0 Then '--มีรายการสินค้าใน docDetail จึงแสดงรายการสินค้า----
            If Request.QueryString("selMaterial") IsNot Nothing Then '--คลิกเลือก add material รายการใหม่
                Select Case actionBy
                    Case FocusControl.Initail
                        indexList = -1
                    Case Else
                        If Request.QueryString("ModeEdit") IsNot Nothing Then '--ถ้ามาจาก save หรือ update ให้จับ Material นั้นๆที่ save หรือ update ไป
                            indexList = Request.QueryString("DocDetailID")
                        End If
                End Select
            Else '----มาจาก save หรือ update ให้จับ Material นั้นๆที่ save หรือ update ไป

                If Request.QueryString("ModeEdit") IsNot Nothing Then
                    indexList = Request.QueryString("DocDetailID")
                End If
            End If
            '----------------
            For z As Integer = 0 To objDocData.DocDetailList.Count - 1
                ' Reset per row so a value from the previous material cannot carry over.
                DiffAmount = 0
                StrDocDetailAdd.Append("<tr class=""row1""" & CTranferStylebg & ">")
                StrDocDetailAdd.Append("<td style=""text-align:center;"">" & z + 1 & "</td>")
                StrDocDetailAdd.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(z).MaterialCode & "</td>")
                StrDocDetailAdd.Append(" <td style=""text-align:left;"">" & objDocData.DocDetailList(z).MaterialName & "</td>")
                StrDocDetailAdd.Append("<td style=""text-align:center;"">" & objDocData.DocDetailList(z).DiscountPercent.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                DiffAmount = objDocData.DocDetailList(z).Amount - objDocData.DocDetailList(z).DiscountPercent
                If objDocData.DocDetailList(z).Amount = Decimal.Zero Then
                    CStyle = "color:red;"
                Else
                    CStyle = ""
                End If
                StrDocDetailAdd.Append("<td style=""text-align:center;" & CStyle & """>" & objDocData.DocDetailList(z).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                If DiffAmount < Decimal.Zero Then
                    CStyleDiff = "color:red;"
                ElseIf DiffAmount > Decimal.Zero Then
                    CStyleDiff = "color:blue;"
                Else
                    CStyleDiff = ""
                End If
                StrDocDetailAdd.Append("<td style=""text-align:center;" & CStyleDiff & """>" & DiffAmount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                StrDocDetailAdd.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(z).UnitName & "</td>")
                StrDocDetailAdd.Append("<td></td>")
                StrDocDetailAdd.Append("</tr>")

            Next
        End If
        ' The footer spans nine columns and names the creator, updater, approver and canceller,
        ' each only when its staff id is above zero. StaffInfo gives an empty name when its lookup
        ' fails.
        Str.Append("<tfoot>")
        Str.Append("<tr style=""height:25px;"">")
        Str.Append("<td colspan=""9"">")
        Str.Append("<div class=""pagination"">")

        If objDocData.InsertStaffID > 0 Then
            Str.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.UpdateStaffID > 0 Then
            Str.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.ApproveDocStaffID > 0 Then
            Str.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.CancelStaffID > 0 Then
            Str.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If
        Str.Append("</div>")
        Str.Append("</td>")
        Str.Append("</tr>")
        Str.Append("</tfoot>")
        ' The edit row is always hidden and tr2 receives an empty builder, so only the read-only
        ' rows written to tr1 appear.
        trEdit.Style.Add("display", "none")

        tr1.Text = StrDocDetailAdd.ToString
        tr2.Text = StrDocDetailEdit.ToString
        ft.Text = Str.ToString

    End Sub
    ''' <summary>
    ''' Linear search of the inventory view for this role. It returns the name of the first shop
    ''' whose ProductLevelID matches, or an empty string when the list is empty or nothing matches.
    ''' </summary>
    Function ShopInfo(ByVal selShop As Integer) As String
        Dim lsShop As List(Of ClsWebInventory.Shop_Data) = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
        Dim xi As Integer = 0
        Dim ShopName As String = ""
        If lsShop.Count > 0 Then
            For xi = 0 To lsShop.Count - 1
                If lsShop(xi).ProductLevelID = selShop Then
                    ShopName = lsShop(xi).ProductLevelName
                    Exit For
                End If
            Next
        End If
        Return ShopName
    End Function
    ''' <summary>
    ''' Sets confirm prompts on the action buttons, then enables, disables or hides each button by
    ''' document status. The permission flags from objInv decide Create, Approve and Cancel. A
    ''' status not listed below leaves the buttons as the markup and earlier code set them.
    ''' </summary>
    Sub DisableButton(ByVal docData As POSInventoryPOROModule.Document_Data)
        Dim OpenSearchDocument As String = "window.open('SearchDocument.aspx?RequestFormID=CountStockByAudit&DocumentTypeID=" & DocumentTypeID & "&DocumentID=" + hdfDocumentID.Value + "&DocumentShopID=" + hdfDocumentShopID.Value + pms_url + "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        ' A click the user does not confirm returns false and stops the postback, so the server
        ' handler never runs. The texts come from SetLanguage.
        btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
        btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"
        btnCreateDocument.Attributes("onclick") = "if (! confirm('Do you want to create new document?')) return false;"
        btnLoadStockCountConfig.Attributes("onclick") = "if (! confirm('Do you want to config new material for stock count?')) return false;"
        Select Case docData.DocumentStatus
            Case 0
                'สถานะ 0 : สร้างเอกสาร
                btnCreateDocument.Disabled = True
                btnSeachDocument.Disabled = True
                btnUploadFile.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnDownloadFile.Disabled = True
                btnCreateDocument.Style.Add("display", "none")
                btnSeachDocument.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnDownloadFile.Style.Add("display", "none")
            Case -1
                'สถานะ -1 : new คือยังไม่ได้สร้างเอกสาร
                If objInv.StaffCanPODocument = True Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If
                btnSeachDocument.Disabled = False
                btnUploadFile.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnDownloadFile.Disabled = True
                btnUploadFile.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnCancelDocment.Style.Add("display", "none")
                btnDownloadFile.Style.Add("display", "none")
                ' With no document yet, the search window opens by itself through a startup
                ' script. It uses the same key, KEY, as btnSeachDocument.
                Page.ClientScript.RegisterStartupScript(Me.GetType, "KEY", OpenSearchDocument, True)
            Case 1
                'สถานะ 1 : saved คือ สร้างเอกสารและ save แล้ว ยังไม่ approve
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnUploadFile.Disabled = False
                ' In saved status, Approve and Cancel each depend on their own permission flag,
                ' while Upload and Download are open to anyone who reaches the page.
                If objInv.StaffCanApproveDocument = True Then
                    btnAppove.Disabled = False
                Else
                    btnAppove.Disabled = True
                End If
                If objInv.StaffCanCancelDocument = True Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If

                btnDownloadFile.Disabled = False
            Case 2, 3, 4
                'สถานะ 2, 3, 4 : ปิดปุ่ม Approve, UploadFile, DownloadFile
                If objInv.StaffCanPODocument = True Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If
                btnSeachDocument.Disabled = False
                btnUploadFile.Disabled = True
                btnAppove.Disabled = True
                ' Cancel stays possible here with permission. CancelDocment then also marks the
                ' add and reduce documents linked to this count as 99.
                If objInv.StaffCanCancelDocument = True Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If
                btnDownloadFile.Disabled = True
                btnUploadFile.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnDownloadFile.Style.Add("display", "none")
            Case 99
                'สถานะ 99 : Canceled
                If objInv.StaffCanPODocument = True Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If
                btnSeachDocument.Disabled = False
                btnUploadFile.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnDownloadFile.Disabled = True

                btnUploadFile.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnCancelDocment.Style.Add("display", "none")
                btnDownloadFile.Style.Add("display", "none")

        End Select
    End Sub
    ''' <summary>
    ''' Fills ddlUnit with the units objInv returns for the material. If selUnitID is above -1, that
    ''' unit is chosen; otherwise the unit flagged as default is chosen, and when several match, the
    ''' last one wins. For example, units 3 (default) and 5 with selUnitID -1 select 3, and
    ''' selUnitID 5 selects 5.
    ''' </summary>
    Public Sub UnitName(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)
        Dim unitItem As System.Web.UI.WebControls.ListItem
        Dim ls As New List(Of POSInventoryPOROModule.MaterialUnitForDocDetail_Data)
        ' Cleared first so units of a previously chosen material do not remain in the list.
        ddlUnit.Items.Clear()
        Dim selectedunit As Integer = 0
        Dim pricelargeunit As Decimal = Zero
        ls = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, editDocDetailID, materialID, False, ShopID)
        If ls.Count > 0 Then 'เอาไว้ set selectedindex และ set defaultPrice
            Dim n As Integer
            For n = 0 To ls.Count - 1
                unitItem = New System.Web.UI.WebControls.ListItem()
                unitItem.Text = ls(n).UnitLargeName
                unitItem.Value = ls(n).UnitLargeID
                ddlUnit.Items.Add(unitItem)
                If selUnitID > -1 Then 'กรณีมี unitid ที่เลือกไว้แล้ว ให้เลือก unit นั้น

                    If ls(n).UnitLargeID = selUnitID Then
                        selectedunit = ls(n).UnitLargeID
                        pricelargeunit = ls(n).DefaultPrice
                    End If
                Else
                    If ls(n).IsDefault = True Then
                        selectedunit = ls(n).UnitLargeID
                        pricelargeunit = ls(n).DefaultPrice
                    End If
                End If
            Next
        Else
            ' No units gives a single "--" item with value -1. In that case selectedunit stays 0,
            ' so nothing is selected and 0 is stored as the unit.
            ddlUnit.Items.Insert(0, "--")
            ddlUnit.Items(0).Value = -1
        End If
        If selectedunit > 0 Then 'เลือก unit ที่ default ไว้ของสินค้าตัวนั้นๆ
            ddlUnit.SelectedValue = selectedunit
        End If
        ' The hidden fields carry the material, the chosen unit (0 when none) and the detail id
        ' being edited to the next postback.
        hdfMaterialID.Value = materialID 'เก็บ materialID ไว้ใน hdf
        hdfMaterialUnitID.Value = selectedunit 'เก็บ unitID ไว้ใน hdf
        hdfDocDetailID.Value = editDocDetailID
    End Sub
    ''' <summary>
    ''' Returns the first name, two spaces and the last name, or an empty string when the lookup
    ''' fails, so the footer never shows an error.
    ''' </summary>
    Public Function StaffInfo(ByVal staffId As Integer) As String
        Dim staff As ClsWebInventory.Staff_Data
        Dim msg As String = ""
        Dim result As String = ""
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, staff, msg) Then
            result = staff.StaffFirstName & "  " & staff.StaffLastName
        Else
            result = ""
        End If
        Return result
    End Function
    ''' <summary>
    ''' Delegates to objInv using the page-level docData, not a parameter, so docData must already
    ''' hold the document to save.
    ''' </summary>
    Function SaveDocument(ByVal DocumentDate As Date, ByVal note As String, ByVal invoiceNo As String, ByRef resultText As String) As Boolean
        Return objInv.SaveROFromTransferDocumentDataIntoDB(docData, DocumentDate, note, invoiceNo, resultText)
    End Function

    ''' <summary>
    ''' After objInv cancels the document, every document whose DocumentIDRef and docidrefshopid
    ''' point to it gets status 99. The approve handler sets those two columns on the add and reduce
    ''' documents it creates, so cancelling a count also cancels them. When the cancel fails, no
    ''' update runs and False is returned.
    ''' </summary>
    Function CancelDocment(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean
        If objInv.CancelDocument(docData, resultText) Then
            objDB.sqlExecute("UPDATE document SET documentstatus=99 WHERE DocumentIDRef=" & docData.DocumentID & " AND docidrefshopid=" & docData.DocumentShopID & ";", objCnn)
            Return True
        Else
            Return False
        End If
    End Function
    Function ApproveDocument(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean
        Return objInv.ApprovePODocumentData(docData, resultText)
    End Function
    ''' <summary>
    ''' Searches for the document of this page's type that the staff is working on. On success, its
    ''' ids go into the hidden fields that later URLs are built from; on failure, the hidden fields
    ''' keep their previous values.
    ''' </summary>
    Function CheckDocument(ByVal StaffID As Integer, ByRef resultText As String, ByRef foundDocument As Boolean, ByRef docData As POSInventoryPOROModule.Document_Data) As Boolean
        If objInv.SearchWorkingDocumentForThisStaff(StaffID, DocumentTypeID, foundDocument, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Loads a document into docData, passing the old ids through to objInv. On success, the hidden
    ''' fields hold its ids; on failure, both become 0 so later links do not point at a stale
    ''' document.
    ''' </summary>
    Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = 0
            hdfDocumentShopID.Value = 0
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs after any button handler and closes the connection Page_Load opened for this request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
    ''' <summary>
    ''' Ids come from the query string and default to 0 when absent. The document is reloaded
    ''' because docData is not kept between requests. On success the page reloads with Action=2; on
    ''' any failure nothing is shown.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelDocment.ServerClick
        Dim msg As String = ""
        Dim DocID As Integer = 0
        Dim ShopID As Integer = 0
        If Request.QueryString("DocumentID") IsNot Nothing Then
            DocID = CInt(Request.QueryString("DocumentID"))
        End If
        If Request.QueryString("DocumentShopID") IsNot Nothing Then
            ShopID = CInt(Request.QueryString("DocumentShopID"))
        End If
        If LoadNewDocument(ShopID, DocID, 0, 0, msg) Then
            If CancelDocment(docData, msg) Then
                Response.Redirect("CountStockByAudit.aspx?Action=2&DocumentID=" & DocID & "&DocumentShopID=" & ShopID & pms_url)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only opens the search window through a startup script; no document data changes.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSeachDocument.ServerClick
        Dim OpenSearchDocument As String = "window.open('SearchDocument.aspx?RequestFormID=CountStockByAudit&DocumentTypeID=" & DocumentTypeID & "&DocumentID=" + hdfDocumentID.Value + "&DocumentShopID=" + hdfDocumentShopID.Value + pms_url + "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType, "KEY", OpenSearchDocument, True)
    End Sub

    ''' <summary>
    ''' Approves the count document, then builds an add document for materials whose count needs an
    ''' increase and a reduce document for those needing a decrease. Each one is linked back to the
    ''' count, filled with details and approved. The whole run commits only when no step left text
    ''' in msg.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAppove.ServerClick
        Dim msg As String = ""
        Dim DocID As Integer = 0
        Dim ShopID As Integer = 0
        Dim docDataAdj, docDataReduce As POSInventoryPOROModule.Document_Data
        Dim i, n As Integer
        If Request.QueryString("DocumentID") IsNot Nothing Then
            DocID = CInt(Request.QueryString("DocumentID"))
        End If
        If Request.QueryString("DocumentShopID") IsNot Nothing Then
            ShopID = CInt(Request.QueryString("DocumentShopID"))
        End If
        ' A failed load gives the generic failure alert at the bottom of this handler.
        If LoadNewDocument(ShopID, DocID, 0, 0, msg) Then
            ' A document with no detail rows is neither approved nor reported; the page simply
            ' redraws.
            If docData.DocDetailList.Count > 0 Then
                Dim trans As MySqlTransaction = objCnn.BeginTransaction() 'อนุมัติพร้อมเอกสารปรับเพิ่ม/ลด ทั้งหมดหรือไม่มีเลย
                If ApproveDocument(docData, msg) = True Then
                    Dim ShopData As ClsWebInventory.Shop_Data
                    ClsWebInventory.Shops.ShopInfo(objDB, objCnn, InvId, ShopData, msg)
                    ' The temp table name is the shop code, an underscore and the document date as
                    ' yyMMdd. This is the same name CreateTempBalanceStock built when the document
                    ' was created, so approval reads the counts stored then.
                    Dim TableTemp As String = ShopData.ProductLevelCode & "_" & docData.DocumentDate.ToString("yyMMdd", InvC)
                    Dim ListStockCountAdj, ListStockCountReduce As List(Of ClsWebInventory.FileTemplateForImportExportStockCount)
                    ' Two reads of the same table: rows selected for Adj feed the add document,
                    ' rows selected for Reduce feed the reduce document.
                    ListStockCountAdj = ClsWebInventory.Documents.Document_GetMaterailForCreateDocumentAddReduce(objDB, objCnn, TableTemp, ClsWebInventory.Documents.SearchMaterailFor.Adj, msg)
                    ListStockCountReduce = ClsWebInventory.Documents.Document_GetMaterailForCreateDocumentAddReduce(objDB, objCnn, TableTemp, ClsWebInventory.Documents.SearchMaterailFor.Reduce, msg)
                    ' The arrays start empty (upper bound -1) and grow by one per row with ReDim
                    ' Preserve: length 2 becomes length 3, and the row is written to index 2. The
                    ' four arrays stay parallel, so index i always describes one material.
                    Dim MaterialIDs(-1) As Integer
                    Dim BalanceAmounts(-1) As Decimal
                    Dim DiffAmount(-1) As Decimal
                    Dim UnitIDs(-1) As Integer
                    If ListStockCountAdj.Count > 0 Then
                        docDataAdj = New POSInventoryPOROModule.Document_Data
                        ' The add document gets type 58, the count's date and its note. It is then
                        ' pointed at the count through documentidref and docidrefshopid, which
                        ' lets CancelDocment find it later. Its details carry balance and
                        ' difference per material, and it is approved at once.
                        If objInv.NewPODirectRODocument(58, InvId, docDataAdj, msg) Then
                            If objInv.SaveDirectRODocumentDataIntoDB(docDataAdj, InvId, docData.DocumentDate, 0, 0, 0, "Add From Adjust Stock", "", msg) Then
                                objDB.sqlExecute("UPDATE document SET documentidref=" & docData.DocumentID & " ,docidrefshopid=" & docData.DocumentShopID & " WHERE documentid=" & docDataAdj.DocumentID & " AND shopid=" & docDataAdj.DocumentShopID & ";", objCnn)
                                For i = 0 To ListStockCountAdj.Count - 1
                                    ReDim Preserve MaterialIDs(MaterialIDs.Length)
                                    MaterialIDs(MaterialIDs.Length - 1) = ListStockCountAdj(i).MaterialID
                                    ReDim Preserve BalanceAmounts(BalanceAmounts.Length)
                                    BalanceAmounts(BalanceAmounts.Length - 1) = ListStockCountAdj(i).BalanceAmount
                                    ReDim Preserve DiffAmount(DiffAmount.Length)
                                    DiffAmount(DiffAmount.Length - 1) = ListStockCountAdj(i).DiffAmount
                                    ReDim Preserve UnitIDs(UnitIDs.Length)
                                    UnitIDs(UnitIDs.Length - 1) = ListStockCountAdj(i).UnitLargeID
                                Next
                            End If
                            If POSInventoryPOROModule.POSInventoryPOROModule.StockCount_AddDocDetail(objDB, objCnn, docDataAdj.DocumentID, docDataAdj.DocumentShopID, MaterialIDs, BalanceAmounts, DiffAmount, UnitIDs, False, msg) Then
                                ApproveDocument(docDataAdj, msg)
                            End If
                        End If
                    End If
                    ' Emptied so that reduce rows are not appended after the add rows.
                    ReDim MaterialIDs(-1)
                    ReDim BalanceAmounts(-1)
                    ReDim DiffAmount(-1)
                    ReDim UnitIDs(-1)
                    If ListStockCountReduce.Count > 0 Then
                        docDataReduce = New POSInventoryPOROModule.Document_Data
                        ' Same steps as the add document, with type 59 and the reduce note.
                        If objInv.NewPODirectRODocument(59, InvId, docDataReduce, msg) Then
                            If objInv.SaveDirectRODocumentDataIntoDB(docDataReduce, InvId, docData.DocumentDate, 0, 0, 0, "Reduce From Adjust Stock", "", msg) Then
                                objDB.sqlExecute("UPDATE document SET documentidref=" & docData.DocumentID & " ,docidrefshopid=" & docData.DocumentShopID & " WHERE documentid=" & docDataReduce.DocumentID & " AND shopid=" & docDataReduce.DocumentShopID & ";", objCnn)
                                For n = 0 To ListStockCountReduce.Count - 1
                                    ReDim Preserve MaterialIDs(MaterialIDs.Length)
                                    MaterialIDs(MaterialIDs.Length - 1) = ListStockCountReduce(n).MaterialID
                                    ReDim Preserve BalanceAmounts(BalanceAmounts.Length)
                                    BalanceAmounts(BalanceAmounts.Length - 1) = ListStockCountReduce(n).BalanceAmount
                                    ReDim Preserve DiffAmount(DiffAmount.Length)
                                    ' Reduce rows store the absolute difference, so a difference
                                    ' of -3 is written as 3 on the reduce document.
                                    DiffAmount(DiffAmount.Length - 1) = Math.Abs(ListStockCountReduce(n).DiffAmount)
                                    ReDim Preserve UnitIDs(UnitIDs.Length)
                                    UnitIDs(UnitIDs.Length - 1) = ListStockCountReduce(n).UnitLargeID
                                Next
                            End If
                            If POSInventoryPOROModule.POSInventoryPOROModule.StockCount_AddDocDetail(objDB, objCnn, docDataReduce.DocumentID, docDataReduce.DocumentShopID, MaterialIDs, BalanceAmounts, DiffAmount, UnitIDs, False, msg) Then
                                ApproveDocument(docDataReduce, msg)
                            End If
                        End If
                    End If
                    ' msg is shared by every call above, including LoadNewDocument and ShopInfo.
                    ' Commit happens only if all of them left it empty; text from any single step
                    ' rolls back the whole approval.
                    If msg = "" Then 'ไม่มีขั้นตอนใดแจ้งข้อผิดพลาด
                        trans.Commit()
                        ' The temp table is dropped only after a commit. After a rollback it
                        ' stays, so the approval can be run again against the same counts.
                        objDB.sqlExecute("Drop Table " & TableTemp, objCnn)

                        Response.Redirect("CountStockByAudit.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        trans.Rollback()
                        ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Approve Document Fail.');", True)
                    End If
                Else
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Approve Document Fail.');", True)
                End If
            End If
        Else
            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Approve Document Fail.');", True)
        End If
    End Sub

    ''' <summary>
    ''' Opens today's saved count document if one exists; otherwise creates a new one from the
    ''' month-to-date stock view. Nothing is created until the current month's starting stock is in
    ''' place.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateDocument.ServerClick
        ' First day of the current month, the date the initial-stock check is made against.
        Dim StartDate As Date = New Date(Now.Year, Now.Month, 1)
        Dim ls As DataTable
        Dim ListStockCount As DataTable
        Dim SessID As String = Session.SessionID
        ' According to its alert, this check fails until last month's stock has been closed.
        If ClsWebInventory.Documents.Document_CheckInitailStock(objDB, objCnn, StartDate, InvId) Then
            ' Parameters bind by name to the values after objCnn in order: @p0 is InvId, @p1
            ' today's date and @p2 this page's type. A saved (status 1) count already dated today
            ' is reopened instead of creating a second one.
            Dim dt As DataTable = objDB.List("SELECT * FROM document WHERE documenttypeid=@p2 AND shopid=@p0 AND documentdate=@p1 AND documentstatus=1", objCnn, InvId, Now.Date, DocumentTypeID)
            If dt.Rows.Count > 0 Then
                If LoadNewDocument(dt.Rows(0).Item("shopid"), dt.Rows(0).Item("DocumentID"), 0, 0, resultText) Then
                    DisableButton(docData)
                    ShowReport(docData, FocusControl.Initail)
                    If Request.QueryString("ModeEdit") IsNot Nothing Then

                    Else
                        txtCode.Focus()
                    End If
                Else
                    msgResponse.Text = resultText
                    Dim FoundDocument As Boolean = False

                    Call CheckDocument(staffID, resultText, FoundDocument, docData)
                    DisableButton(docData)
                    ShowReport(docData, FocusControl.Initail)
                End If
            Else
                Dim DateForm As Date = New Date(Now.Year, Now.Month, 1)
                Dim DateTo As Date = New Date(Now.Year, Now.Month, Now.Day)
                ls = POSInventoryStockCardModule.StockCardModule.StockCardViewColumn(objDB, objCnn)
                ' Month-to-date stock count view for this inventory, from the first of the month
                ' to today, keyed by the session id; the numeric options are passed as they stand.
                ' An empty result is reported as a missing count config.
                ListStockCount = POSInventoryStockCardModule.StockCardModule.OtherStockCountViewDetail(objDB, objCnn, ls, InvId, DateForm, DateTo, 4, 1, 1, 1, 1, SessID)
                If ListStockCount.Rows.Count > 0 Then
                    ' The new document is saved with today's date and its note. Its ids go into
                    ' the hidden fields before CreateTempBalanceStock runs, because that method's
                    ' redirect reads them.
                    If objInv.NewPODirectRODocument(DocumentTypeID, InvId, docData, "") Then
                        If objInv.SaveDirectRODocumentDataIntoDB(docData, InvId, Now.Date, 0, 0, 0, "Count Stock By Audit", "", resultText) Then
                            hdfDocumentID.Value = docData.DocumentID
                            hdfDocumentShopID.Value = docData.DocumentShopID
                            CreateTempBalanceStock(docData.DocumentDate, docData.DocumentID, docData.DocumentShopID, ListStockCount)
                        End If
                    Else
                        hdfDocumentID.Value = 0
                        hdfDocumentShopID.Value = 0
                    End If
                Else
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!!Please Count Stock config.');", True)
                End If
            End If
        Else
            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! You need to close stock of last month and then count this stock of this month.');", True)
        End If
    End Sub

    ''' <summary>
    ''' Copies the stock figures into a temp table named shop code, underscore and yyMMdd of the
    ''' document date — the name that approve, upload and download rebuild. It then stores one
    ''' detail per result row, with balance and count amounts, and reloads the page with Action=2.
    ''' </summary>
    Private Sub CreateTempBalanceStock(ByVal documentDate As Date, ByVal documentID As Integer, ByVal documentShopID As Integer, ByVal dtStockData As DataTable)
        Dim shopData As New ClsWebInventory.Shop_Data
        Dim shopMsg As String = ""
        Try
            ClsWebInventory.Shops.ShopInfo(objDB, objCnn, InvId, shopData, shopMsg)
            Dim TableTemp As String = shopData.ProductLevelCode & "_" & documentDate.ToString("yyMMdd", InvC)
            If dtStockData.Rows.Count > 0 Then
                Dim dtResult As New DataTable
                If ClsWebInventory.Documents.Document_CreateTempCountStock(objDB, objCnn, InvId, dtStockData, TableTemp, dtResult) Then
                    Dim MaterialIDs(-1) As Integer
                    Dim BalanceAmounts(-1) As Decimal
                    Dim CountAmounts(-1) As Decimal
                    Dim UnitIDs(-1) As Integer
                    ' An empty result leaves all four arrays empty, and they are still passed to
                    ' StockCount_AddDocDetail.
                    If dtResult.Rows.Count > 0 Then
                        For r As Integer = 0 To dtResult.Rows.Count - 1
                            ReDim Preserve MaterialIDs(MaterialIDs.Length)
                            MaterialIDs(MaterialIDs.Length - 1) = CInt(dtResult.Rows(r).Item("materialid"))

                            ReDim Preserve BalanceAmounts(BalanceAmounts.Length)
                            BalanceAmounts(BalanceAmounts.Length - 1) = CDec(dtResult.Rows(r).Item("balanceamount"))

                            ReDim Preserve CountAmounts(CountAmounts.Length)
                            CountAmounts(CountAmounts.Length - 1) = CDec(dtResult.Rows(r).Item("countamount"))

                            ReDim Preserve UnitIDs(UnitIDs.Length)
                            UnitIDs(UnitIDs.Length - 1) = CInt(dtResult.Rows(r).Item("unitlargeid"))
                        Next
                    End If
                    If POSInventoryPOROModule.POSInventoryPOROModule.StockCount_AddDocDetail(objDB, objCnn, documentID, documentShopID, MaterialIDs, BalanceAmounts, CountAmounts, UnitIDs, False, resultText) Then
                        Response.Redirect("CountStockByAudit.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!!Create Document Fail.');", True)
                    End If
                Else
                    ' When the temp table cannot be made, the just-saved document row is deleted,
                    ' so no count document is left without its table.
                    objDB.sqlExecute("Delete From document Where DocumentID=" & documentID & " And ShopID=" & InvId, objCnn)
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!!Create Document Fail.');", True)
                End If
            Else
                ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!!Please Count Stock config.');", True)
            End If
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!!Create Document Fail.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the document's balances from the temp table to PathFileCountStock plus
    ''' FileUploadName, shop code and yyMMdd with a .txt extension. Paths are joined by plain
    ''' concatenation, so PathFileCountStock must end with a separator.
    ''' </summary>
    Protected Sub btnUploadFile_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUploadFile.ServerClick
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), 0, 0, resultText) Then
            Dim path As String = ConfigurationSettings.AppSettings("PathFileCountStock")
            Dim filename As String = ConfigurationSettings.AppSettings("FileUploadName")
            Dim HasFTP As Integer = CInt(ConfigurationSettings.AppSettings("HasFTP"))
            Dim FTPUser As String = ConfigurationSettings.AppSettings("FTPUserName")
            Dim FTPPassword As String = ConfigurationSettings.AppSettings("FTPPassword")
            Dim FTPPathSend As String = ConfigurationSettings.AppSettings("FTPPathSend")
            Dim ShopData As New ClsWebInventory.Shop_Data
            Dim ftp As String = ConfigurationSettings.AppSettings("FTPServer")
            ClsWebInventory.Shops.ShopInfo(objDB, objCnn, InvId, ShopData, resultText)
            filename = filename & "_" & ShopData.ProductLevelCode & "_" & docData.DocumentDate.ToString("yyMMdd", InvC)
            Dim TableTemp As String = ShopData.ProductLevelCode & "_" & docData.DocumentDate.ToString("yyMMdd", InvC)
            If ClsWebInventory.Documents.Document_ExportBalanceCountStock(objDB, objCnn, docData.DocumentShopID, path, filename, TableTemp, resultText) Then
                ' With HasFTP 1 and a server name, the file is sent to FTPPathSend. After sending,
                ' the local file is copied to a name carrying the current HHmmss and _Backup, then
                ' deleted, so the next export does not meet the old file. With any other HasFTP
                ' value, the file stays in place and success is reported. HasFTP 1 with an empty
                ' server name shows nothing.
                If HasFTP = 1 Then
                    If ftp <> "" Then
                        If ClsWebInventory.Documents.Document_GetFileFromFTP("ftp://" & ftp & "/", FTPPathSend, FTPUser, FTPPassword, filename & ".txt", path, ClsWebInventory.Documents.FTPOption.Send, resultText) Then
                            If File.Exists(path + filename + ".txt") Then
                                File.Copy(path + filename + ".txt", path + filename + Now.ToString("HHmmss", InvC) & "_Backup.txt")
                                File.Delete(path + filename + ".txt")
                                ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('Upload File Balance Stock To Server Success.');", True)
                            End If
                        Else
                            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Upload File Balance Stock fail.');", True)
                        End If
                    End If
                Else
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('Upload File Balance Stock To Server Success.');", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports the counted amounts from the file named FileDownloadName, shop code and yyMMdd into
    ''' the temp table. The rows it returns are stored as document details, and the page reloads
    ''' with Action=2.
    ''' </summary>
    Protected Sub btnDownloadFile_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownloadFile.ServerClick
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), 0, 0, resultText) Then
            Dim path As String = ConfigurationSettings.AppSettings("PathFileCountStock")
            Dim filename As String = ConfigurationSettings.AppSettings("FileDownloadName")
            Dim HasFTP As Integer = CInt(ConfigurationSettings.AppSettings("HasFTP"))
            Dim FTPUser As String = ConfigurationSettings.AppSettings("FTPUserName")
            Dim FTPPassword As String = ConfigurationSettings.AppSettings("FTPPassword")
            Dim FTPPathRecv As String = ConfigurationSettings.AppSettings("FTPPathRecv")
            Dim ShopData As New ClsWebInventory.Shop_Data
            Dim dtImportFileCountStock As New DataTable
            Dim ftp As String = ConfigurationSettings.AppSettings("FTPServer")
            ClsWebInventory.Shops.ShopInfo(objDB, objCnn, InvId, ShopData, resultText)
            filename = filename & "_" & ShopData.ProductLevelCode & "_" & docData.DocumentDate.ToString("yyMMdd", InvC)
            Dim TableTemp As String = ShopData.ProductLevelCode & "_" & docData.DocumentDate.ToString("yyMMdd", InvC)

            If HasFTP = 1 Then
                If ftp <> "" Then
                    ' FTP path: the file is fetched from FTPPathRecv into the local folder. After
                    ' the import and details succeed, the file is sent to IN-BUP/ on the server
                    ' and then deleted from FTPPathRecv, so it cannot be imported twice.
                    If ClsWebInventory.Documents.Document_GetFileFromFTP("ftp://" & ftp & "/", FTPPathRecv, FTPUser, FTPPassword, filename & ".txt", path, ClsWebInventory.Documents.FTPOption.Download, resultText) Then
                        If File.Exists(path + filename + ".txt") Then
                            If ClsWebInventory.Documents.Document_ImportFileCountStock(objDB, objCnn, path, filename, TableTemp, dtImportFileCountStock, resultText) Then

                                Dim MaterialIDs(-1) As Integer
                                Dim BalanceAmounts(-1) As Decimal
                                Dim CountAmounts(-1) As Decimal
                                Dim UnitIDs(-1) As Integer
                                If dtImportFileCountStock.Rows.Count > 0 Then
                                    For r As Integer = 0 To dtImportFileCountStock.Rows.Count - 1
                                        ReDim Preserve MaterialIDs(MaterialIDs.Length)
                                        MaterialIDs(MaterialIDs.Length - 1) = CInt(dtImportFileCountStock.Rows(r).Item("materialid"))

                                        ReDim Preserve BalanceAmounts(BalanceAmounts.Length)
                                        BalanceAmounts(BalanceAmounts.Length - 1) = CDec(dtImportFileCountStock.Rows(r).Item("balanceamount"))

                                        ReDim Preserve CountAmounts(CountAmounts.Length)
                                        CountAmounts(CountAmounts.Length - 1) = CDec(dtImportFileCountStock.Rows(r).Item("countamount"))

                                        ReDim Preserve UnitIDs(UnitIDs.Length)
                                        UnitIDs(UnitIDs.Length - 1) = CInt(dtImportFileCountStock.Rows(r).Item("unitlargeid"))
                                    Next
                                End If
                                ' The local copy is backed up and removed only after the details
                                ' are stored. A failure here leaves the file in place for another
                                ' try.
                                If POSInventoryPOROModule.POSInventoryPOROModule.StockCount_AddDocDetail(objDB, objCnn, docData.DocumentID, docData.DocumentShopID, MaterialIDs, BalanceAmounts, CountAmounts, UnitIDs, False, resultText) Then
                                    If ClsWebInventory.Documents.Document_GetFileFromFTP("ftp://" & ftp & "/", "IN-BUP/", FTPUser, FTPPassword, filename & ".txt", path, ClsWebInventory.Documents.FTPOption.Send, resultText) Then
                                        If Not ClsWebInventory.Documents.Document_GetFileFromFTP("ftp://" & ftp & "/", FTPPathRecv, FTPUser, FTPPassword, filename & ".txt", path, ClsWebInventory.Documents.FTPOption.Delete, resultText) Then
                                            ' A failed delete only raises an alert, and the local
                                            ' backup and redirect still follow.
                                            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Backup File count Stock fail.');", True)
                                        End If

                                    End If
                                    File.Copy(path + filename + ".txt", path + filename + Now.ToString("HHmmss", InvC) & "_Backup.txt")
                                    File.Delete(path + filename + ".txt")

                                    Response.Redirect("CountStockByAudit.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                                End If
                            End If
                        End If
                    Else
                        ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Download File count Stock fail.');", True)
                    End If
                End If
            Else
                ' Without FTP, the file must already sit in PathFileCountStock. In this branch,
                ' the local backup and delete happen right after the import, before the details
                ' are stored.
                If File.Exists(path + filename + ".txt") Then
                    If ClsWebInventory.Documents.Document_ImportFileCountStock(objDB, objCnn, path, filename, TableTemp, dtImportFileCountStock, resultText) Then
                        File.Copy(path + filename + ".txt", path + filename + Now.ToString("HHmmss", InvC) & "_Backup.txt")
                        File.Delete(path + filename + ".txt")

                        Dim MaterialIDs(-1) As Integer
                        Dim BalanceAmounts(-1) As Decimal
                        Dim CountAmounts(-1) As Decimal
                        Dim UnitIDs(-1) As Integer
                        If dtImportFileCountStock.Rows.Count > 0 Then
                            For r As Integer = 0 To dtImportFileCountStock.Rows.Count - 1
                                ReDim Preserve MaterialIDs(MaterialIDs.Length)
                                MaterialIDs(MaterialIDs.Length - 1) = CInt(dtImportFileCountStock.Rows(r).Item("materialid"))

                                ReDim Preserve BalanceAmounts(BalanceAmounts.Length)
                                BalanceAmounts(BalanceAmounts.Length - 1) = CDec(dtImportFileCountStock.Rows(r).Item("balanceamount"))

                                ReDim Preserve CountAmounts(CountAmounts.Length)
                                CountAmounts(CountAmounts.Length - 1) = CDec(dtImportFileCountStock.Rows(r).Item("countamount"))

                                ReDim Preserve UnitIDs(UnitIDs.Length)
                                UnitIDs(UnitIDs.Length - 1) = CInt(dtImportFileCountStock.Rows(r).Item("unitlargeid"))
                            Next
                        End If
                        If POSInventoryPOROModule.POSInventoryPOROModule.StockCount_AddDocDetail(objDB, objCnn, docData.DocumentID, docData.DocumentShopID, MaterialIDs, BalanceAmounts, CountAmounts, UnitIDs, False, resultText) Then
                            Response.Redirect("CountStockByAudit.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                        End If
                    End If
                Else
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! File Count Stock Not Found.');", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the count config file named CF_, shop code and yyMMdd into a table named CF, shop
    ''' code, underscore and yyMMdd. Both names use today's date rather than a document date. On
    ''' success, the file is copied to an HHmmss _Backup name and deleted.
    ''' </summary>
    Protected Sub btnLoadStockCountConfig_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoadStockCountConfig.ServerClick
        Dim path As String = ConfigurationSettings.AppSettings("PathFileCountStock")
        Dim filename As String = ""
        Dim ShopData As New ClsWebInventory.Shop_Data
        Dim TableTemp As String = ""
        ClsWebInventory.Shops.ShopInfo(objDB, objCnn, InvId, ShopData, resultText)
        filename = "CF_" & ShopData.ProductLevelCode & "_" & Now.Date.ToString("yyMMdd", InvC)
        TableTemp = "CF" & ShopData.ProductLevelCode & "_" & Now.Date.ToString("yyMMdd", InvC)
        Try
            ' A missing file, a failed import and an exception each give their own alert.
            If File.Exists(path + filename + ".txt") Then
                If ClsWebInventory.Documents.Document_ImportCountStockConfig(objDB, objCnn, path, filename, TableTemp, InvId, resultText) Then
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Config Count Stock Successfully.');", True)
                    File.Copy(path + filename + ".txt", path + filename + Now.ToString("HHmmss", InvC) & "_Backup.txt")
                    File.Delete(path + filename + ".txt")
                Else
                    ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! Config Count Stock Fail.');", True)
                End If
            Else
                ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('!! File Config Count Stock Not Found.');", True)
            End If
        Catch ex As Exception
            ' Apostrophes are removed so the message cannot end the JavaScript string literal
            ' early.
            ClientScript.RegisterStartupScript(Me.GetType, "myalert", "alert('" & ex.Message.Replace("'", "") & "');", True)
        End Try
    End Sub

End Class
