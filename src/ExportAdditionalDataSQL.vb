' Builds a daily sales export broken down by product group from the POS order tables.
' MelvilorSaleByGroup aggregates order lines through three scratch tables that it creates, fills,
' reads and drops in a fixed order on the caller's connection. It then passes the group list and
' the per-date rows to MelvilorSaleByGroupOutput, which pivots them into one formatted row per
' sale date with one column per product group. That method then adds the date range, the group
' list and the shop's ProductLevel row to the caller's DataSet. Both methods read ProductLevel by
' shop ID to pick the "V" or "E" VAT layout, and GetDailySaleSetting is a separate read of
' MelvilorDailySaleConfig.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Friend Class ExportAdditionalDataSQL

    ''' <summary>
    ''' Runs inside the caller's transaction. Any failure, including a missing table, yields an
    ''' empty DataTable instead of an exception, so callers see zero rows both when nothing is
    ''' configured and when the read failed.
    ''' </summary>
    Public Shared Function GetDailySaleSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
        Dim strSQL As String
        Dim dtResult As DataTable

        strSQL = "Select * From MelvilorDailySaleConfig"

        Try
            dtResult = dbUtil.List(strSQL, objCnn, objTrans)
        Catch ex As Exception
            dtResult = New DataTable
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' There is no Try block here, so anything the CDBUtil calls raise reaches the caller, and
    ''' scratch tables created before that point remain until the next run drops them. A shopID of
    ''' zero or less disables the shop filter, and an empty start or end date disables the date
    ''' filter.
    ''' </summary>
    Public Shared Function MelvilorSaleByGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal startDate As String, ByVal endDate As String, ByRef dsResult As DataSet) As Boolean
        Dim dtColumnData, dtSaleData As DataTable
        Dim strWhere, strSQL As String
        Dim strVATableType As String
        Dim dtCheckLevel As DataTable

        strWhere = ""
        ' Every fragment is written against alias "a", which both OrderTransaction queries below
        ' use, so strWhere can be spliced into each of them.
        If shopID > 0 Then
            strWhere &= " AND a.ShopID = " & shopID & " "
        End If
        ' The range is half-open, from startDate up to but excluding endDate. Both strings are
        ' inserted unquoted, so each must already be a complete MySQL date expression, such as a
        ' quoted literal.
        If startDate <> "" And endDate <> "" Then
            strWhere &= " AND (a.SaleDate >= " & startDate & " AND a.SaleDate < " & endDate & ") "
        End If

        '-------------------------------------------------------
        'Check ProductLevel setting
        '-------------------------------------------------------
        strVATableType = "V"
        ' The shop ID is matched against ProductLevelID. With no matching row the layout stays
        ' "V".
        strSQL = "Select * From ProductLevel Where ProductLevelID = " & shopID
        dtCheckLevel = dbUtil.List(strSQL, objCnn)
        If dtCheckLevel.Rows.Count <> 0 Then
            ' In this method the layout only changes how RetailPrice is computed in the INSERT
            ' below; every other column is identical in both branches.
            If dtCheckLevel.Rows(0)("DisplayReceiptVATableType") = 2 Then
                strVATableType = "E"
            End If
        End If

        '-------------------------------------------------------
        'Create dummy table for line item sales detail
        '-------------------------------------------------------
        strSQL = "DROP TABLE IF EXISTS DummySaleGroupSummary"
        ' Dropping first clears a leftover table from an earlier run that stopped before its final
        ' drops, so CREATE TABLE cannot fail on an existing name.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "CREATE TABLE DummySaleGroupSummary(TransactionID int, ComputerID int, TransactionStatusID int, SaleDate datetime, " & _
                 " ProductGroupID int, ProductGroupCode varchar(50), ProductGroupName varchar(200), ProductGroupOrdering int, " & _
                 " Amount decimal(18,4), Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4), " & _
                 " VATAmount decimal(18,4), SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), " & _
                 " CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), OtherPercentDiscount decimal(18,4), " & _
                 " EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4))"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The key matches the GROUP BY of the INSERT, so each transaction on each computer
        ' contributes at most one row per product group.
        strSQL = "ALTER TABLE DummySaleGroupSummary ADD PRIMARY KEY (TransactionID , ComputerID, ProductGroupID)"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "INSERT INTO DummySaleGroupSummary(TransactionID, ComputerID, TransactionStatusID, SaleDate, ProductGroupID, ProductGroupCode, ProductGroupName, ProductGroupOrdering, " & _
                 "Amount, Price, TotalRetailPrice, RetailPrice, VATAmount, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, OtherPercentDiscount, " & _
                 "EachProductOtherDiscount, PricePromotionDiscount) "
        If strVATableType = "E" Then
            ' Products with no department or group fall into ProductGroupID 0, code '', name '-'
            ' and ordering -1. For a VATType 1 line, RetailPrice re-grosses the retail-minus-sale
            ' difference and then strips VAT. With 7 percent VAT, SalePrice 107 and
            ' TotalRetailPrice 97, it gives (107 + (97 - 107) * 107 / 100) * 100 / 107 = 96.3 *
            ' 100 / 107 = 90.00.
            strSQL &= "Select a.TransactionID, a.ComputerID, a.TransactionStatusID, a.SaleDate, IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID), " & _
                      " IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode), IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName), " & _
                      " IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering), " & _
                      " SUM(b.Amount) AS Amount, Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price, " & _
                      " SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice, " & _
                      " Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, (c.SalePrice + (c.TotalRetailPrice-c.SalePrice) * (100+a.VATPercent) / 100) * 100 / (100+a.VATPercent) ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice * 100 / (100+a.VATPercent),c.SalePrice),0))),2) AS RetailPrice, " & _
                      " Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent), IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, " & _
                      " Round(SUM(c.SalePrice),2) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, " & _
                      " SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, " & _
                      " SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                      " From OrderTransaction a INNER JOIN OrderDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID " & _
                      " INNER JOIN OrderDiscountDetail c ON b.TransactionID = c.TransactionID AND b.ComputerID = c.ComputerID AND " & _
                      " b.OrderDetailID = c.OrderDetailID LEFT OUTER JOIN Products p ON  b.ProductID = p.ProductID  LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                      " LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID" & _
                      " Where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strWhere & _
                      " GROUP BY a.TransactionID, a.ComputerID, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName "
        Else
            ' Here RetailPrice is just TotalRetailPrice for set types of zero or more and
            ' SalePrice for type -4, rounded to 2 places. VATAmount, the same in both branches,
            ' extracts VAT for VATType 1 (107 * 7 / 107 = 7), is zero for VATType 0, and adds it
            ' otherwise (100 * 7 / 100 = 7).
            strSQL &= "Select a.TransactionID, a.ComputerID, a.TransactionStatusID, a.SaleDate, IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID), " & _
                      "IF(pg.ProductGroupCode is NULL,'',pg.ProductGroupCode), IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName), " & _
                      " IF(pg.ProductGroupOrdering is NULL,-1,pg.ProductGroupOrdering), " & _
                      " SUM(b.Amount) AS Amount, Round(SUM(IF(b.ProductSetType >= 0 Or b.ProductSetType =-4, IF(b.VATType = 1, c.TotalPrice ,c.TotalPrice), 0)),2) AS Price, " & _
                      " SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))) AS TotalRetailPrice, " & _
                      " Round(SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice ,c.TotalRetailPrice), IF(b.ProductSetType = -4,IF(b.VATType = 1, c.SalePrice ,c.SalePrice),0))),2) AS RetailPrice, " & _
                      " Round(SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent), IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),IF(b.ProductSetType=-4,IF(b.VATType = 1,c.SalePrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.SalePrice * a.VATPercent/100)),0))),2) AS VATAmount, " & _
                      " Round(SUM(c.SalePrice),2) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, " & _
                      " SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, " & _
                      " SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                      " SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                      " From OrderTransaction a INNER JOIN OrderDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID " & _
                      " INNER JOIN OrderDiscountDetail c ON b.TransactionID = c.TransactionID AND b.ComputerID = c.ComputerID AND " & _
                      " b.OrderDetailID=c.OrderDetailID LEFT OUTER JOIN Products p ON  b.ProductID = p.ProductID  LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                      " LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID" & _
                      " Where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) " & strWhere & _
                      " GROUP BY a.TransactionID, a.ComputerID, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName "
        End If
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Groups whose Amount nets to zero across the whole range are dropped, so they get no
        ' output column. This sum covers every TransactionStatusID, while the per-date table below
        ' keeps only status 2. The order, by ProductGroupOrdering and then name, becomes the
        ' left-to-right column order of the export.
        strSQL = "Select ProductGroupID, ProductGroupCode, ProductGroupName, Sum(Amount) From DummySaleGroupSummary Group By ProductGroupID, ProductGroupCode, ProductGroupName Having Sum(Amount) <> 0 Order by ProductGroupOrdering,ProductGroupName"
        dtColumnData = dbUtil.List(strSQL, objCnn)

        '-------------------------------------------------------
        'Create dummy table for sales by date detail
        '-------------------------------------------------------
        strSQL = "DROP TABLE IF EXISTS DummySaleGroupSummaryByDate"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "CREATE TABLE DummySaleGroupSummaryByDate(SaleDate datetime, ProductGroupID int, ProductGroupName varchar(200), " & _
                 " ProductGroupOrdering int, Amount decimal(18,4), Price decimal(18,4), TotalRetailPrice decimal(18,4), RetailPrice decimal(18,4), " & _
                 " VATAmount decimal(18,4), SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), " & _
                 " CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), OtherPercentDiscount decimal(18,4), " & _
                 " EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4))"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Collapses the per-transaction rows to one row per sale date and group, and keeps only
        ' TransactionStatusID 2.
        strSQL = "INSERT INTO DummySaleGroupSummaryByDate(SaleDate, ProductGroupID, ProductGroupName, ProductGroupOrdering, Amount, Price, TotalRetailPrice, RetailPrice, " & _
                 "VATAmount, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount) " & _
                 "Select SaleDate, ProductGroupID, ProductGroupName, ProductGroupOrdering, SUM(Amount), SUM(Price), " & _
                 " SUM(TotalRetailPrice), SUM(RetailPrice), SUM(VATAmount), SUM(SalePrice), SUM(MemberDiscount), SUM(StaffDiscount), " & _
                 " SUM(CouponDiscount), SUM(VoucherDiscount), SUM(OtherPercentDiscount), SUM(EachProductOtherDiscount), " & _
                 " SUM(PricePromotionDiscount) From DummySaleGroupSummary Where TransactionStatusID = 2 Group By SaleDate, ProductGroupID, ProductGroupName, ProductGroupOrdering "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "DROP TABLE IF EXISTS DummyOrderTransactionByDate"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "CREATE TABLE DummyOrderTransactionByDate(SaleDate datetime, NoCustomer int, TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), " & _
                 "TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4))"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Gives one row per sale date with receipt-level totals for status 2. Each transaction's
        ' value is rounded before summing, so two transactions of 10.004 total 20.00, whereas
        ' rounding the sum would give 20.01.
        strSQL = "INSERT INTO DummyOrderTransactionByDate(SaleDate, NoCustomer, TransactionVATable, TransactionVAT, TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT) " & _
                 "Select SaleDate, SUM(NoCustomer), SUM(Round(TransactionVATable,2)), SUM(Round(TransactionVAT,2)), SUM(Round(TransactionExcludeVAT,2)), " & _
                 " SUM(Round(ServiceCharge,2)), SUM(Round(ServiceChargeVAT,2)) From OrderTransaction a Where TransactionStatusID = 2 AND ReceiptID > 0 " & strWhere & _
                 " Group By SaleDate"
        dbUtil.sqlExecute(strSQL, objCnn)

        'Start get data
        strSQL = "Select a.SaleDate, DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey, 2 As TransactionStatusID, c.ProductGroupID, " & _
                 " c.ProductGroupName, SUM(Round(a.TransactionVATable,2)) As TransactionVATable, SUM(a.NoCustomer) AS TotalCustomer, " & _
                 " SUM(a.TransactionVAT) As TransactionVAT, SUM(Round(a.TransactionExcludeVAT,2)) As TransactionExcludeVAT, " & _
                 " SUM(Round(a.ServiceCharge,2)) As ServiceCharge, SUM(Round(a.ServiceChargeVAT,2)) As ServiceChargeVAT, SUM(c.Amount) AS Amount, " & _
                 " SUM(c.Price) As Price, SUM(c.RetailPrice) As RetailPrice, SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice, " & _
                 " SUM(c.MemberDiscount + c.StaffDiscount + c.CouponDiscount + c.VoucherDiscount + c.OtherPercentDiscount + c.EachProductOtherDiscount +  " & _
                 " c.PricePromotionDiscount + (c.TotalRetailPrice-c.Price)) AS TotalDiscount FROM DummyOrderTransactionByDate a, DummySaleGroupSummaryByDate c " & _
                 " Where a.SaleDate = c.SaleDate GROUP BY a.SaleDate,c.ProductGroupID,c.ProductGroupName Order By a.SaleDate"
        dtSaleData = dbUtil.List(strSQL, objCnn)

        '-------------------------------------------------------
        'Drop all dummy tables
        '-------------------------------------------------------
        strSQL = "DROP TABLE IF EXISTS DummySaleGroupSummary"
        ' All scratch tables are dropped after both result tables have been read and before any
        ' formatting, so the output step depends only on the two in-memory tables.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "DROP TABLE IF EXISTS DummySaleGroupSummaryByDate"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "DROP TABLE IF EXISTS DummyOrderTransactionByDate"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The DataSet is filled by this call, and its return value is not used.
        MelvilorSaleByGroupOutput(dbUtil, objCnn, shopID, startDate, endDate, dtColumnData, dtSaleData, dsResult)

        Return True
    End Function

    ''' <summary>
    ''' Builds four tables into dsResult: ExportDailySaleDetail, MelvilorDataOutput, MelvilorGroupData
    ''' and MelvilorProductLevel. dsResult must already exist and must not hold tables with these
    ''' names, because DataSet.Tables.Add rejects duplicate names.
    ''' </summary>
    Private Shared Function MelvilorSaleByGroupOutput(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal dtColumnData As DataTable, ByVal dtSaleData As DataTable, ByRef dsResult As DataSet) As Boolean
        Dim dtExportDailySaleDetail, dtOutput As DataTable
        Dim rowResult As DataRow
        Dim sqlFind As String
        Dim rowFounds As DataRow()
        Dim i, j, k As Integer
        Dim saleDate As Date
        Dim strTransactionKey As String
        Dim minSaleDate, maxSaleDate As Date
        Dim totalSale, discount, grossSale As Decimal
        Dim netVatable, netVAT, netService, netTotal, netDiscount, netGrossSale As Decimal
        Dim fieldPrice As Decimal
        Dim recordFound As Boolean
        Dim dtCheckLevel As DataTable
        Dim strSQL, VATableType As String

        ' The net totals accumulate across dates within this call.
        netVatable = 0
        netVAT = 0
        netService = 0
        netGrossSale = 0
        netDiscount = 0
        netTotal = 0

        '-------------------------------------------------------
        'Create dummy table for sales by date group and cate
        '-------------------------------------------------------
        dtOutput = New DataTable
        dtOutput.TableName = "MelvilorDataOutput"

        dtOutput.Columns.Add("OutletNo", Type.GetType("System.String"))
        dtOutput.Columns.Add("SaleDate", Type.GetType("System.DateTime"))
        dtOutput.Columns.Add("Guest", Type.GetType("System.String"))
        ' Column names are "GroupCode_" plus the group code, so the fallback group with code ''
        ' becomes "GroupCode_". Two groups sharing a code would make Columns.Add throw.
        For i = 0 To dtColumnData.Rows.Count - 1
            dtOutput.Columns.Add("GroupCode_" & dtColumnData.Rows(i)("ProductGroupCode"), Type.GetType("System.String"))
        Next
        dtOutput.Columns.Add("Discount", Type.GetType("System.String"))
        dtOutput.Columns.Add("SaleAmount", Type.GetType("System.String"))
        dtOutput.Columns.Add("ServiceCharge", Type.GetType("System.String"))
        dtOutput.Columns.Add("TotalSale", Type.GetType("System.String"))
        dtOutput.Columns.Add("VATable", Type.GetType("System.String"))
        dtOutput.Columns.Add("VAT", Type.GetType("System.String"))
        dtOutput.Columns.Add("GrossSale", Type.GetType("System.String"))
        dtOutput.Columns.Add("AvgHead", Type.GetType("System.String"))

        '-------------------------------------------------------
        'Check ProductLevel setting
        '-------------------------------------------------------
        strSQL = "Select * From ProductLevel Where ProductLevelID = " & shopID
        ' This is the same shop-ID lookup as in MelvilorSaleByGroup, repeated here so the layout
        ' and OutletNo come from one row. The row is also returned to the caller as
        ' MelvilorProductLevel.
        dtCheckLevel = dbUtil.List(strSQL, objCnn)

        VATableType = "V"
        If dtCheckLevel.Rows.Count <> 0 Then
            If dtCheckLevel.Rows(0)("DisplayReceiptVATableType") = 2 Then
                VATableType = "E"
            End If
        End If
        grossSale = 0

        strTransactionKey = ""
        minSaleDate = Nothing
        maxSaleDate = Nothing

        ' The loop relies on dtSaleData being ordered by SaleDate, so all group rows of one date
        ' are adjacent.
        For i = 0 To dtSaleData.Rows.Count - 1
            saleDate = dtSaleData.Rows(i)("SaleDate")

            ' An unset Date compares equal to Nothing, so the first row seeds both bounds. With no
            ' rows, both keep the default Date value.
            If minSaleDate = Nothing Then
                minSaleDate = saleDate
            Else
                If minSaleDate > saleDate Then
                    minSaleDate = saleDate
                End If
            End If
            If maxSaleDate = Nothing Then
                maxSaleDate = saleDate
            Else
                If maxSaleDate < saleDate Then
                    maxSaleDate = saleDate
                End If
            End If

            ' A new output row starts only when the date key changes, which gives exactly one
            ' output row per date. Later rows of the same date are already consumed through
            ' rowFounds.
            If dtSaleData.Rows(i)("TransactionKey") <> strTransactionKey Then
                rowResult = dtOutput.NewRow

                ' OutletNo is the ProductLevelCode of the row matched by shopID, left empty with no such row.
                If dtCheckLevel.Rows.Count <> 0 Then
                    rowResult("OutletNo") = dtCheckLevel.Rows(0)("ProductLevelCode")
                End If
                ' Drops any time part so the export shows a plain date.
                rowResult("SaleDate") = saleDate.Date
                ' Every group row of a date carries the same date-level customer count, so the
                ' first row's value stands for the whole date.
                rowResult("Guest") = dtSaleData.Rows(i)("TotalCustomer")
                totalSale = 0
                discount = 0

                ' Collects every group row of the current date, including rows already passed in
                ' the outer loop.
                sqlFind = "TransactionKey = '" & dtSaleData.Rows(i)("TransactionKey") & "'"
                rowFounds = dtSaleData.Select(sqlFind)

                ' Walks the groups in column order. A group with no row for this date, or with a
                ' zero RetailPrice, shows "-".
                For j = 0 To dtColumnData.Rows.Count - 1
                    recordFound = False
                    For k = 0 To rowFounds.Length - 1
                        If dtColumnData.Rows(j)("ProductGroupID") = rowFounds(k)("ProductGroupID") Then
                            If VATableType = "V" Then
                                fieldPrice = rowFounds(k)("RetailPrice")
                            Else
                                fieldPrice = rowFounds(k)("RetailPrice")
                            End If

                            ' Only groups present in dtColumnData add to totalSale and discount,
                            ' so zero-Amount groups excluded earlier never reach the totals.
                            totalSale += fieldPrice
                            discount += rowFounds(k)("TotalDiscount")
                            If fieldPrice <> 0 Then
                                ' The format adds thousands separators and two decimals, so 1234.5
                                ' becomes "1,234.50".
                                rowResult("GroupCode_" & dtColumnData.Rows(j)("ProductGroupCode")) = Format(fieldPrice, "##,##0.00")
                            Else
                                rowResult("GroupCode_" & dtColumnData.Rows(j)("ProductGroupCode")) = "-"
                            End If
                            recordFound = True
                        End If
                    Next

                    If recordFound = False Then
                        rowResult("GroupCode_" & dtColumnData.Rows(j)("ProductGroupCode")) = "-"
                    End If
                Next

                ' In "V" the service charge shown includes its VAT, and GrossSale equals
                ' TotalSale. For totalSale 1000, discount 50, ServiceCharge 100, ServiceChargeVAT
                ' 7 and 4 guests: SaleAmount 950, ServiceCharge 107, TotalSale 1057.00 and AvgHead
                ' 264.25.
                If VATableType = "V" Then
                    ' The final query hard-codes TransactionStatusID as 2, so this condition holds
                    ' for every date that reaches here.
                    If dtSaleData.Rows(i)("TransactionStatusID") = 2 Then
                        netVatable += (totalSale - discount)
                        netVAT += discount
                        netService += ((totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT")) - discount)

                        netGrossSale += (totalSale - discount)
                        netDiscount += discount
                        netTotal += ((totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT")) - discount)
                    End If

                    rowResult("Discount") = Format(discount, "##,##0.00")
                    rowResult("SaleAmount") = Format(totalSale - discount, "##,##0.00")
                    rowResult("ServiceCharge") = Format(dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT"), "##,##0.00")
                    rowResult("TotalSale") = Format(totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT") - discount, "##,##0.00")
                    ' VATable and VAT come straight from the receipt-level date totals, not from
                    ' the group lines.
                    rowResult("VATable") = Format(dtSaleData.Rows(i)("TransactionVATable"), "##,##0.00")
                    rowResult("VAT") = Format(dtSaleData.Rows(i)("TransactionVAT"), "##,##0.00")
                    rowResult("GrossSale") = Format(totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT") - discount, "##,##0.00")
                    ' A date with no recorded customers shows "-" instead of dividing by zero.
                    If dtSaleData.Rows(i)("TotalCustomer") <> 0 Then
                        rowResult("AvgHead") = Format((totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT") - discount) / dtSaleData.Rows(i)("TotalCustomer"), "##,##0.00")
                    Else
                        rowResult("AvgHead") = "-"
                    End If

                    grossSale = (totalSale + dtSaleData.Rows(i)("ServiceCharge") + dtSaleData.Rows(i)("ServiceChargeVAT")) - discount
                Else
                    ' In "E" the service charge excludes its VAT, and GrossSale adds the receipt
                    ' VAT. With totalSale 1000, discount 50, ServiceCharge 100, TransactionVAT
                    ' 73.5 and 4 guests: TotalSale 1050.00, GrossSale 1123.50, AvgHead 262.50.
                    If dtSaleData.Rows(i)("TransactionStatusID") = 2 Then
                        netVatable += (totalSale - discount)
                        netVAT += discount
                        netService += (totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount)

                        netGrossSale += (totalSale - discount)
                        netDiscount += discount
                        netTotal += (totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount)
                    End If

                    rowResult("Discount") = Format(discount, "##,##0.00")
                    rowResult("SaleAmount") = Format(totalSale - discount, "##,##0.00")
                    rowResult("ServiceCharge") = Format(dtSaleData.Rows(i)("ServiceCharge"), "##,##0.00")
                    rowResult("TotalSale") = Format(totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount, "##,##0.00")
                    ' Here VATable is shown net of VAT: TransactionVATable 1123.50 with
                    ' TransactionVAT 73.50 gives 1,050.00.
                    rowResult("VATable") = Format(dtSaleData.Rows(i)("TransactionVATable") - dtSaleData.Rows(i)("TransactionVAT"), "##,##0.00")
                    rowResult("VAT") = Format(dtSaleData.Rows(i)("TransactionVAT"), "##,##0.00")
                    rowResult("GrossSale") = Format(totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount + dtSaleData.Rows(i)("TransactionVAT"), "##,##0.00")
                    If dtSaleData.Rows(i)("TotalCustomer") <> 0 Then
                        rowResult("AvgHead") = Format((totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount) / dtSaleData.Rows(i)("TotalCustomer"), "##,##0.00")
                    Else
                        rowResult("AvgHead") = "-"
                    End If

                    grossSale = (totalSale + dtSaleData.Rows(i)("ServiceCharge") - discount) + dtSaleData.Rows(i)("TransactionVAT")
                End If
                dtOutput.Rows.Add(rowResult)

            End If
            ' Stored after every row, not only new ones, so the comparison above always checks
            ' against the row just before.
            strTransactionKey = dtSaleData.Rows(i)("TransactionKey")

        Next

        'Create date range
        dtExportDailySaleDetail = New DataTable
        dtExportDailySaleDetail.Columns.Add("StartSaleDate", Type.GetType("System.DateTime"))
        dtExportDailySaleDetail.Columns.Add("EndSaleDate", Type.GetType("System.DateTime"))
        rowResult = dtExportDailySaleDetail.NewRow
        rowResult("StartSaleDate") = minSaleDate
        rowResult("EndSaleDate") = maxSaleDate
        dtExportDailySaleDetail.Rows.Add(rowResult)
        dtExportDailySaleDetail.TableName = "ExportDailySaleDetail"
        ' Tables.Add throws if dsResult already holds a table with the same name, so dsResult must
        ' not be reused across calls.
        dsResult.Tables.Add(dtExportDailySaleDetail)

        dtOutput.TableName = "MelvilorDataOutput"
        dsResult.Tables.Add(dtOutput)

        ' The caller's group list table itself is renamed and attached, not a copy of it, so its
        ' TableName changes for the caller too.
        dtColumnData.TableName = "MelvilorGroupData"
        dsResult.Tables.Add(dtColumnData)

        dtCheckLevel.TableName = "MelvilorProductLevel"
        dsResult.Tables.Add(dtCheckLevel)

        Return True
    End Function

End Class
