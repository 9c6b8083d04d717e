Imports System.Math
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports MySql.Data.MySqlClient


''' <summary>
''' Builds the bakery-department sales report in two stages. SaleReportBakeryGroup queries the
''' database into a DataTable with one row per shop and bakery department. GenOutputSaleByBakeryDept
''' renders such a table as HTML table rows, with per-shop subtotals and a grand total.
''' </summary>
Public Class Report

    ''' <summary>
    ''' Executes every SQL statement in this class on the connection the caller passes in. The
    ''' temporary tables created in one statement are visible to the next only because the same
    ''' connection is used throughout.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText

    ''' <summary>
    ''' Runs the bakery-department sales query and returns its rows. GenOutputSaleByBakeryDept later
    ''' turns that table into HTML. Every statement uses objCnn because the intermediate results
    ''' live in MySQL temporary tables, which exist only for that connection's session, so the drop,
    ''' create, insert and select order below must be kept. StartDate and EndDate are pasted into
    ''' the SQL verbatim, so they must already be complete SQL expressions, quotes included. Of the
    ''' ByRef arguments, only outputString and grandTotal are written; VATTotal and GraphData keep
    ''' what the caller passed.
    ''' </summary>
    Function SaleReportBakeryGroup(ByVal AllShopSum As Boolean, ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim strsql As String
        Dim WhereClause As String = ""
        Dim PaymentClause As String = ""
        Dim orderWhereClause As String = ""

        Dim CopySaleDetailTable As String
        Dim i As Integer
        Dim number0 As String = ""

        Dim Reports As DataTable
        Dim configClass As New BackOfficeClass.Configuration.CPreferences

        Dim dtPreferences As DataTable

        Dim GroupBy As String


        ' Row 0 of preference set 1 decides whether sales are read from per-shop copy tables or
        ' from the shared order tables.
        dtPreferences = configClass.PropertyInfo(1, objCnn)

        ' With copy tables on, ShopID is left-padded with zeros to four digits and appended to
        ' each table name. ShopID 7 gives "0007", so OrderTransaction0007 is read. ShopID 0 gives
        ' "0000". A five-digit ID makes the loop run zero times, so the ID is used unpadded.
        If dtPreferences.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                number0 = number0 + "0"
            Next
            CopySaleDetailTable = number0 + ShopID.ToString
        Else
            ' An empty suffix makes the queries read the plain OrderTransaction, OrderDetail and
            ' OrderDiscountDetail tables.
            CopySaleDetailTable = ""
        End If

        ' A single transaction is selected only when both IDs are positive, because a transaction
        ' is identified by the pair. This filter goes into WhereClause only, not into
        ' orderWhereClause.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereClause = WhereClause + " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        ' A positive ShopID narrows all three clause strings to that shop. ShopID 0 means every
        ' shop, and the grouping mode is then chosen by AllShopSum further down.
        If ShopID > 0 Then
            WhereClause = WhereClause + " AND a.ShopID IN (" & ShopID.ToString & ")"
            PaymentClause = PaymentClause + " AND ShopID IN (" & ShopID.ToString & ")"
            orderWhereClause = orderWhereClause + " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The range includes the start and excludes the end (>= start, < end). It is applied only
        ' when both bounds are given; one bound alone adds no date filter at all.
        If Not StartDate = "" And Not EndDate = "" Then
            WhereClause = WhereClause + " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            PaymentClause = PaymentClause + " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            orderWhereClause = orderWhereClause + " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' PaymentClause is empty only when neither a shop nor a date range was given. In that case
        ' orderWhereClause becomes an always-false condition, so DummySaleBeforeVAT receives no
        ' rows. Both final queries inner-join that table, so the report comes back empty rather
        ' than covering all history. A transaction filter alone does not prevent this.
        If Trim(PaymentClause) = "" Then
            PaymentClause = " AND 0=1"
            orderWhereClause = " AND 0=1"
        End If

        GroupBy = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        'sale report
        strsql = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & CopySaleDetailTable & " a, OrderDetail" & CopySaleDetailTable & " b, OrderDiscountDetail" & CopySaleDetailTable & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) " & WhereClause & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

        ' DummySaleReport holds, per transaction, computer and VAT type, the sum of line SalePrice
        ' as TotalProductSale. The final query divides by it to spread transaction-level amounts
        ' over the lines. For example, a line of 30 in a VAT group totalling 100 takes 30% of that
        ' transaction's VAT and OtherAmountDiscount. Dropping the table first lets the function
        ' run again on the same connection without a name clash.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)

        ' Only receipted transactions (ReceiptID > 0) are counted. Lines with ProductSetType -1,
        ' -3 or -6 are excluded, and only OrderStatusID 1 and 5 are kept. The final queries repeat
        ' the same filters so that numerators and denominators cover the same lines.
        objDB.sqlExecute("insert into DummySaleReport " & strsql, objCnn)

        ' Clears leftovers from an earlier run on this connection before the two service-charge
        ' helper tables are recreated.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleBeforeVAT", objCnn)


        ' One row per order line. The line's TotalRetailPrice is kept when OrderStatusID is 1, and
        ' a status 5 line contributes 0. This query adds TransactionStatusID=2 and uses
        ' orderWhereClause, so a transaction ID filter does not narrow it.
        strsql = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,IF(b.OrderStatusID = 1,c.TotalRetailPrice,0) AS SalePriceBeforeVAT  FROM ordertransaction" & CopySaleDetailTable & " a, orderdetail" & CopySaleDetailTable & " b , orderdiscountdetail" & CopySaleDetailTable & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & orderWhereClause

        objDB.sqlExecute("create temporary table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        ' The key on (TransactionID, ComputerID, OrderDetailID) allows one row per order line and
        ' indexes the join from the final query.
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        ' Inserts the per-line pre-VAT amounts selected above.
        objDB.sqlExecute("insert into DummySaleBeforeVAT " & strsql, objCnn)

        strsql = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"
        objDB.sqlExecute("create temporary table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        ' Inserts the per-transaction service-charge base totals selected above.
        objDB.sqlExecute("insert into DummyServiceCharge " & strsql, objCnn)

        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyBakeryDept", objCnn)
        ' Lists the bakery departments: those under a product group at ProductLevelID 2 whose code
        ' contains "C". BakeryDeptPrice is the department name with the word BAKERY removed and
        ' trimmed, so "BAKERY 25" becomes "25". The report uses it as the displayed code and the
        ' sort key. Because it is varchar, the sort is textual, so "100" sorts before "25".
        objDB.sqlExecute("create temporary table DummyBakeryDept (BakeryDeptCode varchar(50), BakeryDeptName varchar(100), BakeryDeptPrice varchar(50))", objCnn)

        strsql = "select pd.ProductDeptCode,pd.ProductDeptName,TRIM(Replace(ProductDeptName,'BAKERY','')) AS BakeryDeptPrice  from ProductGroup pg, ProductDept pd where pg.ProductGroupID=pd.ProductGroupID AND pg.ProductLevelID=2 AND pd.ProductDeptCode LIKE '%C%'"

        objDB.sqlExecute("insert into DummyBakeryDept " & strsql, objCnn)

        ' Per-shop rows are produced for a specific shop, or for all shops when AllShopSum is
        ' False. Only ShopID 0 together with AllShopSum True merges every shop into one summary
        ' group.
        If (AllShopSum = False And ShopID = 0) Or ShopID > 0 Then
            ' Per-shop query. Each output row is one ProductLevel (matched on ProductLevelID =
            ' ShopID) and one bakery department. The WHERE test on pg keeps only products mapped
            ' to new group 2 of type NewGroupTypeID, despite the left joins. Departments missing
            ' from DummyBakeryDept still appear, with NULL bakery columns. For VATType 1,
            ' SalePriceBeforeVAT removes the line's share of included VAT. For VATType 2 with no
            ' transaction VAT, it adds the line's share of the excluded VAT. Each branch subtracts
            ' the line's share of OtherAmountDiscount, which is also returned as
            ' CompensateOtherDiscount. Rows are ordered by ProductLevelOrder so each shop's rows
            ' arrive together.
            strsql = "SELECT pl.ProductLevelID AS ProductGroupID,bk.BakeryDeptPrice AS ProductDeptCode,pl.ProductLevelCode AS ProductGroupCode, bk.BakeryDeptName AS ProductDeptName,pl.ProductLevelName AS ProductGroupName,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT FROM ordertransaction" & CopySaleDetailTable & " a inner join orderdetail" & CopySaleDetailTable & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & CopySaleDetailTable & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType inner join DummySaleBeforeVAT aa ON a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID   left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID left outer join DummyBakeryDept bk ON pd.ProductDeptCode=bk.BakeryDeptCode left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 AND pg.ProductNewGroupID=2 AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & WhereClause & "  GROUP BY pl.ProductLevelID,pg.ProductNewGroupCode, bk.BakeryDeptName,pl.ProductLevelName,bk.BakeryDeptPrice ORDER BY pl.ProductLevelOrder,bk.BakeryDeptPrice"

        Else


            ' All-shops query. It uses the same sums and filters but has no ProductLevel join.
            ' Every row therefore carries ProductGroupID 1, group code "-" and the fixed group
            ' name, and rows are grouped only by new-group code and bakery department.
            strsql = "SELECT 1 AS ProductGroupID,bk.BakeryDeptPrice AS ProductDeptCode,'-' AS ProductGroupCode, bk.BakeryDeptName AS ProductDeptName,'Summary for All Shops' AS ProductGroupName,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT FROM ordertransaction" & CopySaleDetailTable & " a inner join orderdetail" & CopySaleDetailTable & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & CopySaleDetailTable & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType inner join DummySaleBeforeVAT aa ON a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID   left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID left outer join DummyBakeryDept bk ON pd.ProductDeptCode=bk.BakeryDeptCode WHERE  a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 AND pg.ProductNewGroupID=2 AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & WhereClause & "  GROUP BY pg.ProductNewGroupCode, bk.BakeryDeptName,bk.BakeryDeptPrice ORDER BY bk.BakeryDeptPrice"
        End If
        ' The select must run before the helper tables below are dropped, because it joins them.
        Reports = objDB.List(strsql, objCnn)

        ' Removes the helper tables so a later report on this connection starts clean. DummyNoVAT
        ' is dropped as an ordinary table, not a temporary one.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyBakeryDept", objCnn)

        ' Resets the ByRef outputs. The HTML itself is built by GenOutputSaleByBakeryDept from the
        ' returned table.
        outputString = ""
        grandTotal = 0

        Return Reports

    End Function

    ''' <summary>
    ''' Appends HTML rows for a table shaped like SaleReportBakeryGroup's result to outputString,
    ''' and ends with a closing table tag, so the caller must open the table and write its header
    ''' first. Each detail row has 10 cells in this order: code, name, quantity and share, retail
    ''' plus excluded VAT and share, service charge with its VAT, discounts, net sale and share. The
    ''' method makes two passes. The first computes the report-wide totals that the percentages
    ''' divide by; the second writes rows, subtotals and the grand total.
    ''' </summary>
    Function GenOutputSaleByBakeryDept(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal dtTable As DataTable, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        outputString = ""
        Dim row As Integer
        Dim RowString As String
        Dim c As Integer
        ' Eight discount buckets, indexes 0 to 7. Index 1 holds price promotion and, at the end,
        ' product discount; 2 member; 3 staff; 4 coupon; 5 voucher; 6 other-percent,
        ' each-product-other and compensated other-amount discounts; 0 receives the overall
        ' discount total after the loop.
        Dim SummaryTotal(7) As Double
        Dim oldProductGroupCode As String, ProductGroupCode As String, TotalTitle As String, ProductDeptCode As String
        Dim configClass As BackOfficeClass.Configuration.CPreferences

        Dim dtPreferences As DataTable
        Dim PrefBodyPreferences As String, sstr As String

        Dim GrandProductQty As Double, GrandAmount As Double, grandSumTotalProductSale As Double, grandSumProductAmount As Double, grandSaleQty As Double, grandSaleAmount As Double, grandTotalProductSale As Double, grandTotalPrice As Double, grandSumSalePriceBeforeVAT As Double, grandSumTotalPriceBeforeVAT As Double, grandSumProductVAT As Double, CompensateOtherDiscount As Double
        Dim grandTotalRetailPrice As Double, grandTotalServiceCharge As Double, grandProductDisc As Double, grandelseDisc As Double
        Dim grandSumServiceCharge As Double = 0
        Dim grandSumProductDisc As Double = 0
        Dim grandSumTransactionIncludeVAT As Double = 0
        Dim grandSumTransactionExcludeVAT As Double = 0
        Dim grandSumTransactionVAT As Double = 0
        Dim grandSumTransactionDisc As Double = 0
        Dim grandSumTransactionExcludeNonMember As Double = 0
        Dim grandSumExcludeService As Double = 0
        Dim grandSumProductExcludeVAT As Double = 0
        Dim TotalSale As Double = 0
        Dim SumSaleAmount As Double

        Dim sumModifyDisc As Double
        Dim ProductSaleAmount As Double
        Dim ProductDisc As Double
        Dim SalePriceBeforeVAT As Double
        Dim TotalSaleBeforeExcludeVAT As Double
        Dim CurrentProductGroupSaleBeforeExcludeVAT As Double
        Dim SaleTotal As Double
        Dim PrevProductGroupSaleExcludeVAT As Double
        Dim PrevProductGroupSale As Double
        Dim GroupSaleQty As Double
        Dim GroupSaleAmount As Double
        Dim GroupelseDisc As Double
        Dim TotalProductSale As Double
        Dim ProductExcludeVAT As Double
        Dim ProductGroupTotal As Double
        Dim ProductSale As Double
        Dim ProductVAT As Double
        Dim TotalPriceBeforeVAT As Double
        Dim TotalPrice As Double
        Dim TotalRetailPrice As Double

        Dim ReportsTable As DataTable
        Dim col As DataColumn
        Dim row1 As DataRow

        Dim string1 As String

        ' Detail and subtotal rows use this fixed colour. The GrayBGColor argument is used only
        ' for the Grand Total row.
        Dim GrayBG As String = "white"
        Dim BGColor As String


        configClass = New BackOfficeClass.Configuration.CPreferences
        dtPreferences = configClass.PropertyInfo(1, objCnn)

        ' CSS class applied to every data cell written below.
        PrefBodyPreferences = "smallText"


        ' Counts rendered detail rows. It starts at 1, so the c > 0 test after the loop holds
        ' whenever this method runs.
        c = 1
        SumSaleAmount = 0
        TotalSaleBeforeExcludeVAT = 0

        ' Collects one row per shop group with its net sale (the group subtotal). It is filled at
        ' each group break and after the last row.
        ReportsTable = New DataTable("ParentTable")

        col = New DataColumn()
        col.DataType = System.Type.GetType("System.String")
        col.ColumnName = "ProductGroupName"
        ReportsTable.Columns.Add(col)

        col = New DataColumn()
        col.DataType = System.Type.GetType("System.Double")
        col.ColumnName = "ProductGroupSale"
        ReportsTable.Columns.Add(col)

        ' First pass. Every percentage column divides by a report-wide total, so the totals must
        ' be known before any row is written. For example, rows with Amount 3 and 1 give
        ' SumSaleAmount 4, and the first row then shows 75.00%.
        For row = 0 To dtTable.Rows.Count - 1
            ' TotalSale is the net sale including product VAT, service charge and service-charge
            ' VAT. A row adds to it only when its pre-VAT price, product VAT and service-charge
            ' VAT are all non-null.
            If Not IsDBNull(dtTable.Rows(row).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(row).Item("ProductVAT")) And Not IsDBNull(dtTable.Rows(row).Item("ServiceChargeVAT")) Then
                TotalSale += dtTable.Rows(row).Item("SalePriceBeforeVAT") + dtTable.Rows(row).Item("ProductVAT") + dtTable.Rows(row).Item("ServiceChargeVAT") + dtTable.Rows(row).Item("ServiceCharge")
            End If
            ' This denominator for the retail-share column is the retail price plus excluded VAT,
            ' matching what each row displays in that column.
            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(row).Item("ProductExcludeVAT")) Then
                TotalSaleBeforeExcludeVAT += dtTable.Rows(row).Item("TotalRetailPrice") + dtTable.Rows(row).Item("ProductExcludeVAT")
            End If

            SumSaleAmount += dtTable.Rows(row).Item("Amount")
        Next


        ' Second pass. Rows of one shop arrive together because of the query's ORDER BY, so a
        ' change of ProductGroupCode marks a group boundary.
        For row = 0 To dtTable.Rows.Count - 1

            ' A NULL group code is mapped to "" so the comparison with the previous row's code
            ' works.
            If Not IsDBNull(dtTable.Rows(row).Item("ProductGroupCode")) Then
                ProductGroupCode = dtTable.Rows(row).Item("ProductGroupCode")
            Else
                ProductGroupCode = ""
            End If

            ' oldProductGroupCode starts as Nothing, which VB compares as equal to "". Row 0 gets
            ' a group header if its code is non-empty, but never a subtotal, because no group
            ' precedes it.
            If oldProductGroupCode <> ProductGroupCode Then
                If row <> 0 Then
                    outputString = outputString & "<tr bgColor=""" & GrayBG & """>"
                    ' The subtotal belongs to the group just finished, so its name is taken from
                    ' the previous row.
                    outputString += "<td colspan=""2"" align=""right"" class=""" + PrefBodyPreferences + """>" + "Total for " + dtTable.Rows(row - 1).Item("ProductGroupName") + "</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(GroupSaleQty, "##,##0.0") & "</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((GroupSaleQty / SumSaleAmount) * 100, "##,##0.00") & "%</td>"
                    ' grandSumTransactionIncludeVAT holds the finished group's running retail
                    ' total; it is reset after this row, not carried into the grand total.
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumTransactionIncludeVAT, "##,##0.00") & "</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((grandSumTransactionIncludeVAT / TotalSaleBeforeExcludeVAT) * 100, "##,##0.00") & "%</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumServiceCharge, "##,##0.00") & "</td>"
                    ' The group discount cell combines product discount (retail minus charged
                    ' price) with all other discount types collected in GroupelseDisc.
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumProductDisc + GroupelseDisc, "##,##0.00") & "</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(GroupSaleAmount, "##,##0.00") & "</td>"
                    outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((GroupSaleAmount / TotalSale) * 100, "##,##0.00") & "%</td>"
                    outputString = outputString & "</tr>"

                    ' Records the finished group's net sale for ReportsTable before the group
                    ' accumulators are cleared.
                    row1 = ReportsTable.NewRow()
                    row1.Item("ProductGroupName") = dtTable.Rows(row - 1).Item("ProductGroupName")
                    row1.Item("ProductGroupSale") = GroupSaleAmount
                    ReportsTable.Rows.Add(row1)

                    ' Only per-group accumulators are reset here. The grand* totals and
                    ' SummaryTotal keep accumulating across groups.
                    grandSumProductDisc = 0
                    GroupelseDisc = 0
                    sumModifyDisc = 0
                    CurrentProductGroupSaleBeforeExcludeVAT = 0
                    GroupSaleAmount = 0
                    grandSumTransactionIncludeVAT = 0
                    GroupSaleQty = 0
                    grandSumServiceCharge = 0
                    PrevProductGroupSaleExcludeVAT = 0
                End If

                ' Header row for the new group, spanning the table's full width of 11 columns.
                outputString += "<tr><td colspan=""11"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(row).Item("ProductGroupName") + "</td></tr>"
            End If

            ' Detail row for one bakery department within the current group.
            outputString += "<tr bgColor=""" & GrayBG & """>"

            ' ProductDeptCode holds the query's BakeryDeptPrice. It is NULL for departments
            ' outside DummyBakeryDept, and those rows show "-".
            If Not IsDBNull(dtTable.Rows(row).Item("ProductDeptCode")) Then
                outputString += "<td align=""left"" class=""" & PrefBodyPreferences & """>" & dtTable.Rows(row).Item("ProductDeptCode") & "</td>"
            Else
                outputString += "<td align=""left"" class=""" & PrefBodyPreferences & """>-</td>"
            End If

            If Not IsDBNull(dtTable.Rows(row).Item("ProductDeptName")) Then
                outputString += "<td align=""left"" class=""" & PrefBodyPreferences & """>" & dtTable.Rows(row).Item("ProductDeptName") + TotalTitle & "</td>"
            Else
                outputString += "<td align=""left"" class=""" & PrefBodyPreferences & """>-</td>"
            End If

            ' Quantity and its share of all quantity. A NULL Amount shows dashes and adds nothing
            ' to the group or grand quantity.
            If Not IsDBNull(dtTable.Rows(row).Item("Amount")) Then
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(dtTable.Rows(row).Item("Amount"), "##,##0.0") & "</td>"
                ProductSaleAmount = dtTable.Rows(row).Item("Amount")
                GroupSaleQty += ProductSaleAmount
                grandSaleQty += ProductSaleAmount
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((ProductSaleAmount / SumSaleAmount) * 100), "##,##0.00") & "%</td>"
            Else
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>-</td>"
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>-</td>"
                ProductSaleAmount = 0
            End If

            ' The retail column adds ProductExcludeVAT to TotalRetailPrice, so VAT-exclusive lines
            ' are shown with their VAT. The value feeds both the group and the grand retail
            ' totals.
            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(row).Item("ProductExcludeVAT")) Then
                TotalRetailPrice = dtTable.Rows(row).Item("TotalRetailPrice") + dtTable.Rows(row).Item("ProductExcludeVAT")
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(TotalRetailPrice, "##,##0.00") & "</td>"
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((TotalRetailPrice / TotalSaleBeforeExcludeVAT) * 100), "##,##0.00") & "%</td>"
                grandSumTransactionIncludeVAT += dtTable.Rows(row).Item("TotalRetailPrice") + dtTable.Rows(row).Item("ProductExcludeVAT")
                grandTotalRetailPrice += dtTable.Rows(row).Item("TotalRetailPrice") + dtTable.Rows(row).Item("ProductExcludeVAT")
            Else
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>0.00</td>"
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>0.00%</td>"
            End If

            ' Service charge is displayed and totalled together with its VAT.
            If Not IsDBNull(dtTable.Rows(row).Item("ServiceCharge")) And Not IsDBNull(dtTable.Rows(row).Item("ServiceChargeVAT")) Then
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(dtTable.Rows(row).Item("ServiceCharge") + dtTable.Rows(row).Item("ServiceChargeVAT"), "##,##0.00") & "</td>"
                grandSumServiceCharge += dtTable.Rows(row).Item("ServiceCharge") + dtTable.Rows(row).Item("ServiceChargeVAT")
                grandTotalServiceCharge += dtTable.Rows(row).Item("ServiceCharge") + dtTable.Rows(row).Item("ServiceChargeVAT")

            Else
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>0.00</td>"
            End If

            ' Product discount is the gap between the retail and the charged price. For example,
            ' retail 120 against TotalPrice 100 gives 20.
            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(row).Item("TotalPrice")) Then
                ProductDisc = dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice")
                grandSumProductDisc += dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice")
                grandProductDisc += dtTable.Rows(row).Item("TotalRetailPrice") - dtTable.Rows(row).Item("TotalPrice")
            Else
                ProductDisc = 0
            End If

            ' Gathers every non-product discount type for this row. Each non-null amount is also
            ' filed into its SummaryTotal bucket.
            Dim TotalVoucherDisc As Double = 0
            If Not IsDBNull(dtTable.Rows(row).Item("MemberDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("MemberDiscount")
                SummaryTotal(2) += dtTable.Rows(row).Item("MemberDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("StaffDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("StaffDiscount")
                SummaryTotal(3) += dtTable.Rows(row).Item("StaffDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("CouponDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("CouponDiscount")
                SummaryTotal(4) += dtTable.Rows(row).Item("CouponDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("OtherPercentDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("OtherPercentDiscount")
                SummaryTotal(6) += dtTable.Rows(row).Item("OtherPercentDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("EachProductOtherDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("EachProductOtherDiscount")
                SummaryTotal(6) += dtTable.Rows(row).Item("EachProductOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("VoucherDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("VoucherDiscount")
                SummaryTotal(5) += dtTable.Rows(row).Item("VoucherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("CompensateOtherDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("CompensateOtherDiscount")
                SummaryTotal(6) += dtTable.Rows(row).Item("CompensateOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(row).Item("PricePromotionDiscount")) Then
                TotalVoucherDisc += dtTable.Rows(row).Item("PricePromotionDiscount")
                SummaryTotal(1) += dtTable.Rows(row).Item("PricePromotionDiscount")
            End If

            ' Adds the row's other discounts to the current group total and to the grand total.
            GroupelseDisc += TotalVoucherDisc
            grandelseDisc += TotalVoucherDisc

            ' The discount cell shows product and other discounts together.
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(TotalVoucherDisc + ProductDisc, "##,##0.00") & "</td>"

            'SalePriceBeforeVAT
            If Not IsDBNull(dtTable.Rows(row).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(row).Item("ProductExcludeVAT")) And Not IsDBNull(dtTable.Rows(row).Item("ServiceChargeVAT")) Then
                ' Net sale = retail + excluded VAT − other discounts − product discount +
                ' service-charge VAT + service charge. For example, 100 + 7 − 5 − 10 + 0.63 + 9 =
                ' 101.63. The result feeds the group and grand net totals used by the subtotal
                ' rows.
                TotalPriceBeforeVAT = dtTable.Rows(row).Item("TotalRetailPrice") + dtTable.Rows(row).Item("ProductExcludeVAT") - TotalVoucherDisc - ProductDisc + dtTable.Rows(row).Item("ServiceChargeVAT") + dtTable.Rows(row).Item("ServiceCharge")

                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(TotalPriceBeforeVAT, "##,##0.00") & "</td>"
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((TotalPriceBeforeVAT / TotalSale) * 100), "##,##0.00") & "%</td>"
                GroupSaleAmount += TotalPriceBeforeVAT
                grandSaleAmount += TotalPriceBeforeVAT
            Else
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>0.00</td>"
                outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>0.00%</td>"
            End If
            outputString += "</tr>"
            ' Advances the rendered-row counter after each detail row.
            c += 1

            ' Remembers this row's group code, NULL as "", for the boundary test on the next row.
            If Not IsDBNull(dtTable.Rows(row).Item("ProductGroupCode")) Then
                oldProductGroupCode = dtTable.Rows(row).Item("ProductGroupCode")
            Else
                oldProductGroupCode = ""
            End If

        Next

        ' After a VB For loop the counter is one past its upper bound, so row equals Rows.Count
        ' here and row - 1 is the last data row. The row-count test is what skips the final
        ' subtotal for an empty table.
        If c > 0 And dtTable.Rows.Count > 0 Then

            outputString += "<tr bgColor=""" & GrayBG & """>"
            ' With at least one data row, row is positive here, so the last group's name is shown.
            If row > 0 Then
                outputString += "<td colspan=""2"" align=""right"" class=""" + PrefBodyPreferences + """>" + "Total for " + dtTable.Rows(row - 1).Item("ProductGroupName") + "</td>"
            Else
                outputString += "<td colspan=""2"" align=""right"" class=""" & PrefBodyPreferences & """></td>"
            End If
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(GroupSaleQty, "##,##0.0") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((GroupSaleQty / SumSaleAmount) * 100, "##,##0.00") & "%</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumTransactionIncludeVAT, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((grandSumTransactionIncludeVAT / TotalSaleBeforeExcludeVAT) * 100, "##,##0.00") & "%</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumServiceCharge, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSumProductDisc + GroupelseDisc, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(GroupSaleAmount, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format((GroupSaleAmount / TotalSale) * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "</tr>"

            ' Adds the last group to ReportsTable, since no later boundary triggers it.
            row1 = ReportsTable.NewRow()
            row1.Item("ProductGroupName") = dtTable.Rows(row - 1).Item("ProductGroupName")
            row1.Item("ProductGroupSale") = GroupSaleAmount
            ReportsTable.Rows.Add(row1)


        End If

        ' Grand Total row built from the grand* accumulators. Its retail cell uses
        ' grandTotalRetailPrice, not the per-group total.
        If dtTable.Rows.Count > 0 Then

            outputString += "<tr bgColor=""" & GrayBGColor & """>"
            outputString += "<td colspan=""2"" align=""right"" class=""" & PrefBodyPreferences & """>" & "Grand Total" & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSaleQty, "##,##0.0") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((grandSaleQty / SumSaleAmount) * 100), "##,##0.00") & "%</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandTotalRetailPrice, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((grandTotalRetailPrice / TotalSaleBeforeExcludeVAT) * 100), "##,##0.00") & "%</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandTotalServiceCharge, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandProductDisc + grandelseDisc, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(grandSaleAmount, "##,##0.00") & "</td>"
            outputString += "<td align=""right"" class=""" & PrefBodyPreferences & """>" & Format(((grandSaleAmount / TotalSale) * 100), "##,##0.00") & "%</td>"
            outputString = outputString & "</tr>"

        End If

        ' The closing tag is written even when the table had no rows.
        outputString += "</table>"

        ' Overall discount for the report: product discounts plus all other discount types.
        SummaryTotal(0) = grandProductDisc + grandelseDisc
        ' Folds product discounts into the price-promotion bucket after the loop, once the grand
        ' product discount is complete.
        SummaryTotal(1) += grandProductDisc

        Return string1
    End Function

End Class
