Imports MySql.Data.MySqlClient
Imports BakeryReport

' Runs Report against the MariaDB that start-db.sh starts; each test puts in its own sales rows.
Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh connection,
    ''' constructor seeding and Dispose.
    ''' </summary>
    Private ReadOnly objCnn As MySqlConnection

    ''' <summary>
    ''' Clears the sales and product tables before inserting, so the fixed IDs below never collide
    ''' with earlier rows. It then seeds two shops and two departments in one product group, with
    ''' product 1000 in the bread department and 1001 in the cake department.
    ''' </summary>
    Public Sub New()
        objCnn = New MySqlConnection(If(Environment.GetEnvironmentVariable("BAKERYREPORT_DB"), "Server=127.0.0.1;Port=3307;Database=bakery;Uid=bakery;Pwd=bakery"))
        objCnn.Open()
        For Each table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "Products", "ProductDept", "ProductGroup", "ProductLevel", "ProductNewGroup", "ProductNewGroupMapping"}
            Exec("DELETE FROM " & table)
        Next
        ' Resets the copy-table preference in case an earlier run stopped while it was switched
        ' on.
        Exec("UPDATE ProgramProperty SET ImportDataToCopyTable = 0 WHERE PropertyID = 1")
        Exec("INSERT INTO ProductLevel VALUES (1, 'S1', 'Shop One', 1), (2, 'S2', 'Shop Two', 2)")
        Exec("INSERT INTO ProductGroup VALUES (10, 2)")
        Exec("INSERT INTO ProductDept VALUES (100, 10, 'C01', 'BAKERY BREAD'), (101, 10, 'C02', 'BAKERY CAKE')")
        Exec("INSERT INTO Products VALUES (1000, 100), (1001, 101)")
        Exec("INSERT INTO ProductNewGroup VALUES (2, 'BK', 1)")
        ' Maps both department codes to new group 2, so both departments fall in the report's
        ' bakery group.
        Exec("INSERT INTO ProductNewGroupMapping VALUES (2, 'C01'), (2, 'C02')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Close()
    End Sub

    Private Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Dim cmd As New MySqlCommand(sql, objCnn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        cmd.ExecuteNonQuery()
    End Sub

    ' One bill line, with its bill; status 1 is a sale, other statuses are voided lines.
    Private Sub AddLine(ByVal transactionID As Integer, ByVal shopID As Integer, ByVal saleDate As String, ByVal orderDetailID As Integer, ByVal productID As Integer, ByVal amount As Decimal, ByVal price As Decimal, Optional ByVal orderStatusID As Integer = 1, Optional ByVal transactionVAT As Decimal = 0, Optional ByVal copy As String = "")
        ' INSERT IGNORE lets several lines of one bill call AddLine with the same transactionID,
        ' so the bill row is skipped instead of failing when it already exists. ReceiptID reuses
        ' the transaction ID, and copy selects the suffixed tables.
        Exec("INSERT IGNORE INTO OrderTransaction" & copy & " (TransactionID, ComputerID, ShopID, ReceiptID, SaleDate, TransactionVAT) VALUES (@p0, 1, @p1, @p0, @p2, @p3)", transactionID, shopID, saleDate, transactionVAT)
        Exec("INSERT INTO OrderDetail" & copy & " (TransactionID, ComputerID, OrderDetailID, ProductID, Amount, OrderStatusID) VALUES (@p0, 1, @p1, @p2, @p3, @p4)", transactionID, orderDetailID, productID, amount, orderStatusID)
        ' The same price fills all three price columns, so tests can read it back as either the
        ' retail or the sale total.
        Exec("INSERT INTO OrderDiscountDetail" & copy & " (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice) VALUES (@p0, 1, @p1, @p2, @p2, @p2)", transactionID, orderDetailID, price)
    End Sub

    ''' <summary>
    ''' Uses a fixed one-day period that excludes its end. The bill flag is 1 only when a
    ''' TransactionID is given, and cnn lets a thread use its own connection.
    ''' </summary>
    Private Function SaleReport(ByVal AllShopSum As Boolean, ByVal ShopID As Integer, Optional ByVal TransactionID As Integer = 0, Optional ByVal cnn As MySqlConnection = Nothing) As DataTable
        Dim outputString As String = "", grandTotal As Double, VATTotal As Double, GraphData As DataSet = Nothing
        Return New Report().SaleReportBakeryGroup(AllShopSum, 1, outputString, grandTotal, VATTotal, GraphData, "'2026-12-01'", "'2026-12-02'", ShopID, TransactionID, If(TransactionID > 0, 1, 0), If(cnn, objCnn))
    End Function

    Private Function Output(ByVal dtTable As DataTable) As String
        Dim outputString As String = "", grandTotal As Double, VATTotal As Double
        ' ShopID 0 asks the output for every shop, with the same one-day period as SaleReport.
        Call New Report().GenOutputSaleByBakeryDept(outputString, grandTotal, VATTotal, False, "silver", "gray", dtTable, 0, "'2026-12-01'", "'2026-12-02'", objCnn)
        Return outputString
    End Function

    <Fact>
    Sub SaleReportSumsEachBakeryDeptOfOneShopInThePeriod()
        ' Only the first two lines should count: the third is voided, the bill at exactly the
        ' period end is excluded, and the last belongs to shop 2.
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50)
        AddLine(1, 1, "2026-12-01 09:00", 2, 1001, 1, 120)
        AddLine(1, 1, "2026-12-01 09:00", 3, 1000, 5, 500, orderStatusID:=3)
        AddLine(2, 1, "2026-12-02 00:00", 1, 1000, 4, 100)
        AddLine(3, 2, "2026-12-01 09:00", 1, 1000, 6, 300)

        Dim dtTable As DataTable = SaleReport(False, 1)

        Assert.Equal(2, dtTable.Rows.Count)
        Assert.Equal("BREAD", CStr(dtTable.Rows(0).Item("ProductDeptCode")))
        Assert.Equal("Shop One", CStr(dtTable.Rows(0).Item("ProductGroupName")))
        Assert.Equal(2D, CDec(dtTable.Rows(0).Item("Amount")))
        Assert.Equal(50D, CDec(dtTable.Rows(0).Item("SalePriceBeforeVAT")))
        Assert.Equal("CAKE", CStr(dtTable.Rows(1).Item("ProductDeptCode")))
        Assert.Equal(1D, CDec(dtTable.Rows(1).Item("Amount")))
        Assert.Equal(120D, CDec(dtTable.Rows(1).Item("TotalRetailPrice")))
    End Sub

    ' The table cells of Report's HTML, each closed by "|".
    Private Function Cells(ByVal outputString As String) As String
        ' Collapses each run of adjacent tags into one "|", so for example "</td><td>" becomes a
        ' single separator.
        Return Text.RegularExpressions.Regex.Replace(outputString, "(<[^>]+>)+", "|")
    End Function

    <Fact>
    Sub OutputHasARowPerDeptATotalPerShopAndAGrandTotal()
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50)
        AddLine(1, 1, "2026-12-01 09:00", 2, 1001, 1, 150)
        AddLine(2, 2, "2026-12-01 10:00", 1, 1000, 1, 200)

        Dim outputString As String = Cells(Output(SaleReport(False, 0)))

        ' Shares are taken from the grand totals of 4 units and 400 in sales; for example, Shop
        ' One bread is 2/4 = 50.00% of amount and 50/400 = 12.50% of sales.
        Assert.Equal("|Shop One|BREAD|BAKERY BREAD|2.0|50.00%|50.00|12.50%|0.00|0.00|50.00|12.50%|CAKE|BAKERY CAKE|1.0|25.00%|150.00|37.50%|0.00|0.00|150.00|37.50%|" &
                     "Total for Shop One|3.0|75.00%|200.00|50.00%|0.00|0.00|200.00|50.00%|" &
                     "Shop Two|BREAD|BAKERY BREAD|1.0|25.00%|200.00|50.00%|0.00|0.00|200.00|50.00%|" &
                     "Total for Shop Two|1.0|25.00%|200.00|50.00%|0.00|0.00|200.00|50.00%|" &
                     "Grand Total|4.0|100.00%|400.00|100.00%|0.00|0.00|400.00|100.00%|", outputString)
    End Sub

    <Fact>
    Sub AllShopSumPutsEveryShopInOneSummary()
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50)
        AddLine(2, 2, "2026-12-01 10:00", 1, 1000, 1, 200)

        ' Both shops merge into one row: amount 2 + 1 = 3 and sales 50 + 200 = 250.
        Dim dtTable As DataTable = SaleReport(True, 0)

        Assert.Equal(1, dtTable.Rows.Count)
        Assert.Equal("Summary for All Shops", CStr(dtTable.Rows(0).Item("ProductGroupName")))
        Assert.Equal(3D, CDec(dtTable.Rows(0).Item("Amount")))
        Assert.Equal(250D, CDec(dtTable.Rows(0).Item("SalePriceBeforeVAT")))
    End Sub

    <Fact>
    Sub CopyTablePreferenceReadsTheShopsCopyTables()
        For Each table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail"}
            Exec("CREATE TABLE IF NOT EXISTS " & table & "0001 LIKE " & table)
            Exec("DELETE FROM " & table & "0001")
        Next
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50, copy:="0001")
        AddLine(2, 1, "2026-12-01 09:00", 1, 1000, 9, 900)
        Dim dtTable As DataTable
        ' The preference must be on only while the report runs. Finally switches it off even if
        ' the report throws, so later tests read the main tables again.
        Exec("UPDATE ProgramProperty SET ImportDataToCopyTable = 1 WHERE PropertyID = 1")
        Try
            dtTable = SaleReport(False, 1)
        Finally
            Exec("UPDATE ProgramProperty SET ImportDataToCopyTable = 0 WHERE PropertyID = 1")
        End Try

        ' Only the copy-table line (amount 2) is counted, and the 9-unit bill in the main tables
        ' is ignored.
        Assert.Equal(1, dtTable.Rows.Count)
        Assert.Equal(2D, CDec(dtTable.Rows(0).Item("Amount")))
    End Sub

    <Fact>
    Sub TransactionFilterKeepsOneBill()
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50)
        AddLine(2, 1, "2026-12-01 10:00", 1, 1000, 3, 75)

        ' Both bills are in shop 1 and the period, so the filter alone leaves the second bill's 3
        ' units.
        Dim dtTable As DataTable = SaleReport(False, 1, TransactionID:=2)

        Assert.Equal(1, dtTable.Rows.Count)
        Assert.Equal(3D, CDec(dtTable.Rows(0).Item("Amount")))
    End Sub

    <Fact>
    Sub TwoUsersRunningTheReportAtOnceEachGetTheirOwnShop()
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 2, 50)
        AddLine(2, 2, "2026-12-01 10:00", 1, 1000, 3, 75)

        ' Each task clones the connection because one MySqlConnection cannot run commands from two
        ' threads at once. Twenty runs per shop check that concurrent reports never mix shops:
        ' shop 1 expects amount 2 and shop 2 expects 3, which is shopID + 1.
        Dim user As Action(Of Integer) = Sub(shopID)
            Using cnn As MySqlConnection = objCnn.Clone()
                cnn.Open()
                For i As Integer = 1 To 20
                    Dim dtTable As DataTable = SaleReport(False, shopID, cnn:=cnn)
                    Assert.Equal(1, dtTable.Rows.Count)
                    Assert.Equal(shopID + 1D, CDec(dtTable.Rows(0).Item("Amount")))
                Next
            End Using
        End Sub
        Task.WaitAll(Task.Run(Sub() user(1)), Task.Run(Sub() user(2)))
    End Sub

    <Fact>
    Sub IncludedVATIsSplitFromTheSale()
        ' The price of 107 includes the bill's VAT of 7, so the report should split it into 100
        ' before VAT plus 7 VAT.
        AddLine(1, 1, "2026-12-01 09:00", 1, 1000, 1, 107, transactionVAT:=7)

        Dim dtTable As DataTable = SaleReport(False, 1)

        Assert.Equal(100D, CDec(dtTable.Rows(0).Item("SalePriceBeforeVAT")))
        Assert.Equal(7D, CDec(dtTable.Rows(0).Item("ProductVAT")))
    End Sub

    <Fact>
    Sub PeriodWithNoSalesGivesAnEmptyTable()
        ' The only sale falls on the day before the period, so the output holds nothing but the
        ' closing tag.
        AddLine(1, 1, "2026-11-30 09:00", 1, 1000, 2, 50)

        Assert.Equal("</table>", Output(SaleReport(False, 1)))
    End Sub

End Class
