''' <summary>
''' Exercises CCategory against a TestDatabase, each test seeding rows with SQL, calling the class
''' and comparing rows read back as pipe-joined strings. Shop cloning, shop ID ranges, document
''' types and their groups, prices, product types, shop access lists, material units, fixed
''' comments, recipe amounts and group and department codes are checked. The Rows helpers and the
''' seed subs are shared, so every expected string follows their column order and invariant-culture
''' formatting. Each test opens its own database in a Using block, so no state passes between tests
''' beyond the cat field.
''' </summary>
Public Class ShopCloneTests
    ''' <summary>
    ''' Shared by every test; xUnit builds a new test-class instance for each Fact, so each test
    ''' gets its own.
    ''' </summary>
    Private ReadOnly cat As New CCategory

    ' Each row's values (of the named columns, if any) joined with "|", in the invariant culture.
    Private Shared Function Rows(table As DataTable, ParamArray names() As String) As String()
        ' ToTable(False, names) keeps duplicate rows and puts the named columns in the order
        ' given, so expected strings follow the argument order rather than the query's.
        If names.Length > 0 Then table = table.DefaultView.ToTable(False, names)
        ' A DBNull value converts to an empty string, which is why a NULL column shows as an empty
        ' field, as in "200001|1|50.0000|". The invariant culture keeps decimals as "50.0000"
        ' whatever the machine's locale.
        Return table.AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))).ToArray()
    End Function

    ''' <summary>
    ''' Flattens every column of the query result in the order the SELECT lists them.
    ''' </summary>
    Private Shared Function Rows(db As TestDatabase, sql As String) As String()
        Return Rows(db.Query(sql))
    End Function

    ' Head office 1 (code H00), master shop 2 (S01) and its member shop 3 (S9), two languages.
    Private Shared Sub SeedShops(db As TestDatabase)
        ' Shop 2 names itself as MasterShop and shop 3 points to it through MasterShopLink; shop 3
        ' is the only one with IsInv 0. Many tests below rely on these links and on the orders 10,
        ' 20 and 30.
        db.Execute("INSERT INTO ProductLevel (ProductLevelID,ProductLevelCode,ProductLevelName,IsShop,IsInv,ShowInReport,MasterShop,MasterShopLink,ProductLevelOrder) VALUES " &
                   "(1,'H00','Head office',1,1,1,0,0,10),(2,'S01','Shop one',1,1,1,2,0,20),(3,'S9','Shop nine',1,0,1,0,2,30);" &
                   "INSERT INTO Language (LangID,LangName) VALUES (1,'English'),(2,'Thai')")
    End Sub

    ''' <summary>
    ''' Clones shop 2 into two new shops. The request posts three rows, but the blank-named second
    ''' row is skipped, so only IDs 4 and 5 appear.
    ''' </summary>
    <Fact>
    Public Sub SaveAsProductLevel_ClonesTwoShopsWithTerminal()
        Using db As New TestDatabase
            SeedShops(db)
            db.Execute("INSERT INTO CompanyProfile (CompanyID,CompanyProvince,CompanyVAT) VALUES (2,'Bangkok',7);" &
                "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,ComputerID,DocumentTypeHeader,DocumentTypeName,MovementInStock) VALUES " &
                "(1,1,1,0,'H00PO','Purchase',-1),(1,2,1,0,'H00PO','Purchase TH',-1),(8,1,0,10,'S01R','Receipt',0),(11,1,0,10,'S01F','Full tax',0);" &
                "INSERT INTO StaffPermission (StaffRoleID,PermissionItemID) VALUES (5,15053);INSERT INTO StaffAccess (StaffRoleID,ProductLevelID) VALUES (3,2),(4,3);INSERT INTO StaffShopData (StaffID,ProductLevelID) VALUES (7,3);" &
                "INSERT INTO SaleModeProductLevelProperty (SaleMode,ProductLevelID,SaleModeID,PropertyValue) VALUES (1,2,1,5);INSERT INTO ProgramProperty (ProgramTypeID,PropertyID,KeyTypeID) VALUES (2,20,2),(2,21,2),(1,5,3);" &
                "INSERT INTO ProgramPropertyValue (ProgramTypeID,PropertyID,KeyID,PropertyValue,PropertyTextValue) VALUES (2,21,2,7,'x'),(1,5,10,3,'t');" &
                "INSERT INTO IDRangeType (IDRangeTypeID,Description) VALUES (3,'ProductPrice'),(4,'UnitSmall');INSERT INTO ReceiptHeaderFooterDescription (LineType,AutoGen) VALUES (0,0),(5,1),(6,0);" &
                "INSERT INTO ReceiptHeaderFooter (ID,TextInLine,LineType,LineOrder,ProductLevelID) VALUES (1,'Head',0,1,2),(2,'Auto',5,2,2),(3,'Other',6,3,2);" &
                "INSERT INTO PromotionPriceGroup (PriceGroupID,Deleted) VALUES (1,0),(2,1);INSERT INTO PromotionShopLink (PriceGroupID,ShopID) VALUES (1,3),(2,2);" &
                "INSERT INTO RewardPointSetting (RewardSettingID) VALUES (1);INSERT INTO RewardPointShopLink (RewardSettingID,ShopID) VALUES (1,2);INSERT INTO RedeemPointSetting (RedeemID) VALUES (1);INSERT INTO RedeemPointShopLink (RedeemID,ShopID) VALUES (1,3);" &
                "INSERT INTO QRSurvey_ShopLink (SettingID,ProductLevelID) VALUES (9,2);INSERT INTO KDS_SaleModePropertySetting (ProductLevelID,SaleModeID) VALUES (2,1);INSERT INTO KDS_ProductSetting (ProductLevelID,ProductID) VALUES (2,100);" &
                "INSERT INTO ComputerName (ComputerID,ComputerName,RegistrationNumber,IPAddress,ProductLevelID) VALUES (10,'POS1','R1','10.0.0.1',2);INSERT INTO ComputerAccess (ComputerID,ProductLevelID) VALUES (10,2);" &
                "INSERT INTO CheckerAccessPrinter (ComputerID,PrinterID) VALUES (10,4);INSERT INTO ProductGroupByComputer (ComputerID,ProductGroupCode) VALUES (10,'G1')")
            ' Fields are numbered per row from 1 to the count given as the second argument of
            ' SaveAsProductLevel, here 3.
            Dim request As New FakeRequest("ProductLevelID", "2", "ProductLevelName1", "New A", "ProductLevelCode1", "S02", "IPAddress1", "1.2.3.4",
                                           "ProductLevelName2", " ", "ProductLevelName3", "New B", "ProductLevelCode3", "S03")
            ' "Success" is the whole return value when every step commits.
            Assert.Equal("Success", cat.SaveAsProductLevel(request, 3, 1, db.Connection))
            ' New IDs follow the highest existing one, 3. Orders step by 5 above the largest
            ' existing order: 30 gives 35, then 40. Each clone links to master 2, is not a master
            ' itself, and has IsInv 1 even though shop 3 had 0.
            Assert.Equal({"4|S02|35|0|2|1|1", "5|S03|40|0|2|1|1"}, Rows(db, "SELECT ProductLevelID,ProductLevelCode,ProductLevelOrder,MasterShop,MasterShopLink,ShowInReport,IsInv FROM ProductLevel WHERE ProductLevelID>3"))
            ' The company profile is copied with the new shop ID as its CompanyID.
            Assert.Equal({"4|Bangkok", "5|Bangkok"}, Rows(db, "SELECT CompanyID,CompanyProvince FROM CompanyProfile WHERE CompanyID>3"))
            ' Head-office document types (ShopID 1) are copied for each language. The leading code
            ' H00 in the header is replaced by the new shop code, so H00PO becomes S02PO, while
            ' MovementInStock -1 is kept.
            Assert.Equal({"S02PO|-1", "S02PO|-1"}, Rows(db, "SELECT DocumentTypeHeader,MovementInStock FROM DocumentType WHERE ShopID=4"))
            ' Expected, in order: 6 inventory-view rows (seeding leaves none, see the next test);
            ' both staff-access rows of the source and linked shop 3 for shop 5; 3 view rows for
            ' role 5, which holds permission 15053; staff 7 of shop 3; region 4 with AutoSend 1;
            ' sale-mode value 5; and one IDRange per range type, so 2.
            Assert.Equal({"6|2|3|1|4|1|5|2"}, Rows(db, "SELECT (SELECT COUNT(*) FROM InventoryView),(SELECT COUNT(*) FROM StaffAccess WHERE ProductLevelID=5),(SELECT COUNT(*) FROM StaffRoleViewInventory WHERE StaffRoleID=5 AND ProductLevelID=4)," &
                "(SELECT COUNT(*) FROM StaffShopData WHERE ProductLevelID=4),(SELECT RegionID FROM ProductRegion WHERE ProductLevelID=4),(SELECT AutoSend FROM ProductRegion WHERE ProductLevelID=4),(SELECT PropertyValue FROM SaleModeProductLevelProperty WHERE ProductLevelID=5),(SELECT COUNT(*) FROM IDRange WHERE ProductLevelID=4)"))
            ' Every shop-keyed property of program type 2 gets a row for the new shop. Property 20
            ' had no source value and comes out as 0, while 21 copies 7.
            Assert.Equal({"20|0.0000", "21|7.0000"}, Rows(db, "SELECT PropertyID,CAST(PropertyValue AS DECIMAL(18,4)) FROM ProgramPropertyValue WHERE ProgramTypeID=2 AND KeyID=4"))
            ' Of the three receipt lines of shop 2, only the line-type 6 row is left out of the
            ' copy.
            Assert.Equal({"Head", "Auto"}, Rows(db, "SELECT TextInLine FROM ReceiptHeaderFooter WHERE ProductLevelID=5 ORDER BY ID"))
            ' Links of the source and its linked shop 3 (live settings only), KDS settings of the source only.
            Assert.Equal({"1|1|1|1|1|1"}, Rows(db, "SELECT (SELECT GROUP_CONCAT(PriceGroupID) FROM PromotionShopLink WHERE ShopID=4),(SELECT COUNT(*) FROM RewardPointShopLink WHERE ShopID=5),(SELECT COUNT(*) FROM RedeemPointShopLink WHERE ShopID=5)," &
                "(SELECT COUNT(*) FROM QRSurvey_ShopLink WHERE ProductLevelID=5),(SELECT COUNT(*) FROM KDS_ProductSetting WHERE ProductLevelID=5),(SELECT COUNT(*) FROM KDS_SaleModePropertySetting WHERE ProductLevelID=5)"))
            ' One cloned terminal for each new shop, with its access, receipt headers and settings.
            Assert.Equal({"11|POS1|||4|4", "12|POS1|||5|5"}, Rows(db, "SELECT c.ComputerID,ComputerName,RegistrationNumber,IPAddress,c.ProductLevelID,StockToInvID FROM ComputerName c JOIN ComputerAccess a ON a.ComputerID=c.ComputerID WHERE c.ComputerID>10"))
            ' Terminal 10 only had language-1 rows for types 8 and 11, yet language-2 rows now
            ' exist for the clone. Type 4 (S02RB) appears though it was never seeded, and S01
            ' becomes S02 in each header.
            Assert.Equal({"4|S02RB", "8|S02R", "11|S02F"}, Rows(db, "SELECT DocumentTypeID,DocumentTypeHeader FROM DocumentType WHERE ComputerID=11 AND LangID=2 AND DocumentTypeID IN (4,8,11) ORDER BY 1"))
            ' The terminal-keyed property (KeyTypeID 3) is copied to terminal 12 with value 3,
            ' along with its printer and product-group rows.
            Assert.Equal({"3.0000|1|1"}, Rows(db, "SELECT (SELECT CAST(PropertyValue AS DECIMAL(18,4)) FROM ProgramPropertyValue WHERE ProgramTypeID=1 AND KeyID=12),(SELECT COUNT(*) FROM CheckerAccessPrinter WHERE ComputerID=12),(SELECT COUNT(*) FROM ProductGroupByComputer WHERE ComputerID=12)"))
        End Using
    End Sub

    ''' <summary>
    ''' A failure partway through must undo the rows written for every shop, including those of the
    ''' first shop, which had gone through.
    ''' </summary>
    <Fact>
    Public Sub SaveAsProductLevel_FailureRollsBackEveryShop()
        Using db As New TestDatabase
            SeedShops(db)
            ' The second new shop (ID 5) collides with a region that already holds its ID.
            db.Execute("INSERT INTO ProductRegion (RegionID,ProductLevelID) VALUES (5,1)")
            ' Cloning shop 4 works, but region 5 is already taken by shop 1, so inserting the
            ' region for the second shop fails.
            Dim request As New FakeRequest("ProductLevelID", "2", "ProductLevelName1", "New A", "ProductLevelCode1", "S02", "ProductLevelName2", "New B", "ProductLevelCode2", "S03")
            ' A failure returns "Failed : " plus the name of the step and then the error text.
            Assert.StartsWith("Failed : Insert ProductRegion : ", cat.SaveAsProductLevel(request, 2, 1, db.Connection))
            ' Counts match the seed: still 3 shops, only the pre-inserted region and no
            ' inventory-view rows, so nothing from shop 4 remains.
            Assert.Equal({"3|1|0"}, Rows(db, "SELECT (SELECT COUNT(*) FROM ProductLevel),(SELECT COUNT(*) FROM ProductRegion),(SELECT COUNT(*) FROM InventoryView)"))
            ' A source ID that is not a number fails at the first step.
            Assert.StartsWith("Failed : Check And Get Master Shop : ", cat.SaveAsProductLevel(New FakeRequest("ProductLevelID", "x", "ProductLevelName1", "New A"), 1, 1, db.Connection))
            ' With shop property 20 set to 1 the staff step is skipped.
            db.Execute("DELETE FROM ProductRegion;INSERT INTO StaffAccess (StaffRoleID,ProductLevelID) VALUES (3,2);INSERT INTO StaffPermission (StaffRoleID,PermissionItemID) VALUES (5,15053);INSERT INTO ProgramPropertyValue (ProgramTypeID,PropertyID,KeyID,PropertyValue) VALUES (2,20,2,1)")
            ' The same request shape now succeeds with a single row, giving shop 4.
            Assert.Equal("Success", cat.SaveAsProductLevel(New FakeRequest("ProductLevelID", "2", "ProductLevelName1", "New A"), 1, 1, db.Connection))
            ' With property 20 of shop 2 set to 1, no staff-access or role-inventory rows are made
            ' for the clone, although shop 2 has a staff-access row to copy.
            Assert.Equal({"4|0|0"}, Rows(db, "SELECT (SELECT COUNT(*) FROM ProductLevel),(SELECT COUNT(*) FROM StaffAccess WHERE ProductLevelID=4),(SELECT COUNT(*) FROM StaffRoleAccessInventory)"))
        End Using
    End Sub

    ''' <summary>
    ''' Each shop gets a fixed block of IDs per range type, and GetInsertID reads within that block.
    ''' </summary>
    <Fact>
    Public Sub ShopIDRanges()
        Using db As New TestDatabase
            SeedShops(db)
            db.Execute("INSERT INTO IDRangeType (IDRangeTypeID,Description) VALUES (3,'ProductPrice'),(4,'UnitSmall')")
            ' Called twice to show the second call adds no duplicate ranges.
            Assert.Equal("Success", cat.UpdateExtraShopInfo(3, Nothing, db.Connection))
            Assert.Equal("Success", cat.UpdateExtraShopInfo(3, Nothing, db.Connection))
            ' Shop 0 owns 1 to 100000 and shop N owns N*100000+1 to (N+1)*100000; for shop 3 that
            ' is 300001 to 400000, for both types 3 and 4.
            Assert.Equal({"0|3|1|100000", "0|4|1|100000", "3|3|300001|400000", "3|4|300001|400000"}, Rows(db, "SELECT ProductLevelID,IDRangeTypeID,MinID,MaxID FROM IDRange ORDER BY 1,2"))
            Dim shopID As Integer
            ' shopID is passed by reference and filled in; the returned string only reports
            ' success.
            Assert.Equal("Success", cat.GetCurrentShopID(shopID, 0, db.Connection))
            Assert.Equal(3, shopID)
            ' With no ProductPrice rows in shop 3's block, -1 comes back.
            Assert.Equal(-1, cat.GetInsertID("ProductPrice", "ProductPriceID", 3, 3, db.Connection))
            db.Execute("INSERT INTO ProductPrice (ProductPriceID,ProductID) VALUES (300005,1),(300002,1),(400007,1)")
            ' The result is the largest existing ID inside 300001 to 400000, not the next free
            ' one. 400007 lies outside the block and is ignored, so 300005 wins over 300002.
            Assert.Equal(300005, cat.GetInsertID("ProductPrice", "ProductPriceID", 3, 3, db.Connection))
            ' With 9 as the last argument no range matches, so the result is -1 even though rows
            ' exist.
            Assert.Equal(-1, cat.GetInsertID("ProductPrice", "ProductPriceID", 3, 9, db.Connection))
        End Using
    End Sub

    ''' <summary>
    ''' Group IDs for new rows start at 21 in an empty table. The first argument of
    ''' DocumentTypeGroup filters by the sign of Ordering and the second by group ID.
    ''' </summary>
    <Fact>
    Public Sub DocumentTypeGroups()
        Using db As New TestDatabase
            Assert.Equal("Success", cat.AddUpdateDocumentTypeGroup(0, "PO", "Purchase", 1, db.Connection))
            ' This overload also stores a group property, "p".
            Assert.Equal("Success", cat.AddUpdateDocumentTypeGroup(0, "TR", "Transfer", -2, "p", db.Connection))
            ' A blank header still returns "Success", but no group is stored: later lists hold
            ' only 21 and 22.
            Assert.Equal("Success", cat.AddUpdateDocumentTypeGroup(0, " ", "Blank", 3, db.Connection))
            ' ID 21 updates the existing group in place. GroupProperty reads empty afterwards, so
            ' the four-argument overload writes an empty property on update.
            Assert.Equal("Success", cat.AddUpdateDocumentTypeGroup(21, "PO", "Buying", 4, db.Connection))
            Dim cols = {"DocumentTypeGroupID", "GroupHeader", "GroupName", "GroupProperty", "Ordering"}
            ' Filter 1 keeps groups with positive Ordering, here 4.
            Assert.Equal({"21|PO|Buying||4"}, Rows(cat.DocumentTypeGroup(1, 0, db.Connection), cols))
            ' Filter -1 keeps groups with negative Ordering, here -2.
            Assert.Equal({"22|TR|Transfer|p|-2"}, Rows(cat.DocumentTypeGroup(-1, 0, db.Connection), cols))
            ' Filter 0 lists all groups by ascending Ordering, so 22 (-2) comes before 21 (4).
            Assert.Equal({"22", "21"}, Column(cat.DocumentTypeGroup(0, 0, db.Connection), "DocumentTypeGroupID"))
            Assert.Equal({"22"}, Column(cat.DocumentTypeGroup(0, 22, db.Connection), "DocumentTypeGroupID"))
            db.Execute("INSERT INTO DocumentTypeGroupValue (DocumentTypeGroupID,DocumentTypeID) VALUES (22,101),(21,102)")
            ' Deleting a group also removes its DocumentTypeGroupValue rows; the row of group 21
            ' stays.
            Assert.True(cat.DelDocumentTypeGroup(22, db.Connection))
            Assert.Equal({"21"}, Column(cat.DocumentTypeGroup(0, 0, db.Connection), "DocumentTypeGroupID"))
            Assert.Equal({"21|102"}, Rows(db, "SELECT * FROM DocumentTypeGroupValue"))
        End Using
    End Sub

    ''' <summary>
    ''' New document types are written for every shop and language, with the shop code prefixed to
    ''' the header.
    ''' </summary>
    <Fact>
    Public Sub DocumentTypes()
        Using db As New TestDatabase
            SeedShops(db)
            ' Group 21 has positive Ordering and group 22 negative; DocumentTypeData filters on
            ' that sign. The pay-type rows tie 101 to a sale pay type 3 and a void pay type 4.
            db.Execute("INSERT INTO DocumentTypeGroup (DocumentTypeGroupID,GroupName,Ordering) VALUES (21,'In',1),(22,'Out',-1);" &
                       "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeHeader,DocumentTypeName) VALUES (9,1,1,'X','Nine'),(9,2,1,'X','Nine');" &
                       "INSERT INTO PaymentTypeMaterialDocument (PayTypeID,SaleDocumentTypeID,VoidDocumentTypeID) VALUES (3,101,0),(4,0,101)")
            ' New types take IDs 101 and 102 in call order. The fourth argument is stored as the
            ' language-2 name.
            Assert.Equal("Success", cat.AddUpdateDocumentType(21, "PO", "Purchase", "ซื้อ", 1, db.Connection))
            Assert.Equal("Success", cat.AddUpdateDocumentType(22, "RT", "Return", "คืน", 2, db.Connection))
            ' This call returns "Success", but no type for group 0 turns up in any later list.
            Assert.Equal("Success", cat.AddUpdateDocumentType(0, "XX", "No group", "ไม่มี", 2, db.Connection))
            ' The WHERE clause keeps language 1 for shop 1 and language 2 for the other shops, one
            ' row per shop. Shop 2 gets its code S01 as prefix, while shop 3 gets H00 like the
            ' head office. All rows share the same flags: search on, stock movement -1, and the
            ' profit-loss and net-use flags set except the standard one.
            Assert.Equal({"1|0|H00PO|Purchase|1|-1|1|1|1|0", "2|0|S01PO|ซื้อ|1|-1|1|1|1|0", "3|0|H00PO|ซื้อ|1|-1|1|1|1|0"},
                         Rows(db, "SELECT ShopID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch,MovementInStock,IsAddReduceDoc,CalculateInProfitLoss,CalculateNetUse,CalculateStandardProfitLoss FROM DocumentType WHERE DocumentTypeID=101 AND (LangID=1)=(ShopID=1) ORDER BY 1"))
            ' Sale and void pay types come from PaymentTypeMaterialDocument, keyed on the sale and
            ' void columns respectively.
            Assert.Equal({"101|ซื้อ|3|4"}, Rows(cat.DocumentTypeData(1, 0, db.Connection), "DocumentTypeID", "DocumentTypeNameThai", "SalePayTypeID", "VoidPayTypeID"))
            Assert.Equal({"102"}, Column(cat.DocumentTypeData(-1, 0, db.Connection), "DocumentTypeID"))
            ' Keys take the form field:ID. "GroupHeader:101" moves type 101 to group 22, and the
            ' "Other" key matches no pattern.
            Dim request As New FakeRequest("DocumentTypeHeader:101", "GR", "DocumentTypeName:101", "Goods in", "DocumentTypeNameThai:101", "รับ",
                                           "DocumentTypeName:102", "Half", "GroupHeader:101", "22", "Other", "1")
            Assert.Equal("Success", cat.UpdateDocumentTypeInfo(request, db.Connection))
            ' Each shop's prefix is applied again to the new header GR, in the same way as on
            ' insert.
            Assert.Equal({"H00GR", "S01GR", "H00GR"}, Rows(db, "SELECT DocumentTypeHeader FROM DocumentType WHERE DocumentTypeID=101 AND LangID=1 ORDER BY ShopID"))
            ' Ordering -1 is now that of group 22, and the type is found under filter -1.
            Assert.Equal({"Goods in|รับ|-1"}, Rows(cat.DocumentTypeData(-1, 101, db.Connection), "DocumentTypeName", "DocumentTypeNameThai", "Ordering"))
            ' The name posted for 102 on its own leaves 102 unchanged.
            Assert.Equal({"Return"}, Rows(db, "SELECT DocumentTypeName FROM DocumentType WHERE DocumentTypeID=102 AND ShopID=1 AND LangID=1"))
            ' The delete returns a count as text, not "Success".
            Assert.Equal("6", cat.DelDocumentType(101, db.Connection))
            Assert.Equal({"102"}, Column(cat.DocumentTypeData(0, 0, db.Connection), "DocumentTypeID"))
        End Using
    End Sub

    ''' <summary>
    ''' Durations are posted per staff number, and the product's rows are rebuilt from them.
    ''' </summary>
    <Fact>
    Public Sub SpaStaffDurations()
        Using db As New TestDatabase
            db.Execute("INSERT INTO SpaProductStaffNumber (ProductID,StaffNumber,DurationTime) VALUES (7,1,10),(7,2,20),(7,3,30),(8,1,60)")
            ' Blank values are dropped and the rest are renumbered from 1: "30", "" and "45" give
            ' staff 1 at 30 and staff 2 at 45, and old row 3 is gone.
            Assert.Equal("Success", cat.UpdateStaffDuration(7, "30", "", "45", db.Connection))
            Assert.Equal({"7|1|30", "7|2|45"}, Rows(cat.SpaProductStaffNumber(7, db.Connection)))
            ' "abc" is not a number and Nothing is skipped, so "15" alone becomes staff 1. Product
            ' 8 is untouched.
            Assert.Equal("Success", cat.UpdateStaffDuration(7, "abc", "15", Nothing, db.Connection))
            ' Product 0 lists the rows of every product.
            Assert.Equal({"7|1|15", "8|1|60"}, Rows(cat.SpaProductStaffNumber(0, db.Connection)))
        End Using
    End Sub

    ' Product 100 sits in a group of shop 2, whose price range (type 3) is 200001-300000.
    Private Shared Sub SeedProduct(db As TestDatabase)
        ' The range row sets where GetInsertPriceID below starts counting for product 100.
        db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (1,'G1','Food',2);" &
                   "INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode) VALUES (1,1,'D1');" &
                   "INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName) VALUES (100,1,'P100','Rice');" &
                   "INSERT INTO IDRange (ProductLevelID,IDRangeTypeID,MinID,MaxID) VALUES (2,3,200001,300000)")
    End Sub

    ''' <summary>
    ''' Prices are held per MainPrice slot, with IDs drawn from the shop range of the product's
    ''' group.
    ''' </summary>
    <Fact>
    Public Sub AdditionalProductPrices()
        Using db As New TestDatabase
            SeedProduct(db)
            ' With no price yet, the first ID of shop 2's range, 200001, is returned.
            Assert.Equal(200001, cat.GetInsertPriceID(100, db.Connection))
            db.Execute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,FromDate,ToDate,PrepaidPrice) VALUES (200001,100,50,1,'2000-01-01','9999-01-01',NULL),(200002,100,60,2,'2000-01-01','9999-01-01',NULL)")
            ' The four strings fill slots 2 to 5. "1,200.50" is read with its thousands separator
            ' as 1200.5 and updates row 200002 in place. " 70" is trimmed and becomes new row
            ' 200003 in slot 4, and the blank slots 3 and 5 add nothing.
            Assert.Equal("Success", cat.MultiProductPrice(100, "1,200.50", "", " 70", "", db.Connection))
            Assert.Equal({"200001|1|50.0000|", "200002|2|1200.5000|", "200003|4|70.0000|"}, Rows(db, "SELECT ProductPriceID,MainPrice,ProductPrice,PrepaidPrice FROM ProductPrice WHERE ToDate='9999-01-01' ORDER BY 1"))
            ' Unlike GetInsertID, this gives the next free ID: the largest, 200003, plus 1.
            Assert.Equal(200004, cat.GetInsertPriceID(100, db.Connection))
            ' An unknown product has no range, so 0 comes back.
            Assert.Equal(0, cat.GetInsertPriceID(999, db.Connection))
            ' Removes only the slot-4 price, leaving slots 1 and 2.
            Assert.Equal("Success", cat.DelProductPrice(100, 4, db.Connection))
            Assert.Equal({"200001", "200002"}, Rows(db, "SELECT ProductPriceID FROM ProductPrice ORDER BY 1"))
            ' Slot 0 removes every price of the product.
            Assert.Equal("Success", cat.DelProductPrice(100, 0, db.Connection))
            Assert.Empty(Rows(db, "SELECT * FROM ProductPrice"))
        End Using
    End Sub

    ''' <summary>
    ''' The first argument of ProductTypeData picks which types are listed, the second is the
    ''' language and the third picks other sets of types.
    ''' </summary>
    <Fact>
    Public Sub ProductTypeList()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductType (ProductTypeID,ProductType) VALUES (1,1),(2,2),(3,3),(4,4),(5,5);" &
                       "INSERT INTO ProductTypeName (ProductTypeID,LangID,ProductTypeName,DisplayOrder) VALUES (1,1,'Item',3),(2,1,'Set',2),(3,1,'Open',1),(4,1,'Comment',4),(5,1,'Note',5),(1,2,'Item TH',3)")
            ' Argument 3 gives types 1 to 3, sorted by DisplayOrder 1, 2, 3.
            Assert.Equal({"Open", "Set", "Item"}, Column(cat.ProductTypeData(3, 1, 0, db.Connection), "ProductTypeName"))
            ' Argument 4 gives type 1 alone.
            Assert.Equal({"Item"}, Column(cat.ProductTypeData(4, 1, 0, db.Connection), "ProductTypeName"))
            ' Argument 0 gives types 1 and 2.
            Assert.Equal({"Set", "Item"}, Column(cat.ProductTypeData(0, 1, 0, db.Connection), "ProductTypeName"))
            ' With the third argument 1, the comment type 4 is listed.
            Assert.Equal({"Comment"}, Column(cat.ProductTypeData(3, 1, 1, db.Connection), "ProductTypeName"))
            ' With the third argument 2, the note type 5 is listed.
            Assert.Equal({"Note"}, Column(cat.ProductTypeData(3, 1, 2, db.Connection), "ProductTypeName"))
            ' Language 0 returns type 1 in both languages, so two rows.
            Assert.Equal(2, cat.ProductTypeData(4, 0, 0, db.Connection).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Shop lists depend on the staff role, an optional list of shop IDs and the MultiBranch flag
    ''' in Property.
    ''' </summary>
    <Fact>
    Public Sub ShopListsForStaffRole()
        Using db As New TestDatabase
            SeedShops(db)
            ' Shop 4 stands alone and is ordered first; shop 2 is a master, hidden in multi-branch mode.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID,ProductLevelCode,ProductLevelName,IsShop,IsInv,ShowInReport,ProductLevelOrder) VALUES (4,'S04','Shop four',1,1,0,5);" &
                       "UPDATE Property SET MultiBranch=1 WHERE ID=1;INSERT INTO StaffAccess (StaffRoleID,ProductLevelID) VALUES (3,3),(3,4);INSERT INTO StaffRoleAccessInventory (StaffRoleID,ProductLevelID) VALUES (5,2),(5,3)")
            ' Row 0 (all shops) comes first, then shops by order: 4 (5), head office 1 (10), 3
            ' (30). Shop 2 is left out while MultiBranch is 1.
            Assert.Equal({"0", "4", "1", "3"}, Column(cat.GetProductLevelAccess(-1, 1, db.Connection), "ProductLevelID"))
            ' The list "0" drops shop 3 from the same result.
            Assert.Equal({"0", "4", "1"}, Column(cat.GetProductLevelAccess(-1, 1, "0", db.Connection), "ProductLevelID"))
            ' The list "2" yields shop 3, the shop linked to master 2.
            Assert.Equal({"3"}, Column(cat.GetProductLevelAccess(-1, 1, "2", db.Connection), "ProductLevelID"))
            ' With the second argument 3 and the list "0,2", the row 0 stays and shop 3 is added.
            Assert.Equal({"0", "3"}, Column(cat.GetProductLevelAccess(-1, 3, "0,2", db.Connection), "ProductLevelID"))
            ' With the role -999 there is no row 0 and no head office. The entries "x" and "-1"
            ' add nothing.
            Assert.Equal({"4", "3"}, Column(cat.GetProductLevelAccess(-999, 1, "x,-1", db.Connection), "ProductLevelID"))
            ' Role 0 with the second argument 3 gives the shops in StaffAccess for role 3, ordered
            ' 4 then 3.
            Assert.Equal({"4", "3"}, Column(cat.GetProductLevelAccess(0, 3, db.Connection), "ProductLevelID"))
            ' Role 5 has inventory access to 2 and 3, yet nothing is listed while MultiBranch is
            ' 1.
            Assert.Empty(Column(cat.GetProductLevelAccess(-99, 5, db.Connection), "ProductLevelID"))
            db.Execute("UPDATE Property SET MultiBranch=0 WHERE ID=1")
            ' With MultiBranch off, master shop 2 is listed for role 5.
            Assert.Equal({"2"}, Column(cat.GetProductLevelAccess(-99, 5, db.Connection), "ProductLevelID"))
            ' The row 0 uses code "00" and order -1 so it sorts first. Head office 1 does not
            ' appear, and the rest follow ProductLevelOrder.
            Assert.Equal({"0|00|-- All Shops --|-1", "4|S04|Shop four|5", "2|S01|Shop one|20", "3|S9|Shop nine|30"}, Rows(cat.GetAllShopData(db.Connection)))
        End Using
    End Sub

    ' Materials of department 1 on small unit 1 (g), with large units g x1, kg x1000 and box x5000.
    Private Shared Sub SeedMaterials(db As TestDatabase, ParamArray ids() As Integer)
        ' Small unit 1 is g, and the ratios make 1 kg = 1000 g and 1 box = 5000 g, each with
        ' UnitLargeRatio 1.
        db.Execute("INSERT INTO MaterialLevel (MaterialLevelID,MaterialLevelCode) VALUES (1,'L1');INSERT INTO MaterialGroup (MaterialGroupID,MaterialLevelID,MaterialGroupCode) VALUES (1,1,'MG');" &
                   "INSERT INTO MaterialDept (MaterialDeptID,MaterialGroupID,MaterialDeptCode) VALUES (1,1,'MD');INSERT INTO UnitSmall (UnitSmallID,UnitSmallName) VALUES (1,'g');INSERT INTO UnitLarge (UnitLargeID,UnitLargeName) VALUES (1,'g'),(2,'kg'),(3,'box');" &
                   "INSERT INTO UnitRatio (UnitID,UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio) VALUES (1,1,1,1,1),(2,2,1,1,1000),(3,3,1,1,5000)")
        For Each id As Integer In ids
            ' Parameters @p0 and @p1 take the ID and the code "M" plus the ID, for example M50.
            db.Execute("INSERT INTO Materials (MaterialID,MaterialDeptID,MaterialCode,UnitSmallID) VALUES (@p0,1,@p1,1)", id, "M" & id.ToString)
        Next
    End Sub

    Private Shared Function Settings(db As TestDatabase, materialID As Integer) As String()
        ' Rows are sorted by document type and then large unit, so the expected arrays follow that
        ' order.
        Return Rows(db, "SELECT SettingGroupID,DocumentTypeID,SelectUnitLargeID,IsDefault FROM MaterialDocumentTypeUnitSetting WHERE MaterialID=" & materialID.ToString & " ORDER BY DocumentTypeID,SelectUnitLargeID")
    End Function

    ''' <summary>
    ''' Per-document unit choices for a material: which large units each stock document offers and
    ''' which one is the default.
    ''' </summary>
    <Fact>
    Public Sub UnitsPerStockDocument()
        Using db As New TestDatabase
            SeedShops(db)
            ' 200007 lies in shop 2's UnitSmall range 200001 to 300000, and 900000 lies outside
            ' it; the branch request below depends on that.
            SeedMaterials(db, 50, 200007, 900000)
            db.Execute("INSERT INTO MaterialDocumentTypeUnitSetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID) VALUES (9,1,50,1,1),(9,1,900000,1,1);" &
                       "INSERT INTO MaterialDocumentTypeUnitSettingShop (SettingGroupID,ProductLevelID) VALUES (1,3);INSERT INTO IDRangeType (IDRangeTypeID,Description) VALUES (4,'UnitSmall');INSERT INTO IDRange (ProductLevelID,IDRangeTypeID,MinID,MaxID) VALUES (2,4,200001,300000)")
            ' UnitLargeID_d_u set to "1" selects large unit u for document type d, and "0" leaves
            ' it out. UnitDefault_d names the default unit for that type.
            Dim request As New FakeRequest("MaterialID", "50", "UnitLargeID_1_2", "1", "UnitLargeID_1_3", "1", "UnitDefault_1", "3", "UnitLargeID_7_1", "1", "UnitDefault_7", "1", "UnitLargeID_26_2", "1", "UnitLargeID_3_3", "0")
            ' An empty result table means no rows were reported.
            Assert.Equal(0, cat.MaterialDocUnit_Update(3, request, db.Connection).Rows.Count)
            ' Material 50's old group-9 row is replaced by rows tagged with the value 3 passed as
            ' the first argument. Unit 3 is the default for type 1, and type 26 has no default, so
            ' its row gets 0.
            Assert.Equal({"3|1|2|0", "3|1|3|1", "3|7|1|1", "3|26|2|0"}, Settings(db, 50))
            ' A single group row is created with the fixed name "Setting Unit For All Shops".
            Assert.Equal({"1|Setting Unit For All Shops|"}, Rows(db, "SELECT * FROM MaterialDocumentTypeUnitSettingGroup"))
            ' The group is then linked to shops 1 and 2, and the seeded link of group 1 to shop 3
            ' is gone.
            Assert.Equal({"1|1", "1|2"}, Rows(db, "SELECT * FROM MaterialDocumentTypeUnitSettingShop ORDER BY 2"))
            ' MaterialID 0 is the newest material in the branch's UnitSmall range; fields are row numbers here.
            request = New FakeRequest("MaterialID", "0", "AddingFromBranch", "2", "UnitLargeID_3_1", "1", "UnitLargeID_3_2", "1", "UnitDefault_3", "2")
            ' Material 0 with AddingFromBranch 2 resolves to 200007, the highest material ID in
            ' shop 2's UnitSmall range.
            Assert.Equal(0, cat.MaterialInvenUnit_Update(3, request, db.Connection).Rows.Count)
            ' Row 1 maps to large unit 2 and row 2 to unit 3, and UnitDefault_3 = 2 marks unit 3
            ' as default.
            Assert.Equal({"3|3|2|0", "3|3|3|1"}, Settings(db, 200007))
            ' 900000 lies outside the range and keeps its setting.
            Assert.Equal({"9|1|1|0"}, Settings(db, 900000))
            ' For material 50 and type 1, unit 3 (the default) gives a row under the last argument
            ' 1. Unit 2 gives a row only under -1. Material 0 in MaterialInvenUnit gives a table
            ' without columns.
            Assert.Equal({1, 1, 0, 1, 0}, {cat.MaterialDocUnit(3, 1, 50, 3, 1, 1, db.Connection).Rows.Count, cat.MaterialDocUnit(3, 1, 50, 2, 1, -1, db.Connection).Rows.Count,
                         cat.MaterialDocUnit(3, 1, 50, 2, 1, 1, db.Connection).Rows.Count, cat.MaterialInvenUnit(3, 3, 200007, 2, 1, db.Connection).Rows.Count, cat.MaterialInvenUnit(3, 3, 0, 2, 1, db.Connection).Columns.Count})
            ' The second argument counts rows in the same way as the branch request: 1 gives kg.
            ' Row 0 gives "Small Unit" even for an unknown material, and a row with no unit gives
            ' "Large " plus the number.
            Assert.Equal({"kg", "Small Unit", "Large 7"}, {cat.MaterialInvenUnitName(50, 1, db.Connection), cat.MaterialInvenUnitName(99, 0, db.Connection), cat.MaterialInvenUnitName(50, 7, db.Connection)})
            Assert.Equal({"g"}, Column(cat.GetUnitSetting(50, 1, db.Connection), "UnitLargeName"))
            Dim units As DataTable = Nothing
            ' The ByRef units table is filled, and the returned table has four rows, as many as
            ' material 50's settings.
            Assert.Equal(4, cat.GetMaterialAllInvenUnitAndUnitInfo(db.Connection, 3, 50, units).Rows.Count)
            Assert.Equal({"g", "kg", "box"}, Column(units, "UnitLargeName"))
            ' Settings stay while their small unit is current, and go once the material moves to another.
            Assert.True(cat.UpdateUnitSetting(50, db.Connection))
            ' The small unit has not changed, so all four settings of material 50 remain.
            Assert.Equal(4, Settings(db, 50).Length)
            ' Another material's setting on the new small unit does not keep them.
            db.Execute("INSERT INTO MaterialDocumentTypeUnitSetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID) VALUES (9,2,900000,2,2)")
            ' Material 50 moves to small unit 2, for which a setting of material 900000 already
            ' exists.
            db.Execute("UPDATE Materials SET UnitSmallID=2 WHERE MaterialID=50")
            ' Even so, material 50's settings are all removed, since that setting belongs to
            ' another material.
            Assert.True(cat.UpdateUnitSetting(50, db.Connection))
            Assert.Empty(Settings(db, 50))
            ' An unknown material makes the update throw instead of returning a result.
            Assert.ThrowsAny(Of Exception)(Function() cat.MaterialDocUnit_Update(3, New FakeRequest("MaterialID", "999"), db.Connection))
            ' The failed call leaves material 200007's settings in place.
            Assert.Equal(2, Settings(db, 200007).Length)
        End Using
    End Sub

    Private Shared Function Units(db As TestDatabase, materialID As Integer) As String()
        ' Deleted ratio rows are skipped, and the CAST prints ratios as whole numbers.
        Return Rows(db, "SELECT s.UnitSmallName,l.UnitLargeName,CAST(r.UnitSmallRatio AS SIGNED),r.MaterialUnitRatioCode FROM Materials m, UnitSmall s, UnitRatio r, UnitLarge l " &
                        "WHERE m.MaterialID=" & materialID.ToString & " AND s.UnitSmallID=m.UnitSmallID AND r.UnitSmallID=s.UnitSmallID AND r.Deleted=0 AND l.UnitLargeID=r.UnitLargeID ORDER BY r.UnitSmallRatio")
    End Function

    ''' <summary>
    ''' UnitSmall names the small unit, and numbered ULarge, URatio and Barcode fields describe the
    ''' large units.
    ''' </summary>
    <Fact>
    Public Sub MaterialUnitSet()
        Using db As New TestDatabase
            SeedMaterials(db, 50)
            Dim request As New FakeRequest("MaterialID", "50", "USmall", "gram", "BarcodeUnitSmall", "B0", "ULarge1", "kilo", "URatio1", "1000", "BarcodeUnitLarge1", "B1",
                                           "ULarge2", "crate", "URatio2", "6000", "ULarge3", "bad", "URatio3", "x", "ULarge4", "pallet", "URatio4", "60000")
            ' The 1:1 unit takes the small-unit name and barcode. Slot 3 has the ratio "x" and is
            ' skipped, so 60000 pallet becomes the fourth set.
            Assert.True(cat.UpdateUnitSetting(request, db.Connection))
            Assert.Equal({"gram|gram|1|B0", "gram|kilo|1000|B1", "gram|crate|6000|", "gram|pallet|60000|"}, Units(db, 50))
            ' The three seeded ratio rows are reused in order, and only pallet needs a new ID, 4
            ' in both UnitRatio and UnitLarge.
            Assert.Equal({"4|4"}, Rows(db, "SELECT UnitID,UnitLargeID FROM UnitRatio WHERE UnitSmallRatio=60000"))
            request = New FakeRequest("MaterialID", "50", "USmall", "gram", "ULarge1", "kilo", "URatio1", "1000")
            ' Posting fewer large units, with no barcodes, clears the barcodes of those kept.
            Assert.True(cat.UpdateUnitSetting(request, db.Connection))
            Assert.Equal({"gram|gram|1|", "gram|kilo|1000|"}, Units(db, 50))
            ' Dropped units are marked Deleted=1 rather than removed, here crate (3) and pallet
            ' (4).
            Assert.Equal({"3", "4"}, Rows(db, "SELECT UnitID FROM UnitRatio WHERE Deleted=1"))
            ' A material sharing its small unit with another gets a set of its own.
            db.Execute("INSERT INTO Materials (MaterialID,MaterialDeptID,MaterialCode,UnitSmallID) VALUES (51,1,'M51',1)")
            request = New FakeRequest("MaterialID", "51", "USmall", "ml", "ULarge1", "L", "URatio1", "1000")
            ' Material 51 shares small unit 1 with 50, so it gets its own set instead of changing
            ' 50's.
            Assert.True(cat.UpdateUnitSetting(request, db.Connection))
            Assert.Equal({"ml|ml|1|", "ml|L|1000|"}, Units(db, 51))
            Assert.Equal({"gram|gram|1|", "gram|kilo|1000|"}, Units(db, 50))
            ' No DummyMaterialUnit table is left behind after the updates.
            Assert.Empty(Rows(db, "SHOW TABLES LIKE 'DummyMaterialUnit'"))
        End Using
    End Sub

    ''' <summary>
    ''' Fixed comments are stored as a comma-wrapped list of codes of comment products.
    ''' </summary>
    <Fact>
    Public Sub ProductFixedComments()
        Using db As New TestDatabase
            SeedProduct(db)
            ' ProductSet 14 and 15 mark the comment products, 202 is deleted and 203 is not a
            ' comment product.
            db.Execute("INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductSet,Deleted) VALUES (200,1,'C1','Hot',14,0),(201,1,'C2','Cold',15,0),(202,1,'C3','Old',14,1),(203,1,'P9','Tea',0,0)")
            ' Codes are trimmed. Deleted C3, non-comment P9 and unknown XX are dropped, and the
            ' rest come out sorted as ",C1,C2,".
            Assert.True(cat.AddProductComment(1, 100, "C2, C1,C3,P9,XX", db.Connection))
            Assert.Equal(",C1,C2,", cat.ProductCommentCode(100, db.Connection))
            ' With the first argument 2, a blank list returns False and leaves the stored codes as
            ' they were.
            Assert.False(cat.AddProductComment(2, 100, " ", db.Connection))
            Assert.Equal(",C1,C2,", cat.ProductCommentCode(100, db.Connection))
            ' With the first argument 2 and "C2", the stored list is replaced.
            Assert.True(cat.AddProductComment(2, 100, "C2", db.Connection))
            Assert.Equal(",C2,", cat.ProductCommentCode(100, db.Connection))
            ' With the first argument 1, an empty list is accepted and leaves ",,".
            Assert.True(cat.AddProductComment(1, 100, "", db.Connection))
            Assert.Equal(",,", cat.ProductCommentCode(100, db.Connection))
            ' Product 999 does not exist, so the call returns False.
            Assert.False(cat.AddProductComment(1, 999, "C1", db.Connection))
            ' Argument 2 lists shop 2's comment products, by code.
            Assert.Equal({"C1|Hot", "C2|Cold"}, Rows(cat.GetProductCommentCode(2, db.Connection)))
            ' Argument 3 gives nothing here, even though shop 3 links to master 2.
            Assert.Empty(Rows(cat.GetProductCommentCode(3, db.Connection)))
        End Using
    End Sub

    ''' <summary>
    ''' Recipe amounts are read and edited per material across products and sale modes.
    ''' </summary>
    <Fact>
    Public Sub RecipeAmountsByMaterial()
        Using db As New TestDatabase
            SeedShops(db)
            SeedProduct(db)
            SeedMaterials(db, 50)
            ' Product 101's component group has ended, while 100's has no end date; only 100
            ' carries a shop overwrite row.
            db.Execute("INSERT INTO ProductType (ProductTypeID,Description,ComponentLevel) VALUES (0,'Item',1);INSERT INTO SaleMode (SaleModeID,PrefixText) VALUES (1,''),(2,'TA');" &
                       "INSERT INTO Products (ProductID,ProductDeptID,ProductCode) VALUES (101,1,'P101');INSERT INTO ProductShopOverwrite (ProductLevelID,ProductID,ShopID) VALUES (2,100,2);" &
                       "INSERT INTO PComponentGroup (PGroupID,ProductID,SaleMode,StartDate,EndDate) VALUES (1,100,1,'2000-01-01',NULL),(1,101,1,'2000-01-01','2001-01-01');" &
                       "INSERT INTO ProductComponent (PGroupID,ProductID,SaleMode,MaterialID,MaterialAmount,UnitSmallID) VALUES (1,100,1,50,2.5,1),(1,100,2,50,3,1),(1,101,1,50,9,1)")
            ' Only product 100 is returned, one row per sale mode, each with that mode's
            ' PrefixText.
            Assert.Equal({"1|2.5000|", "2|3.0000|TA"}, Rows(cat.GetRecipeByMaterial(2, 50, db.Connection), "SaleMode", "MaterialAmount", "PrefixText"))
            ' Zero for both arguments gives the same two rows.
            Assert.Equal(2, cat.GetRecipeByMaterial(0, 0, db.Connection).Rows.Count)
            ' Shop 3 gives no rows.
            Assert.Equal(0, cat.GetRecipeByMaterial(3, 50, db.Connection).Rows.Count)
            ' PIDList entries take the form group:product:sale mode:material, and the value of
            ' each is read from "_ID" plus the entry. The malformed entries "0" and "bad" are
            ' skipped.
            Dim request As New FakeRequest("PIDList", "0,1:100:1:50,1:100:2:50,bad", "_ID1:100:1:50", "4.25", "_ID1:100:2:50", "3")
            Assert.Equal(0, cat.RecipeByMaterialUpdate(request, db.Connection).Rows.Count)
            ' 4.25 replaces 2.5 for mode 1, and mode 2 keeps 3.
            Assert.Equal({"4.2500", "3.0000"}, Rows(db, "SELECT MaterialAmount FROM ProductComponent WHERE ProductID=100 ORDER BY SaleMode"))
            ' One product and one shop-overwrite row get an update stamp, showing that the change
            ' is marked for product 100.
            Assert.Equal({"1|1"}, Rows(db, "SELECT (SELECT COUNT(*) FROM Products WHERE UpdateDate IS NOT NULL),(SELECT COUNT(*) FROM ProductShopOverwrite WHERE UpdateDate IS NOT NULL)"))
        End Using
    End Sub

    ''' <summary>
    ''' Codes shared by a master and its linked shops are merged into one row per code.
    ''' </summary>
    <Fact>
    Public Sub GroupAndDepartmentCodesAcrossShops()
        Using db As New TestDatabase
            SeedShops(db)
            ' G1 and D1 exist in both shop 2 and shop 3, and G4 belongs to the head office.
            db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID,ProductGroupOrdering) VALUES (1,'G1','Food',2,2),(2,'G2','Drink',2,1),(3,'G1','Food three',3,9),(4,'G4','Hq',1,0);" &
                       "INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,ProductDeptOrdering) VALUES (1,1,'D1','Rice',2),(2,3,'D1','Rice',2),(3,2,'D2','Tea',1)")
            ' Shop 3 links to master 2, so the list "3" covers shops 2 and 3.
            Assert.Equal({"G2|Drink|1", "G1|Food|2"}, Rows(cat.GetProductGroupCodeNew("3", "0", db.Connection)))
            ' The second argument filters by group code, and "0" means no filter.
            Assert.Equal({"G1|Food|2"}, Rows(cat.GetProductGroupCodeNew("3", "G1", db.Connection)))
            ' A shop list with a non-numeric entry returns no rows at all.
            Assert.Empty(Rows(cat.GetProductGroupCodeNew("3,x", "0", db.Connection)))
            ' The integer overload for shop 3 gives only G1, carrying shop 2's name and order.
            Assert.Equal({"G1|Food|2"}, Rows(cat.GetProductGroupCode(3, "0", db.Connection)))
            ' Shop 0 covers all shops: G4 (0), G2 (1) and G1 (2), with shop 3's G1 merged.
            Assert.Equal({"G4", "G2", "G1"}, Column(cat.GetProductGroupCode(0, "0", db.Connection), "ProductGroupCode"))
            ' The last column is the number of departments sharing the code in the chosen shops:
            ' D1 exists in shops 2 and 3, so 2.
            Assert.Equal({"D2|Tea|1|1", "D1|Rice|2|2"}, Rows(cat.GetProductDeptCode("3", "0", "0", db.Connection)))
            ' Limited to shop 2 and group G1, D1 counts a single department, so 1.
            Assert.Equal({"D1|Rice|2|1"}, Rows(cat.GetProductDeptCode("2", "G1", "D1", db.Connection)))
            ' An empty shop list returns no rows.
            Assert.Empty(Rows(cat.GetProductDeptCode("", "0", "0", db.Connection)))
            ' Apart from DummyDate, no tables whose names begin with "dummy" remain after the code
            ' queries.
            Assert.Empty(Rows(db, "SHOW TABLE STATUS WHERE Name LIKE 'dummy%' AND Name<>'DummyDate'"))
        End Using
    End Sub
End Class
