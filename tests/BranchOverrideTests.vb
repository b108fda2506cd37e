''' <summary>
''' Tests CCategory's per-branch overrides, bulk product edits, tablet menu sync, component and
''' regional prices, shop and cost-group links, shop licences and minimum stock, each test on its
''' own TestDatabase. Most tests start from Seed, which builds a master level with two linked shops;
''' SeedComponents adds set products and their components on top. Req stands in for a posted page:
''' its form fields pack IDs into colon-separated keys, and it can also fill the query string. Each
''' save is then read back, either through the matching listing call or by a direct query. Depending
''' on the method, success shows as "Success", True or an empty string.
''' </summary>
Public Class BranchOverrideTests
    ' A master level 1 with shops 2 and 3; groups 10, 11; departments 20, 21 (group 10) and 22 (group 11);
    ' products 100, 101 (dept 20) and 102 (dept 21); open sale-mode-1 prices 50 and 60.
    Private Shared Sub Seed(db As TestDatabase)
        ' Levels 2 and 3 carry MasterShopLink 1 and IsShop 1 while level 1 carries MasterShop 1,
        ' which is why the by-branch listings below return levels 1, 2 and 3.
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder, MasterShop, MasterShopLink, IsShop) VALUES (1,'HQ','Head office',1,1,0,0),(2,'S1','Shop one',2,0,1,1),(3,'S2','Shop two',3,0,1,1)")
        db.Execute("INSERT INTO SaleMode (SaleModeID, SaleModeName) VALUES (1,'Eat in'),(2,'Take away')")
        db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (10,'G10','Drinks',1),(11,'G11','Food',1)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (20,10,'D20','Hot'),(21,10,'D21','Cold'),(22,11,'D22','Rice')")
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductDesp) VALUES (100,'P100','Tea',20,'Green tea'),(101,'P101','Coffee',20,''),(102,'P102','Juice',21,'')")
        ' Only products 100 and 101 get a price, both sale mode 1 and open from 2020-01-01 to
        ' 9999-01-01, so price listings hold two products while product lists hold three.
        db.Execute("INSERT INTO ProductPrice (ProductPriceID, ProductID, ProductPrice, MainPrice, SaleMode, FromDate, ToDate) VALUES (1,100,50,1,1,'2020-01-01','9999-01-01'),(2,101,60,1,1,'2020-01-01','9999-01-01')")
    End Sub

    ''' <summary>
    ''' Each pair in query becomes a QueryString entry, name at an even index and value after it;
    ''' fields go unchanged to the FakeRequest constructor, which the tests fill with alternating
    ''' form names and values.
    ''' </summary>
    Private Shared Function Req(query As String(), ParamArray fields() As String) As FakeRequest
        Dim r As New FakeRequest(fields)
        ' The bound Length - 2 skips an unpaired last element, and an empty array gives 0 To -2,
        ' so Req({}, ...) sets no query value; the tests use that to leave out ProductLevelID.
        For i As Integer = 0 To query.Length - 2 Step 2
            r.QueryString(query(i)) = query(i + 1)
        Next
        Return r
    End Function

    <Fact>
    Public Sub BranchPrices_OverrideOnlyWhatDiffers()
        Using db As New TestDatabase
            Seed(db)
            Dim c As New CCategory, shops As DataTable = Nothing, products As DataTable = Nothing, prices As DataTable = Nothing, shopList As String = "", pidList As String = ""
            ' The tables and lists are filled by reference, which is why they start as Nothing and
            ' empty strings; here level "1" is given with no group, department or product filter,
            ' for sale mode 1.
            Assert.Equal("Success", c.PriceSetUp(shops, products, prices, shopList, pidList, "1", "", "", "", 1, db.Connection))
            ' Both lists start with a 0 ahead of the real IDs; the other by-branch listings below
            ' have no leading 0.
            Assert.Equal("0,1,2,3", shopList)
            Assert.Equal("0,100,101,102", pidList)
            Assert.Equal({"100", "101"}, Column(prices, "ProductID"))
            ' An older open override of shop 2 is closed the day before the master price starts.
            db.Execute("INSERT INTO ProductPriceOverwrite (ProductLevelID, ProductPriceID, ProductID, ProductPrice, SaleMode, FromDate, ToDate) VALUES (2,9,100,40,1,'2019-01-01','9999-01-01')")
            ' Keys read Price:shop:priceID:product. Shop 2's 55.5 differs from master price 50;
            ' shop 3's 60 equals master price 2; "abc" is skipped; the post against ID 9, which
            ' has no master row, leaves no row behind once row 9 is deleted.
            Dim r = Req({}, "PIDList", "100,101", "Price:2:1:100", "55.5", "Price:3:2:101", "60", "Price:3:1:100", "abc", "Price:2:9:100", "70")
            Assert.Equal("Success", c.PriceBranchUpdate(r, 1, db.Connection))
            ' The master price starts 2020-01-01, so the older override's open end becomes
            ' 2019-12-31, the day before, and the two ranges stop overlapping.
            Assert.Equal(New Date(2019, 12, 31), CDate(db.Query("SELECT ToDate FROM ProductPriceOverwrite WHERE ProductPriceID=9").Rows(0)(0)))
            db.Execute("DELETE FROM ProductPriceOverwrite WHERE ProductPriceID=9")
            Dim ow = db.Query("SELECT ProductLevelID, ProductPriceID, ProductPrice, ToDate FROM ProductPriceOverwrite")
            Assert.Equal(1, ow.Rows.Count)
            Assert.Equal(55.5D, CDec(ow.Rows(0)("ProductPrice")))
            ' The new override takes the master's open end date 9999-01-01.
            Assert.Equal(New Date(9999, 1, 1), CDate(ow.Rows(0)("ToDate")))
            ' Group 10 and department 20 narrow the product list to 100 and 101, still led by 0.
            c.PriceSetUp(shops, products, prices, shopList, pidList, "1", "10", "20", "", 1, db.Connection)
            Assert.Equal("0,100,101", pidList)
            ' Entries read level:price, so the level-2 override 55.5 sits beside the master's
            ' level-1 prices 50 and 60.
            Assert.Equal({"1:50.0000", "1:60.0000", "2:55.5000"}, prices.AsEnumerable().Select(Function(x) x("ProductLevelID").ToString() & ":" & x("ProductPrice").ToString()).OrderBy(Function(s) s).ToArray())
            ' Posting the master's price again removes the override.
            c.PriceBranchUpdate(Req({}, "PIDList", "100", "Price:2:1:100", "50"), 1, db.Connection)
            ' Posting a price equal to the master's 50 deletes shop 2's override instead of
            ' storing a copy.
            Assert.Equal(0, db.Query("SELECT * FROM ProductPriceOverwrite").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GroupActivationByBranch()
        Using db As New TestDatabase
            Seed(db)
            Dim c As New CCategory, shops As DataTable = Nothing, groups As DataTable = Nothing, ow As DataTable = Nothing, shopList As String = "", pidList As String = ""
            ' Here the ID list holds group IDs, and the shop list includes master level 1.
            Assert.Equal("Success", c.ProductGroupByBranch(shops, groups, ow, shopList, pidList, "1", "", db.Connection))
            Assert.Equal("1,2,3", shopList)
            Assert.Equal("10,11", pidList)
            ' Keys read AV:shop:group. Shop 2 switches group 11 off with 0, and shop 3 gives group
            ' 10 the non-numeric "x"; the 1 values and shop 1, the master, should leave no
            ' override.
            Dim r = Req({"ProductLevelID", "1"}, "PIDList", "10,11", "ShopIDList", "1,2,3", "AV:1:10", "0", "AV:2:10", "1", "AV:2:11", "0", "AV:3:10", "x", "AV:3:11", "1")
            Assert.Equal("Success", c.ProductGroupByBranchUpdate(r, db.Connection))
            c.ProductGroupByBranch(shops, groups, ow, shopList, pidList, "1", "", db.Connection)
            ' Rows read level:group:activate; both carry 0, so "x" was stored as off.
            Assert.Equal({"2:11:0", "3:10:0"}, ow.AsEnumerable().Select(Function(x) x("ProductLevelID").ToString() & ":" & x("ProductGroupID").ToString() & ":" & x("ProductGroupActivate").ToString()).OrderBy(Function(s) s).ToArray())
            ' The override row copies the master group's name, not just the flag.
            Assert.Equal("Drinks", db.Query("SELECT ProductGroupName FROM ProductGroupOverwrite WHERE ProductLevelID=3").Rows(0)(0))
            ' Without the base shop in the query string the save rolls back and returns the message.
            Assert.NotEqual("Success", c.ProductGroupByBranchUpdate(Req({}, "PIDList", "10", "ShopIDList", "2", "AV:2:10", "1"), db.Connection))
            ' The count shows the refused save changed neither earlier row.
            Assert.Equal(2, db.Query("SELECT * FROM ProductGroupOverwrite").Rows.Count)
            ' An unknown group lists no group and no override.
            Assert.Equal("Success", c.ProductGroupByBranch(shops, groups, ow, shopList, pidList, "1", "99", db.Connection))
            ' Group 99 matches nothing, yet the call still returns Success, with an empty override
            ' table.
            Assert.Equal(0, ow.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeptActivationByBranch()
        Using db As New TestDatabase
            Seed(db)
            Dim c As New CCategory, shops As DataTable = Nothing, depts As DataTable = Nothing, ow As DataTable = Nothing, shopList As String = "", pidList As String = ""
            Assert.Equal("Success", c.ProductDeptByBranch(shops, depts, ow, shopList, pidList, "1", "", db.Connection))
            Assert.Equal("20,21,22", pidList)
            ' Only shop 2 with department 20 and shop 3 with department 21 are posted as on;
            ' department 22 is outside PIDList.
            Dim r = Req({"ProductLevelID", "1"}, "PIDList", "20,21", "ShopIDList", "1,2,3", "AV:2:20", "1", "AV:3:21", "1")
            Assert.Equal("Success", c.ProductDeptByBranchUpdate(r, db.Connection))
            c.ProductDeptByBranch(shops, depts, ow, shopList, pidList, "1", "", db.Connection)
            ' Among shops 2 and 3, the overrides are exactly the pairs left unposted, so a missing
            ' AV field counts as off.
            Assert.Equal({"2:21", "3:20"}, ow.AsEnumerable().Select(Function(x) x("ProductLevelID").ToString() & ":" & x("ProductDeptID").ToString()).OrderBy(Function(s) s).ToArray())
            ' A non-numeric AV value is ignored, so the copy keeps its switched-off state; an unknown department lists nothing.
            Assert.Equal("Success", c.ProductDeptByBranchUpdate(Req({"ProductLevelID", "1"}, "PIDList", "20", "ShopIDList", "2", "AV:2:20", "yes"), db.Connection))
            ' After "yes" is posted, shop 2's department 20 row exists and holds 0.
            Assert.Equal(0, CInt(db.Query("SELECT ProductDeptActivate FROM ProductDeptOverwrite WHERE ProductLevelID=2 AND ProductDeptID=20").Rows(0)(0)))
            Assert.Equal("Success", c.ProductDeptByBranch(shops, depts, ow, shopList, pidList, "1", "99", db.Connection))
            Assert.Equal(0, ow.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ProductSettingsByBranch()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("UPDATE Products SET PrinterID='1'")
            Dim c As New CCategory, shops As DataTable = Nothing, products As DataTable = Nothing, ow As DataTable = Nothing, shopList As String = "", pidList As String = ""
            Assert.Equal("Success", c.ProductByBranch(shops, products, ow, shopList, pidList, "1", "", "", "", db.Connection))
            Assert.Equal("1,2,3", shopList)
            Assert.Equal("100,101,102", pidList)
            Dim r = Req({"ProductLevelID", "1"}, "PIDList", "100,101", "ShopIDList", "1,2,3")
            For Each pid As String In {"100", "101"}
                For Each key As String In {"RT", "PT", "VT", "SC", "AV", "EI", "TW", "DV", "DS", "S5"}
                    ' Shop 2 only: RT is 1, PT and SC are 0, VT is 0 for product 100 and 2 for
                    ' 101, and AV, EI, TW, DV, DS and S5 are 1; shop 3 gets no field at all.
                    r.Form(key & ":2:" & pid) = If(key = "RT", "1", If(key = "PT" OrElse key = "SC" OrElse (key = "VT" AndAlso pid = "100"), "0", If(key = "VT", "2", "1")))
                Next
            Next
            ' With SaleMode2 also posted as 0, shop 2's product 101 differs from the master on two
            ' points.
            r.Form("SaleMode2:2:101") = "0"
            Assert.Equal("Success", c.ProductByBranchUpdate(r, db.Connection))
            c.ProductByBranch(shops, products, ow, shopList, pidList, "1", "10", "20", "100,101", db.Connection)
            ' Rows read level:product:VATType:SaleMode1:SaleMode2:ProductActivate. Shop 2's
            ' product 100 matches the master and has no row; shop 3, posted nothing, gets 0
            ' everywhere for both products.
            Assert.Equal({"2:101:2:1:0:1", "3:100:0:0:0:0", "3:101:0:0:0:0"}, ow.AsEnumerable().Select(Function(x) String.Join(":", x("ProductLevelID"), x("ProductID"), x("VATType"), x("SaleMode1"), x("SaleMode2"), x("ProductActivate"))).OrderBy(Function(t) t).ToArray())
            ' With no RT posted, shop 3's copy takes PrinterID -1, not the master's '1' set above.
            Assert.Equal("-1", db.Query("SELECT PrinterID FROM ProductShopOverwrite WHERE ProductLevelID=3 AND ProductID=100").Rows(0)(0))
            ' An empty department lists nothing, and a posted empty PIDList saves nothing.
            Assert.Equal("Success", c.ProductByBranch(shops, products, ow, shopList, pidList, "1", "11", "22", "", db.Connection))
            Assert.Equal("", pidList)
            Assert.Equal(0, ow.Rows.Count)
            ' pidList is the empty string left by the previous listing, so the post names no
            ' product.
            Assert.Equal("Success", c.ProductByBranchUpdate(Req({"ProductLevelID", "1"}, "PIDList", pidList, "ShopIDList", "2,3"), db.Connection))
            Assert.Equal(3, db.Query("SELECT * FROM ProductShopOverwrite").Rows.Count)
            ' Without the base shop in the query string it rolls back, logs the error and returns the message.
            Assert.NotEqual("Success", c.ProductByBranchUpdate(Req({}, "PIDList", "100", "ShopIDList", "2,3"), db.Connection))
            Assert.Equal(3, db.Query("SELECT * FROM ProductShopOverwrite").Rows.Count)
            ' The refused save leaves all three rows and adds one ErrorDetail row.
            Assert.Equal(1, db.Query("SELECT * FROM ErrorDetail").Rows.Count)
            ' No level lists every product; a submit with no shop ticked still saves the posted fields.
            Assert.Equal("Success|1,2,3|100,101,102", c.ProductByBranch(shops, products, ow, shopList, pidList, "", "", "", "", db.Connection) & "|" & shopList & "|" & pidList)
            ' ShopIDList is empty, yet VT:3:100 still updates shop 3's existing row to VAT 2
            ' without adding a row.
            Assert.Equal("Success", c.ProductByBranchUpdate(Req({"ProductLevelID", "1"}, "PIDList", "100", "ShopIDList", "", "VT:3:100", "2"), db.Connection))
            Assert.Equal(3, db.Query("SELECT * FROM ProductShopOverwrite").Rows.Count)
            Assert.Equal("2", db.Query("SELECT VATType FROM ProductShopOverwrite WHERE ProductLevelID=3 AND ProductID=100").Rows(0)(0).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub BulkEditOfCentralProducts()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,10,1,1)")
            db.Execute("INSERT INTO MenuItem (MenuItemID, ProductID, Activate) VALUES (100,100,0),(101,101,1)")
            Dim c As New CCategory, products As DataTable = Nothing, depts As DataTable = Nothing, prices As DataTable = Nothing, pidList As String = ""
            ' Level 1 with "-1" for group and department lists every product.
            Assert.Equal("Success", c.MultiProductData(products, depts, prices, pidList, "1", "-1", "-1", "", db.Connection))
            Assert.Equal("100,101,102", pidList)
            ' Column 0 counts products per department: 20 has 100 and 101, 21 has 102; department
            ' 22, with none, is absent.
            Assert.Equal({"20:2", "21:1"}, depts.AsEnumerable().Select(Function(x) x("ProductDeptID").ToString() & ":" & x(0).ToString()).ToArray())
            Assert.Equal({"100", "101"}, Column(prices, "ProductID"))
            ' Keys read FIELD:level:product, or PP:level:product:priceID for a price. Product 100
            ' posts AV, VT 7, a non-numeric PT, EI and price 52.5; product 101 posts only RT as
            ' P2.
            Dim r = Req({"ProductLevelID", "1"}, "PIDList", "100,101", "AV:1:100", "1", "VT:1:100", "7", "PT:1:100", "x", "EI:1:100", "1", "PP:1:100:1", "52.5", "RT:1:101", "P2")
            Assert.Equal("Success", c.MultiProductDataUpdate(r, db.Connection))
            Dim p = db.Query("SELECT ProductID, ProductActivate, VATType, PrintGroup, SaleMode1, SaleMode2, PrinterID FROM Products ORDER BY ProductID")
            ' Rows read
            ' ProductID:ProductActivate:VATType:PrintGroup:SaleMode1:SaleMode2:PrinterID. Product
            ' 101, with only RT posted, ends with every flag 0; product 100 gets PrinterID -1;
            ' product 102, outside PIDList, keeps its values.
            Assert.Equal({"100:1:7:0:1:0:-1", "101:0:0:0:0:0:P2", "102:1:0:0:1:1:"}, p.AsEnumerable().Select(Function(x) String.Join(":", x.ItemArray)).ToArray())
            ' MenuItem.Activate follows the new ProductActivate: product 100 goes from 0 to 1, and
            ' 101 from 1 to 0.
            Assert.Equal({"1", "0"}, Column(db.Query("SELECT Activate FROM MenuItem ORDER BY ProductID"), "Activate"))
            Assert.Equal(52.5D, CDec(db.Query("SELECT ProductPrice FROM ProductPrice WHERE ProductPriceID=1").Rows(0)(0)))
            ' A price typed with a thousands separator is saved.
            Assert.Equal("Success", c.MultiProductDataUpdate(Req({"ProductLevelID", "1"}, "PIDList", "100", "PP:1:100:1", "1,052.5"), db.Connection))
            ' "1,052.5" is read as 1052.5, the comma taken as a thousands separator.
            Assert.Equal(1052.5D, CDec(db.Query("SELECT ProductPrice FROM ProductPrice WHERE ProductPriceID=1").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub TabletMenuSync()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO MenuItem (MenuItemID, ProductID, MenuName_0) VALUES (100,100,'Old')")
            Dim c As New CCategory
            Assert.True(c.iPadManager("ProductGroup", 10, 1, db.Connection))
            Assert.True(c.iPadManager("ProductDept", 21, 0, db.Connection))
            Assert.True(c.iPadManager("Products", 100, 1, db.Connection))
            Assert.True(c.iPadManager("Products", 102, 0, db.Connection))
            ' The group's name lands in MenuGroupName_1, with level 1.
            Assert.Equal("10:1:Drinks", String.Join(":", db.Query("SELECT MenuGroupID, ProductLevelID, MenuGroupName_1 FROM MenuGroup").Rows(0).ItemArray))
            ' Department 21 carries its group 10 and its name in MenuDeptName_0, with Activate 0,
            ' the value passed.
            Assert.Equal("21:10:Cold:0", String.Join(":", db.Query("SELECT MenuDeptID, MenuGroupID, MenuDeptName_0, Activate FROM MenuDept").Rows(0).ItemArray))
            ' Product 100's existing MenuItem is rewritten, Old becoming Tea with its department,
            ' group and description, not duplicated; product 102 gets a new row with Activate 0.
            Assert.Equal({"100:20:10:Tea:Green tea:1", "102:21:10:Juice::0"}, db.Query("SELECT ProductID, MenuDeptID, MenuGroupID, MenuName_0, MenuDesc_1, Activate FROM MenuItem ORDER BY ProductID").AsEnumerable().Select(Function(x) String.Join(":", x.ItemArray)).ToArray())
            ' Another table name, or no tablet table, changes nothing and gives False.
            Assert.False(c.iPadManager("Materials", 1, 1, db.Connection))
            db.Execute("DROP TABLE MenuGroup")
            ' Once MenuGroup is dropped, the same group call that succeeded above returns False.
            Assert.False(c.iPadManager("ProductGroup", 10, 1, db.Connection))
        End Using
    End Sub

    <Fact>
    Public Sub SaleModePropertiesPerShop()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO SaleMode (SaleModeID, SaleModeName, Deleted) VALUES (3,'Delivery',0),(4,'Old',1)")
            ' The caller's property columns.
            db.Execute("ALTER TABLE SaleModeProductLevelProperty ADD Rate decimal(18,4) NOT NULL DEFAULT 0, ADD Note varchar(50) NOT NULL DEFAULT ''")
            Dim cols As New DataTable
            cols.Columns.Add("ColumnName") : cols.Columns.Add("ColumnDataType")
            cols.Rows.Add("Rate", "numeric") : cols.Rows.Add("Note", "text")
            ' Names read SM_column|saleMode:level. The call is for level 2, so the 9 for level 3
            ' is outside it; "abc" goes to the numeric column.
            Dim r As New FakeRequest("SM_Rate|2:2", "5.5", "SM_Note|2:2", "O'Neil", "SM_Rate|3:2", "abc", "SM_Rate|2:3", "9")
            Assert.Equal("Success", New CCategory().UpdateSaleModeProp(2, r, cols, db.Connection))
            ' Sale mode 2 keeps 5.5 and the apostrophe in O'Neil; sale mode 3 gets Rate 0 from
            ' "abc" and an empty Note; neither sale mode 1 nor level 3 gets a row.
            Assert.Equal({"2:2:5.5000:O'Neil", "3:2:0.0000:"}, db.Query("SELECT SaleMode, ProductLevelID, Rate, Note FROM SaleModeProductLevelProperty ORDER BY SaleMode").AsEnumerable().Select(Function(x) String.Join(":", x.ItemArray)).ToArray())
        End Using
    End Sub

    ' Product 103 (type 7: material components) has open auto group 1 and closed group 3; product 104 (type 8:
    ' product components) has open group 2.
    Private Shared Sub SeedComponents(db As TestDatabase)
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductSet) VALUES (103,'P103','Set A',21,7),(104,'P104','Set B',21,8)")
        db.Execute("INSERT INTO ProductType (ProductTypeID, ComponentLevel) VALUES (7,1),(8,0)")
        db.Execute("INSERT INTO Materials (MaterialID, MaterialCode, MaterialName) VALUES (500,'M500','Sugar'),(501,'M501','Milk')")
        db.Execute("INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1,'g')")
        ' Groups 1 and 3 both belong to product 103 with SetGroupNo -1, but group 3 ended on
        ' 2020-01-01.
        db.Execute("INSERT INTO PComponentGroup (PGroupID, ProductID, SetGroupNo, EndDate) VALUES (1,103,-1,NULL),(2,104,0,NULL),(3,103,-1,'2020-01-01')")
        db.Execute("INSERT INTO ProductComponent (PGroupID, ProductID, SaleMode, MaterialID, UnitSmallID, Ordering, FlexibleProductIncludePrice, FlexibleProductPrice) VALUES " &
                   "(1,103,1,500,1,1,1,10),(1,103,1,501,1,2,1,12),(1,103,2,500,1,1,0,5),(2,104,1,100,0,1,0,0),(3,103,1,500,1,1,1,10)")
    End Sub

    <Fact>
    Public Sub FlexibleProductComponents()
        Using db As New TestDatabase
            Seed(db)
            SeedComponents(db)
            Dim c As New CCategory
            ' The sale-mode-2 row is left out here but returned when 0 is passed below, so this
            ' first argument selects sale mode 1.
            Dim list = c.ProductComponent(1, 0, 0, 12, 2024, db.Connection)
            ' PComponentID reads group:product:saleMode:material. Component 100 of product 104
            ' takes the product name Tea, and its UnitSmallID 0 matches no unit, which shows as
            ' "-"; group 3's row is absent.
            Assert.Equal({"1:103:1:500:Sugar:g", "1:103:1:501:Milk:g", "2:104:1:100:Tea:-"}, list.AsEnumerable().Select(Function(x) x("PComponentID").ToString() & ":" & x("MaterialName").ToString() & ":" & x("UnitSmallName").ToString()).OrderBy(Function(t) t).ToArray())
            ' Sale mode 0 and product 103 return the three rows of group 1, covering both sale
            ' modes.
            Assert.Equal(3, c.ProductComponent(0, 0, 103, 0, 0, db.Connection).Rows.Count)
            ' All three rows come from group 1 (SetGroupNo -1, ComponentLevel 1); group 2's row
            ' for product 104 is not among them.
            Assert.Equal({"1:103:1:500", "1:103:1:501", "1:103:2:500"}, Column(c.ProductComponentForAutoMaterialInFlexibleProduct(0, 0, 0, 0, db.Connection), "PComponentID").OrderBy(Function(t) t).ToArray())
            ' Product 104, whose group has SetGroupNo 0 and whose type has ComponentLevel 0, gives
            ' no row.
            Assert.Equal(0, c.ProductComponentForAutoMaterialInFlexibleProduct(1, 0, 104, 0, db.Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ComponentPricesByBranch()
        Using db As New TestDatabase
            Seed(db)
            SeedComponents(db)
            Dim c As New CCategory, shops As DataTable = Nothing, ow As DataTable = Nothing, shopList As String = ""
            ' Keys read Price:shop:group:product:material:saleMode. Shop 3's 10 equals the
            ' master's sale-mode-1 price, and shop 2's "x" is skipped; "1,250.50" and shop 3's 7
            ' (master 5) differ.
            Dim r = Req({"ProductID", "103", "SubProductID", "500", "PGroupID", "1"}, "ShopIDList", "2,3", "Price:2:1:103:500:1", "1,250.50", "Price:3:1:103:500:1", "10", "Price:2:1:103:500:2", "x", "Price:3:1:103:500:2", "7")
            Assert.Equal("Success", c.PriceComponentByBranchUpdate(r, db.Connection))
            Assert.Equal("Success", c.PriceComponentByBranch(shops, ow, shopList, 1, 1, 103, 0, db.Connection))
            Assert.Equal("2,3", shopList)
            ' Rows read level:saleMode:material:price, so only the two differing prices became
            ' overrides, with 1,250.50 stored as 1250.5.
            Assert.Equal({"2:1:500:1250.5000", "3:2:500:7.0000"}, ow.AsEnumerable().Select(Function(x) String.Join(":", x("ProductLevelID"), x("SaleMode"), x("MaterialID"), x("FlexibleProductPrice"))).OrderBy(Function(t) t).ToArray())
            ' Sale mode 2 only: its overrides are rebuilt, sale mode 1's stay.
            Assert.Equal("Success", c.PriceComponentByBranchUpdate(Req({"ProductID", "103", "SubProductID", "500", "PGroupID", "1"}, "ShopIDList", "2,3"), 2, db.Connection))
            ' Posting no price for sale mode 2 removed shop 3's override, while shop 2's
            ' sale-mode-1 override stays.
            Assert.Equal({"2"}, Column(db.Query("SELECT ProductLevelID FROM ProductComponentOverwrite"), "ProductLevelID"))
            ' A master with no shops lists none.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, MasterShop) VALUES (4,'HQ2',4)")
            ' Level 4 is its own master and no level links to it.
            Assert.Equal("Success", c.PriceComponentByBranch(shops, ow, shopList, 4, 0, 0, 0, db.Connection))
            Assert.Equal(0, ow.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GroupShopAccess()
        Using db As New TestDatabase
            Seed(db)
            Dim c As New CCategory
            ' From "2, x,0,3" the list below keeps 2 and 3 and drops " x" and 0.
            Assert.True(c.AddAccessShopData(0, 10, "2, x,0,3", db.Connection))
            Assert.True(c.AddAccessShopData(0, 11, "1", db.Connection))
            ' Each ID sits between commas, so ",3," can match no other ID; 0 in the third argument
            ' lists every shop, and 3 narrows to shop 3.
            Assert.Equal(",2,3,", c.AccessShopData(0, 10, 0, db.Connection))
            Assert.Equal(",3,", c.AccessShopData(0, 10, 3, db.Connection))
            db.Execute("UPDATE ProductLevel SET Deleted=1 WHERE ProductLevelID=3")
            ' A shop whose level is flagged Deleted drops out of the list.
            Assert.Equal(",2,", c.AccessShopData(0, 10, 0, db.Connection))
            Assert.True(c.AddAccessShopData(0, 10, "", db.Connection))
            ' An empty list clears group 10's links, leaving only the bare ",,".
            Assert.Equal(",,", c.AccessShopData(0, 10, 0, db.Connection))
            Assert.False(c.AddAccessShopData(0, 0, "2", db.Connection))
            ' Group 0 was refused, so the one row left is group 11's link to level 1.
            Assert.Equal(1, db.Query("SELECT * FROM ProductLevelLinkProductGroup").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CostTransferAndMinimumStockGroupLinks()
        Using db As New TestDatabase
            ' Each string is completed with ") VALUES (1),(2)", giving groups 1 and 2 in all four
            ' tables.
            For Each t As String In {"MaterialCostGroup (MaterialCostGroupID", "ProductCostGroup (ProductCostGroupID", "MaterialMinimumStockGroup (MinimumStockGroupID", "MaterialTransferPriceGroup (MaterialCostGroupID"}
                db.Execute("INSERT INTO " & t & ") VALUES (1),(2)")
            Next
            Dim c As New CCategory
            For Each type As Integer In {1, 2, 10, 5}
                ' "2,3,x,-1" keeps 2 and 3, dropping the non-numeric and negative entries.
                Assert.True(c.AddCostGroupLink(type, 1, "2,3,x,-1", db.Connection))
                Assert.True(c.AddCostGroupLink(type, 2, "9", db.Connection))
                Assert.Equal(",2,3,", c.CostGroupData(type, 1, db.Connection))
                ' A new save replaces group 1's links as a whole, ",2,3," becoming ",4,", while
                ' group 2 keeps ",9,".
                Assert.True(c.AddCostGroupLink(type, 1, "4", db.Connection))
                Assert.Equal(",4,", c.CostGroupData(type, 1, db.Connection))
                Assert.Equal(",9,", c.CostGroupData(type, 2, db.Connection))
                Assert.False(c.AddCostGroupLink(type, 0, "4", db.Connection))
            Next
            For Each t As String In {"MaterialCostGroup", "ProductCostGroup", "MaterialMinimumStockGroup", "MaterialTransferPriceGroup"}
                ' Afterwards no seeded group row in the four tables lacks an UpdateDate, so the
                ' four types together stamp all four tables.
                Assert.Equal(0, db.Query("SELECT * FROM " & t & " WHERE UpdateDate IS NULL").Rows.Count)
            Next
            Assert.Equal(",,", c.CostGroupData(1, 3, db.Connection))
        End Using
    End Sub

    <Fact>
    Public Sub RegionalPriceGroups()
        Using db As New TestDatabase
            Seed(db)
            ' Price group 3 is flagged Deleted, so the group list below shows only 1 and 2.
            db.Execute("INSERT INTO ProductPriceGroup (PriceGroupID, Deleted) VALUES (1,0),(2,0),(3,1)")
            db.Execute("INSERT INTO ProductPriceGroupDate (PriceGroupDateID, FromDate, ToDate) VALUES (1,'2024-01-01','2024-12-31'),(2,'2025-01-01','2025-06-30')")
            Dim c As New CCategory
            ' The third number is the price row's ID: 0 adds a row, and the later post with 1
            ' rewrites row 1 without adding one. The fourth is the product; "x" for product 101 is
            ' skipped.
            Dim r As New FakeRequest("Price:1:1:0:100:1", "45", "Price:1:2:0:100:1", "46", "Price:2:1:7:101:1", "x")
            Assert.Equal("Success", c.PriceRegionUpdate(r, 1, db.Connection))
            Dim groups As DataTable = Nothing, dates As DataTable = Nothing, prices As DataTable = Nothing
            Dim result = c.PriceGroupProduct(groups, dates, prices, 100, db.Connection)
            Assert.Same(prices, result)
            Assert.Equal({"1", "2"}, Column(groups, "PriceGroupID"))
            Assert.Equal({"01/01/2024", "01/01/2025"}, Column(dates, "FromDateText"))
            Assert.Equal({"1:1:45.0000", "2:2:46.0000"}, prices.AsEnumerable().Select(Function(x) String.Join(":", x("ProductPriceID"), x("PriceGroupID"), x("ProductPrice"))).OrderBy(Function(t) t).ToArray())
            Assert.Equal("Success", c.PriceRegionUpdate(New FakeRequest("Price:1:1:1:100:1", "47.25"), 1, db.Connection))
            c.PriceGroupProduct(groups, dates, prices, 100, db.Connection)
            Assert.Equal({"1:1:47.2500", "2:2:46.0000"}, prices.AsEnumerable().Select(Function(x) String.Join(":", x("ProductPriceID"), x("PriceGroupID"), x("ProductPrice"))).OrderBy(Function(t) t).ToArray())
            ' Product 101's only post was "x", so it has no regional price.
            Assert.Equal(0, c.PriceGroupProduct(groups, dates, prices, 101, db.Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CentralProductPrices()
        Using db As New TestDatabase
            Seed(db)
            ' The new price rows below take IDs 3, 4 and 5, all inside this 1 to 1000 range for
            ' level 1.
            db.Execute("INSERT INTO IDRange (ProductLevelID, IDRangeTypeID, MinID, MaxID) VALUES (1,3,1,1000)")
            Dim c As New CCategory
            Assert.Equal("Success", c.UpdateProductPrice(100, 55D, "", db.Connection))
            ' Sale modes {1, 2} pair with {"56", "30"}: row 1 becomes 56 and row 3 is added at 30,
            ' both with prepaid 5 and FromDate 2020-01-01.
            Assert.Equal("Success", c.UpdateProductPrice(100, {1, 2}, {"56", "30"}, "5", db.Connection))
            ' Product 102 had no price, so row 4 is added at 20 with FromDate 2000-01-01 and
            ' prepaid 0.
            Assert.Equal("Success", c.UpdateProductPrice(102, 2, 20D, "", db.Connection))
            Dim open = c.GetProductPriceInfo(0, 0, 0, 1, db.Connection)
            Assert.Equal({"1:100:1:56.0000:5.0000:2020-01-01", "2:101:1:60.0000:0.0000:2020-01-01", "3:100:2:30.0000:5.0000:2020-01-01", "4:102:2:20.0000:0.0000:2000-01-01"},
                         open.AsEnumerable().Select(Function(x) String.Join(":", x("ProductPriceID"), x("ProductID"), x("SaleMode"), x("ProductPrice"), x("PrepaidPrice"), CDate(x("FromDate")).ToString("yyyy-MM-dd"))).OrderBy(Function(t) t).ToArray())
            Assert.Equal({"3"}, Column(c.GetProductPriceInfo(100, 2, 0, 1, db.Connection), "ProductPriceID"))
            Assert.Equal({"9999"}, Column(c.GetProductPriceInfo(100, 3, db.Connection), "YearToDate"))
            ' Rows 3 and 1 come back in that order.
            Assert.Equal({"3", "1"}, Column(c.GetProductPriceInfo(100, 0, 1, db.Connection), "ProductPriceID"))
            ' With product 100's sale-mode-2 price deleted, only row 1 remains among its rows.
            Assert.Equal("Success", c.DelProductPrice(100, 2, 1, db.Connection))
            Assert.Equal({"1"}, Column(c.GetProductPriceInfo(100, 0, 0, 0, db.Connection), "ProductPriceID"))
            Assert.Equal("Success", c.UpdateProductPrice_Old(101, 1, 61.5D, "", db.Connection))
            ' "1,000.5" becomes a prepaid 1000.5; the new row gets 5, since 4 is taken.
            Assert.Equal("Success", c.UpdateProductPrice_Old(101, 2, 40D, "1,000.5", db.Connection))
            Assert.Equal({"2:61.5000:0.0000", "5:40.0000:1000.5000"}, c.GetProductPriceInfo(101, 0, 0, 0, db.Connection).AsEnumerable().Select(Function(x) String.Join(":", x("ProductPriceID"), x("ProductPrice"), x("PrepaidPrice"))).OrderBy(Function(t) t).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ShopLicencesStayRefused()
        Using db As New TestDatabase
            Seed(db)
            Dim c As New CCategory, result As DataTable = Nothing
            ' Gate off: nothing happens, and a save on shops without device codes still refuses them all.
            Assert.False(c.CheckShopLicense(db.Connection))
            Assert.Equal(0, db.Query("SELECT * FROM ShopExtData").Rows.Count)
            Assert.Equal("Success", c.ShopLicense_Update(result, New FakeRequest("LicCode:2", "", "RegCode:2", ""), db.Connection))
            Assert.Equal(2, result.Rows.Count)
            ' Gate on: missing columns come back in order, and each shop gets a UUID and a device code once.
            db.Execute("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,9999,1,1)")
            ' Dropping two columns and giving shop 2 a row lets the check show it re-adds the
            ' columns and adds only the missing shop.
            db.Execute("ALTER TABLE ShopExtData DROP COLUMN DeviceCode, DROP COLUMN LicenseStatus")
            db.Execute("INSERT INTO ShopExtData (ShopID) VALUES (2)")
            Assert.True(c.CheckShopLicense(db.Connection))
            ' Columns come back in their set order, DeviceCode after UUID and LicenseStatus last.
            Assert.Equal({"ShopID", "UUID", "DeviceCode", "LicenseCode", "RegisterCode", "LicenseExpireDate", "LicenseStatus"}, Column(db.Query("DESCRIBE ShopExtData"), "Field"))
            Dim codes = db.Query("SELECT ShopID, UUID, DeviceCode FROM ShopExtData ORDER BY ShopID")
            Assert.Equal({"2", "3"}, Column(codes, "ShopID"))
            Assert.All(codes.AsEnumerable(), Sub(x) Assert.Matches("^[0-9a-f]{32}$", x("UUID").ToString()))
            Assert.All(codes.AsEnumerable(), Sub(x) Assert.NotEqual("", x("DeviceCode").ToString()))
            Assert.True(c.CheckShopLicense(db.Connection))
            ' The second check keeps the UUIDs from the first.
            Assert.Equal(Column(codes, "UUID"), Column(db.Query("SELECT UUID FROM ShopExtData ORDER BY ShopID"), "UUID"))
            ' Any posted code is refused: every shop ends at status 0 with its codes cleared.
            db.Execute("UPDATE ShopExtData SET LicenseCode='L', RegisterCode='R', LicenseStatus=1")
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, IsShop) VALUES (4,'S4',1)")
            Assert.Equal("Success", c.ShopLicense_Update(result, New FakeRequest("LicCode:2", "L", "RegCode:2", "R", "LicCode:3", "", "RegCode:3", ""), db.Connection))
            ' Shops 2 and 3 end with empty codes and status 0; shop 4, which has no ShopExtData
            ' row, is listed with an empty status.
            Assert.Equal({"2:::0", "3:::0", "4:::"}, result.AsEnumerable().Select(Function(x) String.Join(":", x("ShopID"), x("LicenseCode"), x("RegisterCode"), x("LicenseStatus"))).OrderBy(Function(t) t).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub MaterialMinimumStock()
        Using db As New TestDatabase
            db.Execute("INSERT INTO MaterialGroup (MaterialGroupID) VALUES (1)")
            db.Execute("INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID) VALUES (1,1)")
            db.Execute("INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialDeptID, Deleted) VALUES (500,'M500','Sugar',1,0),(501,'M501','Milk',1,0),(502,'M502','Salt',1,1)")
            db.Execute("INSERT INTO UnitLarge (UnitLargeID, UnitLargeName) VALUES (1,'Box')")
            db.Execute("INSERT INTO UnitRatio (UnitLargeID, UnitSmallID, UnitSmallRatio) VALUES (1,3,12)")
            Dim c As New CCategory
            ' ID -1 adds a group, recording staff 7 as inserter; each call returns 1.
            Assert.Equal(1, c.AddUpdateMaterialMinimumStockGroup(-1, "Main", 7, db.Connection))
            Assert.Equal(1, c.AddUpdateMaterialMinimumStockGroup(-1, "Baker's", 7, db.Connection))
            Assert.Equal(1, c.AddUpdateMaterialMinimumStockGroup(1, "Main store", 8, db.Connection))
            ' The group is only flagged Deleted=1, as the name query below shows, and drops out of
            ' the list.
            Assert.Equal(1, c.DeleteMaterialMinimumStockGroup(2, 9, db.Connection))
            ' Group 1 keeps inserter 7 after staff 8 renamed it.
            Assert.Equal({"1:Main store:7:8"}, c.GetMaterialMinimumStockGroup(0, db.Connection).AsEnumerable().Select(Function(x) String.Join(":", x("MinimumStockGroupID"), x("MinimumStockGroupName"), x("InsertStaffID"), x("UpdateStaffID"))).ToArray())
            Assert.Equal("Baker's", db.Query("SELECT MinimumStockGroupName FROM MaterialMinimumStockGroup WHERE Deleted=1").Rows(0)(0))
            ' Keys read MaterialID:id for the amount and MaterialUnit:id for the unit; 500 sends
            ' "1,200", and 502, a deleted material, sends "x".
            Dim r As New FakeRequest("MinimumStockGroupIDUpdate", "1", "MaterialID:500", "1,200", "MaterialUnit:500", "1", "MaterialID:501", "3", "MaterialUnit:501", "1", "MaterialID:502", "x", "MaterialUnit:502", "1")
            Assert.Equal("", c.AddUpdateMaterialMinimumStock(5, r, db.Connection))
            Assert.Equal("", c.AddUpdateMaterialMinimumStock(6, New FakeRequest("MinimumStockGroupIDUpdate", "1", "MaterialID:500", "4", "MaterialUnit:500", "1"), db.Connection))
            ' Staff 6's post replaces only material 500's amount, with 4; 501 keeps 3, and 502 is
            ' absent.
            Dim stock = c.GetMaterialMinimumStock(1, 1, 1, 0, "", "", db.Connection)
            Assert.Equal({"500:4.0000:Box", "501:3.0000:Box"}, stock.AsEnumerable().Select(Function(x) String.Join(":", x("MaterialID"), x("MinimumStockAmount"), x("UnitLargeName"))).ToArray())
            ' Each stock row stores UnitSmallID 3 and ratio 12, taken from unit Box's UnitRatio
            ' row.
            Assert.Equal({"3:12.0000"}, db.Query("SELECT DISTINCT UnitSmallID, UnitSmallRatio FROM MaterialMinimumStockTable").AsEnumerable().Select(Function(x) String.Join(":", x.ItemArray)).ToArray())
            ' "Mil" is matched against a.MaterialName, leaving only Milk.
            Assert.Equal({"501"}, Column(c.GetMaterialMinimumStock(1, 0, 0, 0, "Mil", "a.MaterialName", db.Connection), "MaterialID"))
            ' Deleted group 2 still lists the two live materials, each with an empty amount.
            Assert.Equal({"", ""}, Column(c.GetMaterialMinimumStock(2, 0, 0, 0, "", "", db.Connection), "MinimumStockAmount"))
            ' Saving stock stamps the group row with the saving staff member, 6.
            Assert.Equal(6, CInt(db.Query("SELECT UpdateStaffID FROM MaterialMinimumStockGroup WHERE MinimumStockGroupID=1").Rows(0)(0)))
        End Using
    End Sub
End Class
