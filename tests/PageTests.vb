'The page's jobs over HTTP, as a signed-in user presses them.
Public Class PageTests
    ''' <summary>
    ''' One signed-in browser per test, made after Reset so that its sign-in and every page it opens
    ''' see the freshly loaded sample data.
    ''' </summary>
    Private ReadOnly b As Browser

    Public Sub New()
        Reset()
        b = New Browser()
    End Sub

    ''' <summary>
    ''' The same number is used as both StaffID and StaffRoleID, so Page(2) is staff 2 in role 2;
    ''' extra is appended after InvenID=1 as is.
    ''' </summary>
    Private Shared Function Page(Optional ByVal staff As Integer = 1, Optional ByVal extra As String = "") As String
        Return "CountStockByAudit.aspx?LangID=1&StaffID=" & staff & "&StaffRoleID=" & staff & "&InvenID=1" & extra
    End Function

    ''' <summary>
    ''' Opens an existing count document in shop 1 with Action=2, as the page's own redirect after
    ''' creating does.
    ''' </summary>
    Private Shared Function DocPage(ByVal docID As Integer, Optional ByVal staff As Integer = 1) As String
        Return Page(staff, "&Action=2&DocumentID=" & docID & "&DocumentShopID=1")
    End Function

    ''' <summary>
    ''' Takes only the opening button tag with that id and looks for "disabled" in it; a missing
    ''' button gives an empty match and therefore False.
    ''' </summary>
    Private Shared Function Disabled(ByVal html As String, ByVal buttonID As String) As Boolean
        Return Regex.Match(html, "<button[^>]*id=""" & buttonID & """[^>]*>").Value.Contains("disabled")
    End Function

    ''' <summary>
    ''' The non-greedy match runs from the left-aligned cell holding the code to the first
    ''' &lt;/tr&gt;, so the row must be on one line of HTML; no such row gives "".
    ''' </summary>
    Private Shared Function Line(ByVal html As String, ByVal code As String) As String
        Return Regex.Match(html, "<td style=""text-align:left;"">" & code & "</td>.*?</tr>").Value
    End Function

    'creates a count document and puts the auditor's counts on it through Download file
    Private Function CountedDocument(ByVal counts As String) As Integer
        ' The new document's id is read from the URL the create click redirects to.
        b.Click(Page(), "btnCreateDocument")
        Dim docID As Integer = CInt(Regex.Match(b.Url, "DocumentID=(\d+)").Groups(1).Value)
        ' The auditor's file is written into the FTP IN folder under the name the download looks
        ' for, CT_S01_ plus the day, before the download is pressed.
        File.WriteAllText(Path.Combine(FtpRoot, "IN", "CT_S01_" & Day & ".txt"), counts)
        b.Click(DocPage(docID), "btnDownloadFile")
        Return docID
    End Function

    <Fact>
    Public Sub OpenPage_ShowsTextsAndButtonsByRights()
        Dim html As String = b.Open(Page())
        Assert.Contains(">Create Document</button>", html)
        Assert.Contains("<span id=""lbd1""></span>", html)
        Assert.False(Disabled(html, "btnCreateDocument"))
        Assert.Contains("window.open('SearchDocument.aspx?RequestFormID=CountStockByAudit&DocumentTypeID=57", html)
        Dim clerk As New Browser("suda")
        ' Staff 2 may open the page but not create.
        Assert.True(Disabled(clerk.Open(Page(2)), "btnCreateDocument"))
        clerk.Open(Page(2).Replace("InvenID=1", "InvenID=2"))
        ' Staff 2 is sent to logout.aspx for an inventory outside its role.
        Assert.EndsWith("/logout.aspx", clerk.Url)
        ' A fresh clerk is needed because landing on logout.aspx by GET signed the last one out.
        clerk = New Browser("suda")
        clerk.Open(Page())
        ' Staff 2 is also sent away when the URL names staff 1.
        Assert.EndsWith("/logout.aspx", clerk.Url)
        Assert.Contains(">สร้างเอกสาร</button>", b.Open(Page().Replace("LangID=1", "LangID=2")))
        b.Open(Page().Replace("LangID=1&", ""))
        ' A URL without LangID is also sent away.
        Assert.EndsWith("/logout.aspx", b.Url)
        Dim stranger As New Browser("")
        stranger.Open(Page())
        Assert.EndsWith("/logout.aspx", stranger.Url)
    End Sub

    <Fact>
    Public Sub CreateDocument_ListsConfiguredMaterialsWithBalance()
        Dim html As String = b.Click(Page(), "btnCreateDocument")
        ' Creating redirects to the new document, which is number 1 in shop 1.
        Assert.Contains("Action=2&DocumentID=1&DocumentShopID=1", b.Url)
        Assert.Contains("<span id=""lbd1"">Saved</span>", html)
        Assert.Contains("<span id=""lbd3"">57-00001</span>", html)
        Assert.Contains("Created by: </span><span>Somchai  Jaidee", html)
        ' M001 starts with balance 10 and count 0, so its difference is 0 - 10 = -10, shown in
        ' red.
        Assert.Contains(">10.00</td><td style=""text-align:center;color:red;"">0.00</td><td style=""text-align:center;color:red;"">-10.00</td>", Line(html, "M001"))
        ' One row per material configured for shop 1 in the sample.
        Assert.Equal(3, Regex.Matches(html, "class=""row1""").Count)
        Assert.Equal("Count Stock By Audit", Scalar("SELECT documentnote FROM document WHERE documentid=1 AND documenttypeid=57 AND documentstatus=1"))
        ' Creating also fills the day's temp table S01_<Day> with those three materials.
        Assert.Equal(3L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM `S01_" & Day & "`")))
        ' Pressing create again on the open document shows 57-00001 again, and only one document
        ' row exists afterwards.
        Assert.Contains("<span id=""lbd3"">57-00001</span>", b.Click(DocPage(1), "btnCreateDocument"))
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM document")))
    End Sub

    <Fact>
    Public Sub CreateDocument_RefusesWithoutOpeningStockOrConfig()
        Execute("DELETE FROM stockcountconfig WHERE shopid=1")
        ' Without count config for the shop, creating stops with this alert.
        Assert.Contains("alert('!!Please Count Stock config.');", b.Click(Page(), "btnCreateDocument"))
        Execute("DELETE FROM stockopening")
        ' With both config and opening stock missing, the opening-stock alert is the one shown, so
        ' that check wins.
        Assert.Contains("alert('!! You need to close stock of last month and then count this stock of this month.');", b.Click(Page(), "btnCreateDocument"))
        Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM document")))
    End Sub

    <Fact>
    Public Sub UploadFile_SendsBalanceFileToFtp()
        b.Click(Page(), "btnCreateDocument")
        Assert.Contains("alert('Upload File Balance Stock To Server Success.');", b.Click(DocPage(1), "btnUploadFile"))
        ' Each line of the balance file is code, balance, count, with four decimals.
        Assert.Equal({"M001,10.0000,0.0000", "M002,20.0000,0.0000", "M003,30.0000,0.0000"}, File.ReadAllLines(Path.Combine(FtpRoot, "OUT", "BL_S01_" & Day & ".txt")))
        ' A backup copy with a _Backup suffix stays in the local folder, and the plain local file
        ' is gone.
        Assert.Single(Directory.GetFiles(Files, "BL_S01_" & Day & "*_Backup.txt"))
        Assert.False(File.Exists(Files & "BL_S01_" & Day & ".txt"))
    End Sub

    <Fact>
    Public Sub DownloadFile_PutsCountsOnTheLines()
        b.Click(Page(), "btnCreateDocument")
        Assert.Contains("alert('!! Download File count Stock fail.');", b.Click(DocPage(1), "btnDownloadFile"))
        ' Each line of the count file is code, balance, count; M003 is left out and keeps its
        ' count.
        File.WriteAllText(Path.Combine(FtpRoot, "IN", "CT_S01_" & Day & ".txt"), "M001,10,12" & vbLf & "M002,20,15" & vbLf)
        Dim html As String = b.Click(DocPage(1), "btnDownloadFile")
        ' Count 12 against balance 10 gives +2, shown in blue.
        Assert.Contains(">12.00</td><td style=""text-align:center;color:blue;"">2.00</td>", Line(html, "M001"))
        ' Count 15 against balance 20 gives -5, shown in red.
        Assert.Contains(">15.00</td><td style=""text-align:center;color:red;"">-5.00</td>", Line(html, "M002"))
        ' After reading, the file is moved from IN to IN-BUP.
        Assert.False(File.Exists(Path.Combine(FtpRoot, "IN", "CT_S01_" & Day & ".txt")))
        Assert.True(File.Exists(Path.Combine(FtpRoot, "IN-BUP", "CT_S01_" & Day & ".txt")))
    End Sub

    <Fact>
    Public Sub Approve_MakesAdjustDocumentsAndBalancesFollowTheCount()
        ' M001 is 2 over its balance, M002 is 5 under, and M003 matches.
        Dim docID As Integer = CountedDocument("M001,10,12" & vbLf & "M002,20,15" & vbLf & "M003,30,30" & vbLf)
        Assert.True(Disabled(New Browser("suda").Open(DocPage(docID, 2)), "btnAppove"))
        ' The trigger nulls the id of any type 59 document, so that insert fails partway through
        ' approving.
        Execute("CREATE TRIGGER refuse BEFORE INSERT ON document FOR EACH ROW SET NEW.documentid = IF(NEW.documenttypeid=59, NULL, NEW.documentid)")
        Assert.Contains("alert('!! Approve Document Fail.');", b.Click(DocPage(docID), "btnAppove"))
        ' After the failure only the count document is left, still status 1, so the type 58
        ' document made before it did not survive either.
        Assert.Equal("57:1", Scalar("SELECT GROUP_CONCAT(documenttypeid, ':', documentstatus) FROM document"))
        Execute("DROP TRIGGER refuse")
        Dim html As String = b.Click(DocPage(docID), "btnAppove")
        Assert.Contains("<span id=""lbd1"">Approved</span>", html)
        Assert.Contains("Approve by: </span><span>Somchai  Jaidee", html)
        ' The type 58 document carries the 2 that M001 is over, 12 - 10.
        Assert.Equal("1:2.0000", Scalar("SELECT GROUP_CONCAT(d.materialid, ':', d.amount) FROM document h JOIN docdetail d USING (documentid, shopid) WHERE h.documenttypeid=58 AND h.documentstatus=2 AND h.documentidref=@p0 AND h.docidrefshopid=1", docID))
        ' The type 59 document carries M002's shortfall as a positive 5, 20 - 15; M003 has no
        ' difference and appears in neither.
        Assert.Equal("2:5.0000", Scalar("SELECT GROUP_CONCAT(d.materialid, ':', d.amount) FROM document h JOIN docdetail d USING (documentid, shopid) WHERE h.documenttypeid=59 AND h.documentstatus=2 AND h.documentidref=@p0 AND h.docidrefshopid=1", docID))
        ' Approving drops the day's temp table.
        Assert.Null(Scalar("SHOW TABLES LIKE 'S01_" & Day & "'"))
        html = b.Click(DocPage(docID), "btnCreateDocument")
        ' A new document starts from the counted balances: 12 for M001 and 15 for M002.
        Assert.StartsWith("<td style=""text-align:left;"">M001</td> <td style=""text-align:left;"">Rice 5 kg</td><td style=""text-align:center;"">12.00", Line(html, "M001"))
        Assert.Contains(">15.00</td>", Line(html, "M002"))
    End Sub

    <Fact>
    Public Sub Cancel_CancelsReferringDocumentsAndTheirStock()
        Dim docID As Integer = CountedDocument("M001,10,12" & vbLf & "M002,20,15" & vbLf)
        b.Click(DocPage(docID), "btnAppove")
        ' Staff 2 cannot cancel.
        Assert.True(Disabled(New Browser("suda").Open(DocPage(docID, 2)), "btnCancelDocment"))
        Dim html As String = b.Click(DocPage(docID), "btnCancelDocment")
        Assert.Contains("<span id=""lbd1"">Cancelled</span>", html)
        Assert.Contains("Cancel by: </span><span>Somchai  Jaidee", html)
        ' Cancelling sets status 99 on the count document and on both adjustment documents that
        ' refer to it.
        Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM document WHERE documentstatus<>99")))
        html = b.Click(DocPage(docID), "btnCreateDocument")
        ' With the adjustments cancelled, the balances go back to 10 and 20.
        Assert.Contains(">10.00</td>", Line(html, "M001"))
        Assert.Contains(">20.00</td>", Line(html, "M002"))
    End Sub

    <Fact>
    Public Sub LoadStockCountConfig_ReplacesTheInventorysMaterials()
        ' Without a CF file in the local folder, the load stops with this alert.
        Assert.Contains("alert('!! File Config Count Stock Not Found.');", b.Click(Page(), "btnLoadStockCountConfig"))
        File.WriteAllText(Files & "CF_S01_" & Day & ".txt", "M002" & vbLf & "M004" & vbLf)
        Assert.Contains("alert('!! Config Count Stock Successfully.');", b.Click(Page(), "btnLoadStockCountConfig"))
        ' Shop 1's rows become exactly M002 and M004, while shop 2's rows (materials 1 and 4)
        ' stay.
        Assert.Equal("1:2,1:4,2:1,2:4", Scalar("SELECT GROUP_CONCAT(shopid, ':', materialid ORDER BY shopid, materialid) FROM stockcountconfig"))
        Assert.False(File.Exists(Files & "CF_S01_" & Day & ".txt"))
        ' The loaded file is renamed to a _Backup copy.
        Assert.Single(Directory.GetFiles(Files, "CF_S01_" & Day & "*_Backup.txt"))
        Dim html As String = b.Click(Page(), "btnCreateDocument")
        ' A new document lists only the new config, in code order.
        Assert.Equal({"M002", "M004"}, Regex.Matches(html, "<td style=""text-align:left;"">(M\d+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub SearchDocument_ListsTheInventorysDocumentsAndOpensOne()
        ' Three type 57 documents in shop 1 with statuses 1, 2 and 99, one type 58 in shop 1, and
        ' one type 57 in shop 2.
        Execute("INSERT INTO document (documentid, shopid, documenttypeid, documentnumber, documentdate, documentstatus) VALUES " &
                "(1, 1, 57, '57-00001', CURDATE(), 1), (2, 1, 57, '57-00002', CURDATE(), 2), (3, 1, 57, '57-00003', CURDATE(), 99), (4, 1, 58, '58-00004', CURDATE(), 2), (1, 2, 57, 'OTHER-1', CURDATE(), 1)")
        Dim html As String = b.Open("SearchDocument.aspx?RequestFormID=CountStockByAudit&DocumentTypeID=57&DocumentID=0&DocumentShopID=0&LangID=1&StaffID=1&StaffRoleID=1&InvenID=1")
        Dim rows = Regex.Matches(html, "<a href=""([^""]+)""[^>]*>([^<]+)</a></td><td>[^<]+</td><td>([^<]+)</td>").Cast(Of Match).ToList()
        ' Only shop 1's type 57 documents are listed, highest number first, with the status names
        ' Saved, Approved and Cancelled.
        Assert.Equal({"57-00003 Cancelled", "57-00002 Approved", "57-00001 Saved"}, rows.Select(Function(m) m.Groups(2).Value & " " & m.Groups(3).Value))
        Dim link As String = Web.HttpUtility.HtmlDecode(rows(2).Groups(1).Value)
        ' The link carries the document, zero old ids, and the caller's language, staff, role and
        ' inventory.
        Assert.Equal("CountStockByAudit.aspx?Action=2&DocumentID=1&DocumentShopID=1&OldDocumentID=0&OldDocumentShopID=0&LangID=1&StaffID=1&StaffRoleID=1&InvenID=1", link)
        Assert.Contains("<span id=""lbd3"">57-00001</span>", b.Open(link))
        ' The plain page, without DocumentID, also shows 57-00001.
        Assert.Contains("<span id=""lbd3"">57-00001</span>", b.Open(Page()))
    End Sub
End Class
