Namespace POSInventoryPOROModule

    ''' <summary>
    ''' One docdetail line joined with its material's code and name and its unit name.
    ''' </summary>
    Public Class DocDetail_Data
        Public MaterialID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        Public Amount As Decimal
        Public DiscountPercent As Decimal 'เอกสารตรวจนับ: ยอดคงเหลือ
        Public UnitLargeID As Integer
        Public UnitName As String
    End Class

    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentTypeID As Integer
        Public DocumentNumber As String = ""
        Public DocumentDate As Date
        ''' <summary>
        ''' -1 marks a document not yet created or loaded and is not one of the codes in
        ''' Documents.Status.
        ''' </summary>
        Public DocumentStatus As Integer = -1
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        Public DocDetailList As New List(Of DocDetail_Data)
    End Class

    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String
        Public DefaultPrice As Decimal
        Public IsDefault As Boolean
    End Class

    ''' <summary>
    ''' Bound at construction to one staff member, connection and default inventory; the stored
    ''' staffID is stamped on every insert, save, lock, approval and cancellation below.
    ''' </summary>
    Public Class POSInventoryPOROModule
        Private objDB As POSMySQL.POSControl.CDBUtil
        Private objCnn As MySqlConnection
        Private staffID As Integer
        Private invID As Integer
        Private langID As Integer
        Public StaffCanPODocument As Boolean
        Public StaffCanApproveDocument As Boolean
        Public StaffCanCancelDocument As Boolean

        Public Sub New(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            Me.invID = invID
            Me.langID = langID
            ' When the staff row or its role is missing, all three permission flags stay False.
            Dim dt As DataTable = objDB.List("SELECT r.canpodocument, r.canapprovedocument, r.cancanceldocument FROM staffs s INNER JOIN staffrole r ON r.staffroleid=s.staffroleid WHERE s.staffid=@p0", objCnn, staffID)
            If dt.Rows.Count > 0 Then
                StaffCanPODocument = CBool(dt.Rows(0)("canpodocument"))
                StaffCanApproveDocument = CBool(dt.Rows(0)("canapprovedocument"))
                StaffCanCancelDocument = CBool(dt.Rows(0)("cancanceldocument"))
            End If
        End Sub

        Public Function NewPODirectRODocument(ByVal documentTypeID As Integer, ByVal invID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Try
                ' The next id is counted per shop: a highest id of 41 gives 42, and a shop with no
                ' documents gives 1. Ids therefore start at 1, which is why an old id of 0 in
                ' LoadDocumentDetail matches nothing.
                Dim docID As Integer = CInt(objDB.List("SELECT IFNULL(MAX(documentid),0)+1 FROM document WHERE shopid=@p0", objCnn, invID).Rows(0)(0))
                ' A new document starts at status 0 with the database's CURDATE as its date and no
                ' document number yet.
                objDB.sqlExecute("INSERT INTO document (documentid, shopid, documenttypeid, documentdate, documentstatus, insertstaffid, insertdate) VALUES (@p0, @p1, @p2, CURDATE(), 0, @p3, NOW())", objCnn, docID, invID, documentTypeID, staffID)
                docData = New Document_Data With {.DocumentID = docID, .DocumentShopID = invID, .DocumentTypeID = documentTypeID, .DocumentDate = Today, .DocumentStatus = 0, .InsertStaffID = staffID}
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function SaveDirectRODocumentDataIntoDB(ByRef docData As Document_Data, ByVal invID As Integer, ByVal documentDate As Date, ByVal vendorID As Integer, ByVal vendorShopID As Integer, ByVal termOfPayment As Integer, ByVal note As String, ByVal invoiceNo As String, ByRef resultText As String) As Boolean
            Try
                ' The type id, a dash and the id padded to five digits, so type 3 and id 42 give
                ' "3-00042"; ids above 99999 simply get more digits.
                Dim number As String = docData.DocumentTypeID & "-" & docData.DocumentID.ToString("00000")
                ' The row is chosen by the ids held in docData and moves to status 1 whatever its
                ' stored status was.
                objDB.sqlExecute("UPDATE document SET documentdate=@p0, documentnote=@p1, invoiceref=@p2, documentnumber=@p3, updatestaffid=@p4, updatedate=NOW(), documentstatus=1 WHERE documentid=@p5 AND shopid=@p6", objCnn, documentDate.Date, note, invoiceNo, number, staffID, docData.DocumentID, docData.DocumentShopID)
                ' Mirrors the database change into docData so the caller sees the saved state
                ' without reloading.
                docData.DocumentDate = documentDate.Date
                docData.DocumentNumber = number
                docData.UpdateStaffID = staffID
                docData.DocumentStatus = 1
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function SaveROFromTransferDocumentDataIntoDB(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal note As String, ByVal invoiceNo As String, ByRef resultText As String) As Boolean
            ' Reuses the direct save with the document's own shop and zero for vendor, vendor shop
            ' and payment term.
            Return SaveDirectRODocumentDataIntoDB(docData, docData.DocumentShopID, documentDate, 0, 0, 0, note, invoiceNo, resultText)
        End Function

        'โหลดเอกสารและรายการ แล้วจองเอกสารนี้ให้ staff คนนี้ (ปลดการจองเอกสารเก่า)
        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal lockDocument As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Try
                Dim dt As DataTable = objDB.List("SELECT * FROM document WHERE documentid=@p0 AND shopid=@p1", objCnn, documentID, shopID)
                If dt.Rows.Count = 0 Then
                    resultText = "Document not found."
                    Return False
                End If
                ' The old lock is released only if this staff member holds it; passing 0, 0
                ' releases nothing. Releasing before claiming means reopening the same document
                ' ends with it still locked.
                objDB.sqlExecute("UPDATE document SET currentaccessstaff=0 WHERE documentid=@p0 AND shopid=@p1 AND currentaccessstaff=@p2", objCnn, oldDocumentID, oldShopID, staffID)
                ' The lock is assigned to this staff member whatever it held before.
                objDB.sqlExecute("UPDATE document SET currentaccessstaff=@p2 WHERE documentid=@p0 AND shopid=@p1", objCnn, documentID, shopID, staffID)
                Dim r As DataRow = dt.Rows(0)
                ' Every column read here goes through CInt, CStr or CDate, so a NULL in any of
                ' them throws and the method returns False after the lock has already changed.
                docData = New Document_Data With {.DocumentID = documentID, .DocumentShopID = shopID, .DocumentTypeID = CInt(r("documenttypeid")),
                    .DocumentNumber = CStr(r("documentnumber")), .DocumentDate = CDate(r("documentdate")), .DocumentStatus = CInt(r("documentstatus")),
                    .InsertStaffID = CInt(r("insertstaffid")), .UpdateStaffID = CInt(r("updatestaffid")), .ApproveDocStaffID = CInt(r("approvestaffid")), .CancelStaffID = CInt(r("cancelstaffid"))}
                ' The INNER JOIN on materials leaves out lines whose material row is missing; the
                ' LEFT JOIN gives an empty unit name when no unit matches.
                For Each d As DataRow In objDB.List("SELECT d.materialid, m.materialcode, m.materialname, d.amount, d.discountpercent, d.unitlargeid, IFNULL(u.unitlargename,'') AS unitname FROM docdetail d INNER JOIN materials m ON m.materialid=d.materialid LEFT JOIN unitlarge u ON u.unitlargeid=d.unitlargeid WHERE d.documentid=@p0 AND d.shopid=@p1 ORDER BY m.materialcode", objCnn, documentID, shopID).Rows
                    docData.DocDetailList.Add(New DocDetail_Data With {.MaterialID = CInt(d("materialid")), .MaterialCode = CStr(d("materialcode")), .MaterialName = CStr(d("materialname")),
                        .Amount = CDec(d("amount")), .DiscountPercent = CDec(d("discountpercent")), .UnitLargeID = CInt(d("unitlargeid")), .UnitName = CStr(d("unitname"))})
                Next
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        'เอกสารที่ยังเปิดอยู่ (สถานะ 0, 1) ที่ staff คนนี้จองไว้
        Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef foundDocument As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Try
                ' The lookup uses the staffID argument and the constructor's inventory, while
                ' LoadDocumentDetail later locks the document for the constructor's staff; DESC
                ' with LIMIT 1 picks the newest matching document.
                Dim dt As DataTable = objDB.List("SELECT documentid FROM document WHERE shopid=@p0 AND documenttypeid=@p1 AND currentaccessstaff=@p2 AND documentstatus IN (0,1) ORDER BY documentid DESC LIMIT 1", objCnn, invID, documentTypeID, staffID)
                ' The method returns True whether or not a document was found; foundDocument tells
                ' the two cases apart.
                foundDocument = dt.Rows.Count > 0
                If foundDocument Then Return LoadDocumentDetail(CInt(dt.Rows(0)("documentid")), invID, False, 0, 0, docData, resultText)
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Try
                ' The permission flags set by the constructor are not consulted here; the update
                ' matches by key alone.
                objDB.sqlExecute("UPDATE document SET documentstatus=2, approvestaffid=@p0, approvedate=NOW() WHERE documentid=@p1 AND shopid=@p2", objCnn, staffID, docData.DocumentID, docData.DocumentShopID)
                docData.DocumentStatus = 2
                docData.ApproveDocStaffID = staffID
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function CancelDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Try
                ' 99 is the code Documents.Status shows as cancelled.
                objDB.sqlExecute("UPDATE document SET documentstatus=99, cancelstaffid=@p0, canceldate=NOW() WHERE documentid=@p1 AND shopid=@p2", objCnn, staffID, docData.DocumentID, docData.DocumentShopID)
                docData.DocumentStatus = 99
                docData.CancelStaffID = staffID
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docData As Document_Data, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal forEdit As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim ls As New List(Of MaterialUnitForDocDetail_Data)
            ' The result depends only on materialID, giving every unit defined for that material
            ' ordered by unit id; IsDefault marks the material's default unit.
            For Each r As DataRow In objDB.List("SELECT mu.unitlargeid, u.unitlargename, mu.defaultprice, mu.isdefault FROM materialunit mu INNER JOIN unitlarge u ON u.unitlargeid=mu.unitlargeid WHERE mu.materialid=@p0 ORDER BY mu.unitlargeid", objCnn, materialID).Rows
                ls.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = CInt(r("unitlargeid")), .UnitLargeName = CStr(r("unitlargename")), .DefaultPrice = CDec(r("defaultprice")), .IsDefault = CBool(r("isdefault"))})
            Next
            Return ls
        End Function

        'หนึ่งรายการต่อสินค้า: จำนวนนับ ยอดคงเหลือ และหน่วย (แทนที่รายการเดิมของสินค้านั้น)
        Public Shared Function StockCount_AddDocDetail(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal documentID As Integer, ByVal shopID As Integer, ByVal materialIDs() As Integer, ByVal balanceAmounts() As Decimal, ByVal countAmounts() As Decimal, ByVal unitIDs() As Integer, ByVal forEdit As Boolean, ByRef resultText As String) As Boolean
            Try
                For i As Integer = 0 To materialIDs.Length - 1
                    objDB.sqlExecute("REPLACE INTO docdetail (documentid, shopid, materialid, amount, discountpercent, unitlargeid) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", objCnn, documentID, shopID, materialIDs(i), countAmounts(i), balanceAmounts(i), unitIDs(i))
                Next
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function
    End Class

End Namespace
