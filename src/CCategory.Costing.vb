Imports System.Web
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions


Partial Public Class CCategory


    ''' <summary>
    ''' Builds a per-component cost table for one product, or for every product when ProductID is 0
    ''' or less, for the month SelMonth/SelYear. It stages recipe rows in the temporary table
    ''' DummyProducts, has CostInfo.MaterialStdCost fill DummyMaterialCost, joins the two and then
    ''' drops both tables, so every step must run on the same objCnn.
    ''' </summary>
    Public Function ProductUnitCost(ByVal ShopID As Integer, ByVal ProductID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim str_where As String = ""
        Dim interval_fromdate As String
        Dim interval_todate As String
        Dim strSQL As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer

        ' Only a positive ProductID narrows the query. The same " AND a.ProductID=..." fragment is
        ' appended to each of the three UNION branches below, so all branches filter alike.
        If ProductID > 0 And IsNumeric(ProductID) Then
            str_where &= " AND a.ProductID=" & ProductID.ToString
        End If

        ' Works out the first day of the selected month and of the month after it. December rolls
        ' into January of the next year: SelMonth 12 of year Y gives 12/Y and 1/(Y+1), while
        ' SelMonth 5 gives 5/Y and 6/Y.
        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        ' There are three branches by ProductSet. The first lists the direct components of the
        ' product's current component group (EndDate NULL). The second goes one level deeper, with
        ' SubProductID set to the intermediate product and amounts multiplied: 2 of a sub-product
        ' that uses 0.5 of a material gives 1. The third reports each component under that
        ' component product's own code and name. A product with no group still passes the EndDate
        ' test and yields one row with NULL component columns, and UNION drops duplicate rows
        ' across branches.
        strSQL = "select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder,a.ProductID,0 AS SubProductID,ProductDeptID,ProductCode,ProductName,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid where b.EndDate is NULL and ProductSet IN (0,3,5,14,15) " & _
        str_where & _
        " UNION select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,e.ShowOnOrder,a.ProductID,c.MaterialID AS SubProductID,a.ProductDeptID,a.ProductCode,a.ProductName,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join pcomponentgroup d ON c.materialid=d.productid left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID where b.EndDate is NULL and a.ProductSet IN (1,4,6) " & _
        str_where & _
        " UNION select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder,p.ProductID,0 AS SubProductID,p.ProductDeptID,p.ProductCode,p.ProductName,p.ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join Products p ON c.MaterialID=p.ProductID where b.EndDate is NULL and a.ProductSet IN (7) " & _
        str_where
        ' Dropping first lets the method run again on a connection that still holds a
        ' DummyProducts table from an earlier call.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProducts", objCnn)
        ' The INSERT below fills columns by position, so every SELECT branch above must keep
        ' exactly these 17 columns in this order.
        objDB.sqlExecute("create temporary table DummyProducts (PComponentID varchar(100),PGroupID int, SaleMode tinyint, ShowOnOrder tinyint,ProductID int, SubProductID int, ProductDeptID int, ProductCode varchar(50), ProductName varchar(100), ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit, Ordering int, FlexibleProductIncludePrice tinyint, FlexibleProductPrice decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyProducts " & strSQL, objCnn)

        'call costing here
        CostInfo.MaterialStdCost("DummyMaterialCost", SelMonth, SelYear, ShopID, objCnn)

        ' The queries below read MaterialID, TotalPrice and TotalAmount from DummyMaterialCost,
        ' which the costing call fills on this same connection. The product row is read only to
        ' pick the report shape. When ProductID is 0 or matches nothing, no row comes back and the
        ' detailed listing is used.
        Dim dt As DataTable = objDB.List("select * from Products where ProductID=" & ProductID.ToString, objCnn)

        ' For ProductSet 7 the result is one summed cost per component. Each path multiplies the
        ' amounts down three levels by the unit cost TotalPrice/TotalAmount, so 1 × 2 × 0.5 ×
        ' (100/10) = 10. The ProductComponent joins here do not filter by component group or sale
        ' mode. The c.Deleted=0 test drops paths whose material is missing from Materials or is
        ' deleted.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ProductSet") = 7 Then
            strSQL = "SELECT a.ProductCode,a.ProductName,a.MaterialAmount,a.FlexibleProductIncludePrice,a.FlexibleProductPrice,SUM(a.MaterialAmount*aa.MaterialAmount*aaa.MaterialAmount*b.TotalPrice/b.TotalAmount) As TotalCost" & _
                " FROM DummyProducts a left outer join ProductComponent aa ON a.MaterialID=aa.ProductID left outer join productcomponent aaa ON aa.MaterialID=aaa.ProductID" & _
                " LEFT OUTER JOIN DummyMaterialCost b ON aaa.MaterialID=b.MaterialID" & _
                " LEFT OUTER JOIN Materials c ON aaa.MaterialID=c.MaterialID " & _
                " WHERE c.Deleted=0 group by a.ProductCode,a.ProductName,a.MaterialAmount,a.FlexibleProductIncludePrice,a.FlexibleProductPrice Order By a.Ordering"
        Else
            ' Otherwise every staged row is returned with its unit cost, material name and code,
            ' unit name, and sub-product code and name. Rows whose material is missing or deleted
            ' fall out on c.Deleted=0. Sorting on SubProductID first puts direct components
            ' (SubProductID 0) ahead of nested ones.
            strSQL = "SELECT a.*,b.*,c.MaterialName,c.MaterialCode,d.UnitSmallName,e.ProductCode AS SubProductCode,e.ProductName AS SubProductName FROM DummyProducts a LEFT OUTER JOIN DummyMaterialCost b ON a.MaterialID=b.MaterialID LEFT OUTER JOIN Materials c ON a.MaterialID=c.MaterialID LEFT OUTER JOIN UnitSmall d ON a.UnitSmallID=d.UnitSmallID LEFT OUTER JOIN Products e ON a.SubProductID=e.ProductID WHERE c.Deleted=0 ORDER BY a.SubProductID,a.Ordering"
        End If

        ' The result must be read before the drops below, since both queries depend on the staged
        ' tables.
        ProductUnitCost = objDB.List(strSQL, objCnn)

        ' Dropping both tables keeps the next call on this connection from meeting leftover rows.
        ' In MySQL, DROP TABLE also removes a temporary table of that name.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
    End Function

    ''' <summary>
    ''' Follows the same staging and costing flow as the overload above. It adds a sale-mode filter
    ''' on the component rows and uses a different cost query for ProductSet 7.
    ''' </summary>
    Public Function ProductUnitCost(ByVal ShopID As Integer, ByVal ProductID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal SaleModeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim str_where As String = ""
        Dim interval_fromdate As String
        Dim interval_todate As String
        Dim strSQL As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer

        If ProductID > 0 And IsNumeric(ProductID) Then
            str_where &= " AND a.ProductID=" & ProductID.ToString
        End If

        ' A SaleModeID of 0 or more restricts all three branches to components of that sale mode.
        ' A negative value keeps every sale mode.
        If SaleModeID >= 0 And IsNumeric(SaleModeID) Then
            str_where &= " AND c.SaleMode=" & SaleModeID.ToString
        End If

        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        strSQL = "select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder,a.ProductID,0 AS SubProductID,ProductDeptID,ProductCode,ProductName,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid where b.EndDate is NULL and ProductSet IN (0,3,5,14,15) " & _
        str_where & _
        " UNION select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,e.ShowOnOrder,a.ProductID,c.MaterialID AS SubProductID,a.ProductDeptID,a.ProductCode,a.ProductName,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join pcomponentgroup d ON c.materialid=d.productid left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID where b.EndDate is NULL and a.ProductSet IN (1,4,6) " & _
        str_where & _
        " UNION select CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder,p.ProductID,0 AS SubProductID,p.ProductDeptID,p.ProductCode,p.ProductName,p.ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join Products p ON c.MaterialID=p.ProductID where b.EndDate is NULL and a.ProductSet IN (7) " & _
        str_where
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("create temporary table DummyProducts (PComponentID varchar(100),PGroupID int, SaleMode tinyint, ShowOnOrder tinyint,ProductID int, SubProductID int, ProductDeptID int, ProductCode varchar(50), ProductName varchar(100), ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit, Ordering int, FlexibleProductIncludePrice tinyint, FlexibleProductPrice decimal(18,4))", objCnn)
        ' Rows staged here are already narrowed by ProductID and SaleModeID, so both result
        ' queries see only the chosen sale mode.
        objDB.sqlExecute("insert into DummyProducts " & strSQL, objCnn)

        'call costing here
        CostInfo.MaterialStdCost("DummyMaterialCost", SelMonth, SelYear, ShopID, objCnn)

        ' Same product lookup as above: ProductSet 7 switches to the summed form, and any other
        ' case or a missing row gives the detailed listing.
        Dim dt As DataTable = objDB.List("select * from Products where ProductID=" & ProductID.ToString, objCnn)

        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ProductSet") = 7 Then
            ' Each staged component is expanded only through its current component group (EndDate
            ' NULL) and only with rows of the same sale mode. The cost is aa.MaterialAmount ×
            ' TotalPrice/TotalAmount with no scaling by a.MaterialAmount: 3 × (50/10) = 15 for one
            ' material, summed per component.
            strSQL = "SELECT a.ProductCode,a.ProductName,a.MaterialAmount,a.FlexibleProductIncludePrice,a.FlexibleProductPrice,SUM(aa.MaterialAmount*b.TotalPrice/b.TotalAmount) As TotalCost" & _
                " FROM DummyProducts a left outer join PComponentGroup pg ON a.MaterialID = pg.ProductID AND pg.EndDate IS NULL" & _
                " LEFT OUTER JOIN ProductComponent aa ON pg.ProductID = aa.ProductID AND pg.PGroupID = aa.PGroupID AND aa.SaleMode = a.SaleMode" & _
                " LEFT OUTER JOIN DummyMaterialCost b ON aa.MaterialID=b.MaterialID" & _
                " LEFT OUTER JOIN Materials c ON aa.MaterialID=c.MaterialID " & _
                " WHERE c.Deleted=0 group by a.ProductCode,a.ProductName,a.MaterialAmount,a.FlexibleProductIncludePrice,a.FlexibleProductPrice Order By a.Ordering"
        Else
            strSQL = "SELECT a.*,b.*,c.MaterialName,c.MaterialCode,d.UnitSmallName,e.ProductCode AS SubProductCode,e.ProductName AS SubProductName FROM DummyProducts a LEFT OUTER JOIN DummyMaterialCost b ON a.MaterialID=b.MaterialID LEFT OUTER JOIN Materials c ON a.MaterialID=c.MaterialID LEFT OUTER JOIN UnitSmall d ON a.UnitSmallID=d.UnitSmallID LEFT OUTER JOIN Products e ON a.SubProductID=e.ProductID WHERE c.Deleted=0 ORDER BY a.SubProductID,a.Ordering"
        End If

        ProductUnitCost = objDB.List(strSQL, objCnn)

        ' Both staging tables are dropped after the result has been read, as in the overload
        ' above.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost", objCnn)
    End Function

    ''' <summary>
    ''' Lists this month's detail lines from documents with DocumentStatus 2 whose type has
    ''' CalculateStandardProfitLoss set. Each line comes with its material, unit, vendor and staff
    ''' names. Material, product level and language filters are optional.
    ''' </summary>
    Public Function MaterialAvgStdCost(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, str_where, interval_fromdate, interval_todate As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer
        Dim intProductLevelID As Integer
        Dim dtProductLevel As DataTable

        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        ' The dates are spliced into the SQL and compared as DocumentDate >= from and < to. This
        ' half-open range covers the whole selected month and stops before the first day of the
        ' next.
        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        dtProductLevel = New DataTable
        ' GetProductLevel must return at least one row, since Rows(0) is read directly. A positive
        ' CalculateCostType replaces the level used in the filter, so documents are taken from
        ' that level instead of ProductLevelID.
        dtProductLevel = GetProductLevel(ProductLevelID, objCnn)
        intProductLevelID = ProductLevelID
        If dtProductLevel.Rows(0)("CalculateCostType") > 0 Then
            intProductLevelID = dtProductLevel.Rows(0)("CalculateCostType")
        End If

        str_where = ""
        ' docdetail keeps the material in its ProductID column, hence the filter on c.ProductID.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            str_where &= " AND c.ProductID=" & MaterialID.ToString
        End If

        ' When the mapped level is 0 or less, documents from every product level are listed.
        If intProductLevelID > 0 And IsNumeric(intProductLevelID) Then
            str_where &= " AND b.ProductLevelID=" & intProductLevelID.ToString
        End If

        If LangID > 0 And IsNumeric(LangID) Then
            str_where &= " AND a.LangID=" & LangID.ToString
        End If

        ' The inner joins keep only documents that have a type row for the same shop and at least
        ' one detail line. Vendors here are matched on VendorID alone.
        strSQL = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff, a.DocumentTypeName, a.DocumentTypeID,b.DocumentDate,b.InvoiceRef,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock, b.DocumentID,b.ShopID, " & _
                    "b.ProductLevelID,c.*,m.MaterialName,m.MaterialID,d.UnitSmallName,d.UnitSmallID,b.VendorID, " & _
                    " b.VendorGroupID,b.VendorShopID,v.VendorName " & _
                    "from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
                    " inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID" & _
                    " left outer join materials m ON c.ProductID=m.MaterialID " & _
                    " left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID " & _
                    " left outer join Vendors v ON b.VendorID=v.VendorID " & _
                    " left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
                    " left outer join Staffs s1 ON b.InputBy=s1.StaffID" & _
                    " where a.CalculateStandardProfitLoss=1 AND b.DocumentStatus=2 AND b.DocumentDate >= " & interval_fromdate & _
                    " AND b.DocumentDate < " & interval_todate & _
                    str_where & _
                    " Order By b.DocumentDate, b.DocumentTypeID, b.DocumentYear, b.DocumentMonth, b.DocumentNumber "

        Dim strErr As String
        strErr = strSQL
        strErr = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strErr, "'", "''") & "', {ts '" & Now.Year & Format(Now(), "-MM-dd HH:mm:ss") & "'})"


        MaterialAvgStdCost = objDB.List(strSQL, objCnn)
    End Function


    ''' <summary>
    ''' Lists every detail line of the month from documents with DocumentStatus 2 whose type moves
    ''' stock (MovementInStock not 0). It adds the template code and group ordering of each type.
    ''' Unlike MaterialAvgStdCost, ProductLevelID is used as given, and the standard profit/loss
    ''' flag is returned rather than filtered.
    ''' </summary>
    Public Function MaterialMovement(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, str_where, interval_fromdate, interval_todate As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer

        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        str_where = ""
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            str_where &= " AND c.ProductID=" & MaterialID.ToString
        End If

        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            str_where &= " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If

        If LangID > 0 And IsNumeric(LangID) Then
            str_where &= " AND a.LangID=" & LangID.ToString
        End If
        ' The computed Ordering maps NULL to 0 and a negative group ordering to a large positive
        ' one, so -2 becomes 20000. The ORDER BY still sorts on the raw a2.Ordering. A document
        ' type linked to several groups through DocumentTypeGroupValue returns each detail line
        ' once per group.
        strSQL = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff, " & _
               " a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, " & _
               " a.MovementInStock,b.InvoiceRef, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialID,m.MaterialName,d.UnitSmallName,d.UnitSmallID, b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName, dp.TemplateCode, " & _
               " IF (a2.Ordering IS NULL, 0, IF (a2.Ordering < 0, (a2.Ordering * -1 * 10000), a2.Ordering)) as Ordering" & _
               " from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
               " inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID " & _
               " left outer join materials m ON c.ProductID=m.MaterialID" & _
               " left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID " & _
               " left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID " & _
               " left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
               " left outer join Staffs s1 ON b.InputBy=s1.StaffID " & _
               " left outer join DocumentTypeGroupValue a1 ON a.DocumentTypeID=a1.DocumentTypeID " & _
               " left outer join DocumentTypeGroup a2 ON a1.DocumentTypeGroupID=a2.DocumentTypeGroupID " & _
                    " left outer join DocumentTemplate dp ON b.FromTemplateID = dp.TemplateID AND b.FromTemplateShopID = dp.TemplateShopID" & _
               " Where b.DocumentStatus=2 AND b.DocumentDate >= " & interval_fromdate & _
               " AND b.DocumentDate < " & interval_todate & _
               " AND  a.MovementInStock <> 0 " & str_where & _
               " Order By b.DocumentDate,a2.Ordering,b.InsertDate"

        MaterialMovement = objDB.List(strSQL, objCnn)


    End Function

    ''' <summary>
    ''' Lists the month's detail lines from documents with DocumentStatus 2, filtered by material,
    ''' level, language and optionally a document type group. No ORDER BY is applied, so row order
    ''' is left to the database.
    ''' </summary>
    Public Function MaterialDocument(ByVal ProductLevelID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, str_where, interval_fromdate, interval_todate As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer

        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        str_where = ""
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            str_where &= " AND c.ProductID=" & MaterialID.ToString
        End If

        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            str_where &= " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If

        If LangID > 0 And IsNumeric(LangID) Then
            str_where &= " AND a.LangID=" & LangID.ToString
        End If

        ' A DocumentTypeGroupID of 0 or less adds no document type filter.
        If DocumentTypeGroupID > 0 Then
            Dim strDetail As String = ""
            Dim dbDoc As DataTable
            Dim cnt As Integer


            If DocumentTypeGroupID = 9999 Then
                'query all transfer out document with different transfer form inventory
                str_where &= " AND a.DocumentTypeID IN (25,1001) AND b.FromInvID>1"

            Else
                ' The group's types become an IN list headed by -999, so each ID can be appended
                ' with its own leading comma: types 3 and 7 give "IN (-999,3,7)". A group with no
                ' types leaves the query unfiltered by type.
                dbDoc = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)

                For cnt = 0 To dbDoc.Rows.Count - 1
                    strDetail &= "," & dbDoc.Rows(cnt)("DocumentTypeID").ToString
                Next
                If strDetail <> "" Then
                    str_where &= " AND a.DocumentTypeID IN (-999" & strDetail & ")"
                End If

            End If
        End If

        ' Uses the same joins as MaterialMovement, but vendors need all three keys to match, and
        ' there are no group-ordering or template joins.
        strSQL = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff," & _
        "a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock,b.InvoiceRef, b.DocumentID,b.ShopID," & _
        "b.ProductLevelID,c.*,m.MaterialName,m.MaterialID,d.UnitSmallID,d.UnitSmallName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName" & _
        " from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID" & _
        " inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID" & _
        " left outer join materials m ON c.ProductID=m.MaterialID" & _
        " left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID" & _
        " left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID" & _
        " left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
        " left outer join Staffs s1 ON b.InputBy=s1.StaffID" & _
        " where b.DocumentStatus=2 AND b.DocumentDate >= " & interval_fromdate & _
        " AND b.DocumentDate < " & interval_todate & _
        str_where

        MaterialDocument = objDB.List(strSQL, objCnn)

    End Function


    ''' <summary>
    ''' Totals the standard cost of each month's document with DocumentStatus 2, one row per
    ''' document. CostInfo.MaterialStdCost fills DummyMaterialStandardCost_For_GroupType first, and
    ''' that table is dropped after the result is read. OrderByString is appended verbatim after the
    ''' GROUP BY, so it must be empty or a complete ORDER BY clause.
    ''' </summary>
    Public Function MaterialTypeGroupDocument(ByVal ProductLevelID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, str_where, interval_fromdate, interval_todate As String
        Dim selStartMonth, selStartYear, selEndMonth, selEndYear As Integer
        Dim intProductLevelID As Integer
        Dim dtProductLevel As DataTable

        If SelMonth = 12 Then
            selStartMonth = SelMonth
            selEndMonth = 1
            selStartYear = SelYear
            selEndYear = SelYear + 1
        Else
            selStartMonth = SelMonth
            selEndMonth = SelMonth + 1
            selStartYear = SelYear
            selEndYear = SelYear
        End If

        interval_fromdate = DateTimeUtil.FormatDate(1, selStartMonth, selStartYear)
        interval_todate = DateTimeUtil.FormatDate(1, selEndMonth, selEndYear)

        dtProductLevel = New DataTable
        ' The level mapping matches MaterialAvgStdCost, but here the mapped level only feeds the
        ' costing call. The document filter below still uses ProductLevelID as passed.
        dtProductLevel = GetProductLevel(ProductLevelID, objCnn)
        intProductLevelID = ProductLevelID
        If dtProductLevel.Rows(0)("CalculateCostType") > 0 Then
            intProductLevelID = dtProductLevel.Rows(0)("CalculateCostType")
        End If
        'call costing
        CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_GroupType", SelMonth, SelYear, intProductLevelID, objCnn)

        str_where = ""
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            str_where &= " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If

        If LangID > 0 And IsNumeric(LangID) Then
            str_where &= " AND a.LangID=" & LangID.ToString
        End If

        ' A positive ID filters to that group's types, 0 selects only type 10, and a negative ID
        ' leaves every type.
        If DocumentTypeGroupID > 0 Then
            Dim dbDoc As DataTable
            Dim strDoc As String
            Dim i As Integer

            dbDoc = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)

            strDoc = ""
            For i = 0 To dbDoc.Rows.Count - 1
                strDoc &= "," & dbDoc.Rows(i)("DocumentTypeID").ToString
            Next
            If strDoc <> "" Then
                str_where &= " AND a.DocumentTypeID IN (-999" & strDoc & ")"
            End If
        ElseIf DocumentTypeGroupID = 0 Then
            'Repacking Document Type
            str_where &= " AND a.DocumentTypeID IN (10)"
        End If

        ' Parentheses make the three comma-joined tables one operand, so the LEFT JOINs can refer
        ' to b as well as c. Each document's TotalDocPrice sums UnitSmallAmount ×
        ' TotalPrice/TotalAmount over its lines, so 4 units at 250/10 give 100. Lines with no cost
        ' row yield NULL, which SUM skips.
        strSQL = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff," & _
        "a.DocumentTypeName,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,SUM(c.UnitSmallAmount*std.TotalPrice/std.TotalAmount) AS TotalDocPrice" & _
        " from (documenttype a, document b, docdetail c) left outer join materials m ON c.ProductID=m.MaterialID" & _
        " left outer join DummyMaterialStandardCost_For_GroupType std ON c.ProductID=std.MaterialID" & _
        " left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID" & _
        " left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID" & _
        " left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
        " left outer join Staffs s1 ON b.InputBy=s1.StaffID" & _
        " where a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID" & _
        " AND b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID" & _
        " AND b.DocumentStatus=2 AND b.DocumentDate >= " & interval_fromdate & _
        " AND b.DocumentDate < " & interval_todate & _
        str_where & " group by a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName " & OrderByString

        MaterialTypeGroupDocument = objDB.List(strSQL, objCnn)

        ' The cost table is dropped only after the query above has read it, so the next call
        ' starts without it.
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_GroupType ", objCnn)

    End Function

    ''' <summary>
    ''' Returns one document type group when the ID is positive, or every group otherwise. The "0=0"
    ''' clause gives the optional filter something to follow with AND.
    ''' </summary>
    Public Function DocumentTypeGroup(ByVal DocumentTypeGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, str_where As String

        str_where = ""
        If DocumentTypeGroupID > 0 And IsNumeric(DocumentTypeGroupID) Then
            str_where &= " AND DocumentTypeGroupID=" & DocumentTypeGroupID.ToString
        End If

        strSQL = "select * from DocumentTypeGroup where 0=0 " & str_where
        DocumentTypeGroup = objDB.List(strSQL, objCnn)
    End Function

End Class
