Imports System.Web.UI.WebControls

Public Class PromotionsTests
    Private ReadOnly promo As New CPromotions

    Private Shared Function Ids(table As DataTable, column As String) As String()
        Return table.AsEnumerable().Select(Function(r) r(column).ToString()).ToArray()
    End Function

    Private Function AddPromo(db As TestDatabase, id As Integer, name As String, fromDate As String) As String
        Return promo.AddUpdatePromo(1, id, name, fromDate, "NULL", "'10:00:00'", "NULL", "5", "0", "1,7", "", 0, 1, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, db.Connection)
    End Function

    <Fact>
    Public Sub PriceGroupPromotions_AddUpdateActivateDelete()
        Using db As New TestDatabase
            Assert.Equal("Success", AddPromo(db, 0, "Happy hour", "'2024-01-01'"))
            Assert.Equal("Success", promo.AddUpdatePromo(1, 0, "Lunch", "NULL", "NULL", "NULL", "NULL", "0", "20", "", "", 0, 0, 1, 1, "NOW()", "NOW()", 0, 0, "", 0, 0, 1, db.Connection))
            Assert.Equal({"Happy hour", "Lunch"}, Ids(promo.GetPromotionInfo(-1, -1, "", db.Connection), "PromotionPriceName"))
            Assert.Equal("Success", AddPromo(db, 1, "O'Brien hour", "'2024-02-01'"))
            Assert.Equal("Success", promo.ActivatePromo(2, 1, db.Connection))
            Assert.Equal({"O'Brien hour", "Lunch"}, Ids(promo.GetPromotionInfo(-1, 1, "", db.Connection), "PromotionPriceName"))
            Dim row As DataRow = promo.PromotionData(1, db.Connection).Rows(0)
            Assert.Equal("1,7", row("WeeklyString"))
            Assert.True(IsDBNull(row("MonthlyString")))
            Assert.Equal(1, CInt(promo.PromotionData(2, db.Connection).Rows(0)("CalculateVATWhenFreeBill")))
            db.Execute("INSERT INTO PromotionDiscount VALUES (1, 5)")
            Assert.Equal("Success", promo.DelPromo(1, db.Connection))
            Assert.Equal({"Lunch"}, Ids(promo.GetPromotionInfo(-1, -1, "", db.Connection), "PromotionPriceName"))
            Assert.Equal(0, db.Query("SELECT * FROM PromotionDiscount").Rows.Count)
            Assert.Equal(2, promo.PromotionData(0, db.Connection).Rows.Count)
            ' A bad literal returns the SQL text
            Assert.StartsWith("INSERT INTO PromotionPriceGroup", AddPromo(db, 0, "Bad", "NoSuchDate"))
        End Using
    End Sub

    Private Shared Function Checks(ParamArray items() As String) As CheckBoxList
        ' "v" is an item, "v*" a selected item
        Dim list As New CheckBoxList
        For Each item As String In items
            list.Items.Add(New ListItem(item.TrimEnd("*"c), item.TrimEnd("*"c)) With {.Selected = item.EndsWith("*")})
        Next
        Return list
    End Function

    <Fact>
    Public Sub DiscountRule_LinksGroupsAndKeepsBonusForRedeem()
        Using db As New TestDatabase
            AddPromo(db, 0, "P", "NULL")
            Dim unit As RadioButtonList = New RadioButtonList
            unit.Items.Add(New ListItem("%", "1") With {.Selected = True})
            unit.Items.Add(New ListItem("amount", "2"))
            db.Execute("INSERT INTO PromotionBonusProduct (PriceGroupID, ProductID) VALUES (1, 9)")
            db.Execute("INSERT INTO PromotionProducts (PriceGroupID, ProductID) VALUES (1, 9)")
            ' Member groups, percent discount
            Assert.True(promo.PromoPriceUpdate(1, 1, True, False, False, False, "12.5", "0", "100", Nothing, Nothing, "", "", Checks("1*", "2", "3*"), Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.Equal({"1", "3"}, Ids(promo.GetSelGroup(1, db.Connection), "LinkID"))
            Dim row As DataRow = promo.PromotionData(1, db.Connection).Rows(0)
            Assert.Equal({12.5D, 0D, 100D}, {CDec(row("PercentDiscount")), CDec(row("DiscountAmount")), CDec(row("OverPrice"))})
            Assert.Equal(0, db.Query("SELECT * FROM PromotionBonusProduct").Rows.Count)
            Assert.Equal(0, db.Query("SELECT * FROM PromotionProducts").Rows.Count)
            ' Staff groups, redeem: every 3 products, bonus product at 50 %
            db.Execute("INSERT INTO PromotionBonusProduct (PriceGroupID, ProductID) VALUES (1, 9)")
            Assert.True(promo.PromoPriceUpdate(1, 3, False, False, True, False, "", "", "", Nothing, Nothing, "", "", Nothing, Checks("4*", "5*"),
                True, False, False, False, True, False, False, True, "3", "", "", "", "", Nothing, "1", "50", unit, db.Connection))
            row = promo.PromotionData(1, db.Connection).Rows(0)
            Assert.Equal({3D, 3D, 1D, 50D}, {CDec(row("AmountType")), CDec(row("ProductAmount")), CDec(row("BonusProductAmount")), CDec(row("BonusProductDiscountPercent"))})
            Assert.Equal({"4", "5"}, Ids(promo.GetSelGroup(1, db.Connection), "LinkID"))
            Assert.Equal(1, db.Query("SELECT * FROM PromotionBonusProduct").Rows.Count)
            ' No links (type 2), each product: PromotionDiscount goes, links stay
            db.Execute("INSERT INTO PromotionDiscount VALUES (1, 9)")
            Assert.True(promo.PromoPriceUpdate(1, 2, False, False, False, True, "", "", "0", Nothing, Nothing, "", "", Nothing, Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.Equal(100, CInt(promo.PromotionData(1, db.Connection).Rows(0)("AmountType")))
            Assert.Equal(0, db.Query("SELECT * FROM PromotionDiscount").Rows.Count)
            Assert.Equal(2, promo.GetSelGroup(1, db.Connection).Rows.Count)
            ' Voucher types
            db.Execute("INSERT INTO VoucherDetail (VoucherTypeID, VoucherTypeName, TypeID, Activated) VALUES (7, 'B', 5, 1), (8, 'A', 5, 1), (9, 'C', 4, 1), (10, 'D', 5, 0)")
            Assert.Equal({"8", "7"}, Ids(promo.CVDataPromo(5, db.Connection), "VoucherTypeID"))
            Assert.True(promo.PromoPriceUpdate(1, 5, False, False, False, False, "", "", "0", Nothing, Checks("7*", "8"), "", "30", Nothing, Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.Equal(30D, CDec(promo.PromotionData(1, db.Connection).Rows(0)("DiscountAmount")))
            Assert.Equal({"7"}, Ids(promo.GetSelGroup(1, db.Connection), "LinkID"))
            ' A bad number, no rule chosen or no promotion: False, nothing changed
            Assert.False(promo.PromoPriceUpdate(1, 1, True, False, False, False, "abc", "0", "0", Nothing, Nothing, "", "", Checks(), Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.False(promo.PromoPriceUpdate(1, 1, False, False, False, False, "1", "0", "0", Nothing, Nothing, "", "", Checks(), Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.False(promo.PromoPriceUpdate(0, 1, True, False, False, False, "1", "0", "0", Nothing, Nothing, "", "", Checks(), Nothing,
                False, False, False, False, False, False, False, False, "", "", "", "", "", Nothing, "", "", Nothing, db.Connection))
            Assert.Equal({"7"}, Ids(promo.GetSelGroup(1, db.Connection), "LinkID"))
            Assert.Equal(0, promo.GetSelGroup(0, db.Connection).Rows.Count)
        End Using
    End Sub

    ' Level 1 > groups 1, 2 > depts 1 (group 1), 2 (group 2) > products 1, 2 (dept 1), 3 (dept 2); 4 is a ProductSet 2, 5 deleted
    Private Shared Sub SeedProducts(db As TestDatabase)
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName) VALUES (1, 'S1', 'Shop 1'), (2, 'S2', 'Shop 2')")
        db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (1, '1', 'Food', 1), (2, '2', 'Drinks', 1)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductDeptCode, ProductDeptName, ProductGroupID) VALUES (1, '1', 'Mains', 1), (2, '2', 'Soft', 2)")
        db.Execute("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID, ProductSet, Deleted) VALUES (1, '10', 'Burger', 1, 0, 0), (2, '9', 'Pizza', 1, 1, 0), (3, '11', 'Cola', 2, 0, 0), (4, '12', 'Set', 1, 2, 0), (5, '13', 'Old', 1, 0, 1)")
    End Sub

    <Fact>
    Public Sub ProductValues_SaveFromFormAndShowInTree()
        Using db As New TestDatabase
            SeedProducts(db)
            ' Commission 1 by dept: dept 1 an amount of 10, dept 2 5 percent; bad keys are skipped
            Dim form As New FakeRequest("ID_1", "10", "APID1", "1", "ID_2", "5", "APID2", "0", "ID_x", "3", "ID_3", "abc", "APID3", "1")
            Assert.Equal("Success", promo.AddUpdateCommProduct(0, 0, 1, 2, form, db.Connection))
            Dim tree As DataTable = promo.CommProduct(1, 0, 0, 0, 1, db.Connection)
            Assert.Equal({"9", "10", "11"}, Ids(tree, "ProductCode"))
            Assert.Equal({"10.00", "10.00", "0.00"}, Ids(tree, "CommAmount"))
            Assert.Equal({"0.00", "0.00", "5.00"}, Ids(tree, "CommPercent"))
            Assert.Equal({"3"}, Ids(promo.CommProduct(1, 2, 0, 0, 1, db.Connection), "ProductID"))
            ' Saving again replaces; "0" only clears
            promo.AddUpdateCommProduct(0, 0, 1, 2, New FakeRequest("ID_1", "7", "APID1", "1", "ID_2", "0", "APID2", "0"), db.Connection)
            Assert.Equal({"1:7.00", "2:7.00"}, Ids(db.Query("SELECT CONCAT(ProductID, ':', CommAmount) AS x FROM CommissionProducts ORDER BY ProductID"), "x"))
            ' Promotion products by product, bonus products by group (ProductSet 0/1/3), reward points for all products
            promo.AddUpdateCommProduct(0, 100, 4, 3, New FakeRequest("ID_1", "2.5", "APID1", "0", "ID_3", "1", "APID3", "1"), db.Connection)
            Dim promoTree As DataTable = promo.PromoProduct(1, 0, 0, 0, 4, 0, db.Connection)
            Assert.Equal({"", "2.50", "0.00"}, Ids(promoTree, "DiscountPercent"))
            Assert.Equal({"", "0.00", "1.00"}, Ids(promoTree, "DiscountAmount"))
            promo.AddUpdateCommProduct(0, 6, 4, 1, New FakeRequest("ID_1", "50", "APID1", "0"), db.Connection)
            Assert.Equal({"9", "10"}, Ids(promo.PromoProduct(1, 1, 0, 0, 4, 6, db.Connection).Select("PriceGroupID IS NOT NULL").CopyToDataTable(), "ProductCode"))
            promo.AddUpdateCommProduct(0, 10, 3, 9, New FakeRequest("ID_0", "4", "APID0", "1"), db.Connection)
            Assert.Equal({"1:4.0000", "2:4.0000", "3:4.0000"}, Ids(db.Query("SELECT CONCAT(ProductID, ':', ProductPoints) AS x FROM RewardProducts WHERE RewardPointID=3 ORDER BY ProductID"), "x"))
        End Using
    End Sub

    <Fact>
    Public Sub LinkedProducts_NewProductJoinsPromotionsAndDetailsList()
        Using db As New TestDatabase
            SeedProducts(db)
            AddPromo(db, 0, "Each", "NULL")
            AddPromo(db, 0, "Bill", "NULL")
            AddPromo(db, 0, "Gone", "NULL")
            db.Execute("UPDATE PromotionPriceGroup SET AmountType=100 WHERE PriceGroupID=1")
            db.Execute("UPDATE PromotionPriceGroup SET Deleted=1 WHERE PriceGroupID=3")
            Assert.True(promo.PromoProduct(True, db.Connection))
            Assert.Equal({"2:5"}, Ids(db.Query("SELECT CONCAT(PriceGroupID, ':', ProductID) AS x FROM PromotionDiscount"), "x"))
            db.Execute("INSERT INTO PromotionDiscount VALUES (2, 1), (2, 3)")
            db.Execute("INSERT INTO PromotionProducts (PriceGroupID, ProductID, DiscountPercent) VALUES (1, 3, 5), (1, 1, 10)")
            Dim shops As DataTable = Nothing
            Dim list As DataTable = promo.PromotionDetails(shops, 1, 100, db.Connection)
            Assert.Equal({"Burger", "Cola"}, Ids(list, "ProductName"))
            Assert.Equal({"Food", "Drinks"}, Ids(list, "ProductGroupName"))
            list = promo.PromotionDetails(shops, 2, 2, db.Connection)
            Assert.Equal({"Burger", "Cola"}, Ids(list, "ProductName"))
            Assert.Equal({"10", "11"}, Ids(list, "ProductCode1"))
            Assert.Equal({"1:Shop 1"}, shops.AsEnumerable().Select(Function(r) r("ShopID").ToString() & ":" & r("ProductLevelName").ToString()).ToArray())
            ' A promotion with no linked products lists none
            Assert.Equal(0, promo.PromotionDetails(shops, 3, 2, db.Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PromotionsByProduct_UpdateFromFormAndPivot()
        Using db As New TestDatabase
            SeedProducts(db)
            AddPromo(db, 0, "Each", "NULL")
            AddPromo(db, 0, "Bill", "'2020-01-01'")
            AddPromo(db, 0, "Later", "'2999-01-01'")
            db.Execute("UPDATE PromotionPriceGroup SET AmountType=100 WHERE PriceGroupID=1")
            db.Execute("INSERT INTO PromotionDiscount VALUES (2, 2)")
            Dim form As New FakeRequest("Discount:1:1", "0.5", "Unit:1:1", "2", "Discount:1:2", "1,250.50", "Unit:1:2", "1", "Discount:x:1", "3",
                                        "PromoIDList", "0,2", "PIDList", "1,2,3", "DiscountInv:2", "1,3")
            Assert.Equal("Success", promo.PromoByProductUpdate(form, db.Connection))
            Assert.Equal({"1:0.0000:0.5000:0", "2:1250.5000:0.0000:1"}, Ids(db.Query("SELECT CONCAT_WS(':', ProductID, DiscountAmount, DiscountPercent, AmountOrPercent) AS x FROM PromotionProducts ORDER BY ProductID"), "x"))
            Assert.Equal({"1", "3"}, Ids(db.Query("SELECT ProductID FROM PromotionDiscount WHERE PriceGroupID=2 ORDER BY ProductID"), "ProductID"))

            Dim inv, products, promotions As DataTable
            Dim pivot As DataTable = promo.PromoByProduct(inv, products, promotions, "", "1", "", "", db.Connection)
            Assert.Equal({"Bill", "Each"}, Ids(promotions, "PromotionName"))
            Assert.Equal({"Burger", "Pizza", "Set"}, Ids(products, "ProductName"))
            Assert.Equal({"Each"}, Ids(pivot, "PromotionName"))
            Assert.Equal({"0.5000", "1250.5000"}, {pivot.Rows(0)("DiscountPercent1").ToString(), pivot.Rows(0)("DiscountAmount2").ToString()})
            Assert.Equal({"1"}, Ids(inv, "InvProductID1"))
            Assert.True(IsDBNull(inv.Rows(0)("InvProductID2")))
            ' Dept list, then product list; bad lists pick no products
            promo.PromoByProduct(inv, products, promotions, "", "0", "2", "1", db.Connection)
            Assert.Equal({"Cola"}, Ids(products, "ProductName"))
            promo.PromoByProduct(inv, products, promotions, "", "", "", "1,x", db.Connection)
            Assert.Equal(0, products.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PromotionGroups_AddRenameCountDelete()
        Using db As New TestDatabase
            db.Execute("INSERT INTO PromotionGroup (PromotionGroupID, PromotionGroupName) VALUES (0, '')")
            Assert.Equal("Success", promo.AddUpdatePromotionGroup(0, "Summer", db.Connection))
            Assert.Equal("Success", promo.AddUpdatePromotionGroup(0, "Winter", db.Connection))
            Assert.Equal("Success", promo.AddUpdatePromotionGroup(2, "Winter's", db.Connection))
            Assert.Equal("Success", promo.AddUpdatePromotionGroup(0, " ", db.Connection))
            AddPromo(db, 0, "A", "NULL")
            AddPromo(db, 0, "B", "NULL")
            AddPromo(db, 0, "C", "NULL")
            promo.DelPromo(3, db.Connection)
            Dim groups As DataTable = promo.PromotionGroup(0, db.Connection)
            Assert.Equal({"--- Please Select Promotion Group ---", "Summer", "Winter's"}, Ids(groups, "PromotionGroupName"))
            Assert.Equal({"0", "2", "0"}, Ids(groups, "totalRecord"))
            Assert.True(promo.DelPromotionGroup(1, db.Connection))
            Assert.Equal({"Winter's"}, Ids(promo.PromotionGroup(2, db.Connection), "PromotionGroupName"))
            Assert.Equal(0, promo.PromotionGroup(1, db.Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub VoucherCampaigns_OneRowPerVoucher()
        Using db As New TestDatabase
            Assert.Equal("Success", promo.AddUpdateCVPromo(0, 0, "Coupon", "CP", 0, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 3, 0, 4, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCVPromo(0, 0, "Cash", "CV", 1, "'2999-12-31'", 1, 1, "NOW()", "NOW()", 1, 0, 1, 1, 5, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCVPromo(0, 0, "Old cash", "OC", 1, "'2000-01-01'", 1, 1, "NOW()", "NOW()", 1, 0, 1, 1, 5, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCVPromo(1, 1, "", "", 0, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 2, 0, 4, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCVPromo(0, 1, "Coupon 10%", "CP", 0, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 0, 0, 4, db.Connection))
            Assert.Equal({"1", "2", "3", "4", "5"}, Ids(db.Query("SELECT VoucherID FROM Vouchers WHERE VoucherTypeID=1 ORDER BY VoucherID"), "VoucherID"))
            Dim info As DataTable = promo.GetCVPromoInfo(4, -1, -1, db.Connection)
            Assert.Equal({"Coupon 10%:5"}, info.AsEnumerable().Select(Function(r) r("VoucherTypeName").ToString() & ":" & r("totalAmount").ToString()).ToArray())
            Assert.Equal({"2", "3"}, Ids(promo.GetCVPromoInfo(5, -1, -1, db.Connection), "VoucherTypeID"))
            Assert.Equal({"CV"}, Ids(promo.GetCVPromo(-1, -1, "CV", db.Connection), "VoucherHeader"))
            Assert.Equal(5, promo.GetCVPromoDetails(-1, 1, "", -1, 0, db.Connection).Rows.Count)
            ' A reusable voucher counts its uses
            db.Execute("INSERT INTO PayByVoucher VALUES (1, 1, 2, 1), (2, 1, 2, 1)")
            Assert.Equal("2", promo.GetCVPromoDetails(-1, 2, "", -1, 0, db.Connection).Rows(0)("NumUse").ToString())
            Assert.Equal({"2", "3"}, Ids(promo.GetCVPromoInfo1(5, db.Connection), "VoucherTypeID"))
            Assert.Equal({"2"}, Ids(promo.GetCVPromoFront(5, db.Connection), "VoucherTypeID"))
            Assert.Equal(0, promo.GetCVPromoFront(3, db.Connection).Rows.Count)
            ' Delete vouchers; a list with no ID gives the error text
            Assert.Equal("Success", promo.ModifyVouchers(1, "4,5", db.Connection))
            Assert.Equal(3, promo.GetCVPromoDetails(-1, 1, "", -1, 0, db.Connection).Rows.Count)
            Assert.NotEqual("Success", promo.ModifyVouchers(1, "x", db.Connection))
            Assert.Equal("Success", promo.ModifyCV(1, 1, 0, db.Connection))
            Assert.Equal("0", promo.GetCVPromo(-1, 1, "", db.Connection).Rows(0)("Activated").ToString())
            Assert.Equal("Success", promo.ModifyCV(2, 1, 0, db.Connection))
            Assert.Equal(0, promo.GetCVPromoInfo(4, -1, -1, db.Connection).Rows.Count)
            Assert.Equal("3", db.Query("SELECT SUM(Used) AS n FROM Vouchers WHERE VoucherTypeID=1").Rows(0)("n").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub VoucherRanges_MergeMarkUsedAndCount()
        Using db As New TestDatabase
            Assert.Equal("Success", promo.AddUpdateCVPromo_New(0, 0, "Range", "RG", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 1, 10, 0, 5, db.Connection))
            For Each range As Integer() In {({21, 10}), ({8, 16}), ({35, 5}), ({31, 6}), ({38, 5})}
                Assert.Equal("Success", promo.AddMoreCV(1, range(0), range(1), db.Connection))
            Next
            Assert.Equal({"1-30", "31-42"}, Ids(db.Query("SELECT CONCAT(StartNo, '-', EndNo) AS x FROM VoucherRange ORDER BY StartNo"), "x"))
            Assert.Equal("Success", promo.ModifyVouchers_New(1, "3,5-6,99,x", db.Connection))
            Dim total, used As Integer
            promo.GetCVPromoRecord(total, used, 1, 0, db.Connection)
            Assert.Equal({42, 3}, {total, used})
            ' By numbers: only the missing ones are added
            Assert.Equal("Success", promo.AddUpdateCVPromo(0, 0, "Numbers", "NB", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 5, 3, 0, 5, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCVPromo(1, 2, "", "", 1, "NULL", 1, 1, "NOW()", "NOW()", 1, 0, 6, 3, 0, 5, db.Connection))
            Assert.Equal({"5", "6", "7", "8"}, Ids(db.Query("SELECT VoucherID FROM Vouchers WHERE VoucherTypeID=2 ORDER BY VoucherID"), "VoucherID"))
            Assert.Equal({"Range", "Numbers"}, Ids(promo.GetCVPromoInfo_New(5, -1, -1, db.Connection), "VoucherTypeName"))
            ' Uses come from paid bills
            db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ReceiptID, TransactionStatusID) VALUES (1, 1, 5, 2), (2, 1, 6, 2), (3, 1, 0, 2)")
            db.Execute("INSERT INTO PayByVoucher VALUES (1, 1, 1, 7), (2, 1, 1, 7), (3, 1, 1, 8), (2, 1, 1, 9)")
            Dim totals As DataTable = Nothing
            Assert.Equal("3", promo.ListCVTotalUseRecord(5, totals, db.Connection).Rows(0)("TotalNumberOfUse").ToString())
            Assert.Equal("42", totals.Rows(0)("TotalNumber").ToString())
            Dim ranges As DataTable = Nothing
            Dim uses As Integer
            Assert.Equal({"7:2", "9:1"}, promo.GetCVPromoDetails_New(ranges, uses, -1, 1, "", -1, 0, db.Connection).AsEnumerable().Select(Function(r) r("VoucherID").ToString() & ":" & r("NumUse").ToString()).ToArray())
            Assert.Equal({2, 3}, {ranges.Rows.Count, uses})
            Assert.Equal(0, promo.GetCVPromoDetails_New(ranges, uses, -1, 99, "", -1, 0, db.Connection).Rows.Count)
        End Using
    End Sub

    Private Function AddCommission(db As TestDatabase, name As String, typeID As Integer, basedOn As Integer, staffPercent As Integer, Optional staffType As Integer = 1) As String
        Return promo.AddUpdateCommission(0, name, "NULL", "NULL", "NULL", "NULL", "", "", 1, 1, 1, "NOW()", "NOW()", 0, typeID, basedOn, 0, staffPercent, staffType, db.Connection)
    End Function

    <Fact>
    Public Sub CommissionDefinitions_AddUpdateActivateDelete()
        Using db As New TestDatabase
            db.Execute("INSERT INTO CommissionType (TypeID, TypeName) VALUES (1, 'Flat'), (2, 'Per product')")
            Assert.Equal("Success", AddCommission(db, "Flat", 1, 0, 5))
            Assert.Equal("Success", promo.AddUpdateCommission(0, "Tiers", "'2024-01-01'", "'2024-12-31'", "'2000-01-01 14:00:00'", "NULL", "1,7", "", 0, 1, 1, "NOW()", "NOW()", 0, 3, 1, 0, 0, 0, db.Connection))
            Assert.Equal("Success", promo.AddUpdateCommission(1, "Flat's", "NULL", "NULL", "NULL", "NULL", "", "15", 1, 1, 2, "NOW()", "NOW()", 0, 1, 0, 0, 7, 1, db.Connection))
            Assert.Equal({"Flat's", "Tiers"}, Ids(promo.GetCommissionInfo(-1, -1, 0, "", db.Connection), "CommissionName"))
            Assert.Equal({"Tiers", "Flat's"}, Ids(promo.GetCommissionInfo(-1, -1, 0, "CommissionName DESC", db.Connection), "CommissionName"))
            Dim row As DataRow = promo.GetCommissionInfo(1, 1, 0, "", db.Connection).Rows(0)
            Assert.Equal({"7.0000", "15"}, {row("StaffPercent").ToString(), row("MonthlyString").ToString()})
            Assert.Equal("Success", promo.ActivateCommission(2, 1, db.Connection))
            Assert.Equal(2, promo.GetCommissionInfo(-1, 1, 0, "", db.Connection).Rows.Count)
            Assert.Equal("Success", promo.DelCommission(1, db.Connection))
            Assert.Equal({"Tiers"}, Ids(promo.GetCommissionInfo(-1, -1, 0, "", db.Connection), "CommissionName"))
            Assert.Equal({"Per product"}, Ids(promo.GetCommType(2, db.Connection), "TypeName"))
            Assert.Equal(2, promo.GetCommType(0, db.Connection).Rows.Count)
            Assert.StartsWith("UPDATE Commission", promo.AddUpdateCommission(2, "X", "NoSuchDate", "NULL", "NULL", "NULL", "", "", 1, 1, 1, "NOW()", "NOW()", 0, 1, 0, 0, 0, 1, db.Connection))
        End Using
    End Sub

    Private Shared Sub SeedStaff(db As TestDatabase)
        db.Execute("INSERT INTO StaffRole (StaffRoleID, StaffRoleName) VALUES (1, 'Chef'), (2, 'Waiter'), (3, 'Cashier')")
        db.Execute("INSERT INTO Staffs (StaffID, StaffRoleID, StaffFirstName, StaffLastName, Activated, MinPerDay) VALUES (1, 1, 'Ann', 'A', 1, 0), (2, 1, 'Bob', 'B', 1, 0), (3, 2, 'Cy', 'C', 1, 0), (4, 2, 'Di', 'D', 0, 0), (5, 3, 'Ed', 'E', 1, 0)")
    End Sub

    <Fact>
    Public Sub CommissionStaff_ByRoleAndByStaff()
        Using db As New TestDatabase
            SeedStaff(db)
            ' By roles: Chef and Waiter join with their active staff
            Assert.Equal("Success", promo.AddUpdateStaffComm(0, 0, 1, 1, "1,2", db.Connection))
            Assert.Equal({"1", "2", "3"}, Ids(promo.GetCommissionStaff(0, "0", 1, db.Connection), "StaffID"))
            ' Chef leaves, Cashier joins, Waiter stays
            Assert.Equal("Success", promo.AddUpdateStaffComm(0, 0, 1, 1, "2,3", db.Connection))
            Assert.Equal({"3", "5"}, Ids(promo.GetCommissionStaff(0, "0", 1, db.Connection), "StaffID").OrderBy(Function(x) x).ToArray())
            ' Staff of one role: keep Bob only; an empty list removes the role's staff
            Assert.Equal("Success", promo.AddUpdateStaffComm(1, 0, 2, 2, "2,x", db.Connection))
            Assert.Equal({"2"}, Ids(promo.GetCommissionStaff(1, "0", 2, db.Connection), "StaffID"))
            Assert.Equal("Success", promo.AddUpdateStaffComm(1, 0, 2, 2, "", db.Connection))
            Assert.Equal(0, promo.GetCommissionStaff(0, "0", 2, db.Connection).Rows.Count)
            ' Any other category: all active staff
            Assert.Equal("Success", promo.AddUpdateStaffComm(0, 0, 3, 0, "", db.Connection))
            Assert.Equal({"1", "2", "3", "5"}, Ids(promo.GetCommissionStaff(0, "0", 3, db.Connection), "StaffID").OrderBy(Function(x) x).ToArray())
            Assert.Equal({"Bob"}, Ids(promo.GetCommissionStaff(1, "2", 3, db.Connection), "StaffFirstName"))
            Assert.Equal({"3"}, Ids(promo.GetStaffData(2, -1, db.Connection), "StaffID"))
            Assert.Equal(4, promo.GetStaffData(-2, -1, db.Connection).Rows.Count)
        End Using
    End Sub

    Private Function Tier(db As TestDatabase, action As String, id As Integer, start As String, finish As String, Optional percent As String = "3") As String
        Return promo.AUDCommLevel(action, id, 1, New FakeRequest("CommissionID", "1", "CommLevelStart", start, "CommLevelEnd", finish, "CommLevelPercent", percent,
                                                               "CommExtraAOrP", "0", "CommLevelOverPercent", "1,5", "CommExtra", "x"), db.Connection)
    End Function

    <Fact>
    Public Sub CommissionTiers_StayContinuous()
        Using db As New TestDatabase
            Assert.Equal("Success", Tier(db, "Add", 0, "0", "1,000"))
            Assert.Equal("Success", Tier(db, "Add", 0, "1000", "5000", "5"))
            Assert.Equal("Success", Tier(db, "Add", 0, "5000", "10000", "7"))
            Assert.Equal("Success", Tier(db, "Update", 1, "0", "2000.5"))
            Assert.Equal({"0.00-2000.50", "2000.50-5000.00", "5000.00-10000.00"}, Ids(db.Query("SELECT CONCAT(CommLevelStart, '-', CommLevelEnd) AS x FROM CommissionLevels ORDER BY CommLevelStart"), "x"))
            Assert.Equal({"15.00", "0.00"}, {promo.CommLevel(1, 1, db.Connection).Rows(0)("CommLevelOverPercent").ToString(), promo.CommLevel(1, 1, db.Connection).Rows(0)("CommExtra").ToString()})
            Dim max As DataRow = promo.MaxCommLevel(2, 1, db.Connection).Rows(0)
            Assert.Equal({"5000.00", "10000.00"}, {max("CommLevelStart").ToString(), max("CommLevelEnd").ToString()})
            Assert.Equal(1, promo.MaxCommLevel(1, 1, db.Connection).Columns.Count)
            Assert.Equal("Success", Tier(db, "Delete", 2, "", ""))
            Assert.Equal({"0.00", "2000.50"}, Ids(promo.CommLevel(0, 1, db.Connection), "CommLevelStart"))
            Assert.Equal("Success", Tier(db, "Delete", 1, "", ""))
            Assert.Equal({"3:0.00"}, promo.CommLevel(0, 1, db.Connection).AsEnumerable().Select(Function(r) r("CommLevelID").ToString() & ":" & r("CommLevelStart").ToString()).ToArray())
            Assert.Equal("Invalid input", Tier(db, "Add", 0, "", "100"))
            Assert.Equal(1, promo.CommLevel(0, -2, db.Connection).Rows.Count)
        End Using
    End Sub

    ' Bill 1 (shop 1, paid, bill staff 5): line 1 two Burgers 100 served by staff 1 and 3 at 15:00, line 2 a Cola 50 by staff 1
    ' at 15:30, line 3 a Pizza 200 by staff 1, line 4 a Burger 50 by staff 3 at 10:00; bill 2 is unpaid. Commissions: 1 per product (Burger 10 each, Cola
    ' 10 % with minimum 8; staff 1, 3, from 14:00), 2 flat 5 % (staff 1; Burger, Pizza), 3 tiers (staff 1; all), 4 flat 5 %
    ' for the bill's staff (staff 5; all).
    Private Sub SeedSales(db As TestDatabase, session As String)
        SeedProducts(db)
        SeedStaff(db)
        db.Execute("UPDATE Staffs SET MinPerDay=25 WHERE StaffID=3")
        promo.AddUpdateCommission(0, "Items", "NULL", "NULL", "'2000-01-01 14:00:00'", "NULL", "", "", 1, 1, 1, "NOW()", "NOW()", 0, 2, 0, 0, 0, 1, db.Connection)
        AddCommission(db, "Flat", 1, 0, 5)
        AddCommission(db, "Tiers", 3, 0, 0)
        AddCommission(db, "Bill", 1, 0, 5, 0)
        db.Execute("INSERT INTO CommissionStaff VALUES (1, 1), (1, 3), (2, 1), (3, 1), (4, 5)")
        db.Execute("INSERT INTO CommissionProducts VALUES (1, 1, 10, 0, 1), (1, 3, 0, 10, 0), (2, 1, 0, 0, 0), (2, 2, 0, 0, 0), (3, 1, 0, 0, 0), (3, 2, 0, 0, 0), (3, 3, 0, 0, 0), (4, 1, 0, 0, 0), (4, 2, 0, 0, 0), (4, 3, 0, 0, 0)")
        db.Execute("INSERT INTO CommissionMinimum VALUES (3, 8)")
        db.Execute("INSERT INTO CommissionLevels (CommissionID, CommLevelStart, CommLevelEnd, CommLevelPercent, CommExtra, CommExtraAOrP) VALUES (3, 0, 250, 3, 0, 0), (3, 250, 1000, 5, 2, 1)")
        db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, ReceiptID, TransactionStatusID, SaleDate, CommStaffID) VALUES (1, 1, 1, 1, 2, '2024-03-05', 5), (2, 1, 1, 0, 1, '2024-03-05', 5)")
        db.Execute("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, StartTime) VALUES (1, 1, 1, 1, 2, '2024-03-05 15:00'), (2, 1, 1, 3, 1, '2024-03-05 15:30'), (3, 1, 1, 2, 1, '2024-03-05 16:00'), (4, 1, 1, 1, 1, '2024-03-05 10:00'), (1, 2, 1, 1, 1, NULL)")
        db.Execute("INSERT INTO OrderDiscountDetail VALUES (1, 1, 1, 100), (2, 1, 1, 50), (3, 1, 1, 200), (4, 1, 1, 50), (1, 2, 1, 100)")
        db.Execute("INSERT INTO OrderStaffDetail (OrderDetailID, TransactionID, ComputerID, StaffID, StartTime) VALUES (1, 1, 1, 1, '2024-03-05 15:00'), (1, 1, 1, 3, '2024-03-05 15:00'), (2, 1, 1, 1, '2024-03-05 15:30'), (3, 1, 1, 1, '2024-03-05 16:00'), (4, 1, 1, 3, '2024-03-05 10:00'), (1, 2, 1, 1, NULL)")
        BuildReport(db, session)
    End Sub

    Private Sub BuildReport(db As TestDatabase, session As String)
        Assert.True(promo.ClearCommReports(session, db.Connection))
        Assert.True(promo.GenCommReports(session, False, True, 0, 0, "0", "", "", "'2024-03-01'", "'2024-03-31'", "1", 0, db.Connection))
        For id As Integer = 1 To 4
            Assert.True(promo.GenCommSummary(session, id, id = 1, False, 0, 0, "", db.Connection))
        Next
        Assert.True(promo.GenCommCompensate(session, db.Connection))
    End Sub

    Private Shared Function Summary(db As TestDatabase, session As String) As String()
        Return Ids(db.Query("SELECT CONCAT_WS(':', CommissionID, StaffID, SubTotalSale + 0e0, CommValue + 0e0) AS x FROM CommSummary WHERE SessionID='" & session & "' ORDER BY CommissionID, StaffID"), "x")
    End Function

    <Fact>
    Public Sub CommissionReport_BuildsPerSession()
        Using db As New TestDatabase
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Try
                SeedSales(db, "S1")
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            ' Compensation for staff 3: 25 - 10
            Dim expected As String() = {"0:3:0:15", "1:1:150:18", "1:3:100:10", "2:1:300:15", "3:1:350:24.5", "4:5:400:20"}
            Assert.Equal(expected, Summary(db, "S1"))
            BuildReport(db, "S2")
            Assert.Equal(expected, Summary(db, "S2"))
            Assert.Equal(expected, Summary(db, "S1"))
            Assert.False(promo.GenCommSummary("S1", 99, True, False, 0, 0, "", db.Connection))
            Assert.Equal("Success", promo.ClearTempComm(db.Connection))
            Assert.Equal(0, db.Query("SELECT * FROM CommReports").Rows.Count + db.Query("SELECT * FROM CommSummary").Rows.Count)
        End Using
    End Sub

    Private Shared Function Cells(html As String) As String
        Return Text.RegularExpressions.Regex.Replace(html.Replace("</td>", "|").Replace("</tr>", "/"), "<[^>]+>", "")
    End Function

    <Fact>
    Public Sub CommissionReport_ReadAndRender()
        Using db As New TestDatabase
            SeedSales(db, "S1")
            Dim sums, commissions As DataTable
            Assert.Equal({"1", "3", "5"}, Ids(promo.FinalCommReports(sums, commissions, "S1", db.Connection), "StaffID"))
            Assert.Equal({"Items", "Flat", "Tiers", "Bill"}, Ids(commissions, "CommissionName"))
            Assert.Equal({"15.0000", "28.0000", "15.0000", "24.5000", "20.0000"}, Ids(sums, "TotalCommValue"))
            Assert.Equal({"Items", "Compensate Amount"}, Ids(promo.CommStaffSummary("S1", 3, db.Connection), "CommissionName"))
            Assert.Equal({"0", "1"}, Ids(promo.CommStaffData("S1", 3, 0, db.Connection), "CommissionID").OrderBy(Function(x) x).ToArray())
            Assert.Equal({"15.0000"}, Ids(promo.CommCompensate(3, "S1", db.Connection), "CompensateAmount"))
            Assert.Equal({"1:1", "1:3"}, promo.ChkCommItem(0, db.Connection).AsEnumerable().Select(Function(r) r("CommissionID").ToString() & ":" & r("StaffID").ToString()).OrderBy(Function(x) x).ToArray())
            Assert.Equal({"Burger", "Cola"}, Ids(promo.CommLevelDetails(1, "S1", 1, 1, db.Connection), "ProductName"))
            Assert.Equal({"5.0000:2", "8.0000:1"}, promo.CommItemDetails("S1", 1, 1, db.Connection).AsEnumerable().Select(Function(r) r("CommValue").ToString() & ":" & r("TotalAmount").ToString()).ToArray())
            Assert.Equal("300.00|5.00%|15.00|/", Cells(promo.CommDetailText("S1", 1, 2, "1", 300, 5, "THB", 0, 3, 2024, db.Connection)))
            Assert.Equal("Cola|50.00|1.00|8.00 THB|1|8.00|/Burger|100.00|2.00|10.00 THB|2|10.00|/Total|18.00|/", Cells(promo.CommDetailText("S1", 2, 1, "1", 0, 0, "THB", 0, 3, 2024, db.Connection)))
            Assert.Equal("350.00|5.00%|0.00%|2.00%|24.50|/(350.00x5.00/100)+(0.00*(0.00/100))+(350.00x2.00/100) = 24.50|/", Cells(promo.CommDetailText("S1", 3, 3, "1", 350, 0, "THB", 0, 3, 2024, db.Connection)))
            ' Branch target: only this session's rows count
            BuildReport(db, "S2")
            db.Execute("INSERT INTO CommissionBrachTotalTemp VALUES (4, 1, 'S2', 100), (4, 1, 'S1', 1000)")
            db.Execute("INSERT INTO CommissionTarget VALUES (4, 1, 3, 2024, 500, 4, 1)")
            Assert.Equal("Shop 1|Burger|3.00|150.00|4.00%|1|6.00|/&nbsp;|Pizza|1.00|200.00|4.00%|1|8.00|/&nbsp;|Cola|1.00|50.00|4.00%|1|2.00|/" &
                         "Summary for Shop 1|Target = 500.00: Total Sale = 1,000.00|5.00|400.00|4.00%|&nbsp;|16.00|/", Cells(promo.CommDetailText("S1", 4, 4, "5", 0, 0, "", 0, 3, 2024, db.Connection)))
            Assert.EndsWith("Targeting is not set.|/", Cells(promo.CommDetailText("S1", 4, 4, "5", 0, 0, "", 0, 4, 2024, db.Connection)))
            ' Products outside the commissions; none staged for the staff
            Dim total As Double
            Assert.Equal("Burger|150.00|3.00|0.00|0.00|/Total|150.00|-|0.00|0.00|/", Cells(promo.NoCommText("2", "S1", "3", 0, total, db.Connection)))
            Assert.Equal(150, total)
        End Using
    End Sub

    <Fact>
    Public Sub DiscountButtons_AddOnceMoveAndDelete()
        Using db As New TestDatabase
            Assert.Equal("Success", promo.AddDiscountButton(1, "10", "", db.Connection))
            Assert.Equal("Success", promo.AddDiscountButton(2, "25.5", "", db.Connection))
            Assert.Equal("Success", promo.AddDiscountButton(3, "M01", "", db.Connection))
            Assert.Equal("Success", promo.AddDiscountButton(5, "Coupon A", "CA", db.Connection))
            Assert.Equal("Success", promo.AddDiscountButton(6, "Voucher B", "VB", db.Connection))
            Assert.Equal("Selected member promotion already exists", promo.AddDiscountButton(3, "M01", "", db.Connection))
            Assert.Equal("Selected staff promotion already exists", promo.AddDiscountButton(4, "M01", "", db.Connection))
            Assert.Equal("Selected coupon promotion already exists", promo.AddDiscountButton(5, "Coupon A", "CA", db.Connection))
            Assert.Equal("Selected voucher promotion already exists", promo.AddDiscountButton(6, "Voucher B", "VB", db.Connection))
            Assert.Equal("Percent discount value must be the number between 0 and 100", promo.AddDiscountButton(1, "150", "", db.Connection))
            Assert.Equal("Discount value must be numeric number", promo.AddDiscountButton(2, "abc", "", db.Connection))
            Assert.Equal("No Data", promo.AddDiscountButton(7, "1", "", db.Connection))
            Assert.Equal({"2:Discount 10.00 %", "4:Discount Amunt 25.50 ", "6:Member: M01", "8:Coupon: Coupon A", "10:Voucher: Voucher B"}, Ids(promo.DiscountButton(db.Connection), "DiscountName"))
            Assert.True(promo.OrderingButton("DiscountButton", 5, "Up", db.Connection))
            Assert.True(promo.OrderingButton("DiscountButton", 1, "Down", db.Connection))
            Assert.True(promo.OrderingButton("DiscountButton", 3, "1", db.Connection))
            Assert.True(promo.OrderingButton("Other", 3, "Up", db.Connection))
            Assert.Equal({"3", "2", "1", "5", "4"}, Ids(promo.DiscountButton(db.Connection), "ID"))
            Assert.True(promo.DelDiscountButton(1, db.Connection))
            Assert.True(promo.ReOrderingButton("DiscountButton", db.Connection))
            Assert.Equal({"2:Member: M01", "4:Discount Amunt 25.50 ", "6:Voucher: Voucher B", "8:Coupon: Coupon A"}, Ids(promo.DiscountButton(db.Connection), "DiscountName"))
        End Using
    End Sub

    <Fact>
    Public Sub ServiceReport_PaidLinesWithMemberAndDocument()
        Using db As New TestDatabase
            SeedSales(db, "S1")
            db.Execute("INSERT INTO DocumentType (DocumentTypeID, LangID, DocumentTypeHeader) VALUES (0, 1, 'INV'), (0, 2, 'FAC')")
            db.Execute("INSERT INTO Members VALUES (1, 'Mia', 'Moe')")
            db.Execute("UPDATE OrderTransaction SET MemberDiscountID=1")
            db.Execute("UPDATE OrderDetail SET StaffID=3, ProductSetType=3 WHERE OrderDetailID=4")
            Dim report As DataTable = promo.ServiceReports("Mi", "Mo", True, False, False, False, True, 3, 2024, "", "", 1, 1, db.Connection)
            Assert.Equal({"Burger", "Burger", "Cola", "Pizza"}, Ids(report, "ProductName").OrderBy(Function(x) x).ToArray())
            Assert.Equal({"INV:Mia Moe"}, report.AsEnumerable().Select(Function(r) r("DocumentTypeHeader").ToString() & ":" & r("MemberFullName").ToString()).Distinct().ToArray())
            report = promo.ServiceReports("", "", False, True, False, False, False, 0, 0, "'2024-03-01'", "'2024-03-31'", 0, 2, db.Connection)
            Assert.Equal({"Cy:50.0000"}, report.AsEnumerable().Select(Function(r) r("StaffFirstName").ToString() & ":" & r("SalePrice").ToString()).ToArray())
            Assert.Equal(0, promo.ServiceReports("Zed", "", False, False, False, False, True, 0, 0, "", "", 0, 1, db.Connection).Rows.Count)
            ' Per-shop copy tables
            db.Execute("UPDATE Property SET ImportDataToCopyTable=1")
            For Each table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail"}
                db.Execute("CREATE TABLE " & table & "0001 SELECT * FROM " & table & " WHERE TransactionID=1 AND ComputerID=1" & If(table = "OrderTransaction", "", " AND OrderDetailID=2"))
            Next
            Assert.Equal({"Cola"}, Ids(promo.ServiceReports("", "", False, False, False, False, True, 0, 0, "", "", 1, 1, db.Connection), "ProductName"))
        End Using
    End Sub
End Class
