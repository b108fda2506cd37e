Public Class CategoryTests
    <Fact>
    Public Sub Categories_AddTwoAndList()
        Using db As New TestDatabase
            Dim category As New CCategory
            For Each code As String In {"G1", "G2"}
                Dim request As New FakeRequest("ProductGroupID", "0", "ProductGroupCode", code, "ProductGroupName", "Group " & code, "ProductLevelID", "2")
                Assert.Equal("Success", category.AddUpdateCategory(request, {"", ""}, "ProductGroup", "ProductGroupID", db.Connection))
            Next
            Dim list As DataTable = category.FirstLevel("ProductGroup", "ProductGroupID", -1, "ProductGroupCode", db.Connection)
            Assert.Equal({"Group G1", "Group G2"}, list.AsEnumerable().Select(Function(r) r("ProductGroupName").ToString()).ToArray())
            Assert.All(list.AsEnumerable(), Sub(r) Assert.Equal(2, CInt(r("ProductLevelID"))))
        End Using
    End Sub

    Private Shared Function Col(ByVal t As DataTable, ByVal name As String) As String()
        Return t.AsEnumerable().Select(Function(r) r(name).ToString()).ToArray()
    End Function

    Private Shared Function Scalar(ByVal db As TestDatabase, ByVal sql As String) As String
        Return db.Query(sql).Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub J1_CompanyProfileAndInventoryView()
        Using db As New TestDatabase
            Dim c As New CCategory
            db.Execute("INSERT INTO InventoryView (InventoryID, InventoryName) VALUES (1,'One'),(2,'Two')")
            Assert.Equal("Success", c.UpdateInventoryView(New FakeRequest("ProductLevelID", "2", "ProductLevelName", "Shop's", "DatabaseName", "inv2", "IPAddress", "192.0.2.9"), db.Connection))
            Assert.Equal("no update", c.UpdateInventoryView(New FakeRequest("ProductLevelID", "x", "ProductLevelName", "No"), db.Connection))
            Assert.Equal({"One", "Shop's"}, Col(db.Query("SELECT * FROM InventoryView ORDER BY InventoryID"), "InventoryName"))
            For i As Integer = 1 To 2
                Assert.Equal("Success", c.CompanyAction(New FakeRequest("CompanyID", "0"), {"", ""}, True, db.Connection))
            Next
            Assert.Equal("Success", c.CompanyAction(New FakeRequest("CompanyID", "1", "CompanyName", "Head"), {"", ""}, False, db.Connection))
            Assert.Equal("Success", c.CompanyAction(New FakeRequest("CompanyID", "0", "CompanyName", "Branch"), {",CompanyID", ",2"}, False, db.Connection))
            Assert.Equal({"Branch", "Head"}, Col(c.GetCompanyInfo(0, db.Connection), "CompanyName"))
            Assert.Equal({"Head"}, Col(c.GetCompanyInfo(1, db.Connection), "CompanyName"))
        End Using
    End Sub

    <Fact>
    Public Sub J2_SaveAsCopiesComponentGroupsOnceAndDeleteCascades()
        Using db As New TestDatabase
            Dim c As New CCategory
            db.Execute("INSERT INTO ProductLevel (ProductLevelID) VALUES (2)")
            db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductLevelID) VALUES (10,2)")
            db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID) VALUES (20,10),(21,10)")
            db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductDeptID) VALUES (1001,'P1',20),(1002,'P2',21)")
            db.Execute("INSERT INTO IDRangeType VALUES (1,'Products')")
            db.Execute("INSERT INTO IDRange VALUES (2,1,1000,1999)")
            db.Execute("INSERT INTO PComponentGroup (PGroupID, SaleMode, ProductID, StartDate, EndDate) VALUES (5,1,1001,'2000-01-01','2020-12-31'),(6,1,1001,'2021-01-01',NULL),(6,2,1001,'2021-01-01',NULL)")
            db.Execute("INSERT INTO ProductComponent (PGroupID, ProductID, SaleMode, MaterialID, MaterialAmount) VALUES (5,1001,1,1002,1),(6,1001,1,1002,2),(6,1001,2,1002,3)")
            db.Execute("INSERT INTO ProductShopOverwrite (ProductID, ProductDeptID) VALUES (1001,20)")
            db.Execute("INSERT INTO MenuGroup (MenuGroupID) VALUES (10),(11)")
            Dim request As New FakeRequest("ProductID", "1001", "ProductCode", "P3", "ProductName", "Copy", "ProductDeptID", "20")
            request.QueryString("SaveAs") = "yes"
            request.QueryString("ProductLevelID") = "2"
            Assert.Equal("Success", c.AddUpdateCategory(request, {",ProductID", ",1003"}, "Products", "ProductID", db.Connection))
            Assert.Equal({"7:1:2000-01-01:2020-12-31", "8:1:2021-01-01:", "8:2:2021-01-01:"}, db.Query("SELECT CONCAT(PGroupID,':',SaleMode,':',StartDate,':',IFNULL(EndDate,'')) AS G FROM PComponentGroup WHERE ProductID=1003 ORDER BY PGroupID, SaleMode").AsEnumerable().Select(Function(r) r(0).ToString()).ToArray())
            Assert.Equal({"7:1:1.0000", "8:1:2.0000", "8:2:3.0000"}, db.Query("SELECT CONCAT(PGroupID,':',SaleMode,':',MaterialAmount) FROM ProductComponent WHERE ProductID=1003 ORDER BY PGroupID, SaleMode").AsEnumerable().Select(Function(r) r(0).ToString()).ToArray())
            Assert.Equal({"P2", "P3"}, Col(c.FirstLevel("Products", "ProductID", -2, "ProductCode", db.Connection), "ProductCode").Skip(1).ToArray())

            Assert.Equal("Success", c.DelCategory(99, "ProductGroup", "ProductGroupID", db.Connection))
            Assert.Equal("3", Scalar(db, "SELECT COUNT(*) FROM Products WHERE Deleted=0"))
            Assert.Equal("Success", c.DelCategory(10, "ProductGroup", "ProductGroupID", db.Connection))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM Products WHERE Deleted=0 OR UpdateDate IS NULL"))
            Assert.Equal("2", Scalar(db, "SELECT SUM(Deleted) FROM ProductDept"))
            Assert.Equal("1", Scalar(db, "SELECT Deleted FROM ProductShopOverwrite"))
            Assert.Equal({"11"}, Col(db.Query("SELECT MenuGroupID FROM MenuGroup"), "MenuGroupID"))
            Assert.Empty(c.FirstLevel("ProductGroup", "ProductGroupID", 10, "", db.Connection).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub J3_ShopsLevelsAndSaleModes()
        Using db As New TestDatabase
            Dim c As New CCategory
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop, MasterShop, MasterShopLink, ShopType, ProductLevelOrder) VALUES " &
                       "(1,'HQ',0,0,0,0,0),(2,'Two',1,0,7,1,1),(3,'Three',1,7,0,2,2),(4,'Four',1,0,0,3,3)")
            db.Execute("INSERT INTO StaffAccess VALUES (1,2),(1,4)")
            Dim masters As DataTable = c.ListMasterShop(1, db.Connection)
            Assert.Equal({"0:No Master", "3:Three"}, masters.AsEnumerable().Select(Function(r) r("ProductLevelID").ToString() & ":" & r("ProductLevelName").ToString()).ToArray())
            Assert.Equal({"2", "3", "4"}, Col(c.GetProductLevel(-999, db.Connection), "ProductLevelID"))
            db.Execute("UPDATE Property SET MultiBranch=1")
            Assert.Equal({"2", "4"}, Col(c.GetProductLevel(-999, db.Connection), "ProductLevelID"))
            Assert.Equal({"3"}, Col(c.GetProductLevel(3, db.Connection), "ProductLevelID"))
            Assert.Empty(c.GetProductLevel(77, db.Connection).Rows)
            Assert.Equal({"2", "4"}, Col(c.GetPLevel(0, "1, '3'", db.Connection), "ProductLevelID"))
            Assert.Equal({"2", "3", "4"}, Col(c.GetPLevel(-999, "", db.Connection), "ProductLevelID"))
            db.Execute("INSERT INTO SaleMode (SaleModeID, SaleModeName, Deleted) VALUES (2,'Take away',0),(1,'Eat in',0),(3,'Old',1)")
            Assert.Equal({"1", "2"}, Col(c.GetSaleMode(db.Connection), "SaleModeID"))
            Assert.Equal(0, c.IsDisplayShopByMasterShop(db.Connection))
            db.Execute("INSERT INTO ProgramPropertyValue VALUES (2,20,1)")
            Assert.Equal(1, c.IsDisplayShopByMasterShop(db.Connection))
        End Using
    End Sub

    <Fact>
    Public Sub J4_RoomCapacityReplacesSubRooms()
        Using db As New TestDatabase
            Dim c As New CCategory
            Assert.NotEqual("Success", c.RoomCapacity(2, 0, db.Connection))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM SubRoom"))
            db.Execute("INSERT INTO TableNo (TableID) VALUES (4),(5)")
            Assert.Equal("Success", c.RoomCapacity(3, 4, db.Connection))
            Assert.Equal("Success", c.RoomCapacity(2, 4, db.Connection))
            Assert.Equal("Success", c.RoomCapacity(2, 0, db.Connection))
            Assert.Equal({"4:1", "4:2", "5:1", "5:2"}, db.Query("SELECT CONCAT(RoomID,':',SubRoomNumber) FROM SubRoom ORDER BY RoomID, SubRoomNumber").AsEnumerable().Select(Function(r) r(0).ToString()).ToArray())
        End Using
    End Sub
End Class
