Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports BakeryReport

' Prints the bakery department sales of a shop (0: every shop) from START_DATE up to, not including, END_DATE as HTML.
Module Program

    ''' <summary>
    ''' Returns 1 after printing the usage line when the arguments are wrong, and 0 once the report
    ''' has been written.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim ShopID As Integer, StartDate As Date, EndDate As Date
        ' All three arguments must parse. Dates must match yyyy-MM-dd exactly under the invariant
        ' culture, so the machine's regional settings never change what is accepted.
        If args.Length <> 3 OrElse Not Integer.TryParse(args(0), ShopID) _
            OrElse Not Date.TryParseExact(args(1), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, StartDate) _
            OrElse Not Date.TryParseExact(args(2), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, EndDate) Then
            Console.Error.WriteLine("usage: Example SHOP_ID START_DATE END_DATE  (SHOP_ID 0 = every shop; dates as yyyy-MM-dd, END_DATE not included)")
            Return 1
        End If

        ' The connection string comes from the BAKERYREPORT_DB environment variable. The built-in
        ' local string is used only when that variable is unset, because If with two operands
        ' returns the first unless it is Nothing.
        Dim objCnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("BAKERYREPORT_DB"), "Server=127.0.0.1;Port=3307;Database=bakery;Uid=bakery;Pwd=bakery"))
        objCnn.Open()
        Dim objReport As New Report
        Dim outputString As String = "", grandTotal As Double, VATTotal As Double, GraphData As DataSet = Nothing
        ' The report takes both dates as SQL literals that are already quoted, so each is
        ' formatted under the invariant culture and wrapped in single quotes here.
        Dim SqlStartDate As String = "'" & StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        Dim SqlEndDate As String = "'" & EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"

        ' False asks for one group per shop rather than one merged summary. The two zeros leave
        ' bills unfiltered, matching the tests, which pass a transaction ID with flag 1 only when
        ' they want a single bill.
        Dim dtTable As DataTable = objReport.SaleReportBakeryGroup(False, 1, outputString, grandTotal, VATTotal, GraphData, SqlStartDate, SqlEndDate, ShopID, 0, 0, objCnn)
        ' Renders the table rows into outputString using the two row colours. When there are no
        ' sales, the tests expect only the closing table tag, so the opening tag is left to the
        ' caller.
        objReport.GenOutputSaleByBakeryDept(outputString, grandTotal, VATTotal, False, "#dddddd", "#bbbbbb", dtTable, ShopID, SqlStartDate, SqlEndDate, objCnn)
        ' Prepends the opening tag that the generated text does not contain.
        Console.WriteLine("<table>" & outputString)
        objCnn.Close()
        Return 0
    End Function

End Module
