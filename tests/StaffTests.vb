''' <summary>
''' Exercises the staff, role, permission, text and printer-setting classes against a new
''' TestDatabase in each test. Each test seeds rows with raw SQL, calls CStaffRole, CStaffs,
''' DefaultText or POSConfiguration, and checks the result with direct queries. SeedStaff and
''' SeedPermissions build the shared fixture: three roles, four staff with one inactive, three
''' product levels, and two permission groups whose items include a parent and a child. Results are
''' compared as string arrays through Column, so numeric columns are asserted as text.
''' </summary>
Public Class StaffTests
    ' Roles 1 (admin), 2 Cashier, 3 Waiter; staff 1 admin, 2 Ann (Cashier), 3 Bob (Waiter, inactive) and 4 Cid (Waiter).
    Private Shared Sub SeedStaff(ByVal db As TestDatabase)
        ' Fixed role IDs 1 to 3 let later tests refer to roles by number, and a role added later
        ' gets the next ID, 4.
        db.Execute("INSERT INTO StaffRole (StaffRoleID, StaffRoleName) VALUES (1,'Admin'),(2,'Cashier'),(3,'Waiter')")
        ' Staff 2 has code '20', so lookups by code and by ID differ. Staff 3 has Activated 0,
        ' which is why its login fails and why it is left out of the active counts.
        db.Execute("INSERT INTO Staffs (StaffID, StaffCode, StaffPassword, StaffFirstName, StaffLastName, StaffRoleID, Activated) VALUES " &
                   "(1,'1','admin','Admin','A',1,1),(2,'20','pw2','Ann','Lee',2,1),(3,'3','pw3','Bob','Ray',3,0),(4,'4','pw4','Cid','Moe',3,1)")
        ' Level 1 has IsShop 0 and levels 2 and 3 have IsShop 1; shop filters and shop links below
        ' use these IDs.
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop, ProductLevelOrder) VALUES (1,'Head',0,1),(2,'Shop A',1,2),(3,'Shop B',1,3)")
    End Sub

    Private Shared Sub SeedPermissions(ByVal db As TestDatabase)
        ' Group and item names go in with language 2, so name lookups below pass language 2.
        db.Execute("INSERT INTO PermissionGroup (PermissionGroupID, PermissionGroupOrder) VALUES (1,1),(2,2)")
        db.Execute("INSERT INTO PermissionGroupName VALUES (1,2,'Sales'),(2,2,'Stock')")
        ' Items with parent 0 are top-level. Item 11 hangs under item 10, which decides which
        ' items a top-level menu shows.
        db.Execute("INSERT INTO PermissionItem (PermissionItemID, PermissionGroupID, PermissionItemIDParent, PermissionItemParam, PermissionItemOrder) VALUES " &
                   "(10,1,0,'sale_report',1),(11,1,10,'sale_detail',2),(20,2,0,'stock_count',1)")
        db.Execute("INSERT INTO PermissionItemName VALUES (10,2,'Sale report'),(11,2,'Sale detail'),(20,2,'Stock count')")
    End Sub

    <Fact>
    Public Sub Roles_AddUpdateAndSoftDelete()
        Using db As New TestDatabase
            SeedStaff(db)
            Dim role As New CStaffRole
            ' Add reports success with an empty string and leaves the new role's ID in
            ' StaffRoleID.
            Assert.Equal("", role.Add("Manager", "10,20", db.Connection))
            Assert.Equal(4, role.StaffRoleID)
            ' A second Add on the same object must not touch role 4, whose items stay 10 and 20 in
            ' the query that follows.
            Assert.Equal("", role.Add("Cook", "20", db.Connection))
            Assert.Equal({"10", "20"}, Column(db.Query("SELECT PermissionItemID FROM StaffPermission WHERE StaffRoleID=4 ORDER BY 1"), "PermissionItemID"))

            ' Update returns its statement text instead of an empty string. Its item list replaces
            ' the old items rather than merging with them: 10,20 becomes 11.
            Assert.StartsWith("UPDATE StaffRole", role.Update(4, "Shift manager", "11", db.Connection))
            Assert.Equal({"11"}, Column(db.Query("SELECT PermissionItemID FROM StaffPermission WHERE StaffRoleID=4"), "PermissionItemID"))
            Assert.Equal("Shift manager", New DefaultText().GetStaffRoleName(4, db.Connection).Rows(0)("StaffRoleName"))

            ' Deleting role 3 soft-deletes the role: both of its staff get Deleted = 1, and the
            ' role drops out of GetStaffRole.
            Assert.Equal("Success", role.DelStaffRole(3, db.Connection))
            Assert.Equal({"1", "1"}, Column(db.Query("SELECT Deleted FROM Staffs WHERE StaffRoleID=3"), "Deleted"))
            Assert.DoesNotContain("Waiter", Column(role.GetStaffRole(1, db.Connection), "StaffRoleName"))
        End Using
    End Sub

    <Fact>
    Public Sub Roles_Lists()
        Using db As New TestDatabase
            SeedStaff(db)
            ' With this StaffRoleProp row seeded, GetStaffRole with 2 leaves the admin role out,
            ' while 1 lists all three.
            db.Execute("INSERT INTO StaffRoleProp VALUES (2,2)")
            Dim role As New CStaffRole
            Assert.Equal({"Admin", "Cashier", "Waiter"}, Column(role.GetStaffRole(1, db.Connection), "StaffRoleName"))
            Assert.Equal({"Cashier", "Waiter"}, Column(role.GetStaffRole(2, db.Connection), "StaffRoleName"))
            ' Active staff per role, role 1 hidden.
            Dim counts As DataTable = role.GetStaffRole(0, 1, db.Connection)
            Assert.Equal({"Cashier", "Waiter"}, Column(counts, "StaffRoleName"))
            ' The count column is named literally count(*). Waiter counts 1 because staff 3 is
            ' inactive.
            Assert.Equal({"1", "1"}, Column(counts, "count(*)"))

            ' Type 1 lists staff with their role and the numeric code order.
            Dim staff As DataTable = role.GetRoleInfo(1, -1, -1, -1, "CodeOrder DESC", db.Connection)
            ' The order is numeric: as text, a descending sort would give 4, 3, 20.
            Assert.Equal({"20", "4", "3"}, Column(staff, "StaffCode"))
            ' Type 3 filtered by 2 returns only product level 2.
            Assert.Equal({"Shop A"}, Column(role.GetRoleInfo(3, 2, -1, -1, "", db.Connection), "ProductLevelName"))
            ' An order list that fails the check falls back to the role name.
            Assert.Equal({"Cashier", "Waiter"}, Column(role.GetRoleInfo(4, -1, -1, -1, "StaffRoleName; DROP TABLE Staffs", db.Connection), "StaffRoleName"))
            ' Shops not yet given to role 2.
            Assert.Equal({"Head", "Shop B"}, Column(role.GetShopInfo(2, -1, "", db.Connection), "ProductLevelName"))
        End Using
    End Sub

    <Fact>
    Public Sub Permissions_AndMenu()
        Using db As New TestDatabase
            SeedStaff(db)
            SeedPermissions(db)
            ' Role 2 holds child item 11 and item 20, but not parent item 10.
            db.Execute("INSERT INTO StaffPermission VALUES (2,11),(2,20)")
            db.Execute("INSERT INTO TextParamCategory VALUES (1,'Menu')")
            db.Execute("INSERT INTO TextParam VALUES (1,1,'Title',2),(2,1,'Logout',1)")
            db.Execute("INSERT INTO TextParamValue VALUES (1,2,'Back office'),(2,2,'Log out')")
            Dim role As New CStaffRole
            ' The permission check matches by parameter name, so 'stock_count' succeeds for role
            ' 2.
            Assert.True(role.GetStaffPermission(2, "stock_count", db.Connection))
            ' Holding child item 11 does not grant its parent 'sale_report'.
            Assert.False(role.GetStaffPermission(2, "sale_report", db.Connection))
            ' With 1 every item comes back in language 2; with 2 only role 2's items; with 3 none,
            ' since role 3 holds no items.
            Assert.Equal({"Sale report", "Sale detail", "Stock count"}, Column(role.GetAllPermissionItem(1, 2, db.Connection), "PermissionItemName"))
            Assert.Equal({"Sale detail", "Stock count"}, Column(role.GetAllPermissionItem(2, 2, db.Connection), "PermissionItemName"))
            Assert.Empty(role.GetAllPermissionItem(3, 2, db.Connection).Rows)

            ' Staff 1 sees every top-level item; others only their role's; LangID 0 means 2.
            Assert.Equal({"sale_report", "stock_count"}, Column(role.FrameMenu(1, 2, 0, 1, db.Connection), "PermissionItemParam"))
            ' With 2 as the third argument and 5 as the fourth, staff 1 gets only the top-level
            ' item role 2 holds, not every item.
            Assert.Equal({"stock_count"}, Column(role.FrameMenu(1, 2, 2, 5, db.Connection), "PermissionItemParam"))
            ' A first argument of 2 with the same role and language returns three rows.
            Assert.Equal(3, role.FrameMenu(2, 2, 2, 5, db.Connection).Rows.Count)
            ' A first argument of 3 returns the text names of category 1 instead of permission
            ' items.
            Assert.Equal({"Logout", "Title"}, Column(role.FrameMenu(3, 2, 2, 5, db.Connection), "TextParamName"))
            ' A first argument of 4 returns role 2's items, including the child sale_detail.
            Assert.Equal({"sale_detail", "stock_count"}, Column(role.FrameMenu(4, 2, 2, 5, db.Connection), "PermissionItemParam"))
            ' One permission added on a fresh object goes to the role it is given for.
            Dim page As New RolePage
            ' A new RolePage has no role loaded, so the role ID passed in decides which role gets
            ' the row.
            page.Grant(3, "10", db.Connection)
            Assert.Equal({"3"}, Column(db.Query("SELECT StaffRoleID FROM StaffPermission WHERE PermissionItemID=10"), "StaffRoleID"))
        End Using
    End Sub

    ' A page class derived from CStaffRole, to reach its protected single-permission insert.
    Private Class RolePage
        Inherits CStaffRole
        Public Sub Grant(roleID As Integer, itemID As String, cnn As MySqlConnection)
            ' Exposes the protected insert so the test can call it.
            AddStaffPermission(roleID, itemID, cnn)
        End Sub
    End Class

    <Fact>
    Public Sub AccessUser_AndVendors()
        Using db As New TestDatabase
            SeedStaff(db)
            ' Role 1 starts with access to itself only.
            db.Execute("INSERT INTO StaffRoleAccessUser VALUES (1,1)")
            Dim role As New CStaffRole
            ' A non-integer entry is skipped; role 1 is given every role it lacked.
            Assert.StartsWith("INSERT INTO StaffRoleAccessUser", role.UpdateAccessUser(2, "2, 3,x", db.Connection))
            Assert.Equal({"Cashier", "Waiter"}, Column(role.GetAccessStaffRole(2, db.Connection), "StaffRoleName"))
            ' Role 1 gains roles 2 and 3, which it lacked, next to its existing row for role 1.
            Assert.Equal({"1", "2", "3"}, Column(db.Query("SELECT StaffRoleIDAccess FROM StaffRoleAccessUser WHERE StaffRoleID=1 ORDER BY 1"), "StaffRoleIDAccess"))
            ' Role 2 now holds exactly two access rows, one for each valid entry.
            Assert.Equal(2, role.GetStaffAccessUser(2, db.Connection).Rows.Count)
            ' A blank list clears the role's rows; role 1 itself is never changed.
            role.UpdateAccessUser(2, "", db.Connection)
            Assert.Empty(role.GetStaffAccessUser(2, db.Connection).Rows)
            ' Updating role 1 returns an empty string and writes nothing.
            Assert.Equal("", role.UpdateAccessUser(1, "2", db.Connection))

            ' Vendor 3 is marked deleted, so it must not be copied.
            db.Execute("INSERT INTO Vendors (VendorID, VendorGroupID, ShopID, Deleted) VALUES (1,1,2,0),(2,1,2,0),(3,1,2,1)")
            ' Role 3 receives only the two undeleted vendors.
            Assert.True(role.UpdateStaffAccessVendor(3, db.Connection))
            Assert.Equal({"1", "2"}, Column(db.Query("SELECT VendorID FROM StaffRoleAccessVendor WHERE StaffRoleID=3 ORDER BY 1"), "VendorID"))
        End Using
    End Sub

    <Fact>
    Public Sub RoleWithNoManagedRoles_ListsNoRolesAndNoStaff()
        Using db As New TestDatabase
            SeedStaff(db)
            Dim role As New CStaffRole
            ' The role is created with an empty item list, so it manages no roles.
            Assert.Equal("", role.Add("Manager", "", db.Connection))
            Assert.Empty(role.GetAccessStaffRole(role.StaffRoleID, db.Connection).Rows)
            Dim staffs As New CStaffs
            ' With no managed roles, both GetStaffs overloads return no staff, not all staff.
            Assert.Empty(staffs.GetStaffs(role.StaffRoleID, 0, db.Connection).Rows)
            Assert.Empty(staffs.GetStaffs(role.StaffRoleID, 0, "", "", "", "", db.Connection).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub Staff_ListsAndLogIn()
        Using db As New TestDatabase
            SeedStaff(db)
            ' Role 2 may manage roles 2 and 3.
            db.Execute("INSERT INTO StaffRoleAccessUser VALUES (2,2),(2,3)")
            ' Staff 4 is linked to shop 2, and HeadOrBranch 1 marks head office.
            db.Execute("INSERT INTO StaffShopData VALUES (4,2)")
            db.Execute("UPDATE Property SET HeadOrBranch=1 WHERE ID=1")
            Dim staffs As New CStaffs
            ' Role 1 lists all four staff, including the inactive staff 3.
            Assert.Equal({"Admin", "Ann", "Bob", "Cid"}, Column(staffs.GetStaffs(1, 0, db.Connection), "StaffFirstName"))
            ' A second argument of 3 narrows the list to role 3's staff.
            Assert.Equal({"Bob", "Cid"}, Column(staffs.GetStaffs(2, 3, db.Connection), "StaffFirstName"))
            ' Filtering by shop "2" keeps only the staff linked to that shop.
            Assert.Equal({"Cid"}, Column(staffs.GetStaffs(2, 0, "2", "", "", "", db.Connection), "StaffFirstName"))
            ' At head office staff linked to a shop are left out; name filters and a bad order list are harmless.
            Assert.Equal({"Ann", "Bob"}, Column(staffs.GetStaffs(2, 0, "", "", "", "x;y", db.Connection), "StaffFirstName"))
            ' Only staff 2 matches both name filters: first name containing n and last name
            ' containing e.
            Assert.Equal({"Ann"}, Column(staffs.GetStaffs(1, 0, "", "n", "e", "StaffLastName DESC", db.Connection), "StaffFirstName"))
            Assert.Equal("Lee", staffs.GetStaffInfo(0, 2, db.Connection).Rows(0)("StaffLastName"))

            ' Login matches on the staff code '20', not the staff ID.
            Assert.Equal("Ann", staffs.CheckStaff("20", "pw2", db.Connection).Rows(0)("StaffFirstName"))
            Assert.Empty(staffs.CheckStaff("20", "wrong", db.Connection).Rows)
            ' The right password for inactive staff 3 still returns no row.
            Assert.Empty(staffs.CheckStaff("3", "pw3", db.Connection).Rows)
            ' Quote-laden code and password come back empty, just like a wrong password.
            Assert.Empty(staffs.CheckStaff("20' OR '1'='1", "x' OR '1'='1", db.Connection).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub Staff_MaintainAndLinkToShop()
        Using db As New TestDatabase
            SeedStaff(db)
            Dim staffs As New CStaffs
            ' FakeRequest takes name/value pairs. StaffID 0 makes AddUpdateStaff insert, and the
            ' password holds a quote.
            Dim request As New FakeRequest("StaffID", "0", "StaffCode", "50", "StaffFirstName", "Dee", "StaffRoleID", "2", "StaffSetPassword", "s'cret")
            Assert.Equal("Success", staffs.AddUpdateStaff(request, {"", ""}, 3, db.Connection))
            ' The stored pocket column is read back through DECODE and must equal the plain text,
            ' quote included.
            Dim added As DataRow = db.Query("SELECT StaffID, CAST(DECODE(StaffPasswordPocket,'Callenor') AS CHAR) AS Pocket FROM Staffs WHERE StaffCode='50'").Rows(0)
            Assert.Equal("s'cret", added("Pocket"))
            ' The new staff member is linked to the shop it was added at.
            Assert.Equal({"3"}, Column(staffs.StaffShopData(CInt(added("StaffID")), 3, db.Connection), "ProductLevelID"))
            Assert.Empty(staffs.StaffShopData(CInt(added("StaffID")), 2, db.Connection).Rows)

            ' This overload has no shop argument and updates only the fields present in the
            ' request.
            Assert.Equal("Success", staffs.AddUpdateStaff(New FakeRequest("StaffID", "2", "StaffFirstName", "Anne"), {"", ""}, db.Connection))
            Assert.Equal("Anne", staffs.GetStaffInfo(2, db.Connection).Rows(0)("StaffFirstName"))
            ' A bad role value plus an extra column pair naming an absent column make the update
            ' fail. The failure is reported by returning the statement text.
            Assert.StartsWith("UPDATE Staffs", staffs.AddUpdateStaff(New FakeRequest("StaffID", "2", "StaffRoleID", "x"), {",NoSuchColumn", ",1"}, db.Connection))

            ' A backslash in the new password survives, as the login that follows shows.
            Assert.Equal("Success", staffs.ChangeStaffPassword(2, "new\pw", db.Connection))
            Assert.Equal(1, staffs.CheckStaff("20", "new\pw", db.Connection).Rows.Count)
            ' The three-value overload stores the pocket text separately from the login password.
            Assert.Equal("Success", staffs.ChangeStaffPassword(2, "p2", "text2", db.Connection))
            Assert.Equal("text2", db.Query("SELECT CAST(DECODE(StaffPasswordPocket,'Callenor') AS CHAR) AS P FROM Staffs WHERE StaffID=2").Rows(0)("P"))
            ' Deleting staff 4 only sets its Deleted flag.
            Assert.Equal("Success", staffs.DeleteStaffData(4, db.Connection))
            Assert.Equal("1", db.Query("SELECT Deleted FROM Staffs WHERE StaffID=4").Rows(0)("Deleted").ToString)

            ' Linking staff 2 to shop 3 replaces its shop 2 link, so a shop argument of 0 then
            ' lists only 3.
            Assert.True(staffs.StaffShopUpdate(2, 2, db.Connection))
            Assert.True(staffs.StaffShopUpdate(2, 3, db.Connection))
            Assert.Equal({"3"}, Column(staffs.StaffShopData(2, 0, db.Connection), "ProductLevelID"))
        End Using
    End Sub

    <Fact>
    Public Sub Texts_AndProvinces()
        Using db As New TestDatabase
            ' Category 9999999 is what GetDefaultText reads.
            db.Execute("INSERT INTO TextParamCategory VALUES (5,'Page'),(9999999,'Default')")
            db.Execute("INSERT INTO TextParam VALUES (1,5,'Save',2),(2,5,'Cancel',1),(3,9999999,'OK',1)")
            ' Language 1 has both page texts, and language 2 only 'Sauver'.
            db.Execute("INSERT INTO TextParamValue VALUES (1,1,'Save'),(2,1,'Cancel'),(1,2,'Sauver'),(3,1,'OK')")
            db.Execute("INSERT INTO Provinces VALUES (7,1,'Bangkok'),(7,2,'Krung Thep')")
            Dim text As New DefaultText
            ' Only language 1 rows of category 5 come back, and Cancel comes before Save.
            Assert.Equal({"Cancel", "Save"}, Column(text.GetText(5, 1, db.Connection), "TextParamValue"))
            Assert.Equal({"OK"}, Column(text.GetDefaultText(1, db.Connection), "TextParamName"))
            Assert.Equal("Krung Thep", text.GetProvinceName(7, 2, db.Connection).Rows(0)("ProvinceName"))
            ' An unknown province ID gives an empty table, not an error.
            Assert.Empty(text.GetProvinceName(8, 1, db.Connection).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub Printers_AndZoneSettings()
        Using db As New TestDatabase
            ' Printer 4 is deleted and must not appear below.
            db.Execute("INSERT INTO Printers (PrinterID, PrinterName, PrinterTypeID, Deleted) VALUES (1,'Receipt',1,0),(2,'Kitchen',2,0),(3,'Bar',2,0),(4,'Old',2,1)")
            db.Execute("INSERT INTO PrinterTypeDescription VALUES (1,'Receipt'),(2,'Order')")
            Dim config As New POSConfiguration
            ' With -1 all undeleted printers come back in ID order; with 3, just that printer.
            Assert.Equal({"Receipt", "Kitchen", "Bar"}, Column(config.GetPrinters(-1, db.Connection), "PrinterName"))
            Assert.Equal({"Bar"}, Column(config.GetPrinters(3, db.Connection), "PrinterName"))
            Assert.Equal({"Order"}, Column(config.PrinterTypeInfo(2, db.Connection), "PrinterTypeName"))
            ' A type of 0 returns every printer type.
            Assert.Equal(2, config.PrinterTypeInfo(0, db.Connection).Rows.Count)
            ' GetData lists by name, so the order becomes alphabetical.
            Assert.Equal({"Bar", "Kitchen", "Receipt"}, Column(config.GetData("Printers", "PrinterID", "PrinterName", -1, db.Connection), "PrinterName"))

            ' The zone ID holds a quote. The third call rewrites printer 2's device and OPOS flag
            ' instead of adding a row.
            Assert.Equal("Success", config.AddUpdatePrinterByTableZone("Z'1", 2, "Kitchen", "dev2", 1, "p", db.Connection))
            Assert.Equal("Success", config.AddUpdatePrinterByTableZone("Z'1", 3, "Bar", "dev3", 0, "q", db.Connection))
            Assert.Equal("Success", config.AddUpdatePrinterByTableZone("Z'1", 2, "Kitchen", "dev9", 0, "r", db.Connection))
            Dim zone As DataTable = config.GetPrinterByTableZone("Z'1", 0, db.Connection)
            ' Printer 2 shows its latest device, dev9, ahead of printer 3.
            Assert.Equal({"dev9", "dev3"}, Column(zone, "ZonePrinterDeviceName"))
            Assert.Equal({"0", "0"}, Column(zone, "ZoneOPOSPrinter"))
            ' The delete returns the number of rows removed, here 1.
            Assert.Equal(1, config.DeletePrinterByTableZone("Z'1", 3, db.Connection))
            ' After the delete the listing still returns two rows, the second with an empty
            ' ZoneID.
            Assert.Equal({"Z'1", ""}, Column(config.GetPrinterByTableZone("Z'1", 0, db.Connection), "ZoneID"))
        End Using
    End Sub
End Class
