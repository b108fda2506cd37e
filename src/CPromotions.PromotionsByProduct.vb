' Saves and loads product-level promotion settings in MySQL, and builds grid-shaped tables for
' promotion screens. PromoByProductUpdate reads posted form fields, then deletes and re-inserts
' rows in PromotionProducts and PromotionDiscount. PromoByProduct and PromotionDetails build
' fixed-name helper tables (DummyPromoByProducts, DummyProducts, DummyPromoProduct and others),
' join them, and drop them again before returning. Every statement runs on the caller's objCnn
' through objDB, so calls are expected to be one at a time per database. IsIdList checks every id
' list before it is concatenated into SQL.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil
Imports System.Web

Partial Public Class CPromotions

    ''' <summary>
    ''' Applies two kinds of posted edits and returns "Success" once the statements have been sent.
    ''' The first pass handles per-product discount values and the second handles product membership
    ''' of inventory-type promotions.
    ''' </summary>
    Public Function PromoByProductUpdate(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String

        Dim AllValues() As String
        ' Request is late bound, so its Form member must cast to a NameValueCollection; the loop
        ' then walks the field names, not their values.
        AllValues = CType(Request.Form, System.Collections.Specialized.NameValueCollection).AllKeys
        For k = 0 To AllValues.GetUpperBound(0)
            Dim statusType As String
            If AllValues(k).IndexOf("Discount:") <> -1 Then
                Dim arrData() As String
                ' A key such as "Discount:4:27" splits into "Discount", price group 4 and product
                ' 27; keys with fewer than three parts or non-numeric ids are skipped.
                arrData = AllValues(k).Split(":")
                Dim PromoDeleteSQL, PromoInsertSQL As String
                Dim PriceGroupID, ProductID, AmountOrPercent As String
                If arrData.Length >= 3 AndAlso IsIdList(arrData(1)) AndAlso IsIdList(arrData(2)) Then
                    PriceGroupID = arrData(1)
                    ProductID = arrData(2)
                    AmountOrPercent = "Unit:" & PriceGroupID & ":" & ProductID
                    ' The companion field "Unit:4:27" chooses how the value is stored: 1 means an
                    ' amount, and any other number means a percent.
                    statusType = Request.Form(AmountOrPercent)
                    ' The delete runs whether or not an insert follows, so a blank, non-numeric or
                    ' zero value clears the product's discount for that price group.
                    PromoDeleteSQL = "DELETE FROM PromotionProducts WHERE PriceGroupID=" & PriceGroupID & " AND ProductID=" & ProductID
                    PromoInsertSQL = ""
                    If IsNumeric(Request.Form(AllValues(k))) Then
                        If CDbl(Request.Form(AllValues(k))) > 0 Then
                            If CInt(statusType) = 1 Then
                                ' Commas are stripped from the value, so "1,250.50" is written as
                                ' 1250.50; the amount goes in DiscountAmount with DiscountPercent
                                ' 0 and AmountOrPercent 1.
                                PromoInsertSQL = "INSERT INTO PromotionProducts (PriceGroupID,ProductID,DiscountAmount,DiscountPercent,AmountOrPercent) values (" & PriceGroupID & "," & ProductID & "," & Replace(Request.Form(AllValues(k)), ",", "") & ",0,1)"
                            Else
                                ' Percent form: DiscountAmount 0, the value in DiscountPercent and
                                ' AmountOrPercent 0.
                                PromoInsertSQL = "INSERT INTO PromotionProducts (PriceGroupID,ProductID,DiscountAmount,DiscountPercent,AmountOrPercent) values (" & PriceGroupID & "," & ProductID & ",0," & Replace(Request.Form(AllValues(k)), ",", "") & ",0)"
                            End If
                        End If
                    End If
                    objDB.sqlExecute(PromoDeleteSQL, objCnn)
                    If Trim(PromoInsertSQL) <> "" Then
                        objDB.sqlExecute(PromoInsertSQL, objCnn)
                    End If

                End If
            End If
        Next k


        Dim TmpStr, SQL, DelSQL, PromoValueSQL As String
        Dim ProductList() As String
        Dim PromotionList() As String
        Dim DeletePromoList() As String

        ' The second pass needs a non-blank PromoIDList and a numeric PIDList, which is the set of
        ' products shown on the page.
        If Trim(Request.Form("PromoIDList")) <> "" And Trim(Request.Form("PIDList")) <> "" AndAlso IsIdList(Request.Form("PIDList")) Then
            ProductList = (Request.Form("PIDList")).Split(","c)
            DeletePromoList = (Request.Form("PromoIDList")).Split(","c)

            TmpStr = ""

            For i = 0 To DeletePromoList.Length - 1
                ' Group id "0" is skipped.
                If DeletePromoList(i) <> "0" AndAlso IsIdList(DeletePromoList(i)) Then
                    ' Only the rows for the products in PIDList are cleared, so products that were
                    ' not on the page keep their membership in this group.
                    DelSQL = "DELETE FROM PromotionDiscount WHERE PriceGroupID=" & DeletePromoList(i).ToString & " AND ProductID IN ("
                    'generate Unassigned item string
                    DelSQL = DelSQL + Request.Form("PIDList") + ")"
                    SQL = ""
                    PromoValueSQL = "DiscountInv:" & DeletePromoList(i).ToString
                    If Request.Form("DiscountInv:" & DeletePromoList(i).ToString) <> "" AndAlso IsIdList(Request.Form("DiscountInv:" & DeletePromoList(i).ToString)) Then
                        TmpStr = ""
                        ' For group 4 with "DiscountInv:4" set to "27,31", TmpStr becomes
                        ' "(4,27),(4,31)", and one multi-row insert adds both.
                        PromotionList = (Request.Form("DiscountInv:" & DeletePromoList(i).ToString)).Split(","c)
                        For j = 0 To PromotionList.Length - 1
                            If TmpStr = "" Then
                                TmpStr = TmpStr & "(" & DeletePromoList(i).ToString & "," & PromotionList(j).ToString & ")"
                            Else
                                TmpStr = TmpStr & ",(" & DeletePromoList(i).ToString & "," & PromotionList(j).ToString & ")"
                            End If
                        Next
                        SQL = "insert into PromotionDiscount (PriceGroupID,ProductID) values " & TmpStr
                    End If
                    ' Delete before insert, so products that were unticked drop out and ticked
                    ' ones are not duplicated.
                    objDB.sqlExecute(DelSQL, objCnn)
                    If SQL <> "" Then
                        objDB.sqlExecute(SQL, objCnn)
                    End If
                End If
            Next i
        End If

        Return "Success"
    End Function

    ''' <summary>
    ''' Returns a pivot of amount-type promotions against up to ten products, with one row per
    ''' promotion and one set of columns per product. Through ByRef it also sets PromotionData to
    ''' the promotion list, ProductData to the products and InvPromoData to the matching pivot for
    ''' inventory-type promotions.
    ''' </summary>
    Public Function PromoByProduct(ByRef InvPromoData As DataTable,
                                    ByRef ProductData As DataTable,
                                    ByRef PromotionData As DataTable,
                                    ByVal ProductLevelID As String,
                                    ByVal ProductGroupID As String,
                                    ByVal ProductDeptID As String,
                                    ByVal ProductID As String,
                                    ByVal objCnn As MySqlConnection) As DataTable

        Dim SQLStr As String = ""
        Dim SQL, SQLInv, SQLOutv, Joins, JoinsInv As String
        Dim a As Integer
        Dim objDTProducts As DataTable
        ' Only non-deleted, activated groups whose date range covers today are used; an open end
        ' is stored as NULL. AmountType 100 maps to PromotionType 1 and anything else maps to 2.
        SQL = "select PriceGroupID,PromotionPriceName,IF(AmountType = 100,1,2) AS PromotionType,TypeID from PromotionPriceGroup where Deleted=0 AND Activated=1 AND (PriceFromDate IS NULL OR PriceFromDate <= CURDATE()) AND (PriceToDate is NULL OR PriceToDate >= CURDATE())"

        ' The helper table is dropped and rebuilt so that each call starts from the current
        ' promotions.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoByProducts", objCnn)
        objDB.sqlExecute("create table DummyPromoByProducts (PromotionID int, PromotionName varchar(100), PromotionType tinyint, LinkTypeID int)", objCnn)
        objDB.sqlExecute("insert into DummyPromoByProducts " & SQL, objCnn)
        PromotionData = objDB.List("select * from DummyPromoByProducts order by PromotionName", objCnn)

        'grab products and timely shop them
        Dim s As New Text.StringBuilder

        ' Filter precedence is group list, then department list, then product list; "0" or blank
        ' skips a level.
        If Trim(ProductGroupID) <> "" And Trim(ProductGroupID) <> "0" And IsIdList(ProductGroupID) Then
            SQL = "select ProductID,ProductName from Products p, ProductDept pd WHERE p.ProductDeptID=pd.ProductDeptID AND p.Deleted=0 AND pd.ProductGroupID IN (" & ProductGroupID & ")"
        ElseIf Trim(ProductDeptID) <> "" And Trim(ProductDeptID) <> "0" And IsIdList(ProductDeptID) Then
            SQL = "select ProductID,ProductName from Products WHERE Deleted=0 AND ProductDeptID IN (" & ProductDeptID & ")"
        Else
            ' If the product list is not numeric, the query uses IN (0) in its place.
            SQL = "select ProductID,ProductName from Products WHERE Deleted=0 AND ProductID IN (" & If(IsIdList(ProductID), ProductID, "0") & ")"
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("create table DummyProducts (ProductID int, ProductName varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyProducts " & SQL, objCnn)
        ' Only the first ten products by name become pivot columns, and ProductData holds the same
        ' ten.
        objDTProducts = objDB.List("select * from DummyProducts order by ProductName LIMIT 10", objCnn)
        ProductData = objDTProducts
        SQLInv = ""
        Joins = ""
        JoinsInv = ""
        SQLOutv = ""

        ' For product 27 this adds aliases p27, b27 and c27 and output columns such as
        ' ProductName27, DiscountPercent27 and InvProductID27. When no products are found, the
        ' queries return only the promotion columns.
        For a = 0 To objDTProducts.Rows.Count - 1

            'Products
            SQLInv = SQLInv & ",p" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID AS ProductID" & objDTProducts.Rows(a)("ProductID").ToString _
                & ",p" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductName AS ProductName" & objDTProducts.Rows(a)("ProductID").ToString _
                & ",b" & objDTProducts.Rows(a)("ProductID").ToString & ".DiscountAmount AS DiscountAmount" & objDTProducts.Rows(a)("ProductID").ToString _
                & ",b" & objDTProducts.Rows(a)("ProductID").ToString & ".DiscountPercent AS DiscountPercent" & objDTProducts.Rows(a)("ProductID").ToString _
                & ",b" & objDTProducts.Rows(a)("ProductID").ToString & ".AmountOrPercent AS AmountOrPercent" & objDTProducts.Rows(a)("ProductID").ToString

            ' Left joins keep every promotion row; a product with no discount row in that group
            ' gets NULLs in its columns.
            Joins = Joins & " left outer join PromotionProducts b" & objDTProducts.Rows(a)("ProductID").ToString & " ON a.PromotionID=b" & objDTProducts.Rows(a)("ProductID").ToString & ".PriceGroupID AND b" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID=" & objDTProducts.Rows(a)("ProductID").ToString _
                        & " left outer join DummyProducts p" & objDTProducts.Rows(a)("ProductID").ToString & " ON b" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID=p" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID"

            'Inventory
            JoinsInv = JoinsInv & ",c" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID AS InvProductID" & objDTProducts.Rows(a)("ProductID").ToString
            ' A non-null InvProductID<id> means that product is in the inventory-type promotion.
            SQLOutv = SQLOutv & " left outer join PromotionDiscount c" & objDTProducts.Rows(a)("ProductID").ToString & " ON a.PromotionID=c" & objDTProducts.Rows(a)("ProductID").ToString & ".PriceGroupID AND c" & objDTProducts.Rows(a)("ProductID").ToString & ".ProductID=" & objDTProducts.Rows(a)("ProductID").ToString
        Next

        SQL = "select a.*" & SQLInv & " from DummyPromoByProducts a " & Joins & " where a.PromotionType=1"


        SQLInv = "select a.*" & JoinsInv & " from DummyPromoByProducts a " & SQLOutv & " where a.PromotionType=2"
        InvPromoData = objDB.List(SQLInv, objCnn)
        objDTProducts = objDB.List(SQL, objCnn)


        ' Both helper tables are removed after the result sets have been loaded into DataTables.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoByProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)

        Return objDTProducts
    End Function

    ''' <summary>
    ''' For PromoType 100 this returns the product discount rows with their dept, group and level
    ''' names. For other types it returns one row per product code, with a
    ''' ProductCode&lt;levelID&gt; column for each level, and sets ShopData to those levels.
    ''' </summary>
    Public Function PromotionDetails(ByRef ShopData As DataTable, ByVal PriceGroupID As Integer, ByVal PromoType As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL As String = ""
        Dim a, x As Integer
        Dim objDT, objPProduct As DataTable
        Dim ProdType As String = "text"

        ' Discount
        If PriceGroupID >= 0 Then
            ' This filter fragment is used only by the type-100 query; the other branch filters on
            ' PriceGroupID itself. A negative id leaves the type-100 query unfiltered.
            SQL = SQL & " AND a.PriceGroupID=" & PriceGroupID.ToString
        End If
        If PromoType = 100 Then
            SQL = "select a.*,p.ProductName,pl.ProductLevelName,pl.ProductLevelID,pg.ProductGroupID,pg.ProductGroupName,pd.ProductDeptID,pd.ProductDeptName " _
                    & " from promotionproducts a, products p, productdept pd, productgroup pg, ProductLevel pl" _
                    & " where a.productid=p.productid" _
                    & " AND p.ProductDeptID=pd.ProductDeptID" _
                    & " AND pd.ProductGroupID=pg.ProductGroupID" _
                    & " AND pg.ProductLevelID=pl.ProductLevelID" _
                    & " AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 AND pl.Deleted=0 " & SQL & " order by pl.ProductLevelName,pg.ProductGroupID,pd.ProductDeptID,p.ProductName"
        Else
            Dim ProductListStr As String
            Dim objShopList, objPromoPInvSummary As DataTable

            'Grab product that used in promotion
            ProductListStr = objDB.GetDBList("select distinct(ProductID) AS ProductID from PromotionDiscount where PriceGroupID=" & PriceGroupID.ToString, "ProductID", objCnn)
            ' An empty product list becomes "0" so that the IN clauses below still parse.
            If ProductListStr = "" Then ProductListStr = "0"

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoProduct", objCnn)
            objDB.sqlExecute("create table DummyPromoProduct (NumRecord int, ProductCode varchar(100), ProductName varchar(255))", objCnn)
            ' The key on ProductCode keeps one summary row per code, even when several products
            ' share that code.
            objDB.sqlExecute("ALTER TABLE dummypromoproduct ADD PRIMARY KEY (`ProductCode`(100))", objCnn)
            ' 1st SQL
            SQL = "select count(*),ProductCode,ProductName from Products where Deleted=0 AND ProductID IN (" & ProductListStr & ") group by ProductCode"
            objDB.sqlExecute("insert into DummyPromoProduct " & SQL, objCnn)

            'then Loop thru shop disc for each item

            SQL = "select count(*),p.ProductCode,pl.ProductLevelID,pl.ProductLevelName from products p, productdept pd, productgroup pg, ProductLevel pl where p.ProductID IN (" & ProductListStr & ") AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=pl.ProductLevelID AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 AND pl.Deleted=0 group by p.ProductCode,pl.ProductLevelID,pl.ProductLevelName order by pl.ProductLevelName,pg.ProductGroupID,pd.ProductDeptID,p.ProductName"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoItemDiscount", objCnn)
            objDB.sqlExecute("create table DummyPromoItemDiscount (NumRecord smallint, ProductCode varchar(100), ProductLevelID int, ProductLevelName varchar(200))", objCnn)
            objDB.sqlExecute("ALTER TABLE dummypromoitemdiscount ADD PRIMARY KEY (`ProductCode`(100),`ProductLevelID`)", objCnn)
            ' Rows are grouped by code and level, and the key allows one row per code per level.
            objDB.sqlExecute("insert into DummyPromoItemDiscount " & SQL, objCnn)

            ' Get Shop data to loop thru with for future use
            objShopList = objDB.List("select distinct(ProductLevelID) AS ShopID,ProductLevelName from DummyPromoItemDiscount", objCnn)
            ' ShopID is ProductLevelID; the caller uses these rows to label the level columns of
            ' the grid.
            ShopData = objShopList


            Dim SQLSel As String = ""
            SQLSel = "a.NumRecord,a.ProductCode,a.ProductName"
            'Prepare Temp table for the datagrid
            Dim SQLProds, tmpStr2 As String
            SQLProds = ""
            tmpStr2 = ""
            For x = 0 To objShopList.Rows.Count - 1
                ' With levels 3 and 7, this adds the columns ProductCode3 and ProductCode7 to the
                ' summary table.
                tmpStr2 = tmpStr2 & ",ProductCode" & objShopList.Rows(x)("ShopID").ToString & " varchar(200)"
            Next

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoProductSummary", objCnn)
            objDB.sqlExecute("create table DummyPromoProductSummary (NumRecord int, ProductCode varchar(100), ProductName varchar(255)" & tmpStr2 & ")", objCnn)
            ' Only the base columns are filled here; the level columns start as NULL.
            SQL = "insert into DummyPromoProductSummary (NumRecord,ProductCode,ProductName) select NumRecord,ProductCode,ProductName from DummyPromoProduct a "
            objDB.sqlExecute(SQL, objCnn)
            objPromoPInvSummary = objDB.List("select * from DummyPromoProductSummary", objCnn)
            'Update dummyPromoProductSummary
            For a = 0 To objPromoPInvSummary.Rows.Count - 1
                Dim objTmp As New Text.StringBuilder
                ' Fetches the levels at which this product code appears.
                objDT = objDB.List("select * from DummyPromoItemDiscount where ProductCode='" & MySqlHelper.EscapeString(objPromoPInvSummary.Rows(a)("ProductCode").ToString) & "'", objCnn)
                ' The updates run with autocommit off; setting it back to 1 after the loop makes
                ' MySQL commit the pending changes.
                objDB.sqlExecute("SET AUTOCOMMIT=0", objCnn)
                For j = 0 To objDT.Rows.Count - 1
                    If j = 0 Then
                        ' Each matching level's column is set to the code itself, so a filled cell
                        ' marks that the product belongs to that level.
                        objTmp = objTmp.Append("ProductCode" & objDT.Rows(j)("ProductLevelID").ToString & "='" & MySqlHelper.EscapeString(objDT.Rows(j)("ProductCode").ToString) & "'")
                    Else
                        objTmp = objTmp.Append(",ProductCode" & objDT.Rows(j)("ProductLevelID").ToString & "='" & MySqlHelper.EscapeString(objDT.Rows(j)("ProductCode").ToString) & "'")
                    End If
                Next
                ' A code with no row under any active level keeps its empty columns.
                If objTmp.Length > 0 Then objDB.sqlExecute("update DummyPromoProductSummary SET " & objTmp.ToString & " where ProductCode='" & MySqlHelper.EscapeString(objPromoPInvSummary.Rows(a)("ProductCode").ToString) & "'", objCnn)
            Next
            objDB.sqlExecute("SET AUTOCOMMIT=1", objCnn)
            SQL = "select * from DummyPromoProductSummary order by ProductName"
        End If
        ' Runs whichever query the branch left in SQL.
        objPProduct = objDB.List(SQL, objCnn)

        ' These drops run for both branches; IF EXISTS makes them no-ops after the type-100 query.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoProduct", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoItemDiscount", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromoProductSummary", objCnn)

        Return objPProduct
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list only when every item parses as a Long: "3,15" passes, while
    ''' "3,,15", "" and Nothing fail.
    ''' </summary>
    Private Shared Function IsIdList(ByVal Value As String) As Boolean
        Dim n As Long
        If Value Is Nothing Then Return False
        For Each item As String In Value.Split(","c)
            If Not Long.TryParse(item, n) Then Return False
        Next
        Return True
    End Function

End Class
