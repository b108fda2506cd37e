''' <summary>
''' Exercises CPromotions against the MySQL connection of a TestDatabase. Each test seeds rows with
''' raw SQL, calls the promotion, voucher, commission, discount-button or report methods, then
''' checks the outcome through the class's own readers or through direct SELECTs. Each instance
''' builds its own database and CPromotions, and xUnit creates a new instance for each Fact and
''' disposes it afterwards. Helper methods fix the long argument lists, so each test changes only
''' the values it checks. Many writers return the text "Success", while bad input gives back error
''' text or the SQL that failed.
''' </summary>
Public Class PromotionsTests
    Implements IDisposable
    Private ReadOnly promo As New CPromotions
    Private ReadOnly db As New TestDatabase
    ''' <summary>
    ''' Field initializers run in declaration order, so db exists before its Connection is read;
    ''' every CPromotions call in the tests is passed this one connection.
    ''' </summary>
    Private ReadOnly c As MySqlConnection = db.Connection

    ''' <summary>
    ''' xUnit calls this after each test; disposing the TestDatabase is the only cleanup, so
    ''' anything a test creates lasts until then.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        db.Dispose()
    End Sub

    ''' <summary>
    ''' Reads only the first column of each row as text, in the order the database returns the rows,
    ''' so a query expected to return several rows in a fixed order needs its own ORDER BY.
    ''' </summary>
    Private Function Q(sql As String) As String()
        Return db.Query(sql).AsEnumerable().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    ''' <summary>
    ''' The writers report success with the exact text "Success"; any other result, whether error
    ''' text or SQL, shows up in the failing assert.
    ''' </summary>
    Private Shared Sub Ok(result As String)
        Assert.Equal("Success", result)
    End Sub

    ''' <summary>
    ''' Adds a promotion when id is 0 and updates it when id is an existing one, with every other
    ''' argument fixed; dates are passed as SQL literal text (quoted, NULL or NOW()), and "1,7"
    ''' comes back as the WeeklyString.
    ''' </summary>
    Private Function AddPromo(id As Integer, name As String, fromDate As String) As String
        Return promo.AddUpdatePromo(1, id, name, fromDate, "NULL", "'10:00:00'", "NULL", "5", "0", "1,7", "", 0, 1, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, c)
    End Function

    ''' <summary>
    ''' Two promotions are added, the first is renamed and the second activated, then deleting the
    ''' first must also remove its PromotionDiscount rows.
    ''' </summary>
    <Fact>
    Public Sub PriceGroupPromotions_AddUpdateActivateDelete()
        Ok(AddPromo(0, "Happy hour", "'2024-01-01'"))
        ' Unlike AddPromo, this call passes one more argument before the connection, and this
        ' promotion later reads back CalculateVATWhenFreeBill 1 while AddPromo's reads 0.
        Ok(promo.AddUpdatePromo(1, 0, "Lunch", "NULL", "NULL", "NULL", "NULL", "0", "20", "", "", 0, 0, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, 1, c))
        Assert.Equal({"Happy hour", "Lunch"}, Column(promo.GetPromotionInfo(-1, -1, "", c), "PromotionPriceName"))
        ' Id 1 now updates the existing row instead of adding one, and the apostrophe must reach
        ' the stored name, as the listing after activation shows.
        Ok(AddPromo(1, "O'Brien hour", "'2024-02-01'"))
        Ok(promo.ActivatePromo(2, 1, c))
        Assert.Equal({"O'Brien hour", "Lunch"}, Column(promo.GetPromotionInfo(-1, 1, "", c), "PromotionPriceName"))
        ' Several columns of one row are joined with colons, so "1,7::0" is WeeklyString "1,7", an
        ' empty MonthlyString and CalculateVATWhenFreeBill 0.
        Assert.Equal({"1,7::0"}, Column(promo.PromotionData(1, c), "WeeklyString", "MonthlyString", "CalculateVATWhenFreeBill"))
        Assert.Equal({"1"}, Column(promo.PromotionData(2, c), "CalculateVATWhenFreeBill"))
        ' A linked product row is seeded directly, so the assert after DelPromo can show that the
        ' delete clears PromotionDiscount for that promotion.
        db.Execute("INSERT INTO PromotionDiscount (PriceGroupID, ProductID) VALUES (1, 5)")
        Ok(promo.DelPromo(1, c))
        Assert.Equal({"Lunch"}, Column(promo.GetPromotionInfo(-1, -1, "", c), "PromotionPriceName"))
        Assert.Empty(Q("SELECT * FROM PromotionDiscount"))
        ' A bad literal returns the SQL text
        Assert.StartsWith("INSERT INTO PromotionPriceGroup", AddPromo(0, "Bad", "NoSuchDate"))
    End Sub

    ' "v" is an item, "v*" a selected one
    Private Shared Function Checks(ParamArray items() As String) As Web.UI.WebControls.CheckBoxList
        ' A ListItem built from text alone uses that text as its value, so "3*" gives a selected
        ' item with value "3", matching the LinkID values read back later.
        Dim list As New Web.UI.WebControls.CheckBoxList
        For Each item As String In items
            list.Items.Add(New Web.UI.WebControls.ListItem(item.TrimEnd("*"c)) With {.Selected = item.EndsWith("*")})
        Next
        Return list
    End Function

    ' Rule "P" percent, "A" amount, "E" each product, "R" redeem: every <number> products, bonus product at <number> (unit)
    Private Function Rule(typeID As Integer, sel As String, number As String, Optional groups As Object = Nothing, Optional unit As Object = Nothing, Optional id As Integer = 1) As Boolean
        ' All four rule flags come from one letter, so at most one is True and an empty letter
        ' sets none; the redeem flag also fills several later positions, and the same number and
        ' group list are repeated wherever the method takes them.
        Dim r As Boolean = sel = "R"
        Return promo.PromoPriceUpdate(id, typeID, sel = "P", sel = "A", r, sel = "E", number, number, number, groups, groups, "", number, groups, groups,
                                      r, False, False, False, r, False, False, r, number, "", "", "", "", Nothing, "1", number, unit, c)
    End Function

    ''' <summary>
    ''' One promotion's discount rule is rewritten several times; writes with a group list replace
    ''' the earlier links, and which seeded bonus, product and discount rows survive depends on the
    ''' rule chosen.
    ''' </summary>
    <Fact>
    Public Sub DiscountRule_LinksGroupsAndKeepsBonusForRedeem()
        AddPromo(0, "P", "NULL")
        db.Execute("INSERT INTO PromotionBonusProduct (PriceGroupID, ProductID) VALUES (1, 9)")
        db.Execute("INSERT INTO PromotionProducts (PriceGroupID, ProductID) VALUES (1, 9)")
        ' Member groups, percent
        Assert.True(Rule(1, "P", "12.5", Checks("1*", "2", "3*")))
        ' Only the checked items 1 and 3 become links; the unchecked 2 is ignored.
        Assert.Equal({"1", "3"}, Column(promo.GetSelGroup(1, c), "LinkID"))
        ' The percent 12.5 lands in PercentDiscount and OverPrice while DiscountAmount stays 0,
        ' even though the helper passes the same number to several parameters.
        Assert.Equal({"12.5000:0.0000:12.5000"}, Column(promo.PromotionData(1, c), "PercentDiscount", "DiscountAmount", "OverPrice"))
        ' The percent rule removes both the bonus row and the product row seeded before it.
        Assert.Empty(Q("SELECT * FROM PromotionBonusProduct UNION ALL SELECT * FROM PromotionProducts"))
        ' Staff groups, redeem with a bonus product: the bonus products stay
        db.Execute("INSERT INTO PromotionBonusProduct (PriceGroupID, ProductID) VALUES (1, 9)")
        Dim unit As New Web.UI.WebControls.RadioButtonList
        unit.Items.Add(New Web.UI.WebControls.ListItem("%", "1") With {.Selected = True})
        ' The radio list has one selected item, "%" with value "1", passed as the unit for the
        ' bonus product.
        Assert.True(Rule(3, "R", "3", Checks("4*", "5*"), unit))
        ' A redeem rule with number 3 reads back ProductAmount 3, BonusProductAmount 1,
        ' BonusProductDiscountPercent 3 and AmountType 3.
        Assert.Equal({"3:3.0000:1.0000:3.0000"}, Column(promo.PromotionData(1, c), "AmountType", "ProductAmount", "BonusProductAmount", "BonusProductDiscountPercent"))
        ' The staff groups 4 and 5 replace the member links 1 and 3 instead of being added to
        ' them.
        Assert.Equal({"4", "5"}, Column(promo.GetSelGroup(1, c), "LinkID"))
        Assert.Single(Q("SELECT * FROM PromotionBonusProduct"))
        ' No links (type 2), each product: PromotionDiscount goes, links stay
        db.Execute("INSERT INTO PromotionDiscount (PriceGroupID, ProductID) VALUES (1, 9)")
        ' With number "0" and no group list, the each-product choice still succeeds, and it is
        ' read back as AmountType 100.
        Assert.True(Rule(2, "E", "0"))
        Assert.Equal({"100"}, Column(promo.PromotionData(1, c), "AmountType"))
        Assert.Empty(Q("SELECT * FROM PromotionDiscount"))
        ' Voucher types
        db.Execute("INSERT INTO VoucherDetail (VoucherTypeID, VoucherTypeName, TypeID, Activated) VALUES (7, 'B', 5, 1), (8, 'A', 5, 1), (9, 'C', 4, 1), (10, 'D', 5, 0)")
        ' Only activated types with TypeID 5 are listed, because 9 has TypeID 4 and 10 is
        ' inactive; 8 comes before 7, which follows the names A and B rather than the IDs.
        Assert.Equal({"8", "7"}, Column(promo.CVDataPromo(5, c), "VoucherTypeID"))
        ' Type 5 succeeds with no rule letter, whereas type 1 without one fails below; 30 goes to
        ' DiscountAmount and only the checked voucher type 7 is linked.
        Assert.True(Rule(5, "", "30", Checks("7*", "8")))
        Assert.Equal({"30.0000"}, Column(promo.PromotionData(1, c), "DiscountAmount"))
        Assert.Equal({"7"}, Column(promo.GetSelGroup(1, c), "LinkID"))
        ' A bad number, no rule chosen or no promotion: False, nothing changed
        Assert.False(Rule(1, "P", "abc", Checks()))
        Assert.False(Rule(1, "", "1", Checks()))
        Assert.False(Rule(1, "P", "1", Checks(), id:=0))
        Assert.Equal({"7"}, Column(promo.GetSelGroup(1, c), "LinkID"))
        Assert.Equal(0, promo.GetSelGroup(0, c).Rows.Count)
    End Sub

    ' Level 1 > groups 1, 2 > depts 1 (group 1), 2 (group 2) > products 1, 2 (dept 1), 3 (dept 2); 4 is a ProductSet 2, 5 deleted
    Private Sub SeedProducts()
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName) VALUES (1, 'Shop 1')")
        db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (1, '1', 'Food', 1), (2, '2', 'Drinks', 1)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductDeptCode, ProductGroupID) VALUES (1, '1', 1), (2, '2', 2)")
        ' Pizza's code '9' sorts after '10' as text, and the IDs run Burger 1, Pizza 2, so a
        ' listing that puts Pizza first is ordered neither by ID nor by code as text.
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductSet, Deleted) VALUES (1, '10', 'Burger', 1, 0, 0), (2, '9', 'Pizza', 1, 1, 0), (3, '11', 'Cola', 2, 0, 0), (4, '12', 'Set', 1, 2, 0), (5, '13', 'Old', 1, 0, 1)")
    End Sub

    ''' <summary>
    ''' Saves by department, by group and for all products are each read back per product; the form
    ''' is a FakeRequest of key/value pairs where ID_&lt;n&gt; carries the value for n, and
    ''' APID&lt;n&gt; "1" saves it as an amount and "0" as a percent.
    ''' </summary>
    <Fact>
    Public Sub ProductValues_SaveFromFormAndShowInTree()
        SeedProducts()
        ' Commission 1 by dept: dept 1 an amount of 10, dept 2 5 percent; bad keys are skipped
        Ok(promo.AddUpdateCommProduct(0, 0, 1, 2, New FakeRequest("ID_1", "10", "APID1", "1", "ID_2", "5", "APID2", "0", "ID_x", "3", "ID_3", "abc", "APID3", "1"), c))
        ' Department 1's Pizza (9) and Burger (10) get the amount 10 and department 2's Cola (11)
        ' gets 5 percent; Set and the deleted Old are not listed.
        Assert.Equal({"9:10.00:0.00", "10:10.00:0.00", "11:0.00:5.00"}, Column(promo.CommProduct(1, 0, 0, 0, 1, c), "ProductCode", "CommAmount", "CommPercent"))
        ' Saving again replaces; "0" only clears
        promo.AddUpdateCommProduct(0, 0, 1, 2, New FakeRequest("ID_1", "7", "APID1", "1", "ID_2", "0", "APID2", "0"), c)
        ' Cola's 5 percent row is gone, and Burger and Pizza now hold 7 instead of 10.
        Assert.Equal({"1:7.00", "2:7.00"}, Q("SELECT CONCAT(ProductID, ':', CommAmount) FROM CommissionProducts ORDER BY ProductID"))
        ' Promotion products by product, bonus products by group (ProductSet 0/1/3), reward points for all products
        promo.AddUpdateCommProduct(0, 100, 4, 3, New FakeRequest("ID_1", "2.5", "APID1", "0", "ID_3", "1", "APID3", "1"), c)
        ' Here ID_n names a product: Burger gets 2.5 percent (APID 0) and Cola the amount 1 (APID
        ' 1), while the listed product with no saved row shows both columns empty.
        Assert.Equal({":", "2.50:0.00", "0.00:1.00"}, Column(promo.PromoProduct(1, 0, 0, 0, 4, 0, c), "DiscountPercent", "DiscountAmount"))
        promo.AddUpdateCommProduct(0, 6, 4, 1, New FakeRequest("ID_1", "50", "APID1", "0"), c)
        ' Group 1 holds Pizza and Burger, so the 50 percent reaches both.
        Assert.Equal({"9:50.00", "10:50.00"}, Column(promo.PromoProduct(1, 1, 0, 0, 4, 6, c), "ProductCode", "DiscountPercent"))
        promo.AddUpdateCommProduct(0, 10, 3, 9, New FakeRequest("ID_0", "4", "APID0", "1"), c)
        ' The single key ID_0 gives 4 points to products 1, 2 and 3 under reward 3, and Set and
        ' the deleted product get no row.
        Assert.Equal({"1:4.0000", "2:4.0000", "3:4.0000"}, Q("SELECT CONCAT(ProductID, ':', ProductPoints) FROM RewardProducts WHERE RewardPointID=3 ORDER BY ProductID"))
    End Sub

    ''' <summary>
    ''' Three promotions are added, with the first set to AmountType 100 and the third deleted; the
    ''' test then links a product automatically and lists promotion products with their shop.
    ''' </summary>
    <Fact>
    Public Sub LinkedProducts_NewProductJoinsPromotionsAndDetailsList()
        SeedProducts()
        For Each name As String In {"Each", "Bill", "Gone"}
            AddPromo(0, name, "NULL")
        Next
        db.Execute("UPDATE PromotionPriceGroup SET AmountType=100 WHERE PriceGroupID=1")
        db.Execute("UPDATE PromotionPriceGroup SET Deleted=1 WHERE PriceGroupID=3")
        Assert.True(promo.PromoProduct(True, c))
        ' Only product 5 is linked, and only to promotion 2, since promotion 1 with AmountType 100
        ' and the deleted promotion 3 get nothing.
        Assert.Equal({"2:5"}, Q("SELECT CONCAT(PriceGroupID, ':', ProductID) FROM PromotionDiscount"))
        db.Execute("INSERT INTO PromotionDiscount (PriceGroupID, ProductID) VALUES (2, 1), (2, 3)")
        db.Execute("INSERT INTO PromotionProducts (PriceGroupID, ProductID, DiscountPercent) VALUES (1, 3, 5), (1, 1, 10)")
        Dim shops As DataTable = Nothing
        ' For AmountType 100 the products come from PromotionProducts, listed Burger before Cola
        ' although Cola was inserted first; for 2 they come from PromotionDiscount.
        Assert.Equal({"Burger:Food", "Cola:Drinks"}, Column(promo.PromotionDetails(shops, 1, 100, c), "ProductName", "ProductGroupName"))
        ' Product 5, linked to promotion 2 above, is deleted and not listed, and ProductCode1
        ' holds each product's code.
        Assert.Equal({"Burger:10", "Cola:11"}, Column(promo.PromotionDetails(shops, 2, 2, c), "ProductName", "ProductCode1"))
        ' The ByRef shops table is filled as well, with shop 1 named after its ProductLevel.
        Assert.Equal({"1:Shop 1"}, Column(shops, "ShopID", "ProductLevelName"))
        ' A promotion with no linked products lists none
        Assert.Equal(0, promo.PromotionDetails(shops, 3, 2, c).Rows.Count)
        ' A linked product whose department is deleted is listed with no shop code
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductDeptCode, ProductGroupID, Deleted) VALUES (3, '3', 2, 1)")
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductSet, Deleted) VALUES (6, '14', 'Tea', 3, 0, 0)")
        db.Execute("INSERT INTO PromotionDiscount (PriceGroupID, ProductID) VALUES (2, 6)")
        Assert.Equal({"Burger:10", "Cola:11", "Tea:"}, Column(promo.PromotionDetails(shops, 2, 2, c), "ProductName", "ProductCode1"))
    End Sub

    ''' <summary>
    ''' Three promotions are added: one set to AmountType 100, one started in 2020 and one starting
    ''' in 2999. A form update writes discounts and links, then the pivoted view is read with
    ''' different product filters.
    ''' </summary>
    <Fact>
    Public Sub PromotionsByProduct_UpdateFromFormAndPivot()
        SeedProducts()
        AddPromo(0, "Each", "NULL")
        AddPromo(0, "Bill", "'2020-01-01'")
        AddPromo(0, "Later", "'2999-01-01'")
        db.Execute("UPDATE PromotionPriceGroup SET AmountType=100 WHERE PriceGroupID=1")
        db.Execute("INSERT INTO PromotionDiscount (PriceGroupID, ProductID) VALUES (2, 2)")
        ' Discount:<promotion>:<product> keys carry the value and the matching
        ' Unit:<promotion>:<product> keys carry its kind, and DiscountInv:2 with "1,3" becomes
        ' promotion 2's linked products.
        Ok(promo.PromoByProductUpdate(New FakeRequest("Discount:1:1", "0.5", "Unit:1:1", "2", "Discount:1:2", "1,250.50", "Unit:1:2", "1", "Discount:x:1", "3",
                                                      "PromoIDList", "0,2", "PIDList", "1,2,3", "DiscountInv:2", "1,3"), c))
        ' Unit 2 stores 0.5 as a percent with AmountOrPercent 0, Unit 1 stores "1,250.50" as the
        ' amount 1250.5 with AmountOrPercent 1, and the key Discount:x:1 adds no row.
        Assert.Equal({"1:0.0000:0.5000:0", "2:1250.5000:0.0000:1"}, Q("SELECT CONCAT_WS(':', ProductID, CAST(DiscountAmount AS DECIMAL(18,4)), CAST(DiscountPercent AS DECIMAL(18,4)), AmountOrPercent) FROM PromotionProducts ORDER BY ProductID"))
        ' The old link to product 2 is replaced by products 1 and 3.
        Assert.Equal({"1", "3"}, Q("SELECT ProductID FROM PromotionDiscount WHERE PriceGroupID=2 ORDER BY ProductID"))
        Dim inv, products, promotions As DataTable
        Dim pivot As DataTable = promo.PromoByProduct(inv, products, promotions, "", "1", "", "", c)
        ' Bill comes before Each, ordered by name rather than ID, and Later, starting in 2999, is
        ' left out.
        Assert.Equal({"Bill", "Each"}, Column(promotions, "PromotionName"))
        ' This filter gives Burger, Pizza and Set but not the deleted Old.
        Assert.Equal({"Burger", "Pizza", "Set"}, Column(products, "ProductName"))
        ' The pivot has one row per promotion with product values, in columns named by product ID:
        ' Each's 0.5 percent for product 1 and its 1250.5 amount for product 2; Bill has no
        ' PromotionProducts rows and so no pivot row.
        Assert.Equal({"Each:0.5000:1250.5000"}, pivot.AsEnumerable().Select(Function(r) $"{r("PromotionName")}:{r("DiscountPercent1"):0.0000}:{r("DiscountAmount2"):0.0000}"))
        ' The inv table marks Bill's links by product: InvProductID1 is 1 and InvProductID2 is
        ' empty, because product 2's link was replaced.
        Assert.Equal({"Bill:1:"}, Column(inv, "PromotionName", "InvProductID1", "InvProductID2"))
        ' Dept list, then product list; a bad list picks no products
        promo.PromoByProduct(inv, products, promotions, "", "0", "2", "1", c)
        ' Only Cola, the single product of department 2, is listed.
        Assert.Equal({"Cola"}, Column(products, "ProductName"))
        promo.PromoByProduct(inv, products, promotions, "", "", "", "1,x", c)
        Assert.Equal(0, products.Rows.Count)
    End Sub

    ''' <summary>
    ''' Promotion groups are added, renamed and deleted; the listing for 0 starts with a placeholder
    ''' and gives each group's count of promotions.
    ''' </summary>
    <Fact>
    Public Sub PromotionGroups_AddRenameCountDelete()
        db.Execute("INSERT INTO PromotionGroup (PromotionGroupID, PromotionGroupName) VALUES (0, '')")
        ' With row 0 already seeded, this add and the next one become groups 1 and 2, the ids that
        ' the rename and the delete use.
        Ok(promo.AddUpdatePromotionGroup(0, "Summer", c))
        Ok(promo.AddUpdatePromotionGroup(0, "Winter", c))
        Ok(promo.AddUpdatePromotionGroup(2, "Winter's", c))
        ' A blank name still returns "Success", but the listing shows no group with that name.
        Ok(promo.AddUpdatePromotionGroup(0, " ", c))
        For Each name As String In {"A", "B", "C"}
            AddPromo(0, name, "NULL")
        Next
        promo.DelPromo(3, c)
        ' Summer counts 2 of the three promotions added, since the third was deleted; Winter's
        ' counts none.
        Assert.Equal({"--- Please Select Promotion Group ---:0", "Summer:2", "Winter's:0"}, Column(promo.PromotionGroup(0, c), "PromotionGroupName", "totalRecord"))
        Assert.True(promo.DelPromotionGroup(1, c))
        ' After group 1 is deleted, a nonzero id lists only that group, and group 1 lists nothing.
        Assert.Equal({"Winter's"}, Column(promo.PromotionGroup(2, c), "PromotionGroupName"))
        Assert.Equal(0, promo.PromotionGroup(1, c).Rows.Count)
    End Sub

    ''' <summary>
    ''' The code is the first two letters of the name; Math.Min keeps Substring in range for shorter
    ''' names, so the empty name used when adding vouchers gives an empty code.
    ''' </summary>
    Private Function AddVouchers(type As Integer, id As Integer, name As String, expire As String, count As Integer, reuse As Integer, typeID As Integer) As String
        Return promo.AddUpdateCVPromo(type, id, name, name.Substring(0, Math.Min(2, name.Length)), 1, expire, 1, 1, "NOW()", "NOW()", 1, 0, count, reuse, typeID, c)
    End Function

    ''' <summary>
    ''' Campaigns are created with a number of vouchers each, and one is topped up and renamed. The
    ''' test then checks listings by type, use counts, the expiry filter, voucher deletion and
    ''' deactivation.
    ''' </summary>
    <Fact>
    Public Sub VoucherCampaigns_OneRowPerVoucher()
        Ok(AddVouchers(0, 0, "Coupon", "NULL", 3, 0, 4))
        Ok(AddVouchers(0, 0, "Cash", "'2999-12-31'", 1, 1, 5))
        Ok(AddVouchers(0, 0, "Old cash", "'2000-01-01'", 1, 1, 5))
        ' First argument 1 with id 1 adds two vouchers to campaign 1, taking its three vouchers to
        ' VoucherIDs 1 to 5.
        Ok(AddVouchers(1, 1, "", "NULL", 2, 0, 4))
        ' An update with count 0 only renames, and the listing then shows the new name with
        ' totalAmount 5.
        Ok(AddVouchers(0, 1, "Coupon 10%", "NULL", 0, 0, 4))
        Assert.Equal({"1", "2", "3", "4", "5"}, Q("SELECT VoucherID FROM Vouchers WHERE VoucherTypeID=1 ORDER BY VoucherID"))
        Assert.Equal({"Coupon 10%:5"}, Column(promo.GetCVPromoInfo(4, -1, -1, c), "VoucherTypeName", "totalAmount"))
        ' This reader lists both cash campaigns, 2 and the expired 3, while the front reader below
        ' leaves out the expired one.
        Assert.Equal({"2", "3"}, Column(promo.GetCVPromoInfo(5, -1, -1, c), "VoucherTypeID"))
        Assert.Equal(5, promo.GetCVPromoDetails(-1, 1, "", -1, 0, c).Rows.Count)
        ' A reusable voucher counts its uses
        db.Execute("INSERT INTO PayByVoucher (TransactionID, ComputerID, VoucherTypeID, VoucherID) VALUES (1, 1, 2, 1), (2, 1, 2, 1)")
        ' Two PayByVoucher rows for voucher 1 of campaign 2 give NumUse 2.
        Assert.Equal({"1:2"}, Column(promo.GetCVPromoDetails(-1, 2, "", -1, 0, c), "VoucherID", "NumUse"))
        ' The text "Ca" finds only the Cash campaign's voucher, not the one from Old cash.
        Assert.Equal({"1:2"}, Column(promo.GetCVPromoDetails(-1, -1, "Ca", -1, 0, c), "VoucherID", "NumUse"))
        Assert.Equal({"2", "3"}, Column(promo.GetCVPromoInfo1(5, c), "VoucherTypeID"))
        Assert.Equal({"2"}, Column(promo.GetCVPromoFront(5, c), "VoucherTypeID"))
        ' Delete vouchers; a list with no ID gives the error text
        Ok(promo.ModifyVouchers(1, "4,5", c))
        Assert.NotEqual("Success", promo.ModifyVouchers(1, "x", c))
        Ok(promo.ModifyCV(1, 1, 0, c))
        ' After ModifyCV with first argument 1, campaign 1 reads Activated 0; with 2, below, it
        ' drops out of the type 4 listing.
        Assert.Equal({"0"}, Column(promo.GetCVPromo(-1, 1, "", c), "Activated"))
        Ok(promo.ModifyCV(2, 1, 0, c))
        Assert.Equal(0, promo.GetCVPromoInfo(4, -1, -1, c).Rows.Count)
        Assert.Equal({"3"}, Q("SELECT SUM(Used) FROM Vouchers WHERE VoucherTypeID=1"))
    End Sub

    ''' <summary>
    ''' A campaign of numbered ranges gets more ranges that merge and some numbers marked used; then
    ''' a campaign of single numbers is topped up and use counts from paid bills are read.
    ''' </summary>
    <Fact>
    Public Sub VoucherRanges_MergeMarkUsedAndCount()
        Ok(promo.AddUpdateCVPromo_New(0, 0, "Range", "RG", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 1, 10, 0, 5, c))
        ' The ranges added are 21-30, 8-23, 35-39, 31-36 and 38-42, given as start and count. The
        ' result 1-30 and 31-42 shows that overlapping ranges merge, while 30 and 31, which only
        ' touch, stay in separate ranges.
        For Each range As Integer() In {({21, 10}), ({8, 16}), ({35, 5}), ({31, 6}), ({38, 5})}
            Ok(promo.AddMoreCV(1, range(0), range(1), c))
        Next
        Assert.Equal({"1-30", "31-42"}, Q("SELECT CONCAT(StartNo, '-', EndNo) FROM VoucherRange ORDER BY StartNo"))
        ' Numbers 3, 5 and 6 fall inside the ranges and are marked used; 99 lies outside both
        ' ranges and "x" is not a number, so neither counts.
        Ok(promo.ModifyVouchers_New(1, "3,5-6,99,x", c))
        Dim total, used As Integer
        promo.GetCVPromoRecord(total, used, 1, 0, c)
        ' The total is 30 + 12 = 42 numbers across the two ranges, and 3 of them are used.
        Assert.Equal({42, 3}, {total, used})
        ' By numbers: only the missing ones are added
        Ok(promo.AddUpdateCVPromo(0, 0, "Numbers", "NB", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 5, 3, 0, 5, c))
        ' The first call adds vouchers 5, 6 and 7 (start 5, count 3); the update asks for 6, 7 and
        ' 8, and only 8 is new.
        Ok(promo.AddUpdateCVPromo(1, 2, "", "", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 6, 3, 0, 5, c))
        Assert.Equal({"5", "6", "7", "8"}, Q("SELECT VoucherID FROM Vouchers WHERE VoucherTypeID=2 ORDER BY VoucherID"))
        Assert.Equal({"Range", "Numbers"}, Column(promo.GetCVPromoInfo_New(5, -1, -1, c), "VoucherTypeName"))
        ' Uses come from paid bills
        db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ReceiptID, TransactionStatusID) VALUES (1, 1, 5, 2), (2, 1, 6, 2), (3, 1, 0, 2)")
        ' Voucher 7 is paid twice and voucher 9 once on bills with receipts, while bill 3 has
        ' ReceiptID 0 and its use of voucher 8 is not expected to count.
        db.Execute("INSERT INTO PayByVoucher (TransactionID, ComputerID, VoucherTypeID, VoucherID) VALUES (1, 1, 1, 7), (2, 1, 1, 7), (3, 1, 1, 8), (2, 1, 1, 9)")
        Dim totals, ranges As DataTable
        ' TotalNumberOfUse 3 is the two uses of 7 plus the one of 9, and totals gives 42 numbers
        ' for the campaign.
        Assert.Equal({"1:3"}, Column(promo.ListCVTotalUseRecord(5, totals, c), "VoucherTypeID", "TotalNumberOfUse"))
        Assert.Equal({"1:42"}, Column(totals, "VoucherTypeID", "TotalNumber"))
        Dim uses As Integer
        Assert.Equal({"7:2", "9:1"}, Column(promo.GetCVPromoDetails_New(ranges, uses, -1, 1, "", -1, 0, c), "VoucherID", "NumUse"))
        ' ranges holds the campaign's two ranges, and uses carries the same 3.
        Assert.Equal({2, 3}, {ranges.Rows.Count, uses})
        Assert.Equal(0, promo.GetCVPromoDetails_New(ranges, uses, -1, 99, "", -1, 0, c).Rows.Count)
        ' Editing the campaign stores its new reuse setting.
        Ok(promo.AddUpdateCVPromo_New(0, 1, "Range", "RG", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 1, 0, 1, 5, c))
        Assert.Equal({"1"}, Q("SELECT ReuseCoupon FROM VoucherDetail WHERE VoucherTypeID=1"))
    End Sub

    ''' <summary>
    ''' Always adds (id 0), fixing every argument except the name, type, staff percent, staff type
    ''' and start time.
    ''' </summary>
    Private Function AddCommission(name As String, typeID As Integer, staffPercent As Integer, Optional staffType As Integer = 1, Optional fromTime As String = "NULL") As String
        Return promo.AddUpdateCommission(0, name, "NULL", "NULL", fromTime, "NULL", "", "", 1, 1, 1, "NOW()", "NOW()", 0, typeID, 0, 0, staffPercent, staffType, c)
    End Function

    ''' <summary>
    ''' Commissions are added, one is renamed with a new percent and month string, one is activated
    ''' and one deleted; an unquoted date makes the update return its SQL.
    ''' </summary>
    <Fact>
    Public Sub CommissionDefinitions_AddUpdateActivateDelete()
        db.Execute("INSERT INTO CommissionType (TypeID, TypeName) VALUES (1, 'Flat'), (2, 'Per product')")
        Ok(AddCommission("Flat", 1, 5))
        Ok(promo.AddUpdateCommission(0, "Tiers", "'2024-01-01'", "'2024-12-31'", "'2000-01-01 14:00:00'", "NULL", "1,7", "", 0, 1, 1, "NOW()", "NOW()", 0, 3, 1, 0, 0, 0, c))
        ' Id 1 updates the first commission, and the name with an apostrophe, StaffPercent 7 and
        ' MonthlyString "15" are read back below.
        Ok(promo.AddUpdateCommission(1, "Flat's", "NULL", "NULL", "NULL", "NULL", "", "15", 1, 1, 2, "NOW()", "NOW()", 0, 1, 0, 0, 7, 1, c))
        Assert.Equal({"Flat's", "Tiers"}, Column(promo.GetCommissionInfo(-1, -1, 0, "", c), "CommissionName"))
        Assert.Equal({"7.0000:15"}, Column(promo.GetCommissionInfo(1, 1, 0, "", c), "StaffPercent", "MonthlyString"))
        Ok(promo.ActivateCommission(2, 1, c))
        Ok(promo.DelCommission(1, c))
        Assert.Equal({"Tiers"}, Column(promo.GetCommissionInfo(-1, -1, 0, "", c), "CommissionName"))
        Assert.Equal({"Per product"}, Column(promo.GetCommType(2, c), "TypeName"))
        Assert.StartsWith("UPDATE Commission", promo.AddUpdateCommission(2, "X", "NoSuchDate", "NULL", "NULL", "NULL", "", "", 1, 1, 1, "NOW()", "NOW()", 0, 1, 0, 0, 0, 1, c))
    End Sub

    Private Sub SeedStaff()
        db.Execute("INSERT INTO StaffRole (StaffRoleID, StaffRoleName) VALUES (1, 'Chef'), (2, 'Waiter'), (3, 'Cashier')")
        ' Di is the only inactive staff member, and none of the staff listings below include her.
        db.Execute("INSERT INTO Staffs (StaffID, StaffRoleID, StaffFirstName, Activated) VALUES (1, 1, 'Ann', 1), (2, 1, 'Bob', 1), (3, 2, 'Cy', 1), (4, 2, 'Di', 0), (5, 3, 'Ed', 1)")
    End Sub

    ''' <summary>
    ''' For readers whose row order is not fixed, compares the joined values after sorting them as
    ''' text.
    ''' </summary>
    Private Shared Function Sorted(table As DataTable, ParamArray columns() As String) As String()
        Return Column(table, columns).OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>
    ''' Staff are attached to commissions by a list of roles, by a list of staff and as all active
    ''' staff.
    ''' </summary>
    <Fact>
    Public Sub CommissionStaff_ByRoleAndByStaff()
        SeedStaff()
        ' By roles: Chef and Waiter join with their active staff; then Chef leaves, Cashier joins, Waiter stays
        Ok(promo.AddUpdateStaffComm(0, 0, 1, 1, "1,2", c))
        ' Roles 1 and 2 bring in Ann, Bob and Cy, but not the inactive Di.
        Assert.Equal({"1", "2", "3"}, Sorted(promo.GetCommissionStaff(0, "0", 1, c), "StaffID"))
        Ok(promo.AddUpdateStaffComm(0, 0, 1, 1, "2,3", c))
        ' Saving roles 2 and 3 replaces the set: Ann and Bob leave, Cy stays and Ed joins.
        Assert.Equal({"3", "5"}, Sorted(promo.GetCommissionStaff(0, "0", 1, c), "StaffID"))
        ' Staff of one role: keep Bob only; an empty list removes the role's staff
        Ok(promo.AddUpdateStaffComm(1, 0, 2, 2, "2,x", c))
        ' Only Bob (2) is kept, and "x" is ignored.
        Assert.Equal({"2"}, Column(promo.GetCommissionStaff(1, "0", 2, c), "StaffID"))
        Ok(promo.AddUpdateStaffComm(1, 0, 2, 2, "", c))
        ' The empty list leaves commission 2 with no staff.
        Assert.Equal(0, promo.GetCommissionStaff(0, "0", 2, c).Rows.Count)
        ' Any other category: all active staff
        Ok(promo.AddUpdateStaffComm(0, 0, 3, 0, "", c))
        ' All four active staff are attached.
        Assert.Equal({"1", "2", "3", "5"}, Sorted(promo.GetCommissionStaff(0, "0", 3, c), "StaffID"))
        ' The filter "2" narrows the list to staff 2, Bob.
        Assert.Equal({"Bob"}, Column(promo.GetCommissionStaff(1, "2", 3, c), "StaffFirstName"))
        Assert.Equal({"3"}, Column(promo.GetStaffData(2, -1, c), "StaffID"))
    End Sub

    ''' <summary>
    ''' Fixes every field but start and end; "1,5" reads back as 15, not 1.5, because the comma is
    ''' dropped, and the non-numeric CommExtra "x" reads back as 0.
    ''' </summary>
    Private Function Tier(action As String, id As Integer, start As String, finish As String) As String
        Return promo.AUDCommLevel(action, id, 1, New FakeRequest("CommissionID", "1", "CommLevelStart", start, "CommLevelEnd", finish, "CommLevelPercent", "3",
                                                               "CommExtraAOrP", "0", "CommLevelOverPercent", "1,5", "CommExtra", "x"), c)
    End Function

    ''' <summary>
    ''' Tiers of one commission are added, one end is moved and two tiers are deleted, and after
    ''' each change every tier starts where the one before it ends.
    ''' </summary>
    <Fact>
    Public Sub CommissionTiers_StayContinuous()
        ' "1,000" is read as 1000, which matches the next tier's start.
        Ok(Tier("Add", 0, "0", "1,000"))
        Ok(Tier("Add", 0, "1000", "5000"))
        Ok(Tier("Add", 0, "5000", "10000"))
        ' Moving tier 1's end to 2000.5 also moves tier 2's start to 2000.50.
        Ok(Tier("Update", 1, "0", "2000.5"))
        Assert.Equal({"0.00:2000.50:15.00:0.00", "2000.50:5000.00:15.00:0.00", "5000.00:10000.00:15.00:0.00"}, Column(promo.CommLevel(0, 1, c), "CommLevelStart", "CommLevelEnd", "CommLevelOverPercent", "CommExtra"))
        ' MaxCommLevel with 2 returns the 5000-10000 tier.
        Assert.Equal({"5000.00:10000.00"}, Column(promo.MaxCommLevel(2, 1, c), "CommLevelStart", "CommLevelEnd"))
        Ok(Tier("Delete", 2, "", ""))
        ' Deleting tier 2 leaves tier 3 starting at 2000.50, where tier 1 ends.
        Assert.Equal({"1:0.00", "3:2000.50"}, Column(promo.CommLevel(0, 1, c), "CommLevelID", "CommLevelStart"))
        Ok(Tier("Delete", 1, "", ""))
        ' Deleting tier 1 moves tier 3's start down to 0.
        Assert.Equal({"3:0.00"}, Column(promo.CommLevel(0, 1, c), "CommLevelID", "CommLevelStart"))
        Assert.Equal("Invalid input", Tier("Add", 0, "", "100"))
    End Sub

    ' Paid bill 1 (bill staff 5): 2 Burgers 100 by staff 1 and 3 at 15:00, Cola 50 by 1, Pizza 200 by 1, Burger 50 by 3 at 10:00.
    ' Commissions: 1 per product from 14:00 (staff 1, 3), 2 flat (staff 1), 3 tiers (staff 1), 4 flat for the bill's staff.
    Private Sub SeedSales(session As String)
        SeedProducts()
        SeedStaff()
        ' Staff 3's MinPerDay of 25 is what later produces a compensation row.
        db.Execute("UPDATE Staffs SET MinPerDay=25 WHERE StaffID=3")
        ' Items counts only lines from 14:00, so staff 3's 10:00 Burger line falls outside it.
        AddCommission("Items", 2, 0, 1, "'2000-01-01 14:00:00'")
        AddCommission("Flat", 1, 5)
        AddCommission("Tiers", 3, 0)
        AddCommission("Bill", 1, 5, 0)
        db.Execute("INSERT INTO CommissionStaff (CommissionID, StaffID) VALUES (1, 1), (1, 3), (2, 1), (3, 1), (4, 5)")
        ' Commission 1 pays an amount of 10 per Burger (AmountOrPercent 1) and 10 percent on Cola;
        ' the other rows only name the products each commission covers.
        db.Execute("INSERT INTO CommissionProducts (CommissionID, ProductID, CommAmount, CommPercent, AmountOrPercent) VALUES (1, 1, 10, 0, 1), (1, 3, 0, 10, 0), (2, 1, 0, 0, 0), (2, 2, 0, 0, 0), (3, 1, 0, 0, 0), (3, 2, 0, 0, 0), (3, 3, 0, 0, 0), (4, 1, 0, 0, 0), (4, 2, 0, 0, 0), (4, 3, 0, 0, 0)")
        ' Ten percent of Cola's 50 is 5, so 8 is the value expected for Cola once this minimum
        ' applies.
        db.Execute("INSERT INTO CommissionMinimum (ProductID, MinimumAmount) VALUES (3, 8)")
        ' Staff 1's 350 falls in the 250-1000 tier: 5 percent plus an extra 2 percent gives 17.5 +
        ' 7 = 24.5.
        db.Execute("INSERT INTO CommissionLevels (CommissionID, CommLevelStart, CommLevelEnd, CommLevelPercent, CommExtra, CommExtraAOrP) VALUES (3, 0, 250, 3, 0, 0), (3, 250, 1000, 5, 2, 1)")
        ' Only bill 1 is paid with a receipt; bill 2, with status 1 and ReceiptID 0, holds a 100
        ' Burger that appears in no expected total.
        db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, ReceiptID, TransactionStatusID, SaleDate, CommStaffID, DocType) VALUES (1, 1, 1, 1, 2, '2024-03-05', 5, 0), (2, 1, 1, 0, 1, '2024-03-05', 5, 0)")
        db.Execute("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES (1, 1, 1, 1, 2), (2, 1, 1, 3, 1), (3, 1, 1, 2, 1), (4, 1, 1, 1, 1), (1, 2, 1, 1, 1)")
        db.Execute("INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, SalePrice) VALUES (1, 1, 1, 100), (2, 1, 1, 50), (3, 1, 1, 200), (4, 1, 1, 50), (1, 2, 1, 100)")
        ' Order detail 1 names both staff 1 and 3, and each gets 10 for its two Burgers under
        ' commission 1.
        db.Execute("INSERT INTO OrderStaffDetail (OrderDetailID, TransactionID, ComputerID, StaffID, StartTime) VALUES (1, 1, 1, 1, '2024-03-05 15:00'), (1, 1, 1, 3, '2024-03-05 15:00'), (2, 1, 1, 1, '2024-03-05 15:30'), (3, 1, 1, 1, '2024-03-05 16:00'), (4, 1, 1, 3, '2024-03-05 10:00'), (1, 2, 1, 1, NULL)")
        BuildReport(session)
    End Sub

    ''' <summary>
    ''' Clears the session, generates sales lines for March 2024, summarises commissions 1 to 4 (the
    ''' third argument is true only for 1), then adds compensation last, since staff 3's 15 is 25
    ''' minus the 10 the summaries give.
    ''' </summary>
    Private Sub BuildReport(session As String)
        Assert.True(promo.ClearCommReports(session, c))
        Assert.True(promo.GenCommReports(session, False, True, 0, 0, "0", "", "", "'2024-03-01'", "'2024-03-31'", "1", 0, c))
        For id As Integer = 1 To 4
            Assert.True(promo.GenCommSummary(session, id, id = 1, False, 0, 0, "", c))
        Next
        Assert.True(promo.GenCommCompensate(session, c))
    End Sub

    ''' <summary>
    ''' Summaries are built for sessions S1, S2 and S3, compared with each other, and cleared at the
    ''' end.
    ''' </summary>
    <Fact>
    Public Sub CommissionReport_BuildsPerSession()
        ' Afternoon time limits hold under a 12-hour culture
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            SeedSales("S1")
        Finally
            ' Restoring in Finally keeps the en-US culture to seeding alone, even when seeding
            ' throws.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Adding 0e0 turns the DECIMAL values into doubles, so 150.0000 reads as 150 and 24.5000
        ' as 24.5 in the expected strings.
        Dim summary As String = "SELECT CONCAT_WS(':', CommissionID, StaffID, SubTotalSale + 0e0, CommValue + 0e0) FROM CommSummary WHERE SessionID='{0}' ORDER BY CommissionID, StaffID"
        ' Compensation for staff 3: 25 - 10
        Dim expected As String() = {"0:3:0:15", "1:1:150:18", "1:3:100:10", "2:1:300:15", "3:1:350:24.5", "4:5:400:20"}
        ' Rows are commission:staff:sales:value; for example, commission 2 gives staff 1 5 percent
        ' of Burger 100 plus Pizza 200 = 15, and commission 4 gives bill staff 5 5 percent of the
        ' whole 400 bill = 20.
        Assert.Equal(expected, Q(String.Format(summary, "S1")))
        BuildReport("S2")
        Assert.Equal(expected, Q(String.Format(summary, "S2")))
        ' Building S2 leaves the rows of S1 as they were.
        Assert.Equal(expected, Q(String.Format(summary, "S1")))
        ' A commission id with no definition makes GenCommSummary return False.
        Assert.False(promo.GenCommSummary("S1", 99, True, False, 0, 0, "", c))
        ' A tiered commission with no levels gives no row
        db.Execute("DELETE FROM CommissionLevels")
        BuildReport("S3")
        Assert.Equal(expected.Where(Function(x) Not x.StartsWith("3:")).ToArray(), Q(String.Format(summary, "S3")))
        Ok(promo.ClearTempComm(c))
        ' ClearTempComm removes the rows of every session from both tables, not only one
        ' session's.
        Assert.Empty(Q("SELECT StaffID FROM CommReports UNION ALL SELECT StaffID FROM CommSummary"))
    End Sub

    ''' <summary>
    ''' Turns HTML into text: each cell ends with "|", each row with "/", and all other tags are
    ''' removed, so &lt;tr&gt;&lt;td&gt;a&lt;/td&gt;&lt;td&gt;b&lt;/td&gt;&lt;/tr&gt; becomes
    ''' "a|b|/".
    ''' </summary>
    Private Shared Function Cells(html As String) As String
        Return Text.RegularExpressions.Regex.Replace(html.Replace("</td>", "|").Replace("</tr>", "/"), "<[^>]+>", "")
    End Function

    ''' <summary>
    ''' The readers and the HTML text builders are checked against the S1 report built from the
    ''' seeded sales.
    ''' </summary>
    <Fact>
    Public Sub CommissionReport_ReadAndRender()
        ' Tables of the same names that another session is filling are left alone
        Dim scratch As String() = {"DummySaleReportForComm0", "DummySaleReportForComm", "DummySaleReportForSaleComm", "DummySaleReportForComm1", "CommItem_Temp"}
        For Each name As String In scratch
            ' Each scratch table gets a column and a row unlike the report's, so overwriting or
            ' dropping it would change the final check.
            db.Execute("CREATE TABLE " & name & " (Other int); INSERT INTO " & name & " VALUES (7)")
        Next
        SeedSales("S1")
        Dim sums, commissions As DataTable
        Assert.Equal({"1", "3", "5"}, Column(promo.FinalCommReports(sums, commissions, "S1", c), "StaffID"))
        ' The sums add up all staff of a commission, so commission 1 is 18 + 10 = 28.
        Assert.Equal({"0:15.0000", "1:28.0000", "2:15.0000", "3:24.5000", "4:20.0000"}, Column(sums, "CommissionID", "TotalCommValue"))
        Assert.Equal({"Items", "Compensate Amount"}, Column(promo.CommStaffSummary("S1", 3, c), "CommissionName"))
        Assert.Equal({"0", "1"}, Sorted(promo.CommStaffData("S1", 3, 0, c), "CommissionID"))
        Assert.Equal({"15.0000"}, Column(promo.CommCompensate(3, "S1", c), "CompensateAmount"))
        Assert.Equal({"1:1", "1:3"}, Sorted(promo.ChkCommItem(0, c), "CommissionID", "StaffID"))
        ' Under commission 1, staff 1's products are Burger and Cola; Pizza is not part of that
        ' commission.
        Assert.Equal({"Burger", "Cola"}, Column(promo.CommLevelDetails(1, "S1", 1, 1, c), "ProductName"))
        ' Burger shows 5 with 2 units, which makes staff 1's 10, and Cola shows the minimum 8.
        Assert.Equal({"Burger:5.0000:2", "Cola:8.0000:1"}, Column(promo.CommItemDetails("S1", 1, 1, c), "ProductName", "CommValue", "TotalAmount"))
        Assert.Equal("300.00|5.00%|15.00|/", Cells(promo.CommDetailText("S1", 1, 2, "1", 300, 5, "THB", 0, 3, 2024, c)))
        ' The per-product text gives each product's sale, quantity and commission with currency,
        ' and a total of 10 + 8 = 18.
        Assert.Equal("Cola|50.00|1.00|8.00 THB|1|8.00|/Burger|100.00|2.00|10.00 THB|2|10.00|/Total|18.00|/", Cells(promo.CommDetailText("S1", 2, 1, "1", 0, 0, "THB", 0, 3, 2024, c)))
        ' The tier text writes out the formula for the 350 sale: 17.5 + 0 + 7 = 24.5.
        Assert.Equal("350.00|5.00%|0.00%|2.00%|24.50|/(350.00x5.00/100)+(0.00*(0.00/100))+(350.00x2.00/100) = 24.50|/", Cells(promo.CommDetailText("S1", 3, 3, "1", 350, 0, "THB", 0, 3, 2024, c)))
        ' Branch target: only this session's rows count
        BuildReport("S2")
        ' S2 is built so its rows sit beside S1's. S1's branch total of 1000 is above the 500
        ' target, so the above-target 4 percent applies; S2's 100 would fall below it.
        db.Execute("INSERT INTO CommissionBrachTotalTemp (CommissionID, ProductLevelID, SessionID, BranchTotalSale) VALUES (4, 1, 'S2', 100), (4, 1, 'S1', 1000)")
        db.Execute("INSERT INTO CommissionTarget (CommissionID, ProductLevelID, TargetMonth, TargetYear, TargetAmount, AboveTargetPercent, BelowTargetPercent) VALUES (4, 1, 3, 2024, 500, 4, 1)")
        ' Each product line is 4 percent of its sale (150 gives 6, 200 gives 8, 50 gives 2), and
        ' the 400 summary gives 16.
        Assert.Equal("Shop 1|Burger|3.00|150.00|4.00%|1|6.00|/&nbsp;|Pizza|1.00|200.00|4.00%|1|8.00|/&nbsp;|Cola|1.00|50.00|4.00%|1|2.00|/" &
                     "Summary for Shop 1|Target = 500.00: Total Sale = 1,000.00|5.00|400.00|4.00%|&nbsp;|16.00|/", Cells(promo.CommDetailText("S1", 4, 4, "5", 0, 0, "", 0, 3, 2024, c)))
        ' Month 4 has no CommissionTarget row.
        Assert.EndsWith("Targeting is not set.|/", Cells(promo.CommDetailText("S1", 4, 4, "5", 0, 0, "", 0, 4, 2024, c)))
        ' Products outside the commissions; none staged for the staff
        Dim total As Double
        ' The Burger lines, 3 units for 150, are listed with 0 commission, and the ByRef total
        ' receives their 150.
        Assert.Equal("Burger|150.00|3.00|0.00|0.00|/Total|150.00|-|0.00|0.00|/", Cells(promo.NoCommText("2", "S1", "3", 0, total, c)))
        Assert.Equal(150, total)
        ' Each scratch table still holds only its own row, 7.
        Assert.All(scratch, Sub(name) Assert.Equal({"7"}, Q("SELECT Other FROM " & name)))
    End Sub

    ''' <summary>
    ''' Discount buttons are added once per value, and duplicates and bad values are refused with
    ''' messages; buttons are then moved, one is deleted and the order is renumbered.
    ''' </summary>
    <Fact>
    Public Sub DiscountButtons_AddOnceMoveAndDelete()
        For Each button As String() In {({"1", "10", ""}), ({"2", "25.5", ""}), ({"3", "M01", ""}), ({"5", "Coupon A", "CA"}), ({"6", "Voucher B", "VB"})}
            Ok(promo.AddDiscountButton(CInt(button(0)), button(1), button(2), c))
        Next
        For Each button As String() In {({"3", "M01", "member"}), ({"4", "M01", "staff"}), ({"5", "Coupon A", "coupon"}), ({"6", "Voucher B", "voucher"})}
            ' Member and staff buttons share the value M01, so a staff button with M01 is refused
            ' like a second member one; coupon and voucher buttons are refused by name even with a
            ' different code.
            Assert.Equal("Selected " & button(2) & " promotion already exists", promo.AddDiscountButton(CInt(button(0)), button(1), "X", c))
        Next
        ' Type 1 is a percent, so 150 is out of range, and type 2 needs a numeric value.
        Assert.Equal("Percent discount value must be the number between 0 and 100", promo.AddDiscountButton(1, "150", "", c))
        Assert.Equal("Discount value must be numeric number", promo.AddDiscountButton(2, "abc", "", c))
        Assert.Equal("No Data", promo.AddDiscountButton(7, "1", "", c))
        Assert.Equal({"2:Discount 10.00 %", "4:Discount Amunt 25.50 ", "6:Member: M01", "8:Coupon: Coupon A", "10:Voucher: Voucher B"}, Column(promo.DiscountButton(c), "DiscountName"))
        ' Starting from IDs 1 to 5 in the order they were added, "Up" on 5 gives 1,2,3,5,4, "Down"
        ' on 1 gives 2,1,3,5,4, and "1" on 3 gives 3,2,1,5,4.
        Assert.True(promo.OrderingButton("DiscountButton", 5, "Up", c))
        Assert.True(promo.OrderingButton("DiscountButton", 1, "Down", c))
        Assert.True(promo.OrderingButton("DiscountButton", 3, "1", c))
        Assert.Equal({"3", "2", "1", "5", "4"}, Column(promo.DiscountButton(c), "ID"))
        Assert.True(promo.DelDiscountButton(1, c))
        Assert.True(promo.ReOrderingButton("DiscountButton", c))
        ' After 1 is deleted, renumbering keeps member 3, amount 2, voucher 5 and coupon 4 in that
        ' order.
        Assert.Equal({"2:Member: M01", "4:Discount Amunt 25.50 ", "6:Voucher: Voucher B", "8:Coupon: Coupon A"}, Column(promo.DiscountButton(c), "DiscountName"))
    End Sub

    ''' <summary>
    ''' Service report lines of the paid bill are read with member, staff and document-header
    ''' filters, then read again from per-shop copy tables.
    ''' </summary>
    <Fact>
    Public Sub ServiceReport_PaidLinesWithMemberAndDocument()
        SeedSales("S1")
        ' The header depends on the language: language 1 in the first call gives INV, and language
        ' 2 in the second gives FAC.
        db.Execute("INSERT INTO DocumentType (DocumentTypeID, LangID, DocumentTypeHeader) VALUES (0, 1, 'INV'), (0, 2, 'FAC')")
        db.Execute("INSERT INTO Members (MemberID, MemberFirstName, MemberLastName) VALUES (1, 'Mia', 'Moe')")
        db.Execute("UPDATE OrderTransaction a, OrderDetail b SET MemberDiscountID=1, StaffID=3, ProductSetType=3 WHERE OrderDetailID=4")
        ' The filters "Mi" and "Mo" match Mia Moe, and only the four lines of paid bill 1 appear,
        ' not the line of unpaid bill 2.
        Assert.Equal({"Burger:INV:Mia Moe", "Burger:INV:Mia Moe", "Cola:INV:Mia Moe", "Pizza:INV:Mia Moe"},
                     Sorted(promo.ServiceReports("Mi", "Mo", True, False, False, False, True, 3, 2024, "", "", 1, 1, c), "ProductName", "DocumentTypeHeader", "MemberFullName"))
        ' Only Cy's line, the 50 Burger, is returned.
        Assert.Equal({"Cy:50.0000:FAC"}, Column(promo.ServiceReports("", "", False, True, False, False, False, 0, 0, "'2024-03-01'", "'2024-03-31'", 0, 2, c), "StaffFirstName", "SalePrice", "DocumentTypeHeader"))
        ' Per-shop copy tables
        db.Execute("UPDATE Property SET ImportDataToCopyTable=1 WHERE ID=1")
        For Each table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail"}
            ' The copies hold bill 1 and, of its lines, only order detail 2, the Cola.
            db.Execute("CREATE TABLE " & table & "0001 SELECT * FROM " & table & " WHERE TransactionID=1" & If(table = "OrderTransaction", "", " AND OrderDetailID=2"))
        Next
        ' With ImportDataToCopyTable set, the report reads the copies, so only Cola is listed.
        Assert.Equal({"Cola"}, Column(promo.ServiceReports("", "", False, False, False, False, True, 0, 0, "", "", 1, 1, c), "ProductName"))
    End Sub
End Class
