''' <summary>
''' Integration tests for CCategory, each run against its own TestDatabase that the Using block
''' disposes at the end. Each test seeds tables with raw SQL through Execute. It then calls
''' CCategory methods with db.Connection and checks either the returned DataTable or rows read back
''' through Scalar, Q and Column. Write methods report their outcome as a string: Ok expects
''' "Success", and other strings such as "no update", "Invalid Param", "No Data Found" and "Ok" are
''' asserted directly. Steps inside a test depend on their order, because later calls read or change
''' rows that earlier calls wrote. AddUnitsAndMaterials creates units through AUDUnit itself, so the
''' IDs its material rows refer to depend on that method's insert order.
''' </summary>
Public Class CategoryTests
    ''' <summary>
    ''' ProductGroupID "0" and an empty extra-column pair make each call an add. Both adds must
    ''' succeed, and the listing must then return exactly the two new rows.
    ''' </summary>
    <Fact>
    Public Sub Categories_AddTwoAndList()
        Using db As New TestDatabase
            Dim category As New CCategory
            For Each code As String In {"G1", "G2"}
                Dim request As New FakeRequest("ProductGroupID", "0", "ProductGroupCode", code, "ProductGroupName", "Group " & code, "ProductLevelID", "2")
                Assert.Equal("Success", category.AddUpdateCategory(request, {"", ""}, "ProductGroup", "ProductGroupID", db.Connection))
            Next
            ' The rows are ordered by ProductGroupCode, so G1 must come before G2. The names and
            ' level come from the form fields of the loop above.
            Dim list As DataTable = category.FirstLevel("ProductGroup", "ProductGroupID", -1, "ProductGroupCode", db.Connection)
            Assert.Equal({"Group G1", "Group G2"}, list.AsEnumerable().Select(Function(r) r("ProductGroupName").ToString()).ToArray())
            Assert.All(list.AsEnumerable(), Sub(r) Assert.Equal(2, CInt(r("ProductLevelID"))))
        End Using
    End Sub

    ' Each row's values of the named columns, joined with ":".
    Private Shared Function Scalar(ByVal db As TestDatabase, ByVal sql As String) As String
        ' Returns the first cell of the first row as text, for COUNT, SUM or single-value queries.
        ' A query with no rows makes Rows(0) throw, and a NULL cell gives an empty string.
        Return db.Query(sql).Rows(0)(0).ToString()
    End Function

    ''' <summary>
    ''' The CCategory write methods report success by returning this exact string rather than by
    ''' throwing, so each call needs an explicit check.
    ''' </summary>
    Private Shared Sub Ok(ByVal result As String)
        Assert.Equal("Success", result)
    End Sub

    ' The values of columns (a comma list) of each row FROM source, joined with ":".
    Private Shared Function Q(ByVal db As TestDatabase, ByVal columns As String, ByVal source As String) As String()
        ' Both columns and source are pasted into the SQL as written, so source can carry WHERE
        ' and ORDER BY. CONCAT_WS skips NULL arguments, which is why callers wrap nullable columns
        ' in IFNULL(...,'') to keep every field in place. An open end date then shows as an empty
        ' last field.
        Return Column(db.Query("SELECT CONCAT_WS(':'," & columns & ") AS v FROM " & source), "v")
    End Function

    <Fact>
    Public Sub CompanyProfileAndInventoryView()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            ' Two inventory rows are seeded so that the update below can be shown to touch only
            ' InventoryID 2, matching ProductLevelID 2.
            db.Execute("INSERT INTO InventoryView (InventoryID, InventoryName) VALUES (1,'One'),(2,'Two')")
            ' The apostrophe in "Shop's" checks that the name reaches the table intact. The
            ' expected listing below contains it unchanged.
            Ok(c.UpdateInventoryView(New FakeRequest("ProductLevelID", "2", "ProductLevelName", "Shop's", "DatabaseName", "inv2", "IPAddress", "192.0.2.9"), cn))
            ' A non-numeric ProductLevelID must give "no update" and change nothing. Row 1 still
            ' reads "One" below.
            Assert.Equal("no update", c.UpdateInventoryView(New FakeRequest("ProductLevelID", "x", "ProductLevelName", "No"), cn))
            Assert.Equal({"One", "Shop's"}, Column(db.Query("SELECT * FROM InventoryView ORDER BY InventoryID"), "InventoryName"))
            ' Running the same add twice must succeed both times. The listing below still holds
            ' exactly two companies, so the repeat adds no second row.
            For i As Integer = 1 To 2
                Ok(c.CompanyAction(New FakeRequest("CompanyID", "0"), {"", ""}, True, cn))
            Next
            Ok(c.CompanyAction(New FakeRequest("CompanyID", "1", "CompanyName", "Head"), {"", ""}, False, cn))
            ' The extra pair appends a CompanyID column and its value to the insert. Each string
            ' starts with a comma because it follows the columns and values built from the form.
            Ok(c.CompanyAction(New FakeRequest("CompanyID", "0", "CompanyName", "Branch"), {",CompanyID", ",2"}, False, cn))
            ' Zero lists every company, expected in name order: "Branch" comes before "Head".
            Assert.Equal({"Branch", "Head"}, Column(c.GetCompanyInfo(0, cn), "CompanyName"))
            Assert.Equal({"Head"}, Column(c.GetCompanyInfo(1, cn), "CompanyName"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsCopiesComponentGroupsOnceAndDeleteCascades()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            ' Level 2, group 10, depts 20 and 21 and products 1001 and 1002 form one branch of the
            ' tree. DelCategory on group 10 must later reach every row in it.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID) VALUES (2)")
            db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductLevelID) VALUES (10,2)")
            db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID) VALUES (20,10),(21,10)")
            db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductDeptID) VALUES (1001,'P1',20),(1002,'P2',21)")
            db.Execute("INSERT INTO IDRangeType (IDRangeTypeID, Description) VALUES (1,'Products')")
            ' Products at level 2 get IDs from 1000 to 1999. The copy's ID 1003, passed in the
            ' extra pair, lies inside that range.
            db.Execute("INSERT INTO IDRange (ProductLevelID, IDRangeTypeID, MinID, MaxID) VALUES (2,1,1000,1999)")
            ' Group 6 exists in two sale modes, so a copy must keep one group number for both rows
            ' rather than number each row on its own.
            db.Execute("INSERT INTO PComponentGroup (PGroupID, SaleMode, ProductID, StartDate, EndDate) VALUES (5,1,1001,'2000-01-01','2020-12-31'),(6,1,1001,'2021-01-01',NULL),(6,2,1001,'2021-01-01',NULL)")
            db.Execute("INSERT INTO ProductComponent (PGroupID, ProductID, SaleMode, MaterialID, MaterialAmount) VALUES (5,1001,1,1002,1),(6,1001,1,1002,2),(6,1001,2,1002,3)")
            db.Execute("INSERT INTO ProductShopOverwrite (ProductID, ProductDeptID) VALUES (1001,20)")
            db.Execute("INSERT INTO MenuGroup (MenuGroupID) VALUES (10),(11)")
            Dim request As New FakeRequest("ProductID", "1001", "ProductCode", "P3", "ProductName", "Copy", "ProductDeptID", "20")
            ' SaveAs and ProductLevelID are read from the query string, not the form. With SaveAs
            ' set, ProductID 1001 in the form is the source and 1003 is the new record.
            request.QueryString("SaveAs") = "yes"
            request.QueryString("ProductLevelID") = "2"
            Ok(c.AddUpdateCategory(request, {",ProductID", ",1003"}, "Products", "ProductID", cn))
            ' The copied groups are expected as 7 and 8, the next numbers after the existing 5 and
            ' 6. Both sale-mode rows of group 6 share 8, and dates and open ends are kept.
            Assert.Equal({"7:1:2000-01-01:2020-12-31", "8:1:2021-01-01:", "8:2:2021-01-01:"}, Q(db, "PGroupID,SaleMode,StartDate,IFNULL(EndDate,'')", "PComponentGroup WHERE ProductID=1003 ORDER BY PGroupID, SaleMode"))
            ' Each copied component follows its group to the new number and keeps its amount: 1, 2
            ' and 3.
            Assert.Equal({"7:1:1.0000", "8:1:2.0000", "8:2:3.0000"}, Q(db, "PGroupID,SaleMode,MaterialAmount", "ProductComponent WHERE ProductID=1003 ORDER BY PGroupID, SaleMode"))

            ' Deleting a group that does not exist still returns "Success" and leaves all three
            ' products live: 1001, 1002 and the copy 1003.
            Ok(c.DelCategory(99, "ProductGroup", "ProductGroupID", cn))
            Assert.Equal("3", Scalar(db, "SELECT COUNT(*) FROM Products WHERE Deleted=0"))
            Ok(c.DelCategory(10, "ProductGroup", "ProductGroupID", cn))
            ' No product may stay live or lack an UpdateDate. That includes the copy 1003 added to
            ' dept 20 above, so the cascade is by membership at delete time.
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM Products WHERE Deleted=0 OR UpdateDate IS NULL"))
            ' Both depts of group 10 are flagged, so the sum of Deleted is 2.
            Assert.Equal("2", Scalar(db, "SELECT SUM(Deleted) FROM ProductDept"))
            Assert.Equal("1", Scalar(db, "SELECT Deleted FROM ProductShopOverwrite"))
            ' The MenuGroup row with the same ID as the deleted group is removed from the table,
            ' while row 11 stays.
            Assert.Equal({"11"}, Column(db.Query("SELECT MenuGroupID FROM MenuGroup"), "MenuGroupID"))
            Assert.Empty(c.FirstLevel("ProductGroup", "ProductGroupID", 10, "", cn).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub ShopsLevelsAndSaleModes()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            ' Level 1 is not a shop. Level 2 has MasterShopLink 7, level 3 has MasterShop 7, and
            ' level 4 has neither. ProductLevelOrder follows the IDs here.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop, MasterShop, MasterShopLink, ShopType, ProductLevelOrder) VALUES " &
                       "(1,'HQ',0,0,0,0,0),(2,'Two',1,0,7,1,1),(3,'Three',1,7,0,2,2),(4,'Four',1,0,0,3,3)")
            db.Execute("INSERT INTO StaffAccess (StaffRoleID, ProductLevelID) VALUES (1,2),(1,4)")
            Dim masters As DataTable = c.ListMasterShop(1, cn)
            ' Besides the leading "No Master" row with ID 0, only level 3 is offered, the one
            ' level whose MasterShop is not 0.
            Assert.Equal({"0:No Master", "3:Three"}, Column(masters, "ProductLevelID", "ProductLevelName"))
            ' Without MultiBranch the three shops are listed and the non-shop level 1 is not.
            Assert.Equal({"2", "3", "4"}, Column(c.GetProductLevel(-999, cn), "ProductLevelID"))
            db.Execute("UPDATE Property SET MultiBranch=1")
            ' Once Property.MultiBranch is 1, the same call narrows to levels 2 and 4.
            Assert.Equal({"2", "4"}, Column(c.GetProductLevel(-999, cn), "ProductLevelID"))
            ' Preset -1: level 1, the levels with a master, then the others, each part in its order.
            db.Execute("UPDATE ProductLevel SET ProductLevelOrder=0 WHERE ProductLevelID=4")
            ' Level 4, now at order 0, comes before level 2 at order 1. This shows that the last
            ' part sorts by ProductLevelOrder rather than by ID.
            Assert.Equal({"1", "3", "4", "2"}, Column(c.GetProductLevel(-1, cn), "ProductLevelID"))
            ' Restores the seeded order, so the lists below read in ID order.
            db.Execute("UPDATE ProductLevel SET ProductLevelOrder=3 WHERE ProductLevelID=4")
            Assert.Empty(c.GetProductLevel(77, cn).Rows)
            ' The expected result leaves out both levels named in the text list, one written bare
            ' and one in quotes.
            Assert.Equal({"2", "4"}, Column(c.GetPLevel(0, "1, '3'", cn), "ProductLevelID"))
            Assert.Equal({"2", "3", "4"}, Column(c.GetPLevel(-999, "", cn), "ProductLevelID"))
            db.Execute("INSERT INTO SaleMode (SaleModeID, SaleModeName, Deleted) VALUES (2,'Take away',0),(1,'Eat in',0),(3,'Old',1)")
            ' Rows were inserted out of ID order and one is Deleted. The expected result is the
            ' two live modes in ID order.
            Assert.Equal({"1", "2"}, Column(c.GetSaleMode(cn), "SaleModeID"))
            ' With no ProgramPropertyValue row the setting reads 0. After the row below is added
            ' it reads 1.
            Assert.Equal(0, c.IsDisplayShopByMasterShop(cn))
            db.Execute("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,20,0,1)")
            Assert.Equal(1, c.IsDisplayShopByMasterShop(cn))
        End Using
    End Sub

    <Fact>
    Public Sub RoomCapacityReplacesSubRooms()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            ' With no TableNo rows the call must fail and write no SubRoom rows.
            Assert.NotEqual("Success", c.RoomCapacity(2, 0, cn))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM SubRoom"))
            db.Execute("INSERT INTO TableNo (TableID) VALUES (4),(5)")
            ' The second call for table 4 replaces its three sub-rooms with two rather than adding
            ' to them. No SubRoomNumber 3 is left in the final list.
            Ok(c.RoomCapacity(3, 4, cn))
            Ok(c.RoomCapacity(2, 4, cn))
            ' With 0 the call applies to both tables, giving 5 the same two sub-rooms as 4 without
            ' doubling those of 4.
            Ok(c.RoomCapacity(2, 0, cn))
            Assert.Equal({"4:1", "4:2", "5:1", "5:2"}, Q(db, "RoomID,SubRoomNumber", "SubRoom ORDER BY RoomID, SubRoomNumber"))
        End Using
    End Sub

    ' Levels 2 (no master, linked to master 7), 3 (master 7) and 4; groups 10..12; depts 20..22; products 101..104.
    Private Shared Sub AddCatalogue(ByVal db As TestDatabase)
        ' The names are chosen so that name order (A, B, C) differs from ID order (3, 2, 4).
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop, MasterShop, MasterShopLink) VALUES (2,'B Two',1,0,7),(3,'A Three',1,7,0),(4,'C Four',1,0,0)")
        db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductLevelID) VALUES (10,'10',3),(11,'11',2),(12,'12',4)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductDeptCode, ProductGroupID) VALUES (20,'20',10),(21,'21',10),(22,'22',12)")
        ' ComponentLevel is read through ProductType. Type 0 gives 1, which the listing test
        ' expects for its products.
        db.Execute("INSERT INTO ProductType (ProductTypeID, ComponentLevel) VALUES (0,1),(2,5)")
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductSet, Deleted) VALUES " &
                   "(101,'1','Tea',20,0,0),(102,'2','Iced tea',20,2,0),(103,'3','Coffee',21,0,0),(104,'4','Old tea',21,0,1)")
        ' Product 101 has open prices of 10 in sale mode 1 and 12 in sale mode 2. Product 102 has
        ' only a price that ended long ago, and 103 has none.
        db.Execute("INSERT INTO ProductPrice (ProductPriceID, ProductID, ProductPrice, FromDate, ToDate, SaleMode) VALUES " &
                   "(1,101,10,'2000-01-01','9999-01-01',1),(2,101,12,'2000-01-01','9999-01-01',2),(3,102,20,'2000-01-01','2001-01-01',1)")
    End Sub

    <Fact>
    Public Sub ProductCatalogueLookups()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddCatalogue(db)
            ' Level 2 is expected to get group 10, which belongs to level 3, because level 3's
            ' MasterShop 7 equals level 2's MasterShopLink. It does not get its own group 11.
            Assert.Equal({"10"}, Column(c.GetProductGroupNew(2, 0, cn), "ProductGroupID"))
            Assert.Equal({"12"}, Column(c.GetProductGroupNew(4, 0, cn), "ProductGroupID"))
            db.Execute("UPDATE ProductGroup SET Deleted=1 WHERE ProductGroupID=10")
            ' With group 10 deleted, the same call falls back to level 2's own group 11.
            Assert.Equal({"11"}, Column(c.GetProductGroupNew(2, 0, cn), "ProductGroupID"))
            ' Un-deletes group 10 so that the full list below has three groups.
            db.Execute("UPDATE ProductGroup SET Deleted=0")
            Assert.Equal({"10", "11", "12"}, Column(c.GetProductGroup(0, 0, cn), "ProductGroupID"))
            Assert.Equal({"20", "21"}, Column(c.GetProductDept(10, 0, cn), "ProductDeptID"))
            Dim list As DataTable = c.ListOrSearchProductInfo(0, -99, "", 0, cn)
            ' Deleted product 104 and set product 102 are left out. Product 101 shows its sale
            ' mode 1 price of 10, and 103 has no price row, so its price is blank.
            Assert.Equal({"101:10.0000:1", "103::1"}, Column(list, "ProductID", "ProductPrice", "ComponentLevel"))
            Assert.Equal({"102"}, Column(c.ListOrSearchProductInfo(0, 0, "iced", 3, cn), "ProductID"))
            ' The code " 3 " with spaces around it must still match product code "3".
            Assert.Equal({"103"}, Column(c.GetProductInfo(0, 0, " 3 ", 3, cn), "ProductID"))
            Assert.Empty(c.GetProductInfo(77, 0, cn).Rows)
            ' Unlike the other lookups, this one keeps the deleted product 104.
            Assert.Equal({"103", "104"}, Column(c.GetProductInfoDel(21, 0, cn), "ProductID"))
            ' "Iced tea" sorts before "Tea" by ProductName, and "Old tea" is deleted. Distinct
            ' keeps the check independent of repeated rows for one product.
            Assert.Equal({"102", "101"}, Column(c.SearchProduct("tea", "ProductName", cn), "ProductID").Distinct())
            ' A keyword of only spaces matches nothing rather than everything.
            Assert.Empty(c.SearchProduct(" ", "ProductName", cn).Rows)
        End Using
    End Sub

    ' Level 1 > groups 1, 2 > depts 1, 2 > materials 1 (M1, kg of 1000 g), 2 (M2, box of 12 pieces), 3 (deleted).
    Private Shared Sub AddMaterials(ByVal db As TestDatabase)
        db.Execute("INSERT INTO MaterialLevel (MaterialLevelID, MaterialLevelCode) VALUES (1,'1')")
        db.Execute("INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName, MaterialLevelID) VALUES (1,'1','Dry',1),(2,'2','Wet',1)")
        db.Execute("INSERT INTO MaterialDept (MaterialDeptID, MaterialDeptCode, MaterialGroupID) VALUES (1,'1',1),(2,'2',2)")
        db.Execute("INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialDeptID, UnitLargeID, UnitSmallID, MaterialCost, Deleted) VALUES " &
                   "(1,'M1','Flour',1,1,1,0.002,0),(2,'M2','Milk',2,2,2,0.5,0),(3,'M3','Old',1,1,1,0,1)")
        ' Large units 3 'g' and 4 'piece' pair 1:1 with the small units in UnitRatio below, so
        ' each small unit also exists as a large unit.
        db.Execute("INSERT INTO UnitLarge (UnitLargeID, UnitLargeName) VALUES (1,'kg'),(2,'box'),(3,'g'),(4,'piece')")
        db.Execute("INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1,'g'),(2,'piece')")
        ' One kg is 1000 g and one box is 12 pieces. These ratios drive every conversion in the
        ' stock tests.
        db.Execute("INSERT INTO UnitRatio (UnitID, UnitLargeID, UnitSmallID, UnitLargeRatio, UnitSmallRatio) VALUES (1,1,1,1,1000),(2,2,2,1,12),(3,3,1,1,1),(4,4,2,1,1)")
    End Sub

    <Fact>
    Public Sub MaterialCatalogueLookups()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddMaterials(db)
            ' MaterialType holds names per LangID. Only LangID 1 is expected, in name order, so
            ' "Prepared" (ID 2) comes before "Raw" (ID 1).
            db.Execute("INSERT INTO MaterialType (MaterialTypeID, LangID, MaterialTypeName) VALUES (1,1,'Raw'),(2,1,'Prepared'),(1,2,'Other')")
            Assert.Equal({"1"}, Column(c.GetMaterialLevel(0, cn), "MaterialLevelID"))
            Assert.Equal({"1", "2"}, Column(c.GetMaterialGroup(1, 0, cn), "MaterialGroupID"))
            Assert.Equal({"2"}, Column(c.GetMaterialDept(2, 0, cn), "MaterialDeptID"))
            ' Deleted material M3 is left out of the default listing.
            Assert.Equal({"M1", "M2"}, Column(c.GetMaterialInfo(0, 0, cn), "MaterialCode"))
            Assert.Empty(c.GetMaterialInfo(99, 0, cn).Rows)
            Assert.Equal({"M1"}, Column(c.GetMaterialInfoByCode(0, "M1", cn), "MaterialCode"))
            Assert.Equal({"Prepared", "Raw"}, Column(c.GetMaterialType(0, 1, cn), "MaterialTypeName"))
            ' The sort text is used as given, including a table alias and DESC, so M2 comes before
            ' M1.
            Assert.Equal({"M2", "M1"}, Column(c.SearchMaterial("m", "a.MaterialCode DESC", cn), "MaterialCode"))
            Assert.Empty(c.SearchMaterial("", "MaterialCode", cn).Rows)
            ' A sort text carrying a second statement after a semicolon must raise
            ' ArgumentException instead of being run.
            Assert.Throws(Of ArgumentException)(Function() c.SearchMaterial("m", "MaterialCode; DROP TABLE Materials", cn))
        End Using
    End Sub

    <Fact>
    Public Sub UnitsAddAddOldUpdateDelete()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            ' Add makes Box as 12 Piece and, by the listings below, a 1:1 unit named after the
            ' small unit. That one-to-one Piece heads the list with ratio 1.
            Dim add As New FakeRequest("UnitLargeName", "Box", "UnitSmallName", "Piece", "UnitLargeRatio", "1", "UnitSmallRatio", "12")
            Ok(c.AUDUnit("Add", add, 0, 0, 0, cn))
            ' AddOld with "L:1" builds on existing large unit 1 (Box): 4 boxes of 12 pieces give
            ' Carton 48.
            Ok(c.AUDUnit("AddOld", New FakeRequest("selectedUnit", "L:1", "UnitRatioSmall", "4", "UnitSmallID", "1", "UnitLargeName", "Carton"), 0, 0, 0, cn))
            ' "S:1" builds on small unit 1 (Piece) directly: Pack is 6 pieces.
            Ok(c.AUDUnit("AddOld", New FakeRequest("selectedUnit", "S:1", "UnitRatioSmall", "6", "UnitLargeName", "Pack"), 0, 1, 0, cn))
            ' Units sharing small unit 1 are expected in rising small-unit ratio: 1, 6, 12, 48.
            Assert.Equal({"Piece:1.0000", "Pack:6.0000", "Box:12.0000", "Carton:48.0000"}, Column(c.GetUnitInfo(2, 1, cn), "UnitLargeName", "UnitSmallRatio"))
            Dim box As String = Scalar(db, "SELECT UnitID FROM UnitRatio WHERE UnitSmallRatio=12")
            Ok(c.AUDUnit("Update", New FakeRequest("UnitID", box, "UnitSmallID", "1", "UnitSmallRatio", "3", "UnitLargeName", "Crate"), 0, 0, 0, cn))
            ' Reads the edited unit back by joining UnitRatio to UnitLarge for that UnitID. The
            ' name becomes Crate and the small-unit total becomes 18.
            Assert.Equal("Crate:18.0000", Q(db, "UnitLargeName,UnitSmallRatio", "UnitRatio a, UnitLarge b WHERE a.UnitLargeID=b.UnitLargeID AND UnitID=" & box)(0))
            Dim del As New FakeRequest()
            ' Delete reads UnitID from the query string, so it is set there rather than in the
            ' form.
            del.QueryString("UnitID") = box
            Ok(c.AUDUnit("Delete", del, 0, 0, 0, cn))
            Assert.Equal({"Piece", "Pack", "Carton"}, Column(c.GetUnitInfo(2, 1, cn), "UnitLargeName"))
            Dim piece As Integer = CInt(Scalar(db, "SELECT UnitID FROM UnitRatio WHERE UnitSmallRatio=1"))
            ' A live material now uses small unit 1, so deleting the one-to-one piece unit must
            ' change nothing.
            db.Execute("INSERT INTO Materials (MaterialID, UnitSmallID) VALUES (1,1)")
            Ok(c.AUDUnit("Delete", New FakeRequest(), 0, 0, piece, cn))
            ' The delete still returned "Success", but all three units remain.
            Assert.Equal(3, c.GetUnitInfo(2, 1, cn).Rows.Count)
            db.Execute("UPDATE Materials SET Deleted=1")
            ' Once the only material using the unit is Deleted, the same delete goes through and
            ' GetUnit for that family returns nothing.
            Ok(c.AUDUnit("Delete", New FakeRequest(), 0, 0, piece, cn))
            Assert.Empty(c.GetUnit(2, 1, cn).Rows)
            ' An unknown action name gives "Invalid Param" instead of doing anything.
            Assert.Equal("Invalid Param", c.AUDUnit("Remove", New FakeRequest(), 0, 0, 0, cn))
        End Using
    End Sub

    <Fact>
    Public Sub StockPickListsCountAndDocumentLines()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddMaterials(db)
            db.Execute("INSERT INTO UnitLarge (UnitLargeID, UnitLargeName) VALUES (5,'pack')")
            ' Pack is 6 pieces, so piece's ratios, rising, are 1, 6 and 12.
            db.Execute("INSERT INTO UnitRatio (UnitID, UnitLargeID, UnitSmallID, UnitLargeRatio, UnitSmallRatio) VALUES (5,5,2,1,6)")
            db.Execute("INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentDate, ProductLevelID) VALUES (1,1,2,'2024-03-05',5),(2,1,7,'2024-03-31',5)")
            ' Stock count (type 1), then lines of document 1: Type -1 takes the argument, Type 2 the form field or else the argument.
            Dim count As New FakeRequest("1_ID", "2,5", "2_ID", "1,3")
            ' Each "<material>_ID" field holds large and small amounts. Material 2 counts 1 box
            ' and 3 pieces: 1 × 12 + 3 = 15.
            Ok(c.AddUpdateStockCard(1, count, 0, cn))
            ' Recounting material 1 as 1 kg and 0 g gives 1000 and replaces the earlier 2 kg 5 g
            ' (2005) rather than adding to it.
            Ok(c.AddUpdateStockCard(1, New FakeRequest("1_ID", "1,0"), 0, cn))
            Assert.Equal({"1:1000.0000", "2:15.0000"}, Q(db, "ProductID,ProductAmount", "DocDetailTemp WHERE DocumentTypeID=7 AND DocumentID=0 ORDER BY ProductID"))
            ' Goes into DocDetail for document 1 as 250 g. The Type 2 call two lines down then
            ' rewrites this same line.
            Ok(c.AddUpdateStockCard(2, New FakeRequest("1_ID", "0,250"), 1, cn))
            ' A single number without a comma counts in the small unit: 24 pieces.
            Ok(c.AddUpdateStockCard(-1, New FakeRequest("2_ID", "24"), 1, cn))
            ' The form's DocumentID 1 wins over the argument 9. The line for material 1 becomes 1
            ' kg + 500 g = 1500, in place, so there is still no third line.
            Ok(c.AddUpdateStockCard(2, New FakeRequest("DocumentID", "1", "1_ID", "1,500"), 9, cn))
            Assert.Equal({"1:1:1500.0000", "2:1:24.0000"}, Q(db, "DocDetailID,DocumentID,ProductAmount", "DocDetail ORDER BY DocDetailID"))
            ' A non-numeric amount must not give "Success".
            Assert.NotEqual("Success", c.AddUpdateStockCard(2, New FakeRequest("1_ID", "x,1"), 1, cn))

            ' These calls differ mostly in the fourth argument. The expected columns show it
            ' selects groups, depts, counted amounts, per-group counts or codes.
            Assert.Equal({"1", "2"}, Column(c.GetMaterialSel(1, 0, 0, 1, 3, 2024, 5, 0, cn), "MaterialGroupID"))
            Assert.Equal({"2"}, Column(c.GetMaterialSel(0, 0, 2, 2, 3, 2024, 5, 0, cn), "MaterialDeptID"))
            Assert.Empty(c.GetMaterialSel(0, 0, 0, 2, 4, 2024, 5, 0, cn).Rows)
            Assert.Equal({"1:1000.0000", "2:15.0000"}, Column(c.GetMaterialSel(0, 0, 0, 3, 3, 2024, 5, 0, cn), "MaterialID", "ProductAmount"))
            ' Each group holds one live material. Group 1 also holds the deleted M3, which is not
            ' counted.
            Assert.Equal({"1", "1"}, Column(c.GetMaterialSel(0, 0, 0, 4, 0, 0, 0, 1, cn), "count(*)"))
            Assert.Equal({"2"}, Column(c.GetMaterialSel(0, 0, 2, 5, 0, 0, 0, 1, cn), "MaterialDeptID"))
            Assert.Equal({"M1", "M2"}, Column(c.GetMaterialSel(0, 0, 0, 6, 0, 0, 0, 1, cn), "MaterialCode"))
            Assert.Equal(2, c.GetMaterialSel(0, 0, 0, 7, 3, 2024, 5, 1, cn).Rows.Count)
            Assert.Empty(c.GetMaterialSel(0, 0, -1, 6, 0, 0, 0, 1, cn).Rows)
            ' Returns the counted amounts written by the stock count at the top of this test.
            Assert.Equal({"1000.0000", "15.0000"}, Column(c.GetMaterialDocInfo(1, 0, 0, 0, 0, cn), "ProductAmount"))
            Assert.Equal({"24.0000"}, Column(c.GetMaterialDocInfo(2, 2, 0, 1, 1, cn), "ProductAmount"))

            ' 2 boxes of 12 pieces (the third ratio of piece: 1, 6, 12), then the line is edited to 3 packs.
            Ok(c.AUDDocument("", 1, 0, 7, 2, 2, 2, 2, 0, 0, 5, 0, 0, 0, 0, 3, cn))
            ' Two units at piece's third ratio (12) give 2 × 12 = 24, with the box name stored on
            ' the line.
            Assert.Equal("box:24.0000", Q(db, "UnitName,UnitSmallAmount", "DocDetail WHERE DocDetailID=3")(0))
            Ok(c.AUDDocument("", 1, 3, 7, 2, 2, 2, 3, 0, 0, 5, 0, 0, 0, 0, 2, cn))
            Assert.Equal("pack:5:18.0000", Q(db, "UnitName,UnitID,UnitSmallAmount", "DocDetail WHERE DocDetailID=3")(0))
            Ok(c.AUDDocument("Temp", 1, 0, 2, 1, 1, 1, 4, 0, 0, 5, 0, 0, 7, 0, 0, cn))
            ' With "Temp" the line goes to DocDetailTemp and keeps staff 7. With 0 as the last
            ' argument the amount stays in grams: 4.
            Assert.Equal("g:4.0000:7", Q(db, "UnitName,UnitSmallAmount,StaffID", "DocDetailTemp WHERE DocumentID=1")(0))
            Assert.Equal("Ok", c.SynTransferDoc(2, cn))
            ' Synchronising document 2 must return "Ok" and write one DocDetail line per live
            ' material.
            Assert.Equal({"1:0.0000", "2:3.0000"}, Q(db, "ProductID,ProductAmount", "DocDetail WHERE DocumentID=2 ORDER BY ProductID"))
            db.Execute("INSERT INTO Document (DocumentID, ShopID) VALUES (3,1)")
            ' Document 3 has only an ID and shop, yet it still gets one line for each of the two
            ' live materials.
            Assert.Equal("Ok", c.SynTransferDoc(3, cn))
            Assert.Equal("2", Scalar(db, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID=3"))
        End Using
    End Sub

    ' Units made as a user makes them: Box of 12 Piece (large 1, plus 1:1 large 2 'Piece', small 1), then Kg of 1000 g
    ' (large 3, plus 1:1 large 4 'g', small 2). Materials 1 (Kg, small g) and 2 (Piece, small Piece): large ID <> small ID.
    Private Shared Sub AddUnitsAndMaterials(ByVal c As CCategory, ByVal db As TestDatabase)
        Ok(c.AUDUnit("Add", New FakeRequest("UnitLargeName", "Box", "UnitSmallName", "Piece", "UnitLargeRatio", "1", "UnitSmallRatio", "12"), 0, 0, 0, db.Connection))
        Ok(c.AUDUnit("Add", New FakeRequest("UnitLargeName", "Kg", "UnitSmallName", "g", "UnitLargeRatio", "1", "UnitSmallRatio", "1000"), 0, 0, 0, db.Connection))
        ' These unit IDs only match the comment above if both Add calls run first, in this order,
        ' on an empty unit table.
        db.Execute("INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialDeptID, UnitLargeID, UnitSmallID) VALUES (1,'M1','Flour',1,3,2),(2,'M2','Egg',1,2,1)")
    End Sub

    <Fact>
    Public Sub BlankLookUps_GiveNoRows()
        Using db As New TestDatabase
            Dim c As New CCategory
            ' On a database with nothing seeded, both lookups must return an empty table rather
            ' than fail.
            Assert.Empty(c.GetMaterialSel(0, 0, 0, 1, 0, 2024, 5, 0, db.Connection).Rows)
            Assert.Empty(c.GetDocumentInfo(8, 1, 2, 1, 0, 0, 1, 0, db.Connection).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub MaterialDocInfo_ShowsEachMaterialsOwnSmallUnit()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddUnitsAndMaterials(c, db)
            db.Execute("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,1,1,1,5),(2,1,1,2,8)")
            db.Execute("INSERT INTO DocDetailTemp (DocDetailID, DocumentTypeID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,7,0,1,1,6),(2,7,0,1,2,9)")
            ' Material 1 must show g with ratio 1000 and material 2 Piece with 1. Because large
            ' and small IDs differ, joining units on the wrong ID would give other names.
            Assert.Equal({"g:1000.0000", "Piece:1.0000"}, Column(c.GetMaterialDocInfo(1, 0, 0, 0, 0, cn), "UnitSmallName", "UnitSmallRatio"))
            Assert.Equal({"g:1000.0000", "Piece:1.0000"}, Column(c.GetMaterialDocInfo(2, 0, 0, 1, 0, cn), "UnitSmallName", "UnitSmallRatio"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentInfo_EachLineAndDocumentOnceWithItsOwnUnit()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddUnitsAndMaterials(c, db)
            ' Each type has a row per language and per shop. A join that filters neither would
            ' repeat every line four times.
            db.Execute("INSERT INTO DocumentType (DocumentTypeID, LangID, ShopID, DocumentTypeName) VALUES (2,1,1,'Receive'),(2,2,1,'Receive 2'),(2,1,2,'Receive'),(2,2,2,'Receive 2'),(7,1,1,'Count'),(7,2,1,'Count 2'),(7,1,2,'Count'),(7,2,2,'Count 2')")
            db.Execute("INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentDate, ProductLevelID) VALUES (1,1,2,'2024-03-05',1),(2,1,7,'2024-03-31',1),(3,1,7,'2024-03-31',1)")
            db.Execute("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,1,1,1,5),(2,1,1,2,8)")
            db.Execute("INSERT INTO DocDetailTemp (DocDetailID, DocumentTypeID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,2,1,1,1,6),(2,2,1,1,2,9)")
            Assert.Equal({"2:Piece", "1:g"}, Column(c.GetDocumentInfo(4, 1, 2, 0, 0, 0, 1, 0, cn), "ProductID", "UnitSmallName"))
            Assert.Equal({"1:g", "2:Piece"}, Column(c.GetDocumentInfo(5, 1, 2, 1, 0, 0, 1, 0, cn), "ProductID", "UnitSmallName"))
            Assert.Equal({"1:Kg", "2:Piece"}, Column(c.GetDocumentInfo(6, 1, 2, 1, 0, 0, 1, 0, cn), "ProductID", "UnitLargeName"))
            ' Documents 2 and 3 are both count documents in the same month, and each must appear
            ' once despite the four type rows.
            Assert.Equal({"2", "3"}, Column(c.GetDocumentInfo(7, 0, 3, 2024, 1, 0, 1, 0, cn), "DocumentID"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentVendorAndReceiptLookups()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddMaterials(db)
            db.Execute("INSERT INTO DocumentType (DocumentTypeID, LangID, ShopID, DocumentTypeName, DocumentTypeHeader) VALUES (2,1,1,'Receive','RE'),(7,1,1,'Count','CO'),(8,1,0,'Receipt','RC')")
            db.Execute("INSERT INTO VendorGroup (VendorGroupID, ShopID, VendorGroupCode, VendorGroupName, Deleted) VALUES (1,1,'VG','Farms',0)")
            db.Execute("INSERT INTO Vendors (VendorID, ShopID, VendorGroupID, VendorCode, VendorName, Deleted) VALUES (1,1,1,'V1','North',0),(2,1,1,'V2','South',0)")
            db.Execute("INSERT INTO TermOfPayment (TermOfPaymentID, LangID, TermHeader) VALUES (1,1,'30 days'),(2,1,'Cash')")
            db.Execute("INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentDate, ProductLevelID, VendorID, DocumentStatus) VALUES (1,1,2,'2024-03-05',1,2,1),(2,1,7,'2024-03-31',1,0,2)")
            db.Execute("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,1,1,1,5),(2,1,1,2,8)")
            db.Execute("INSERT INTO DocDetailTemp (DocDetailID, DocumentTypeID, DocumentID, ShopID, ProductID, ProductAmount) VALUES (1,2,1,1,1,6)")
            db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID) VALUES (10,0,8,2024,3,55),(11,0,8,2024,3,56)")
            ' Vendors of group 1 are expected in code order.
            Assert.Equal({"V1", "V2"}, Column(c.GetVendorInfo(1, 2, 0, "", 0, "", cn), "VendorCode"))
            Assert.Equal({"Farms"}, Column(c.GetVendorInfo(0, 1, 0, "", 0, "", cn), "VendorGroupName"))
            ' All types for LangID 1 are listed in name order, including receipt type 8 whose
            ' ShopID is 0.
            Assert.Equal({"Count", "Receipt", "Receive"}, Column(c.GetDocumentType(0, 1, cn), "DocumentTypeName"))
            Assert.Equal({"Count"}, Column(c.GetDocumentType(1, 7, 1, cn), "DocumentTypeName"))
            ' The lookup goes by document ID: document 2 is of type 7, so "Count" is expected, not
            ' the type with ID 2.
            Assert.Equal({"Count"}, Column(c.GetDocumentTypeByID(2, 1, cn), "DocumentTypeName"))
            Assert.Empty(c.GetDocumentTypeByID(99, 1, cn).Rows)
            Assert.Equal({"30 days", "Cash"}, Column(c.GetTermOfPayment(0, 1, cn), "TermHeader"))
            ' Document 1 points at vendor 2, so its name, "South", is returned.
            Assert.Equal({"South"}, Column(c.GetDocInfo(1, 2, 0, -1, cn), "VendorName"))
            Assert.Equal({"2"}, Column(c.GetDocInfo(1, 7, 0, 2, cn), "DocumentID"))
            ' Mode 1 reads the temporary line (6), and mode 2 below reads the saved lines (5 and
            ' 8).
            Assert.Equal({"6.0000"}, Column(c.GetDocumentInfo(1, 1, 2, 1, 0, 0, 1, 0, cn), "ProductAmount"))
            Assert.Equal({"5.0000", "8.0000"}, Column(c.GetDocumentInfo(2, 1, 2, 1, 0, 0, 1, 0, cn), "ProductAmount"))
            Dim withOrg As DataTable = c.GetDocumentInfo(3, 1, 2, 1, 1, 1, 1, 0, cn)
            ' Only material 1 has a temporary line, so one row pairs its temporary 6 with the
            ' saved 5.
            Assert.Equal({"6.0000:5.0000"}, Column(withOrg, "ProductAmount", "OrgProductAmount"))
            Assert.Equal(2, c.GetDocumentInfo(5, 1, 2, 1, 0, 0, 1, 0, cn).Rows.Count)
            ' Large unit names follow each material's own UnitLargeID from AddMaterials: kg for
            ' M1, box for M2.
            Assert.Equal({"kg", "box"}, Column(c.GetDocumentInfo(6, 1, 2, 1, 0, 0, 1, 0, cn), "UnitLargeName"))
            ' Document 1 has type 2, so the month filter for type 7 finds only document 2.
            Assert.Equal({"2"}, Column(c.GetDocumentInfo(7, 0, 3, 2024, 1, 0, 0, 0, cn), "DocumentID"))
            db.Execute("UPDATE Property SET YearSetting=2")
            ' With YearSetting 2 the year argument is expected 543 above the stored year: 2567
            ' finds the same document as 2024.
            Assert.Equal({"2"}, Column(c.GetDocumentInfo(7, 0, 3, 2567, 1, 0, 0, 0, cn), "DocumentID"))
            ' The two transactions are expected as receipts 55 and 56, typed 1 and 2.
            Assert.Equal({"1:55", "2:56"}, Column(c.GetComponentPeriod(10, 11, 1, cn), "Type", "ReceiptID"))
        End Using
    End Sub

    <Fact>
    Public Sub ComponentGroupsAndSetMenu()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddMaterials(db)
            ' Flour now costs 2, used below: 500 g at 2 per 1000 g gives 500 / 1000 × 2 = 1.
            db.Execute("UPDATE Materials SET MaterialCost=2 WHERE MaterialID=1")
            db.Execute("INSERT INTO SaleMode (SaleModeID, SaleModeName) VALUES (1,'A'),(2,'B')")
            db.Execute("INSERT INTO ProductGroup (ProductGroupID) VALUES (10)")
            db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID) VALUES (20,10)")
            db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductDeptID, ProductSet) VALUES (101,'S',20,7),(102,'T',20,0)")
            db.Execute("INSERT INTO Document (DocumentID, ShopID, DocumentMonth, DocumentYear, DocumentStatus) VALUES (1,1,3,2024,2)")
            ' A completed document line for the same month, used by the price and cost lookups
            ' further down.
            db.Execute("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, ProductPricePerUnit) VALUES (1,1,1,2,10,4)")
            ' Set 101: group 1, then group 2 holding 500 g of flour (also in sale mode 2) and product 102 at position 1; 102 holds 3 pieces of milk.
            Ok(c.AddFirstComponentGroup(101, cn))
            ' Adds group 2 for product 101. The component keys below begin with this group number.
            Ok(c.AddComponentGroup(0, 101, 1, 1, "Drinks", 0, cn))
            Ok(c.AddComponentGroup(0, 102, 1, 0, 0, cn))
            Ok(c.AUDComponent("Add", "", 102, 2, 3, 2, False, 3, 1, False, 0, 0, cn))
            Ok(c.AUDComponent("Add", "", 101, 1, 500, 1, True, 2, 1, False, 0, 1, cn))
            ' The key reads as group:product:sale mode:material, here group 2, product 101, sale
            ' mode 1 and flour.
            Dim flour As DataTable = c.GetComponentInfo(0, 0, "2:101:1:1", 0, 0, cn)
            Assert.Equal(1D, CDec(flour.Rows.Cast(Of DataRow).Single()("Cost")))
            ' Inserting product 102 at position 1 pushes flour to 2 in sale mode 1. The expected
            ' rows show 102 at Ordering 1 with a flexible price of 15.
            Ok(c.AUDComponent("Add", "", 101, 102, 2, 0, True, 2, 1, True, 15, 1, 0, cn))
            ' Only the sale mode 2 flour line named by the key changes to 250. Sale mode 1 keeps
            ' 500.
            Ok(c.AUDComponent("Update", "2:101:2:1", 101, 1, 250, 1, True, 0, 0, False, 0, 0, cn))
            Assert.Equal({"1:1:102:2.0000:15.0000", "1:2:1:500.0000:0.0000", "2:1:1:250.0000:0.0000"}, Q(db, "SaleMode,Ordering,MaterialID,MaterialAmount,FlexibleProductPrice", "ProductComponent WHERE ProductID=101 ORDER BY SaleMode, Ordering"))
            Assert.Equal({"2:101:1:102"}, Column(c.GetProductInfo1(0, "", 101, 0, 2, cn), "PComponentID"))
            ' Without a dummy date there is nothing to change from, so "No Data Found" is
            ' returned.
            Assert.Equal("No Data Found", c.ChangeStartDate(101, 2, cn))
            c.DummyDate("{ d '2024-05-01' }", cn)
            Ok(c.ChangeStartDate(101, 2, cn))
            ' Group 1 ends the day before the dummy date, and group 2 opens on it with no end in
            ' both sale modes.
            Assert.Equal({"1:1:2000-01-01:2024-04-30", "2:1:2024-05-01:", "2:2:2024-05-01:"}, Q(db, "PGroupID,SaleMode,StartDate,IFNULL(EndDate,'')", "PComponentGroup WHERE ProductID=101 ORDER BY PGroupID, SaleMode"))
            ' Group 2 is current in both sale modes, so it appears once per mode.
            Assert.Equal({"2", "2"}, Column(c.GetCurrentPGroupID(101, cn), "PGroupID"))
            Assert.Equal({"1", "2"}, Column(c.GetComponentGroup(101, 0, cn), "PGroupID"))
            Dim setInfo As DataTable = c.GetProductSetInfo(101, 0, "", 1, 3, 2024, 1, cn)
            Assert.Equal(24D, CDec(setInfo.Rows(0)("TotalPrice")))
            ' The flour line carries no ProductID, so the second expected value is blank.
            Assert.Equal({"102", ""}, Column(setInfo, "ProductID"))
            Assert.Equal({"2:101:1:102"}, Column(c.GetProductSetInfo(101, 0, "2:101:1:102", 1, 3, 2024, 1, cn), "PComponentID"))
            Assert.Equal({"0"}, Column(c.GetProductSetInfo1(101, 0, "", 1, cn), "TotalPrice"))
            Assert.Equal(1.5D, CDec(c.GetProductCost(102, 3, cn).Rows(0)("TotalCost")))
            ' Deleting the last component of sale mode 2 leaves one header row for group 2.
            Ok(c.AUDComponent("Delete", "2:101:2:1", 0, 0, 0, 0, False, 0, 0, False, 0, 0, cn))
            Assert.Equal("1", Scalar(db, "SELECT COUNT(*) FROM PComponentGroup WHERE PGroupID=2"))
            Assert.Equal("Invalid Param", c.AUDComponent("Move", "", 0, 0, 0, 0, False, 0, 0, False, 0, 0, cn))
            Assert.Equal("No Data Found", c.DelComponentGroup(0, 1, 0, cn))
            ' Deleting group 2 removes every component of product 101, including product 102's
            ' line.
            Ok(c.DelComponentGroup(101, 2, 0, cn))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM ProductComponent WHERE ProductID=101"))
            ' Copied to all sale modes, a component starts at 1 in a sale mode whose group is empty.
            Ok(c.AUDComponent("Add", "", 101, 1, 5, 1, True, 1, 1, False, 0, 0, cn))
            ' Sale mode 1 already holds material 1, so material 2 lands at 2 there, while it
            ' starts at 1 in the empty sale mode 2.
            Ok(c.AUDComponent("Add", "", 101, 2, 5, 1, True, 1, 2, False, 0, 1, cn))
            Assert.Equal({"1:1:1", "1:2:2", "2:1:2"}, Q(db, "SaleMode,Ordering,MaterialID", "ProductComponent WHERE ProductID=101 ORDER BY SaleMode, Ordering"))
        End Using
    End Sub

    <Fact>
    Public Sub PreparedMaterialRecipes()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            AddMaterials(db)
            ' Dough uses the kg and g units of AddMaterials, so its amounts convert at 1000.
            db.Execute("INSERT INTO Materials (MaterialID, MaterialCode, UnitLargeID, UnitSmallID) VALUES (4,'M4',1,1)")
            ' Dough (4): 1.5 of flour in its smallest unit (g), then 2 boxes of milk, then flour again as 0.5 kg.
            Ok(c.AUDMaterialComponent("AddUpdate", 4, 1, 2, 1, 1.5D, 0, 1, cn))
            ' An amount in the smallest unit is stored as given, 1.5. The selected large unit is
            ' 3, the one-to-one 'g'.
            Assert.Equal("1.5000:3", Q(db, "MaterialAmount,SelMaterialUnitLargeID", "MaterialComponent")(0))
            ' Two boxes of milk are stored as 2 × 12 = 24 pieces.
            Ok(c.AUDMaterialComponent("AddUpdate", 4, 2, 3, 1, 2, 2, 0, cn))
            ' AddUpdate on flour again replaces its line: 0.5 kg is stored as 0.5 × 1000 = 500.
            Ok(c.AUDMaterialComponent("AddUpdate", 4, 1, 3, 1, 0.5D, 1, 1, cn))
            Dim lines As DataTable = c.GetMaterialComponent(4, 0, cn)
            Assert.Equal({"1:500.0000:kg:3.0000", "2:24.0000:box:3.0000"}, Column(lines, "SelMaterialID", "MaterialAmount", "UnitLargeName", "PrefinishLargeAmount"))
            Ok(c.AUDMaterialComponent("Delete", 4, 2, 0, 0, 0, 0, 0, cn))
            ' With 0 the lookup lists every remaining recipe line, which is now only flour.
            Assert.Equal({"1"}, Column(c.GetMaterialComponent(0, 0, cn), "SelMaterialID"))
            ' Only "AddUpdate" and "Delete" are accepted here, so "Add" gives "Invalid Param".
            Assert.Equal("Invalid Param", c.AUDMaterialComponent("Add", 4, 2, 0, 0, 0, 0, 0, cn))
        End Using
    End Sub

    <Fact>
    Public Sub ProductRecordAndPricePeriods()
        Using db As New TestDatabase
            Dim c As New CCategory, cn As MySqlConnection = db.Connection
            db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductLevelID) VALUES (10,2)")
            db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID) VALUES (20,10)")
            db.Execute("INSERT INTO Products (ProductID, ProductDeptID) VALUES (101,20)")
            ' Range type 3 allows IDs 1 to 999 at level 2. The new price ID 50 from the extra pair
            ' lies within it.
            db.Execute("INSERT INTO IDRange (ProductLevelID, IDRangeTypeID, MinID, MaxID) VALUES (2,3,1,999)")
            db.Execute("INSERT INTO ProductPrice (ProductPriceID, ProductID, MainPrice) VALUES (40,101,1)")
            ' Adding price 50 as main clears the MainPrice flag of price 40, as the next check
            ' shows.
            Ok(c.ProductAction(New FakeRequest("ProductPriceID", "0", "ProductID", "101", "ProductPrice", "9", "MainPrice", "1"), {",ProductPriceID", ",50"}, "ProductPrice", "ProductPriceID", 1, cn))
            Ok(c.ProductAction(New FakeRequest("ProductPriceID", "50", "ProductPrice", "9.5"), {"", ""}, "ProductPrice", "ProductPriceID", 0, cn))
            Assert.Equal({"40:0:0.0000", "50:1:9.5000"}, Q(db, "ProductPriceID,MainPrice,ProductPrice", "ProductPrice ORDER BY 1"))
            ' SetDefault moves the main flag back to price 40.
            Ok(c.PriceAction("SetDefault", 101, 40, cn))
            Assert.Equal("1", Scalar(db, "SELECT MainPrice FROM ProductPrice WHERE ProductPriceID=40"))
            ' The three results are joined into one string, so a single assertion checks two
            ' deletes and the rejected "Copy".
            Assert.Equal("SuccessSuccessInvalid Param", c.PriceAction("Delete", 0, 40, cn) & c.PriceAction("Delete", 0, 50, cn) & c.PriceAction("Copy", 0, 0, cn))
            Assert.True(c.UpdateProductDate(101, cn))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM Products WHERE UpdateDate IS NULL"))
            ' Stepping back one day from the first of March lands on the 29th in a leap year.
            Assert.Equal("{ d '2024-02-29' }", c.ODBCDateAdd("{ d '2024-03-01' }", -1))
            ' Text that is not an ODBC date literal gives an empty string.
            Assert.Equal("", c.ODBCDateAdd("soon", 1))
            ' Two sale modes from the start; sale mode 1 changes on 1 June; that period is then rewritten with both modes.
            Ok(c.AUDUpdatePrice({1, 2}, 0, 101, {"10", "12"}, "", "{ d '2024-01-01' }", "", "", "first", cn))
            ' The final IDs 3 and 4 show that this call added only the sale mode 1 row. The
            ' non-numeric price "x" for sale mode 2 adds none.
            Ok(c.AUDUpdatePrice({1, 2}, 0, 101, {"11", "x"}, "5", "{ d '2024-06-01' }", "", "", "", cn))
            ' Rewriting the period that starts at price 3 sets both modes. The earlier rows end
            ' the day before and the new rows run to the far end date.
            Ok(c.AUDUpdatePrice({1, 2}, 3, 101, {"11.5", "13"}, "", "", "{ d '2024-06-01' }", "{ d '9999-01-01' }", "", cn))
            Dim prices As String = "ProductPriceID,SaleMode,ProductPrice,FromDate,ToDate"
            Assert.Equal({"1:1:10.0000:2000-01-01:2024-05-31", "2:2:12.0000:2000-01-01:2024-05-31", "3:1:11.5000:2024-06-01:9999-01-01", "4:2:13.0000:2024-06-01:9999-01-01"}, Q(db, prices, "ProductPrice ORDER BY 1"))
            ' Deleting by ID removes only price 1.
            Ok(c.DeleteProductPrice(1, 101, cn))
            Assert.Equal({"2:2:12.0000:2000-01-01:2024-05-31", "3:1:11.5000:2024-06-01:9999-01-01", "4:2:13.0000:2024-06-01:9999-01-01"}, Q(db, prices, "ProductPrice ORDER BY 1"))
            ' Deleting the first period by dates makes the following rows 3 and 4 start at the
            ' removed period's start, so no gap is left.
            Ok(c.DeleteProductPrice(0, 101, "{ d '2000-01-01' }", "{ d '2024-05-31' }", cn))
            Assert.Equal({"3:1:11.5000:2000-01-01:9999-01-01", "4:2:13.0000:2000-01-01:9999-01-01"}, Q(db, prices, "ProductPrice ORDER BY 1"))
        End Using
    End Sub
End Class
