Namespace POSInventoryStockCardModule

    Public Class StockCardModule
        'ประเภทเอกสารที่เคลื่อนไหวสต็อก พร้อมทิศทาง (movement 1 เข้า, -1 ออก)
        Public Shared Function StockCardViewColumn(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            ' movement<>0 keeps only types that change stock; OtherStockCountViewDetail multiplies
            ' detail amounts by this sign.
            Return objDB.List("SELECT documenttypeid, documenttypename, movement FROM documenttype WHERE movement<>0 ORDER BY documenttypeid", objCnn)
        End Function

        'ยอดคงเหลือของสินค้าที่ตั้งค่าให้นับ = ยอดยกมาต้นเดือน + เอกสารที่อนุมัติแล้วของประเภทใน viewColumn ช่วง dateFrom ถึง dateTo
        Public Shared Function OtherStockCountViewDetail(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal viewColumn As DataTable, ByVal invID As Integer, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal viewType As Integer, ByVal showAmount As Integer, ByVal showIn As Integer, ByVal showOut As Integer, ByVal showBalance As Integer, ByVal sessionID As String) As DataTable
            ' Builds a text list such as "1,3,7" so all ids pass as one parameter to FIND_IN_SET;
            ' an empty viewColumn gives "", which matches no document, leaving only the opening
            ' amount.
            Dim typeIDs As String = String.Join(",", viewColumn.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("documenttypeid"))))
            ' The opening balance is read at the first day of dateFrom's month, for example the
            ' 1st when dateFrom is the 15th, and documents count from dateFrom itself to dateTo.
            ' With opening 100, a receipt of 20 and an issue of 5, the balance is 115.
            Return objDB.List("SELECT m.materialid, m.materialcode, m.materialname, IFNULL(mu.unitlargeid,0) AS unitlargeid," &
                " IFNULL((SELECT SUM(o.amount) FROM stockopening o WHERE o.shopid=c.shopid AND o.materialid=m.materialid AND o.stockdate=@p1),0)" &
                " + IFNULL((SELECT SUM(d.amount*t.movement) FROM docdetail d INNER JOIN document h ON h.documentid=d.documentid AND h.shopid=d.shopid" &
                " INNER JOIN documenttype t ON t.documenttypeid=h.documenttypeid WHERE h.shopid=c.shopid AND d.materialid=m.materialid" &
                " AND h.documentstatus IN (2,3,4) AND h.documentdate BETWEEN @p2 AND @p3 AND FIND_IN_SET(h.documenttypeid, @p4)),0) AS balanceamount" &
                " FROM stockcountconfig c INNER JOIN materials m ON m.materialid=c.materialid LEFT JOIN materialunit mu ON mu.materialid=m.materialid AND mu.isdefault=1" &
                " WHERE c.shopid=@p0 ORDER BY m.materialcode", objCnn, invID, New Date(dateFrom.Year, dateFrom.Month, 1), dateFrom.Date, dateTo.Date, typeIDs)
        End Function
    End Class

End Namespace
