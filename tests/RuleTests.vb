'The rules the jobs rest on, against the database.
Public Class RuleTests
    Implements IDisposable
    ''' <summary>
    ''' Opened in the constructor and closed in Dispose, once per test.
    ''' </summary>
    Private ReadOnly cnn As MySqlConnection
    ''' <summary>
    ''' The same temp table name that the page's create fills for shop S01 on this day.
    ''' </summary>
    Private ReadOnly tableTemp As String = "S01_" & Day

    Public Sub New()
        Reset()
        cnn = Db()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub

    'the temp table of a count: M001 balance 10, M002 20, M003 30, counted as given
    Private Sub TempTable(ByVal ParamArray counts() As Decimal)
        ' Every unitlargeid is 1, and the rows come in materialid order.
        Dim dt As DataTable = objDB.List("SELECT materialid, materialcode, 10*materialid AS balanceamount, 1 AS unitlargeid FROM materials WHERE materialid<=3 ORDER BY materialid", cnn)
        Assert.True(ClsWebInventory.Documents.Document_CreateTempCountStock(objDB, cnn, 1, dt, tableTemp, Nothing))
        ' counts(i) goes to materialid i + 1; materials without a value keep the count the table
        ' was created with, 0.0000 as shown later.
        For i As Integer = 0 To counts.Length - 1
            objDB.sqlExecute("UPDATE `" & tableTemp & "` SET countamount=@p0 WHERE materialid=@p1", cnn, counts(i), i + 1)
        Next
    End Sub

    Private Function Counts() As String
        ' Counts are joined in materialid order, for example "12.5000,0.0000,29.0000".
        Return CStr(objDB.List("SELECT GROUP_CONCAT(countamount ORDER BY materialid) FROM `" & tableTemp & "`", cnn).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Balance_IsOpeningStockPlusApprovedMovementsOfTheMonth()
        Dim firstOfMonth As Date = New Date(Today.Year, Today.Month, 1)
        ' Only rows 1 and 2 are approved, in shop 1, in this month, and of type 58 or 59; the test
        ' expects M001 to come out at 10 + 5 - 3 = 12 from an opening of 10, so the other five
        ' rows must add nothing.
        For Each d In {New With {.ID = 1, .Shop = 1, .Type = 58, .Status = 2, .Day = Today, .Amount = 5},
                       New With {.ID = 2, .Shop = 1, .Type = 59, .Status = 2, .Day = Today, .Amount = 3},
                       New With {.ID = 3, .Shop = 1, .Type = 58, .Status = 1, .Day = Today, .Amount = 100},
                       New With {.ID = 4, .Shop = 1, .Type = 59, .Status = 99, .Day = Today, .Amount = 100},
                       New With {.ID = 5, .Shop = 2, .Type = 58, .Status = 2, .Day = Today, .Amount = 100},
                       New With {.ID = 6, .Shop = 1, .Type = 58, .Status = 2, .Day = firstOfMonth.AddDays(-1), .Amount = 100},
                       New With {.ID = 7, .Shop = 1, .Type = 57, .Status = 2, .Day = Today, .Amount = 100}}
            objDB.sqlExecute("INSERT INTO document (documentid, shopid, documenttypeid, documentdate, documentstatus) VALUES (@p0, @p1, @p2, @p3, @p4)", cnn, d.ID, d.Shop, d.Type, d.Day, d.Status)
            objDB.sqlExecute("INSERT INTO docdetail (documentid, shopid, materialid, amount, unitlargeid) VALUES (@p0, @p1, 1, @p2, 1)", cnn, d.ID, d.Shop, d.Amount)
        Next
        Dim view As DataTable = POSInventoryStockCardModule.StockCardModule.StockCardViewColumn(objDB, cnn)
        Dim dt As DataTable = POSInventoryStockCardModule.StockCardModule.OtherStockCountViewDetail(objDB, cnn, view, 1, firstOfMonth, Today, 4, 1, 1, 1, 1, "")
        ' Balances are rounded to whole numbers, so that 12.0000 reads "12".
        Assert.Equal({"M001:12", "M002:20", "M003:30"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("materialcode") & ":" & CDec(r("balanceamount")).ToString("0")))
    End Sub

    <Fact>
    Public Sub AddReduce_SplitsCountedAboveAndBelowBalance()
        ' Against balances 10, 20 and 30 this gives differences +2, -5 and 0.
        TempTable(12, 15, 30)
        Dim add = ClsWebInventory.Documents.Document_GetMaterailForCreateDocumentAddReduce(objDB, cnn, tableTemp, ClsWebInventory.Documents.SearchMaterailFor.Adj, "")
        Dim reduce = ClsWebInventory.Documents.Document_GetMaterailForCreateDocumentAddReduce(objDB, cnn, tableTemp, ClsWebInventory.Documents.SearchMaterailFor.Reduce, "")
        ' Adj returns only materials counted above their balance, with a positive difference; M003
        ' at 0 is in neither list.
        Assert.Equal({"M001:2"}, add.Select(Function(m) m.MaterialCode & ":" & m.DiffAmount.ToString("0")))
        Assert.Equal({"M002:-5"}, reduce.Select(Function(m) m.MaterialCode & ":" & m.DiffAmount.ToString("0")))
    End Sub

    <Fact>
    Public Sub ImportFile_SkipsUnknownCodesAndRefusesCountsThatAreNotNumbers()
        ' No counts are given, so all three start at 0.
        TempTable()
        Dim msg As String = ""
        File.WriteAllText(Files & "CT_rule.txt", "M001,10,12.5" & vbLf & "X999,1,7" & vbLf & "M003,30,29" & vbLf)
        Assert.True(ClsWebInventory.Documents.Document_ImportFileCountStock(objDB, cnn, Files, "CT_rule", tableTemp, Nothing, msg))
        ' X999 matches no material and is skipped, M002 is absent and keeps 0, and 12.5 is kept
        ' with its fraction.
        Assert.Equal("12.5000,0.0000,29.0000", Counts())
        File.WriteAllText(Files & "CT_rule.txt", "M002,20,8" & vbLf & "M001,10,abc" & vbLf)
        ' "abc" is not a number, so the import returns False and msg carries the offending line.
        Assert.False(ClsWebInventory.Documents.Document_ImportFileCountStock(objDB, cnn, Files, "CT_rule", tableTemp, Nothing, msg))
        Assert.Contains("M001,10,abc", msg)
        ' M002's valid 8 came before the bad line yet was not stored, so a failing file changes no
        ' counts.
        Assert.Equal("12.5000,0.0000,29.0000", Counts())
    End Sub
End Class
