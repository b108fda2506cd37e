Imports System.Web.UI.WebControls

' Shop-to-shop copies (SynData), run as the sync pages call them, with real list and text-box controls.
Public Class SynDataTests
    ' Shop 2 is the source; shops 3 and 4 share its type, 5 has another, 6 is deleted.
    Private Shared Sub Seed(db As TestDatabase)
        ' Rows go in dependency order (shops, product types, groups, departments, products,
        ' prices, recipe groups, components), so each foreign ID already exists when it is
        ' referenced. Shop 2 holds G1/D1/P1 and ABC/D2/ABC1 plus SET (ProductSet 2), whose
        ' components use materials 1 and 2, the IDs of P1 and ABC1. Latte has a closed 2020 recipe
        ' group and an open one with a NULL EndDate.
        For Each sql As String In {
            "INSERT INTO ProductLevel (ProductLevelID,ProductLevelName,IsShop,Deleted,ShopType,ProductLevelOrder) VALUES (1,'HQ',1,0,1,0),(2,'Main',1,0,1,1),(3,'Branch A',1,0,1,2),(4,'Branch B',1,0,1,3),(5,'Kiosk',1,0,2,4),(6,'Closed',1,1,1,5)",
            "INSERT INTO ProductType (ProductTypeID,ComponentLevel) VALUES (1,1),(2,2)",
            "INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID,ProductGroupActivate,ProductGroupOrdering) VALUES (1,'G1','Drinks',2,1,1),(2,'ABC','Food',2,1,2)",
            "INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,ProductDeptActivate,ProductDeptOrdering) VALUES (1,1,'D1','Coffee',1,1),(2,2,'D2','Rice',1,2)",
            "INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductName1,ProductSet,TakeAway,HasServiceCharge,ProductActivate,ProductEnableDateTime,PrinterID) VALUES (1,1,'P1','Latte','Latte 1',1,1,1,1,'2024-01-15 10:00:00','1'),(2,2,'ABC1','Fried rice','Rice 1',1,0,0,1,NULL,'1'),(3,2,'SET','Set','Set 1',2,0,0,1,NULL,'1')",
            "INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,SaleMode,FromDate,ToDate) VALUES (1,1,50,1,1,'2024-01-01','2099-12-31'),(2,1,55,1,2,'2024-02-01','2099-12-31'),(3,2,80,1,1,'2024-01-01','2099-12-31')",
            "INSERT INTO PComponentGroup (PGroupID,ProductID,StartDate,EndDate) VALUES (1,1,'2020-01-01','2020-12-31'),(2,1,'2021-01-01',NULL),(3,3,'2021-01-01',NULL)",
            "INSERT INTO ProductComponent (PComponentID,PGroupID,ProductID,MaterialID,MaterialAmount) VALUES (1,1,1,100,1),(2,2,1,101,2),(3,3,3,1,1),(4,3,3,2,1)"}
            ' Each statement runs on its own, so a failing insert throws before any assertion
            ' runs.
            db.Execute(sql)
        Next
    End Sub

    ' A list control holding the given values, the ones in selected chosen.
    Private Shared Function List(values As Integer(), Optional selected As Integer() = Nothing) As ListBox
        ' ListBox is used because the SynData methods read items and their Selected flags from
        ' real list controls.
        Dim box As New ListBox
        For Each v As Integer In values
            ' When selected is omitted (Nothing), every item is selected; an empty array selects
            ' none. List({3,4,5},{3,4}) gives three items with text and value "3", "4", "5", of
            ' which only 3 and 4 are selected.
            box.Items.Add(New ListItem(v.ToString, v.ToString) With {.Selected = selected Is Nothing OrElse selected.Contains(v)})
        Next
        Return box
    End Function

    Private Shared Function Col(db As TestDatabase, sql As String) As String()
        ' Flattens each row into one pipe-joined string in select order. Dates become "yyyy-MM-dd
        ' HH:mm" so expected values do not depend on culture, and a DBNull prints as nothing, e.g.
        ' "5|Fried rice|D2|0|" when the last column is null.
        Return db.Query(sql).AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(x) If(TypeOf x Is Date, CDate(x).ToString("yyyy-MM-dd HH:mm"), x.ToString())))).ToArray()
    End Function

    <Fact>
    Public Sub PickLists()
        ' Each case builds its own TestDatabase inside Using, so it is disposed when the case
        ' ends, even after a failed assertion.
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' From shop 2, only shops 3 and 4 come back: the source itself, HQ, the ShopType 2
            ' kiosk and deleted shop 6 are left out.
            Assert.Equal({"3", "4"}, sync.GetDestinationShop(2, db.Connection).AsEnumerable().Select(Function(r) r("ProductLevelID").ToString()).ToArray())
            ' With deleted shop 6 as source, every undeleted shop except HQ is listed, the kiosk
            ' of the other type included.
            Assert.Equal({"2", "3", "4", "5"}, sync.GetDestinationShop(6, db.Connection).AsEnumerable().Select(Function(r) r("ProductLevelID").ToString()).ToArray())
            ' Multi-branch: only shops linked to the source's master shop.
            db.Execute("UPDATE Property SET MultiBranch=1")
            ' Once MultiBranch is on, shop 4 gets a different master link, so only shop 3, still
            ' sharing the source's link, remains.
            db.Execute("UPDATE ProductLevel SET MasterShopLink=9 WHERE ProductLevelID=4")
            Assert.Equal({"3"}, sync.GetDestinationShop(2, db.Connection).AsEnumerable().Select(Function(r) r("ProductLevelID").ToString()).ToArray())
            ' With 1 as the second argument the rows are groups, their IDs kept and names prefixed
            ' "PG:".
            Dim groups As DataTable = sync.GetExportProduct(4, 1, 2, 0, 0, 0, "", db.Connection)
            Assert.Equal({"1|PG:Drinks", "2|PG:Food"}, groups.AsEnumerable().Select(Function(r) r("ProductID").ToString() & "|" & r("ProductName").ToString()).ToArray())
            ' A 2 in the fourth argument narrows the group list to group 2 alone.
            Assert.Equal({"PG:Food"}, sync.GetExportProduct(4, 1, 2, 2, 0, 0, "", db.Connection).AsEnumerable().Select(Function(r) r("ProductName").ToString()).ToArray())
            Dim depts As DataTable = sync.GetExportProduct(4, 2, 2, 0, 0, 0, "", db.Connection)
            ' Department rows carry their ID plus 9000000, e.g. department 1 becomes 9000001;
            ' SynCategory and the other copy methods take the same form in their lists.
            Assert.Equal({"9000001|PD:Coffee", "9000002|PD:Rice"}, depts.AsEnumerable().Select(Function(r) r("ProductID").ToString() & "|" & r("ProductName").ToString()).ToArray())
            ' With the second argument 0 and 2 in the fifth, the rows are products of department
            ' 2, ABC1 and SET.
            Dim products As DataTable = sync.GetExportProduct(1, 0, 2, 0, 2, 0, "", db.Connection)
            Assert.Equal({"ABC1", "SET"}, products.AsEnumerable().Select(Function(r) r("ProductCode").ToString()).ToArray())
            ' Filters of -1 match nothing, so the table has no rows rather than every product.
            Assert.Empty(sync.GetExportProduct(1, 0, -1, -1, -1, 0, "", db.Connection).Rows)
        End Using
    End Sub
    <Fact>
    Public Sub GroupsAndDepartments_AddUpdateDelete()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' Shop 5 is listed but not selected, so only shops 3 and 4 should change.
            Dim shops As ListBox = List({3, 4, 5}, {3, 4})
            ' Group G1 and department D2 (whose group ABC goes along) into shops 3 and 4.
            Assert.Equal("Success", sync.SynCategory(1, 2, List({1, 9000002}, {}), shops, db.Connection))
            ' The left join keeps a group that has no live department as "code|name|";
            ' ProductLevelID>2 restricts the view to the destination shops.
            Dim tree As String = "select pg.ProductLevelID,pg.ProductGroupCode,pg.ProductGroupName,pd.ProductDeptCode from ProductGroup pg left join ProductDept pd on pd.ProductGroupID=pg.ProductGroupID and pd.Deleted=0 where pg.Deleted=0 and pg.ProductLevelID>2 order by 1,2"
            ' The category list had no selected item, yet both entries were copied, and D2 brought
            ' its group ABC. G1 arrived without departments.
            Assert.Equal({"3|ABC|Food|D2", "3|G1|Drinks|", "4|ABC|Food|D2", "4|G1|Drinks|"}, Col(db, tree))
            ' Update: new names, and D2 moves under G1, which has no department yet in the shops.
            db.Execute("UPDATE ProductGroup SET ProductGroupName='Hot drinks', ProductGroupOrdering=7 WHERE ProductGroupID=1")
            ' D2 now sits under G1 in the source, which has no department in either shop yet.
            db.Execute("UPDATE ProductDept SET ProductGroupID=1, ProductDeptName='Rice bowls' WHERE ProductDeptID=2")
            ' The update copies the new names and follows D2's move into each shop's G1.
            Assert.Equal("Success", sync.SynCategory(2, 2, List({1, 9000002}), shops, db.Connection))
            ' ABC stays in both shops with no department left under it.
            Assert.Equal({"3|ABC|Food|", "3|G1|Hot drinks|D2", "4|ABC|Food|", "4|G1|Hot drinks|D2"}, Col(db, tree))
            ' IDs above 2 are the two shop copies of D2; both took the new name.
            Assert.Equal({"Rice bowls", "Rice bowls"}, Col(db, "select ProductDeptName from ProductDept where ProductDeptID>2"))
            ' Delete G1 everywhere: its departments and products go too.
            Assert.Equal("Success", sync.SynCategory(3, 2, List({1}), shops, db.Connection))
            ' The delete removes G1 from both shops, together with D2, which had moved under it.
            Assert.Equal({"3|ABC|Food|", "4|ABC|Food|"}, Col(db, tree))
            ' All three source products are flagged deleted: P1 through D1, ABC1 and SET through
            ' D2, both now under G1.
            Assert.Equal({"1|1", "2|1", "3|1"}, Col(db, "select ProductID,Deleted from Products"))
            ' G1 is also deleted in source shop 2; only ABC is left there.
            Assert.Equal({"ABC"}, Col(db, "select ProductGroupCode from ProductGroup where Deleted=0 and ProductLevelID=2"))
            ' A backslash in a name reaches the shops as it is.
            db.Execute("UPDATE ProductGroup SET ProductGroupName='Food\\Rice' WHERE ProductGroupID=2")
            ' The doubled backslash in the SQL literal stores one backslash, and the expected shop
            ' value holds that single backslash unchanged.
            Assert.Equal("Success", sync.SynCategory(2, 2, List({2}), shops, db.Connection))
            Assert.Equal({"Food\Rice", "Food\Rice"}, Col(db, "select ProductGroupName from ProductGroup where ProductGroupCode='ABC' and ProductLevelID>2"))
        End Using
    End Sub

    <Fact>
    Public Sub RenameGroupAndDepartmentCodes()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' Shops 3 and 4 already hold their own G1, and shop 3 holds D1, so the rename has
            ' existing rows to match by code.
            db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (10,'G1','Drinks',3),(11,'G1','Drinks',4)")
            db.Execute("INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName) VALUES (10,10,'D1','Coffee')")
            ' The boxes hold the new group code (with spaces around it), the new department code,
            ' and a disabled third box.
            Dim codes = {New TextBox With {.Text = " G9 "}, New TextBox With {.Text = "D9"}, New TextBox With {.Enabled = False}}
            Assert.True(sync.SynCategoryCode(2, List({1, 9000001}), codes(0), codes(1), codes(2), List({3, 4}, {3}), db.Connection))
            ' Source group 1 and shop 3's group 10 become G9, trimmed; shop 4's group 11 keeps G1
            ' because shop 4 is not selected.
            Assert.Equal({"1|G9", "2|ABC", "10|G9", "11|G1"}, Col(db, "select ProductGroupID,ProductGroupCode from ProductGroup order by 1"))
            ' D1 becomes D9 in the source and in shop 3; D2 is untouched.
            Assert.Equal({"1|D9", "2|D2", "10|D9"}, Col(db, "select ProductDeptID,ProductDeptCode from ProductDept order by 1"))
            ' A code with a backslash is found in the shops too.
            db.Execute("UPDATE ProductGroup SET ProductGroupCode='G\\8' WHERE ProductGroupID IN (1,10)")
            ' With the department box now disabled, only the group code is applied this time.
            codes(0).Text = "G7" : codes(1).Enabled = False
            Assert.True(sync.SynCategoryCode(2, List({1}), codes(0), codes(1), codes(2), List({3}), db.Connection))
            ' Groups whose stored code contains a backslash are still matched in shop 3 and
            ' renamed to G7.
            Assert.Equal({"1|G7", "10|G7"}, Col(db, "select ProductGroupID,ProductGroupCode from ProductGroup where ProductGroupID IN (1,10) order by 1"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyProducts_WithPricesAndRecipes()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' Copy IDs follow the order of work: shop 3 gets 4=P1, 5=SET; shop 4 gets 6=P1, 7=SET.
            Assert.Equal("Success", sync.SynCopyProduct(2, List({1, 3}), List({3, 4}), db.Connection))
            ' Joining back through department and group shows which shop each copy landed in and
            ' the codes of its new parents.
            Dim copies As String = "select pg.ProductLevelID,p.ProductCode,p.ProductName,pd.ProductDeptCode,pg.ProductGroupCode from Products p join ProductDept pd on pd.ProductDeptID=p.ProductDeptID join ProductGroup pg on pg.ProductGroupID=pd.ProductGroupID where pg.ProductLevelID>2 order by 1,2"
            ' Each shop got its own G1/D1 and ABC/D2 so the copies have parents there.
            Assert.Equal({"3|P1|Latte|D1|G1", "3|SET|Set|D2|ABC", "4|P1|Latte|D1|G1", "4|SET|Set|D2|ABC"}, Col(db, copies))
            ' Latte's two prices (sale modes 1 and 2) are copied to each shop; SET has no price
            ' row in the source, so none is added for it.
            Assert.Equal({"50.0000|1", "55.0000|2", "50.0000|1", "55.0000|2"}, Col(db, "select ProductPrice,SaleMode from ProductPrice where ProductID>3 order by ProductID,SaleMode"))
            ' Both recipe groups of Latte; the set's material P1 now points at each shop's own Latte.
            Assert.Equal({"4|0|100", "4|1|101", "6|0|100", "6|1|101"}, Col(db, "select c.ProductID,g.EndDate is null,c.MaterialID from ProductComponent c join PComponentGroup g on g.PGroupID=c.PGroupID and g.ProductID=c.ProductID where c.ProductID in (4,6) order by 1,2"))
            ' In shop 4's SET (ID 7), material P1 now resolves to a product in shop 4, while ABC1,
            ' which was not copied, still points at shop 2's product.
            Assert.Equal({"P1|4", "ABC1|2"}, Col(db, "select m.ProductCode,mg.ProductLevelID from ProductComponent c join Products m on m.ProductID=c.MaterialID join ProductDept md on md.ProductDeptID=m.ProductDeptID join ProductGroup mg on mg.ProductGroupID=md.ProductGroupID where c.ProductID=7 order by c.PComponentID"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteProducts()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' Shop 3 gets 4=P1, 5=ABC1; shop 4 gets 6 and 7.
            sync.SynCopyProduct(2, List({1, 2}), List({3, 4}), db.Connection)
            Assert.True(sync.SynDelProduct(2, List({1, 2}), List({3, 4}, {3}), db.Connection))
            ' Sources 1 and 2 and shop 3's copies 4 and 5 are flagged deleted; SET (3) was not
            ' picked, and shop 4 was listed but not selected, so 3, 6 and 7 stay.
            Assert.Equal({"1|1", "2|1", "3|0", "4|1", "5|1", "6|0", "7|0"}, Col(db, "select ProductID,Deleted from Products order by 1"))
        End Using
    End Sub
    <Fact>
    Public Sub PushProductDetails()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            sync.SynCopyProduct(2, List({1, 2, 3}), List({3}), db.Connection) ' shop 3 gets 4=P1, 5=ABC1, 6=SET
            ' Name, department, discount flag and expiry all change on the source P1.
            db.Execute("UPDATE Products SET ProductName='Latte L', ProductDeptID=2, DiscountAllow=1, ProductExpireDateTime='2030-05-06 00:00:00' WHERE ProductID=1")
            ' Both P1 prices get +10, a prepaid price and a new end date.
            db.Execute("UPDATE ProductPrice SET ProductPrice=ProductPrice+10, PrepaidPrice=3, ToDate='2025-01-01' WHERE ProductID=1")
            ' A second recipe group row with PGroupID 2 is added for sale mode 2.
            db.Execute("INSERT INTO PComponentGroup (PGroupID,ProductID,SaleMode,StartDate) VALUES (2,1,2,'2021-01-01')")
            db.Execute("INSERT INTO ProductComponent (PGroupID,ProductID,SaleMode,MaterialID,MaterialAmount,Ordering,FlexibleProductPrice) VALUES (2,1,2,102,1,4,9)")
            ' All five detail items are selected; shops 3 and 4 are listed with only 3 selected.
            Assert.True(sync.SynProductInfo(2, List({1, 3}), List({0, 1, 2, 3, 4}), List({3, 4}, {3}), db.Connection))
            ' Copy 4 takes P1's new name, moves to shop 3's own D2, and gets the discount flag and
            ' expiry; ABC1's copy 5 was not picked and stays as it was.
            Assert.Equal({"4|Latte L|D2|1|2030-05-06 00:00", "5|Fried rice|D2|0|", "6|Set|D2|0|"}, Col(db, "select p.ProductID,p.ProductName,pd.ProductDeptCode,p.DiscountAllow,p.ProductExpireDateTime from Products p join ProductDept pd on pd.ProductDeptID=p.ProductDeptID where p.ProductID>3"))
            ' Each price keeps its sale mode, prepaid price and dates.
            Assert.Equal({"60.0000|1|3.0000|2024-01-01 00:00|2025-01-01 00:00", "65.0000|2|3.0000|2024-02-01 00:00|2025-01-01 00:00"}, Col(db, "select ProductPrice,SaleMode,PrepaidPrice,FromDate,ToDate from ProductPrice where ProductID=4 order by SaleMode"))
            ' The open recipe, one row a component, with its sale mode and order; the set's materials point into shop 3.
            Assert.Equal({"101|1|0|0.0000", "102|2|4|9.0000"}, Col(db, "select c.MaterialID,c.SaleMode,c.Ordering,c.FlexibleProductPrice from ProductComponent c join PComponentGroup g on g.PGroupID=c.PGroupID and g.EndDate is null where c.ProductID=4 group by c.PComponentID order by 1"))
            ' The SET copy's materials are 4 and 5, shop 3's own P1 and ABC1 copies.
            Assert.Equal({"4", "5"}, Col(db, "select MaterialID from ProductComponent where ProductID=6 order by 1"))
        End Using
    End Sub
    <Fact>
    Public Sub PushProductDetails_NoPrinterAndNoPrepaidPrice()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            sync.SynCopyProduct(2, List({2}), List({3}), db.Connection) ' shop 3 gets 4=ABC1
            ' An empty printer ID in the source reaches the copy as empty.
            db.Execute("UPDATE Products SET PrinterID='' WHERE ProductID=2")
            ' A NULL prepaid price stays NULL in the copy, printed as empty.
            db.Execute("UPDATE ProductPrice SET PrepaidPrice=NULL WHERE ProductID=2")
            ' The changed ProductSet applies to the ProductInfo push as well as to the mirror run
            ' below.
            db.Execute("UPDATE Products SET ProductSet=7 WHERE ProductID=2") ' a product type with no ProductType row
            Assert.True(sync.SynProductInfo(2, List({2}), List({0, 1, 2, 3, 4}), List({3}), db.Connection))
            Assert.Equal({"4|"}, Col(db, "select ProductID,PrinterID from Products where ProductID=4"))
            Assert.Equal({"80.0000|1|"}, Col(db, "select ProductPrice,SaleMode,PrepaidPrice from ProductPrice where ProductID=4"))
            ' The whole-shop mirror also returns Success with these values, starting from empty
            ' pick and destination lists.
            Assert.Equal("Success", sync.SynProductAll(New ListBox, New ListBox, List({0, 1, 2, 3, 4}), 2, List({3, 4}), db.Connection))
        End Using
    End Sub
    <Fact>
    Public Sub RenameProductCodes_OnlyWhereNewCodeIsFree()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            sync.SynCopyProduct(2, List({1, 2}), List({3, 4}), db.Connection) ' 4=P1, 5=ABC1 in shop 3; 6, 7 in shop 4
            ' SET is taken in shop 2, so ABC1 keeps its code there.
            Dim codes = {New TextBox With {.Text = " P9 "}, New TextBox With {.Text = "SET"}, New TextBox With {.Enabled = False}}
            ' The first box renames product 1, the second product 2; shops 3 and 4 are listed with
            ' only 3 selected.
            Assert.True(sync.SynProductCode(2, List({1, 2}), codes(0), codes(1), codes(2), List({3, 4}, {3}), db.Connection))
            ' Product 1 and its shop 3 copy 4 become P9, trimmed. ABC1 stays ABC1 in shop 2, where
            ' SET is taken, but its copy 5 becomes SET because shop 3 has no SET. Shop 4's copies
            ' 6 and 7 keep their codes.
            Assert.Equal({"1|P9", "2|ABC1", "3|SET", "4|P9", "5|SET", "6|P1", "7|ABC1"}, Col(db, "select ProductID,ProductCode from Products order by 1"))
        End Using
    End Sub
    <Fact>
    Public Sub MirrorWholeShop()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' D3 adds an empty department with a PocketPC flag under G1; department 9 hangs under
            ' group 9.
            db.Execute("INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,PocketPCDeptAvailable) VALUES (3,1,'D3','Tea',1),(9,9,'XD','Old dept',0)")
            ' Group 9 belongs to shop 4, so the destination starts with a group the source does
            ' not have.
            db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (9,'X','Old',3)")
            ' TW:P1 is a take-away product in the source pointing at P1 through TakeAway=1; OLD
            ' lives in shop 4's stale department.
            db.Execute("INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductSet,TakeAway) VALUES (8,1,'TW:P1','Latte (TW)',1,1),(9,9,'OLD','Old one',1,0)")
            Dim picked As New ListBox, destList As New ListBox
            ' The same mirror is rerun after each source change; the detail list has items 0 to 4,
            ' with 0 and 1 selected.
            Dim run = Function() sync.SynProductAll(picked, destList, List({0, 1, 2, 3, 4}, {0, 1}), 2, List({3, 4}), db.Connection)
            Assert.Equal("Success", run())
            Dim tree As String = "select pg.ProductLevelID,pg.ProductGroupCode,pd.ProductDeptCode,pd.PocketPCDeptAvailable,p.ProductCode,p.ProductName from ProductGroup pg join ProductDept pd on pd.ProductGroupID=pg.ProductGroupID and pd.Deleted=0 left join Products p on p.ProductDeptID=pd.ProductDeptID and p.Deleted=0 where pg.Deleted=0 and pg.ProductLevelID=4 order by 2,3,5"
            ' Shop 4 now matches the source tree, D3 included with its flag, while the stale group
            ' X is gone from the live rows.
            Assert.Equal({"4|ABC|D2|0|ABC1|Fried rice", "4|ABC|D2|0|SET|Set", "4|G1|D1|0|P1|Latte", "4|G1|D1|0|TW:P1|Latte (TW)", "4|G1|D3|1||"}, Col(db, tree))
            ' Shop 3 gets the same four live products.
            Assert.Equal({"ABC1", "P1", "SET", "TW:P1"}, Col(db, "select p.ProductCode from Products p join ProductDept pd on pd.ProductDeptID=p.ProductDeptID join ProductGroup pg on pg.ProductGroupID=pd.ProductGroupID where p.Deleted=0 and pg.ProductLevelID=3 order by 1"))
            ' The product in the stale department is flagged deleted.
            Assert.Equal({"1"}, Col(db, "select Deleted from Products where ProductID=9"))
            ' The take-away copy points at its shop's own product; the caller's lists are left bound to the last shop.
            Assert.Equal(2, db.Query("select * from Products t join Products p on p.ProductID=t.TakeAway and p.ProductCode='P1' where t.ProductCode='TW:P1' and t.ProductID>9 and p.ProductDeptID=t.ProductDeptID").Rows.Count)
            ' After the run, picked holds one item, the value "3".
            Assert.Equal({"3"}, picked.Items.Cast(Of ListItem).Select(Function(i) i.Value).ToArray())
            ' destList ends with value 4 selected.
            Assert.Equal("4", destList.SelectedValue)
            ' Second run: D2 moves under a new group G3, and a new name and price reach the shops.
            db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (3,'G3','Meals',2)")
            ' D2 moves from ABC to a new source group G3.
            db.Execute("UPDATE ProductDept SET ProductGroupID=3 WHERE ProductDeptID=2")
            db.Execute("UPDATE Products SET ProductName='Nasi' WHERE ProductID=2")
            db.Execute("UPDATE ProductPrice SET ProductPrice=85 WHERE ProductID=2")
            Assert.Equal("Success", run())
            ' In shop 4, ABC stays with no department, G3 appears holding D2, and ABC1 carries the
            ' new name Nasi.
            Assert.Equal({"4|ABC|||", "4|G1|D1|P1|Latte", "4|G1|D1|TW:P1|Latte (TW)", "4|G1|D3||", "4|G3|D2|ABC1|Nasi", "4|G3|D2|SET|Set"}, Col(db, "select pg.ProductLevelID,pg.ProductGroupCode,pd.ProductDeptCode,p.ProductCode,p.ProductName from ProductGroup pg left join ProductDept pd on pd.ProductGroupID=pg.ProductGroupID and pd.Deleted=0 left join Products p on p.ProductDeptID=pd.ProductDeptID and p.Deleted=0 where pg.Deleted=0 and pg.ProductLevelID=4 order by 2,3,4"))
            ' Both shops' ABC1 copies (IDs above 9) took the new price 85.
            Assert.Equal({"85.0000", "85.0000"}, Col(db, "select pp.ProductPrice from ProductPrice pp join Products p on p.ProductID=pp.ProductID where p.ProductCode='ABC1' and p.ProductID>9"))
            ' Group and department names with a backslash reach the shops as they are.
            db.Execute("UPDATE ProductGroup SET ProductGroupName='Meals\\Rice' WHERE ProductGroupID=3; UPDATE ProductDept SET ProductDeptName='Rice\\Bowl' WHERE ProductDeptID=2")
            ' Stored names hold single backslashes, and the run copies them to both shops
            ' unchanged.
            Assert.Equal("Success", run())
            Assert.Equal({"Meals\Rice|Rice\Bowl", "Meals\Rice|Rice\Bowl"}, Col(db, "select pg.ProductGroupName,pd.ProductDeptName from ProductGroup pg join ProductDept pd on pd.ProductGroupID=pg.ProductGroupID where pd.ProductDeptCode='D2' and pg.ProductLevelID>2"))
        End Using
    End Sub
    <Fact>
    Public Sub PromotionListAndCopy()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' Shop 3 gets 4, 5, 6 and shop 4 gets 7, 8, 9, in source order P1, ABC1, SET.
            sync.SynCopyProduct(2, List({1, 2, 3}), List({3, 4}), db.Connection) ' shop 3: 4, 5, 6; shop 4: 7, 8, 9
            ' Group 1 is live and open-ended, group 2 has expired and group 3 is switched off.
            db.Execute("INSERT INTO PromotionPriceGroup (PriceGroupID,PromotionPriceName,Activated,AmountType,PriceToDate) VALUES (1,'Happy hour',1,0,NULL),(2,'Expired',1,0,'2020-01-01'),(3,'Off',0,0,NULL)")
            ' Group 1 already holds a row for shop 3's SET copy (6).
            db.Execute("INSERT INTO PromotionProducts (PriceGroupID,ProductID,DiscountAmount,DiscountPercent,AmountOrPercent) VALUES (1,1,5,0,0),(1,2,0,10,1),(2,1,1,0,0),(1,6,9,9,0)")
            db.Execute("INSERT INTO PromotionDiscount (PriceGroupID,ProductID) VALUES (1,3),(1,5)")
            db.Execute("INSERT INTO PromotionBonusProduct (PriceGroupID,ProductID) VALUES (1,2)")
            ' Only the live, unexpired group: two listed products, two not in its discount list.
            Assert.Equal({"2|1|Happy hour|2"}, sync.ShopPromotionList(2, db.Connection).AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
            ' A shop with no promotions gives an empty table, not an error.
            Assert.Empty(sync.ShopPromotionList(99, db.Connection).Rows)
            ' Only group 1 is selected, and shops 3 and 4 out of the three listed.
            Assert.Equal("Success", sync.SynPromotion(2, List({1, 2}, {1}), List({3, 4, 5}, {3, 4}), db.Connection))
            ' Group 1's rows for P1 and ABC1 are repeated for copies 4, 7 and 5, 8 with the same
            ' discount and type, and its row for 6 is gone; expired group 2 keeps its single row.
            Assert.Equal({"1|1|5.00|0", "1|2|10.00|1", "1|4|5.00|0", "1|5|10.00|1", "1|7|5.00|0", "1|8|10.00|1", "2|1|1.00|0"}, Col(db, "select PriceGroupID,ProductID,DiscountAmount+DiscountPercent,AmountOrPercent from PromotionProducts order by 1,2"))
            ' The discount row for SET (3) now has rows for copies 6 and 9 as well, while the row
            ' for 5 is gone.
            Assert.Equal({"1|3", "1|6", "1|9"}, Col(db, "select PriceGroupID,ProductID from PromotionDiscount order by 2"))
            ' The bonus product ABC1 (2) is mapped to copies 5 and 8.
            Assert.Equal({"1|2", "1|5", "1|8"}, Col(db, "select PriceGroupID,ProductID from PromotionBonusProduct order by 2"))
            ' Exactly one promotion group gets an update date.
            Assert.Single(db.Query("select * from PromotionPriceGroup where UpdateDate is not null").Rows)
        End Using
    End Sub
    <Fact>
    Public Sub TakeAwayCopies_CreateThenUpdate()
        Using db As New TestDatabase
            ' Seeding is postponed so the first run sees a group with no department.
            Dim sync As New SynData
            ' A first run while no department exists yet copies nothing.
            db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductLevelID) VALUES (1,'G1',2)")
            ' The run's result and the department count are joined into one string, so one
            ' assertion checks both.
            Assert.Equal("Success|0", sync.SynTakeAway(List({2}), 0, db.Connection) & "|" & db.Query("select count(*) from ProductDept").Rows(0)(0).ToString())
            ' Removing the group lets the seed's group 1 insert without a key clash.
            db.Execute("DELETE FROM ProductGroup")
            Seed(db)
            ' SET becomes a take-away product too, so two products qualify.
            db.Execute("UPDATE Products SET TakeAway=1 WHERE ProductID=3")
            db.Execute("UPDATE Property SET SynTakeAwayServiceCharge=1")
            ' Shops 2 and 3 are listed with only 2 selected; copies are made from shop 2's
            ' take-away products.
            Assert.Equal("Success", sync.SynTakeAway(List({2, 3}, {2}), 0, db.Connection))
            ' Copies are found by their "TW:" code prefix, each joined to its own group and
            ' department.
            Dim copies As String = "select pg.ProductGroupCode,pg.ProductGroupName,pg.ProductGroupTakeAway,pd.ProductDeptCode,pd.ProductDeptName,p.ProductCode,p.ProductName,p.HasServiceCharge,p.ProductEnableDateTime,p.TakeAway,p.Deleted from Products p join ProductDept pd on pd.ProductDeptID=p.ProductDeptID join ProductGroup pg on pg.ProductGroupID=pd.ProductGroupID where p.ProductCode like 'TW:%' order by p.ProductCode"
            ' Each copy's TakeAway holds its source product's ID (1 and 3), and names get a "
            ' (TW)" suffix. ABC1 is not take-away, so it has no copy.
            Assert.Equal({"TW:G1|Drinks (TW)|1|TW:D1|Coffee (TW)|TW:P1|Latte (TW)|1|2024-01-15 10:00|1|0", "TW:ABC|Food (TW)|1|TW:D2|Rice (TW)|TW:SET|Set (TW)|0||3|0"}, Col(db, copies))
            ' Product 4 is TW:P1, carrying both of Latte's prices.
            Assert.Equal({"50.0000|1", "55.0000|2"}, Col(db, "select ProductPrice,SaleMode from ProductPrice where ProductID=4"))
            ' Latte's two recipe groups; the set's P1 points at TW:P1, ABC1 (no copy) stays.
            Assert.Equal({"4|100", "4|101", "5|2", "5|4"}, Col(db, "select c.ProductID,c.MaterialID from ProductComponent c join PComponentGroup g on g.PGroupID=c.PGroupID and g.ProductID=c.ProductID where c.ProductID>3 order by 1,2"))
            ' Second run: a prefix label, a renamed source, and the set no longer take-away.
            db.Execute("INSERT INTO ProgramPropertyValue (ProgramTypeID,PropertyID,KeyID,PropertyValue,PropertyTextValue) VALUES (1,16,1,2,'TA ')")
            ' Name, enable time and discount flag change on the source Latte.
            db.Execute("UPDATE Products SET ProductName='Mocha', ProductEnableDateTime='2024-03-02 08:30:00', DiscountAllow=1 WHERE ProductID=1")
            db.Execute("UPDATE Products SET TakeAway=0 WHERE ProductID=3")
            ' With 1 as the second argument, the existing copies are updated in place; the "TA "
            ' label from the property row now comes before the names.
            Assert.Equal("Success", sync.SynTakeAway(List({2}), 1, db.Connection))
            ' TW:SET is flagged deleted, its names left as they were, while the G1 branch takes
            ' the prefix, the new name and the enable time.
            Assert.Equal({"TW:G1|TA Drinks|1|TW:D1|TA Coffee|TW:P1|TA Mocha|1|2024-03-02 08:30|1|0", "TW:ABC|Food (TW)|1|TW:D2|Rice (TW)|TW:SET|Set (TW)|0||3|1"}, Col(db, copies))
            ' The discount flag reaches the TW:P1 copy.
            Assert.Equal({"1"}, Col(db, "select DiscountAllow from Products where ProductID=4"))
            ' TW:ABC and TW:D2, which held only TW:SET, are flagged deleted with it.
            Assert.Equal({"TW:ABC|1", "TW:D2|1"}, Col(db, "select ProductGroupCode,Deleted from ProductGroup where ProductGroupCode='TW:ABC' union all select ProductDeptCode,Deleted from ProductDept where ProductDeptCode='TW:D2'"))
            ' A backslash in a source name reaches the copy as it is.
            db.Execute("UPDATE ProductGroup SET ProductGroupName='Hot\\Drinks' WHERE ProductGroupID=1")
            Assert.Equal("Success", sync.SynTakeAway(List({2}), 1, db.Connection))
            ' The copy keeps the single backslash after the "TA " prefix.
            Assert.Equal({"TA Hot\Drinks"}, Col(db, "select ProductGroupName from ProductGroup where ProductGroupCode='TW:G1'"))
        End Using
    End Sub
    <Fact>
    Public Sub UnknownIDs_ChangeNothing()
        Using db As New TestDatabase
            Seed(db)
            Dim sync As New SynData
            ' 9000099 is a department in the offset form; none of these IDs exist in the seed.
            Dim shops As ListBox = List({3, 4}), unknown As ListBox = List({99, 9000099, 98})
            ' One row captures products in detail plus row counts of groups, departments, prices
            ' and components, so any write shows up.
            Dim everything As String = "select (select group_concat(concat_ws(',',ProductID,ProductCode,ProductName,ProductDeptID,Deleted)) from Products),(select count(*) from ProductGroup),(select count(*) from ProductDept),(select count(*) from ProductPrice),(select count(*) from ProductComponent)"
            ' The snapshot is taken before any call, so later output can be compared against it.
            Dim before As String() = Col(db, everything)
            Assert.Equal("Success", sync.SynCategory(1, 2, unknown, shops, db.Connection))
            Assert.Equal("Success", sync.SynCopyProduct(2, unknown, shops, db.Connection))
            Assert.True(sync.SynDelProduct(2, unknown, shops, db.Connection))
            Assert.True(sync.SynProductInfo(2, unknown, List({0, 1, 2, 3, 4}), shops, db.Connection))
            Dim code As New TextBox With {.Text = "NEW"}
            Assert.True(sync.SynProductCode(2, unknown, code, code, code, shops, db.Connection))
            ' Unknown IDs return success and leave every table as it was.
            Assert.Equal(before, Col(db, everything))
        End Using
    End Sub
End Class
