' Runs both jobs against the MariaDB that start-mariadb.sh starts; each test seeds its own rows.
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSe_AdditionalManageData
Imports Xunit

''' <summary>
''' xUnit builds a fresh instance for each test, so the constructor's wipe and seed run before every
''' test and Dispose closes the connection after it. Rows a test writes stay in the database until
''' the next constructor deletes them.
''' </summary>
Public Class AdditionalDataTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor opens this connection. Every test uses it for the export, for the import and
    ''' for its checks, and Import begins its transaction on it.
    ''' </summary>
    Private ReadOnly conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), "Server=127.0.0.1;Port=3306;Database=posdb;Uid=posuser;Pwd=pospass;SslMode=None"))
    Private ReadOnly dbUtil As New CDBUtil

    Public Sub New()
        ' The export formats its figures with the current culture.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        conn.Open()
        ' Every row of all eight tables is deleted, MelvilorWebSaleData included, so the counts
        ' and stored values asserted later come from the current test alone.
        For Each table In {"ProductLevel", "ProductGroup", "ProductDept", "Products", "OrderTransaction", "OrderDetail", "OrderDiscountDetail", "MelvilorWebSaleData"}
            dbUtil.sqlExecute("DELETE FROM " & table, conn)
        Next
        ' DRK is ordered before FOOD, so the group columns come in that order.
        dbUtil.sqlExecute("INSERT INTO ProductGroup VALUES (10,'FOOD','Food',2),(20,'DRK','Drink',1);" &
                          "INSERT INTO ProductDept VALUES (100,10),(200,20); INSERT INTO Products VALUES (1000,100),(2000,200)", conn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Dispose()
    End Sub

    ' One transaction of one line a product: lines are (productID, totalRetailPrice, salePrice, memberDiscount).
    Private Sub AddSale(ByVal transactionID As Integer, ByVal shopID As Integer, ByVal saleDate As String, ByVal customers As Integer _
                        , ByVal vatable As Decimal, ByVal vat As Decimal, ByVal serviceCharge As Decimal, ByVal serviceChargeVAT As Decimal _
                        , ByVal ParamArray lines As Decimal()())
        ' Each transaction is stored with status 2, VAT percent 7 and its own ID as receipt ID.
        ' The vatable, VAT and service charge figures go in as given, so each expected output can
        ' be traced straight from the arguments.
        Dim cmd As New MySqlCommand("INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptID, NoCustomer, VATPercent, TransactionVATable, TransactionVAT, ServiceCharge, ServiceChargeVAT) " &
                                    "VALUES (@t, 1, @shop, @date, 2, @t, @customers, 7, @vatable, @vat, @sc, @scvat)", conn)
        cmd.Parameters.AddWithValue("@t", transactionID)
        cmd.Parameters.AddWithValue("@shop", shopID)
        cmd.Parameters.AddWithValue("@date", saleDate)
        cmd.Parameters.AddWithValue("@customers", customers)
        cmd.Parameters.AddWithValue("@vatable", vatable)
        cmd.Parameters.AddWithValue("@vat", vat)
        cmd.Parameters.AddWithValue("@sc", serviceCharge)
        cmd.Parameters.AddWithValue("@scvat", serviceChargeVAT)
        cmd.ExecuteNonQuery()
        ' OrderDetailID restarts at 1 in each transaction, and TotalPrice and TotalRetailPrice
        ' both take the line's second number.
        For i = 0 To lines.Length - 1
            cmd = New MySqlCommand("INSERT INTO OrderDetail VALUES (@d, @t, 1, @p, 0, 1, 1);" &
                                   "INSERT INTO OrderDiscountDetail(OrderDetailID, TransactionID, ComputerID, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount) VALUES (@d, @t, 1, @trp, @trp, @sale, @member)", conn)
            cmd.Parameters.AddWithValue("@d", i + 1)
            cmd.Parameters.AddWithValue("@t", transactionID)
            ' Per the constructor's seed, product 1000 is in dept 100 of group FOOD and 2000 is in
            ' dept 200 of group DRK, so the product ID picks the group column that the line's
            ' retail price counts toward.
            cmd.Parameters.AddWithValue("@p", lines(i)(0))
            cmd.Parameters.AddWithValue("@trp", lines(i)(1))
            cmd.Parameters.AddWithValue("@sale", lines(i)(2))
            cmd.Parameters.AddWithValue("@member", lines(i)(3))
            cmd.ExecuteNonQuery()
        Next
    End Sub

    ' Shop 1 sells on two days; a sale on the exclusive end date and one in another shop stay out.
    Private Function ExportShopOne() As DataSet
        ' The third value, 0, is the level setting the first test runs under; the VAT-excluded
        ' test seeds 2 instead.
        dbUtil.sqlExecute("INSERT INTO ProductLevel VALUES (1,'S001',0)", conn)
        AddSale(1, 1, "2026-12-01", 2, 200, 14, 10, 0.7D, {1000, 100, 90, 10}, {2000, 50, 50, 0})
        AddSale(2, 1, "2026-12-02", 4, 300, 21, 0, 0, {1000, 300, 300, 0})
        AddSale(3, 1, "2026-12-03", 1, 80, 5, 0, 0, {2000, 80, 80, 0})
        AddSale(4, 2, "2026-12-01", 1, 70, 5, 0, 0, {2000, 70, 70, 0})
        Return Export(1, "'2026-12-01'", "'2026-12-03'")
    End Function

    Private Function Export(ByVal shopID As Integer, ByVal dateFrom As String, ByVal dateTo As String) As DataSet
        Dim ds As New DataSet
        Dim resultText As String = Nothing
        ' Success and an empty result text are asserted here, so callers get only a filled data
        ' set; on failure the result text becomes the assertion message.
        Assert.True(pRoMiSeAdditionalManageData.ExportAdditionalDataToDataSet(dbUtil, conn, 0, shopID, shopID, dateFrom, dateTo, ds, resultText), resultText)
        Assert.Equal("", resultText)
        Return ds
    End Function

    Private Function Import(ByVal ds As DataSet, ByRef resultText As String) As Boolean
        Dim trans As MySqlTransaction = conn.BeginTransaction()
        ' A fixed update date keeps the stored rows the same on each run, and like the example
        ' program this commits only when the import returns True.
        Import = pRoMiSeAdditionalManageData.ImportAdditionalDataFromDataSet(dbUtil, conn, trans, "2026-12-16 10:00:00", ds, resultText)
        If Import Then trans.Commit() Else trans.Rollback()
    End Function

    Private Shared Function Cells(ByVal row As DataRow) As String
        ' The first two items, OutletNo and SaleDate, are skipped, so the joined string starts at
        ' Guest.
        Return String.Join("|", row.ItemArray.Skip(2))
    End Function

    <Fact>
    Public Sub ExportFillsTheDailyFiguresByGroupForOneShopAndRange()
        Dim ds As DataSet = ExportShopOne()

        Assert.Equal({"ExportDailySaleDetail", "MelvilorDataOutput", "MelvilorGroupData", "MelvilorProductLevel"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' StartSaleDate is the start date passed in, while EndSaleDate is 12-02, the day before
        ' the exclusive end date.
        Assert.Equal(#12/1/2026#, ds.Tables("ExportDailySaleDetail").Rows(0)("StartSaleDate"))
        Assert.Equal(#12/2/2026#, ds.Tables("ExportDailySaleDetail").Rows(0)("EndSaleDate"))
        Assert.Equal({"DRK", "FOOD"}, ds.Tables("MelvilorGroupData").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProductGroupCode"))))
        Assert.Equal("S001", CStr(ds.Tables("MelvilorProductLevel").Rows(0)("ProductLevelCode")))

        ' Day one traced: sale amount 140 = 100 + 50 - 10 discount, service charge 10.70 = 10 +
        ' 0.7, total 150.70 = 140 + 10.70, gross equal to total under this setting, and 150.70 / 2
        ' guests = 75.35 a head.
        Dim output As DataTable = ds.Tables("MelvilorDataOutput")
        Assert.Equal("OutletNo|SaleDate|Guest|GroupCode_DRK|GroupCode_FOOD|Discount|SaleAmount|ServiceCharge|TotalSale|VATable|VAT|GrossSale|AvgHead", String.Join("|", output.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        Assert.Equal(2, output.Rows.Count)
        Assert.Equal("S001", CStr(output.Rows(0)("OutletNo")))
        Assert.Equal(#12/1/2026#, output.Rows(0)("SaleDate"))
        ' Service charge and total include the service charge VAT in this ("V") setting.
        Assert.Equal("2|50.00|100.00|10.00|140.00|10.70|150.70|200.00|14.00|150.70|75.35", Cells(output.Rows(0)))
        ' Day two sold no DRK, so that cell is '-', and 300 / 4 guests gives 75.00.
        Assert.Equal("4|-|300.00|0.00|300.00|0.00|300.00|300.00|21.00|300.00|75.00", Cells(output.Rows(1)))
    End Sub

    <Fact>
    Public Sub ExportWithVATExcludedTakesVATOutOfRetailPriceAndAddsItToGrossSale()
        ' Setting 2 on this level is the case the test name calls VAT excluded.
        dbUtil.sqlExecute("INSERT INTO ProductLevel VALUES (3,'S003',2)", conn)
        ' Day one traced: sale amount 100 = 113 - 13, VATable 100 = 107 - 7 rather than the stored
        ' 107, total 110 = 100 + 10, gross 117 = 110 + 7, and the average a head 110 / 1 uses the
        ' total, not the gross.
        AddSale(5, 3, "2026-12-05", 1, 107, 7, 10, 0.7D, {1000, 120, 107, 13})
        AddSale(6, 3, "2026-12-06", 0, 107, 7, 0, 0, {1000, 107, 107, 0})

        ' Only FOOD is sold in this range, so the output has a single group column and each row
        ' has one cell fewer than in the first test.
        Dim output As DataTable = Export(3, "'2026-12-05'", "'2026-12-07'").Tables("MelvilorDataOutput")

        ' 107 * 100 / 107 + (120 - 107) = 113; the service charge leaves out its VAT.
        Assert.Equal("1|113.00|13.00|100.00|10.00|110.00|100.00|7.00|117.00|110.00", Cells(output.Rows(0)))
        ' A day with no customers has no average a head.
        Assert.Equal("0|100.00|0.00|100.00|0.00|100.00|100.00|7.00|107.00|-", Cells(output.Rows(1)))
    End Sub

    <Fact>
    Public Sub ExportOfAllShopsWithNoProductLevelRowLeavesOutletNoEmptyAndImports()
        AddSale(6, 1, "2026-12-05", 1, 50, 3, 0, 0, {1000, 50, 50, 0})
        AddSale(7, 2, "2026-12-05", 1, 30, 2, 0, 0, {2000, 30, 30, 0})
        AddSale(8, 2, "2026-12-06", 0, 20, 1, 0, 0, {2000, 20, 20, 0})

        ' Shop 0 covers every shop, so day one sums shops 1 and 2: 2 guests, DRK 30, FOOD 50, VAT
        ' 3 + 2 = 5, and 80 / 2 = 40 a head.
        Dim ds As DataSet = Export(0, "'2026-12-05'", "'2026-12-07'")
        Dim output As DataTable = ds.Tables("MelvilorDataOutput")

        Assert.Equal(0, ds.Tables("MelvilorProductLevel").Rows.Count)
        Assert.True(IsDBNull(output.Rows(0)("OutletNo")))
        ' With no level row the figures follow the pattern of setting 0: VATable is the stored sum
        ' and gross equals total.
        Assert.Equal("2|30.00|50.00|0.00|80.00|0.00|80.00|80.00|5.00|80.00|40.00", Cells(output.Rows(0)))
        Assert.Equal("0|20.00|-|0.00|20.00|0.00|20.00|20.00|1.00|20.00|-", Cells(output.Rows(1)))
        ' The import takes the empty product level table as none.
        Dim resultText As String = Nothing
        Assert.True(Import(ds, resultText), resultText)
    End Sub

    <Fact>
    Public Sub ExportOnAnErrorReturnsFalseWithTheException()
        Dim resultText As String = ""

        ' The start date goes in without quotes, so the pasted word is no date literal and the
        ' query fails in MySQL; the result text carries the exception's type name.
        Assert.False(pRoMiSeAdditionalManageData.ExportAdditionalDataToDataSet(dbUtil, conn, 0, 1, 1, "not_a_date", "'2026-12-06'", New DataSet, resultText))
        Assert.Contains("MySqlException", resultText)
    End Sub

    <Fact>
    Public Sub ImportStoresTheExportedDaysAndRestoresTheTableNames()
        Dim ds As DataSet = ExportShopOne()
        Dim resultText As String = Nothing

        ' The stub import reads a table named DataOutput, so this passing means the import handed
        ' over the exported output under that name and then renamed the tables back, as the next
        ' assert checks.
        Assert.True(Import(ds, resultText), resultText)
        Assert.Equal("", resultText)
        Assert.Equal({"ExportDailySaleDetail", "MelvilorDataOutput", "MelvilorGroupData", "MelvilorProductLevel"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' Each output cell is stored as its own row of formatted text: FOOD was 100.00 on 12-01
        ' and 300.00 on 12-02.
        Dim stored As DataTable = dbUtil.List("SELECT SaleDate, ColumnValue FROM MelvilorWebSaleData WHERE ProductLevelID = 1 AND ColumnName = 'GroupCode_FOOD' ORDER BY SaleDate", conn)
        Assert.Equal({"100.00", "300.00"}, stored.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ColumnValue"))))
    End Sub

    <Fact>
    Public Sub ImportFailureReturnsFalseAfterTheFixedPrefix()
        Dim ds As DataSet = ExportShopOne()
        ' With the output table gone the import fails; the assertions need only some error text
        ' after the fixed prefix.
        ds.Tables.Remove("MelvilorDataOutput")
        Dim resultText As String = Nothing

        Assert.False(Import(ds, resultText))
        Assert.StartsWith("Import Daily Sale Failed. :", resultText)
        Assert.True(resultText.Length > "Import Daily Sale Failed. :".Length)
    End Sub

    <Fact>
    Public Sub ImportReadsAnExistingProductLevelTableAndLeavesTheMelvilorOneAlone()
        Dim ds As DataSet = ExportShopOne()
        ' A table named ProductLevel in the data set makes the import store under its ID 7 instead
        ' of the exported level 1.
        Dim level As DataTable = ds.Tables.Add("ProductLevel")
        level.Columns.Add("ProductLevelID", GetType(Integer))
        level.Columns.Add("ProductLevelCode", GetType(String))
        level.Rows.Add(7, "S007")
        Dim resultText As String = Nothing

        Assert.True(Import(ds, resultText), resultText)
        ' The Melvilor tables stay in the data set under their own names.
        Assert.True(ds.Tables.Contains("MelvilorProductLevel"))
        Assert.True(ds.Tables.Contains("MelvilorDataOutput"))
        ' 24 rows = 2 days times the 12 output columns other than SaleDate, one row a cell.
        Assert.Equal(24, dbUtil.List("SELECT * FROM MelvilorWebSaleData WHERE ProductLevelID = 7", conn).Rows.Count)
        Assert.Equal(0, dbUtil.List("SELECT * FROM MelvilorWebSaleData WHERE ProductLevelID = 1", conn).Rows.Count)
    End Sub

End Class
