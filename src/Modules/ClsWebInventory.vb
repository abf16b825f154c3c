Namespace ClsWebInventory

    ''' <summary>
    ''' One row of the productlevel table; its ProductLevelID is the value the rest of this code
    ''' passes as invID or shopid, and the search page checks the InvenID query value against it.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelCode As String = ""
        Public ProductLevelName As String = ""
    End Class

    ''' <summary>
    ''' Filled by Staffs.StaffInfo; the search page compares LoginName with the signed-in user name
    ''' and StaffRoleID with the StaffRoleID query value.
    ''' </summary>
    Public Class Staff_Data
        Public StaffFirstName As String
        Public StaffLastName As String
        Public StaffRoleID As Integer
        Public LoginName As String
    End Class

    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    ''' <summary>
    ''' One material of a stock count as held in the temporary count table; DiffAmount is not stored
    ''' but computed as CountAmount minus BalanceAmount, so a balance of 10 and a count of 8 gives
    ''' -2.
    ''' </summary>
    Public Class FileTemplateForImportExportStockCount
        Public MaterialID As Integer
        Public MaterialCode As String
        Public BalanceAmount As Decimal
        Public CountAmount As Decimal
        Public DiffAmount As Decimal
        Public UnitLargeID As Integer
    End Class

    Public Class Shops
        ''' <summary>
        ''' The trailing space lets callers append a JOIN or WHERE clause straight onto this text.
        ''' </summary>
        Private Const ShopSelect As String = "SELECT p.productlevelid, p.productlevelcode, p.productlevelname FROM productlevel p "

        ''' <summary>
        ''' Maps rows by column name; CInt and CStr throw on DBNull, so id, code and name must all
        ''' be non-null for the conversion to succeed.
        ''' </summary>
        Private Shared Function ToShops(ByVal dt As DataTable) As List(Of Shop_Data)
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New Shop_Data With {.ProductLevelID = CInt(r("productlevelid")), .ProductLevelCode = CStr(r("productlevelcode")), .ProductLevelName = CStr(r("productlevelname"))}).ToList()
        End Function

        'Inventory ที่ role นี้ใช้งานได้
        Public Shared Function InventoryDefault(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef lsShop As List(Of Shop_Data), ByRef resultText As String) As Boolean
            ' Only inventories linked to the role through staffroleinventory are returned, sorted
            ' by id, so the first item has the lowest id; @p0 binds staffRoleID through CDBUtil.
            lsShop = ToShops(objDB.List(ShopSelect & "INNER JOIN staffroleinventory r ON r.productlevelid=p.productlevelid WHERE r.staffroleid=@p0 ORDER BY p.productlevelid", objCnn, staffRoleID))
            ' lsShop is replaced with a list even when it is empty, so callers never receive
            ' Nothing from a completed call.
            If lsShop.Count = 0 Then resultText = "No inventory for this staff role."
            Return lsShop.Count > 0
        End Function

        Public Shared Function GetInventoryView(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            Dim lsShop As New List(Of Shop_Data)
            ' The returned flag and message are discarded; lsShop is filled through the ByRef
            ' argument, so a role without inventories yields an empty list rather than an error.
            InventoryDefault(objDB, objCnn, staffRoleID, lsShop, "")
            Return lsShop
        End Function

        Public Shared Function ShopInfo(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByRef shopData As Shop_Data, ByRef resultText As String) As Boolean
            ' shopData is left as it was when no row matches; when rows do match, only the first
            ' one is used.
            Dim ls As List(Of Shop_Data) = ToShops(objDB.List(ShopSelect & "WHERE p.productlevelid=@p0", objCnn, invID))
            If ls.Count = 0 Then
                resultText = "Inventory not found."
                Return False
            End If
            shopData = ls(0)
            Return True
        End Function

        'ปลดการจองเอกสารประเภทนี้ของ staff
        Public Shared Sub ClearCurrentStaffAccessDocument(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal documentTypeID As Integer)
            ' No shopid filter, so the staff member's lock is cleared on every document of this
            ' type in every inventory; 0 is the unlocked value that LoadDocumentDetail overwrites
            ' with a staff id.
            objDB.sqlExecute("UPDATE document SET currentaccessstaff=0 WHERE currentaccessstaff=@p0 AND documenttypeid=@p1", objCnn, staffID, documentTypeID)
        End Sub
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staff As Staff_Data, ByRef resultText As String) As Boolean
            Dim dt As DataTable = objDB.List("SELECT stafffirstname, stafflastname, staffroleid, loginname FROM staffs WHERE staffid=@p0", objCnn, staffID)
            If dt.Rows.Count = 0 Then
                resultText = "Staff not found."
                Return False
            End If
            staff = New Staff_Data With {.StaffFirstName = CStr(dt.Rows(0)("stafffirstname")), .StaffLastName = CStr(dt.Rows(0)("stafflastname")),
                .StaffRoleID = CInt(dt.Rows(0)("staffroleid")), .LoginName = CStr(dt.Rows(0)("loginname"))}
            Return True
        End Function
    End Class

    Public Class Documents
        ''' <summary>
        ''' Chooses the FTP command that Document_GetFileFromFTP issues and whether it reads or
        ''' writes the local file.
        ''' </summary>
        Public Enum FTPOption
            Send
            Download
            Delete
        End Enum

        ''' <summary>
        ''' Chooses which sign of difference Document_GetMaterailForCreateDocumentAddReduce keeps:
        ''' Adj keeps positive, Reduce keeps negative.
        ''' </summary>
        Public Enum SearchMaterailFor
            Adj
            Reduce
        End Enum

        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' These codes match what the document module writes: 0 on creation, 1 on save, 2 on
            ' approval, 99 on cancellation.
            Dim values() As Integer = {0, 1, 2, 99}
            ' langID 2 selects the first name set; any other langID falls back to English.
            Dim names() As String = If(langID = 2, {"สร้างเอกสาร", "บันทึกแล้ว", "อนุมัติแล้ว", "ยกเลิก"}, {"Created", "Saved", "Approved", "Cancelled"})
            ' The indexed Select pairs each code with the name at the same position, so both
            ' arrays must keep equal length and order; 99 is at index 3 and gets "Cancelled".
            Return values.Select(Function(v, i) New ListItem_Data With {.Value = v, .Text = names(i)}).ToList()
        End Function

        'เอกสารประเภทนี้ของ inventory ใหม่สุดก่อน
        Public Shared Function SearchDocument(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal documentTypeID As Integer) As DataTable
            ' The search page reads exactly these columns; documents sharing a date are ordered by
            ' the higher id first.
            Return objDB.List("SELECT documentid, shopid, documentnumber, documentdate, documentstatus FROM document WHERE shopid=@p0 AND documenttypeid=@p1 ORDER BY documentdate DESC, documentid DESC", objCnn, invID, documentTypeID)
        End Function

        'มียอดยกมาต้นเดือนของ inventory แล้วหรือไม่
        Public Shared Function Document_CheckInitailStock(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As Date, ByVal invID As Integer) As Boolean
            ' The time of day is dropped from startDate before comparing. COUNT(*) always yields
            ' one row, so Rows(0)(0) exists even when no opening balance is stored.
            Return CInt(objDB.List("SELECT COUNT(*) FROM stockopening WHERE shopid=@p0 AND stockdate=@p1", objCnn, invID, startDate.Date).Rows(0)(0)) > 0
        End Function

        ''' <summary>
        ''' The later count methods all read this work table by name, so it must be built here
        ''' first. dtStock needs materialid, materialcode, balanceamount and unitlargeid columns,
        ''' which OtherStockCountViewDetail provides. On failure False is returned, dtResult is left
        ''' unchanged and no message is given.
        ''' </summary>
        Public Shared Function Document_CreateTempCountStock(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal dtStock As DataTable, ByVal tableTemp As String, ByRef dtResult As DataTable) As Boolean
            Try
                ' Dropping first lets the same name be reused; without it, CREATE TABLE would fail
                ' when a previous run left the table behind.
                objDB.sqlExecute("DROP TABLE IF EXISTS `" & tableTemp & "`", objCnn)
                ' materialid is the key, so a material repeated in dtStock makes an INSERT throw
                ' and the method returns False with the table partly filled. countamount starts at
                ' 0 for every row.
                objDB.sqlExecute("CREATE TABLE `" & tableTemp & "` (materialid INT PRIMARY KEY, materialcode VARCHAR(50) NOT NULL, balanceamount DECIMAL(18,4) NOT NULL, countamount DECIMAL(18,4) NOT NULL DEFAULT 0, unitlargeid INT NOT NULL)", objCnn)
                For Each r As DataRow In dtStock.Rows
                    objDB.sqlExecute("INSERT INTO `" & tableTemp & "` (materialid, materialcode, balanceamount, unitlargeid) VALUES (@p0, @p1, @p2, @p3)", objCnn, r("materialid"), r("materialcode"), r("balanceamount"), r("unitlargeid"))
                Next
                dtResult = TempCountStock(objDB, objCnn, tableTemp)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The shared reader of the work table; sorting by materialcode gives export, import and
        ''' display the same row order.
        ''' </summary>
        Private Shared Function TempCountStock(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableTemp As String) As DataTable
            Return objDB.List("SELECT materialid, materialcode, balanceamount, countamount, unitlargeid FROM `" & tableTemp & "` ORDER BY materialcode", objCnn)
        End Function

        'ไฟล์ยอดคงเหลือ: MaterialCode,BalanceAmount,CountAmount หนึ่งบรรทัดต่อสินค้า
        Public Shared Function Document_ExportBalanceCountStock(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal path As String, ByVal fileName As String, ByVal tableTemp As String, ByRef resultText As String) As Boolean
            Try
                ' InvariantCulture writes decimals with a point and no locale separators, matching
                ' the InvariantCulture parse in Document_ImportFileCountStock. A code containing a
                ' comma would shift the fields when the file is split on import.
                Dim lines = TempCountStock(objDB, objCnn, tableTemp).Rows.Cast(Of DataRow).Select(Function(r) String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", r("materialcode"), r("balanceamount"), r("countamount")))
                ' path and fileName are joined with no separator, so path must end with one;
                ' ".txt" is appended and an existing file is overwritten.
                File.WriteAllLines(path & fileName & ".txt", lines)
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        'อ่านจำนวนนับ (ช่องที่ 3) ตาม MaterialCode ลงตาราง temp; รหัสที่ไม่มีในตารางถูกข้าม, จำนวนที่ไม่ใช่ตัวเลขทำให้ไม่นำเข้าทั้งไฟล์
        Public Shared Function Document_ImportFileCountStock(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal path As String, ByVal fileName As String, ByVal tableTemp As String, ByRef dtImport As DataTable, ByRef resultText As String) As Boolean
            Try
                ' Every line is validated before any UPDATE runs, so a bad line leaves the table
                ' untouched. When a code appears twice, the later line overwrites the earlier one
                ' in this dictionary.
                Dim counts As New Dictionary(Of String, Decimal)
                For Each line As String In File.ReadAllLines(path & fileName & ".txt")
                    If line.Trim = "" Then Continue For
                    Dim fields() As String = line.Split(","c)
                    Dim count As Decimal
                    ' Only the third field is read; the balance in field two is ignored. " 12.5 "
                    ' parses to 12.5, while a line with fewer than three fields or a text value
                    ' stops the whole import.
                    If fields.Length < 3 OrElse Not Decimal.TryParse(fields(2).Trim, NumberStyles.Number, CultureInfo.InvariantCulture, count) Then
                        resultText = "Count amount is not a number: " & line
                        Return False
                    End If
                    ' The code is trimmed so it matches the trimmed codes written by the export.
                    counts(fields(0).Trim) = count
                Next
                For Each c As KeyValuePair(Of String, Decimal) In counts
                    ' Materials not listed in the file keep their current countamount, which is 0
                    ' for a freshly built table.
                    objDB.sqlExecute("UPDATE `" & tableTemp & "` SET countamount=@p0 WHERE materialcode=@p1", objCnn, c.Value, c.Key)
                Next
                dtImport = TempCountStock(objDB, objCnn, tableTemp)
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        'ไฟล์ตั้งค่า: MaterialCode หนึ่งบรรทัดต่อสินค้า แทนที่รายการสินค้าที่ต้องนับของ inventory
        Public Shared Function Document_ImportCountStockConfig(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal path As String, ByVal fileName As String, ByVal tableTemp As String, ByVal invID As Integer, ByRef resultText As String) As Boolean
            Try
                objDB.sqlExecute("DROP TABLE IF EXISTS `" & tableTemp & "`", objCnn)
                objDB.sqlExecute("CREATE TABLE `" & tableTemp & "` (materialcode VARCHAR(50) NOT NULL)", objCnn)
                For Each line As String In File.ReadAllLines(path & fileName & ".txt")
                    ' Lines are trimmed and blank ones skipped; duplicate codes are allowed in
                    ' staging.
                    If line.Trim <> "" Then objDB.sqlExecute("INSERT INTO `" & tableTemp & "` (materialcode) VALUES (@p0)", objCnn, line.Trim)
                Next
                ' The steps are not wrapped in a transaction here, so a failure after this delete
                ' returns False with the inventory's old list already removed.
                objDB.sqlExecute("DELETE FROM stockcountconfig WHERE shopid=@p0", objCnn, invID)
                ' The INNER JOIN leaves out codes that have no row in materials; INSERT IGNORE
                ' lets a row that hits a key conflict be skipped instead of failing the statement.
                objDB.sqlExecute("INSERT IGNORE INTO stockcountconfig (shopid, materialid) SELECT @p0, m.materialid FROM `" & tableTemp & "` t INNER JOIN materials m ON m.materialcode=t.materialcode", objCnn, invID)
                ' This drop is skipped when an earlier step throws; the next call's DROP IF EXISTS
                ' clears any table left behind.
                objDB.sqlExecute("DROP TABLE `" & tableTemp & "`", objCnn)
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        'Send: localPath & fileName ไปที่ ftpUrl & remotePath & fileName, Download: กลับกัน, Delete: ลบไฟล์บน server
        Public Shared Function Document_GetFileFromFTP(ByVal ftpUrl As String, ByVal remotePath As String, ByVal userName As String, ByVal password As String, ByVal fileName As String, ByVal localPath As String, ByVal mode As FTPOption, ByRef resultText As String) As Boolean
            Try
                Dim request As Net.FtpWebRequest = CType(Net.WebRequest.Create(ftpUrl & remotePath & fileName), Net.FtpWebRequest)
                request.Credentials = New Net.NetworkCredential(userName, password)
                Select Case mode
                    Case FTPOption.Send
                        ' The whole local file is read into memory before the upload starts.
                        Dim data() As Byte = File.ReadAllBytes(localPath & fileName)
                        request.Method = Net.WebRequestMethods.Ftp.UploadFile
                        Using s As Stream = request.GetRequestStream()
                            s.Write(data, 0, data.Length)
                        End Using
                    Case FTPOption.Download
                        request.Method = Net.WebRequestMethods.Ftp.DownloadFile
                    Case FTPOption.Delete
                        request.Method = Net.WebRequestMethods.Ftp.DeleteFile
                End Select
                ' GetResponse carries out the command in every mode; for Send it completes the
                ' upload, and disposing the response closes it.
                Using response As Net.WebResponse = request.GetResponse()
                    If mode = FTPOption.Download Then
                        ' File.Create overwrites any existing local file; a copy that fails midway
                        ' leaves a partial file behind.
                        Using fs As FileStream = File.Create(localPath & fileName)
                            response.GetResponseStream().CopyTo(fs)
                        End Using
                    End If
                End Using
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        'Adj: สินค้าที่นับได้มากกว่ายอดคงเหลือ, Reduce: น้อยกว่า; DiffAmount = จำนวนนับ - ยอดคงเหลือ
        Public Shared Function Document_GetMaterailForCreateDocumentAddReduce(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableTemp As String, ByVal mode As SearchMaterailFor, ByRef resultText As String) As List(Of FileTemplateForImportExportStockCount)
            ' On an exception the items collected so far are returned, with the message in
            ' resultText, so callers must check resultText rather than rely on an empty list.
            Dim ls As New List(Of FileTemplateForImportExportStockCount)
            Try
                For Each r As DataRow In TempCountStock(objDB, objCnn, tableTemp).Rows
                    Dim item As New FileTemplateForImportExportStockCount With {.MaterialID = CInt(r("materialid")), .MaterialCode = CStr(r("materialcode")), .BalanceAmount = CDec(r("balanceamount")), .CountAmount = CDec(r("countamount")), .UnitLargeID = CInt(r("unitlargeid"))}
                    ' With a balance of 10, a count of 12 gives +2 and is kept for Adj, while a
                    ' count of 7 gives -3 and is kept for Reduce. Equal amounts give 0 and appear
                    ' in neither list.
                    item.DiffAmount = item.CountAmount - item.BalanceAmount
                    If (mode = SearchMaterailFor.Adj AndAlso item.DiffAmount > 0) OrElse (mode = SearchMaterailFor.Reduce AndAlso item.DiffAmount < 0) Then ls.Add(item)
                Next
            Catch ex As Exception
                resultText = ex.Message
            End Try
            Return ls
        End Function
    End Class

End Namespace
