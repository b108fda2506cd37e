''' <summary>
''' Runs CMembers against a fresh TestDatabase in each fact: every test opens its own database in a
''' Using block, seeds rows through the shared helpers, calls CMembers with db.Connection, and
''' compares the returned tables, readers or status strings with values traced from the seed. Seed
''' supplies groups, shops, provinces and three members. SeedDynamic adds dynamic fields, options,
''' staff 7's search columns and chosen values, which only mean something once Seed's members exist.
''' SeedSales adds a shop with VAT, products, prices, staff and one bill for member 10. Tests that
''' read members call Seed first and layer the other helpers after it.
''' </summary>
Public Class MembersTests
    ' Groups 1 (system), 2 "Gold" and 3 "Silver"; shops 1 and 2; members 10 (Gold), 11 and 12 (Silver).
    Private Shared Sub Seed(db As TestDatabase)
        ' Group 3 is the highest ID here, which is why GetMaxMemberGroup later reports 3.
        db.Execute("INSERT INTO MemberGroup (MemberGroupID, MemberGroupName) VALUES (1,'System'),(2,'Gold'),(3,'Silver')")
        ' ProductLevelOrder runs against the IDs, so Shop B (order 1) sorts ahead of Shop A (order
        ' 2), and a Shop C added with order 3 sorts last.
        db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder) VALUES (1,'Shop A',2),(2,'Shop B',1)")
        ' Province names are keyed by ID and language, so searches run with language 1 give North
        ' for members 10 and 12 and South for member 11.
        db.Execute("INSERT INTO Provinces (ProvinceID, LangID, ProvinceName) VALUES (5,1,'North'),(6,1,'South')")
        ' Member 11 has code '9', so code order (9, 10, 12) differs from ID order. Member 11 also
        ' has a NULL expiry and UpdateDate, member 12 expired in 2020, and members 10 and 12 share
        ' the birth year 1990; the search tests rely on each of these.
        db.Execute("INSERT INTO Members (MemberID, MemberCode, MemberGroupID, MemberFirstName, MemberLastName, MemberMobile, MemberCity, MemberProvince, MemberGender, MemberBirthDay, InputDate, MemberExpiration, UpdateDate) VALUES " &
                   "(10,'10',2,'Ann','Lee','0811','Hilltown',5,1,'1990-03-05','2024-01-10','2030-01-01',NOW())," &
                   "(11,'9',3,'Bob','Lee','0822','Hilltown',6,2,'1985-07-20','2024-02-10',NULL,NULL)," &
                   "(12,'12',3,'Cid','Moe','0833','Seaside',5,1,'1990-11-11','2024-03-10','2020-01-01',NOW())")
    End Sub

    ' Checkbox field 1 "Hobby" (Golf 1, Chess 2) and menu field 2 "Size" (S 3, L 4); staff 7 searches by both.
    ' Member 10 likes Golf and Chess, size S; member 11 likes Golf and Chess, size L.
    Private Shared Sub SeedDynamic(db As TestDatabase)
        ' Hobby and Size use types 4 and 3, while 1, 2 and 5 serve the Note, Weight and Visit
        ' fields added in DynamicDataWithHistory.
        db.Execute("INSERT INTO UDDType (UDDTypeID, UDDTypeName) VALUES (1,'Text'),(2,'Number'),(3,'Menu'),(4,'Checkbox'),(5,'Date')")
        db.Execute("INSERT INTO UserDefineData (UDDID, UDDGID, UDDTypeID, UDDPropID, UDDName, MemberOrStaff) VALUES (1,1,4,1,'Hobby',1),(2,1,3,3,'Size',1)")
        db.Execute("INSERT INTO UserDefineOption (OptionID, UDDID, OptionName) VALUES (1,1,'Golf'),(2,1,'Chess'),(3,2,'S'),(4,2,'L')")
        ' The dynamic-criteria arrays passed to SearchMember for staff 7 hold one entry per row
        ' here, and the expectations match element 0 filtering Hobby and element 1 filtering Size.
        db.Execute("INSERT INTO MemberSearchColumn (StaffID, UDDID, Ordering) VALUES (7,1,1),(7,2,2)")
        ' Member 12 has no values, so any dynamic filter drops Cid.
        db.Execute("INSERT INTO UserDefineValue (MemberStaffID, UDDID, OptionID, MemberOrStaff) VALUES (10,1,1,1),(10,1,2,1),(10,2,3,1),(11,1,1,1),(11,1,2,1),(11,2,4,1)")
    End Sub

    ''' <summary>
    ''' With no arguments it returns an empty list; that leaves provinces unfiltered, but an empty
    ''' group list gives no rows at all.
    ''' </summary>
    Private Shared Function ListOf(ParamArray selected() As String) As System.Web.UI.WebControls.ListBox
        Dim list As New System.Web.UI.WebControls.ListBox
        For Each v As String In selected
            ' Marking each item selected makes the list look like a user having picked every value
            ' given.
            list.Items.Add(New System.Web.UI.WebControls.ListItem(v, v) With {.Selected = True})
        Next
        Return list
    End Function

    <Fact>
    Public Sub MemberAndGroupLists()
        Using db As New TestDatabase
            Seed(db)
            ' Gold gets shop 1 and Silver shop 2, while System has no link; that is where the
            ' empty shop name in mode 2 comes from.
            db.Execute("INSERT INTO MemberGroupProp (MemberGroupID, MemberShopID) VALUES (2,1),(3,2)")
            Dim m As New CMembers
            ' Mode 1 with every filter at -1 returns all three members, and "CodeOrder" sorts them
            ' numerically by code: 9 (member 11), 10, 12.
            Dim t As DataTable = m.GetMemberInfo(1, -1, -1, -1, "CodeOrder", db.Connection)
            Assert.Equal({"9", "10", "12"}, Column(t, "MemberCode"))
            ' A group of 3 keeps the two Silver members.
            Assert.Equal({"Bob", "Cid"}, Column(m.GetMemberInfo(1, 3, -1, -1, "", db.Connection), "MemberFirstName"))
            Assert.Equal({"Shop A", "Shop B", ""}, Column(m.GetMemberInfo(2, -1, -1, -1, "", db.Connection), "ProductLevelName"))
            ' Silver is the group linked to shop 2 by the rows above.
            Assert.Equal({"Silver"}, Column(m.GetMemberInfo(3, -1, -1, 2, "", db.Connection), "MemberGroupName"))
            ' Mode 4 lists Gold and Silver but leaves out the System group.
            Assert.Equal({"Gold", "Silver"}, Column(m.GetMemberInfo(4, -1, -1, -1, "", db.Connection), "MemberGroupName"))
            ' Mode 5 takes the member ID in the third position.
            Assert.Equal({"Ann"}, Column(m.GetMemberInfo(5, -1, 10, -1, "MemberID", db.Connection), "MemberFirstName"))
            ' Mode 0 returns all three members.
            Assert.Equal(3, m.GetMemberInfo(0, -1, -1, -1, "", db.Connection).Rows.Count)
            Assert.Equal(3, CInt(m.GetMaxMemberGroup(db.Connection).Rows(0)("MaxID")))
        End Using
    End Sub

    <Fact>
    Public Sub SoftDeleteAndPassword()
        Using db As New TestDatabase
            Seed(db)
            Dim m As New CMembers
            ' Deletion only marks the row: the query below still finds member 11 with Deleted = 1,
            ' but the mode-1 listing no longer includes it.
            Assert.Equal("Success", m.DeleteMemberData(11, db.Connection))
            ' The apostrophe in the new password comes back unchanged in the stored value.
            Assert.Equal("Success", m.ChangeMemberPassword(12, "it's new", db.Connection))
            Assert.Equal({"10", "12"}, Column(m.GetMemberInfo(1, -1, -1, -1, "MemberID", db.Connection), "MemberID"))
            ' Ordered by ID, row 0 is member 11 and row 1 is member 12.
            Dim t As DataTable = db.Query("SELECT MemberPassword, Deleted, UpdateDate FROM Members WHERE MemberID IN (11,12) ORDER BY MemberID")
            Assert.Equal(1, CInt(t.Rows(0)("Deleted")))
            Assert.Equal("it's new", t.Rows(1)("MemberPassword"))
            ' Member 11 was seeded with a NULL UpdateDate, so a value here was written by the
            ' delete.
            Assert.False(IsDBNull(t.Rows(0)("UpdateDate")))
            ' Deleting an ID that has no row still reports Success.
            Assert.Equal("Success", m.DeleteMemberData(99, db.Connection))
        End Using
    End Sub

    <Fact>
    Public Sub ShopsOfAGroup()
        Using db As New TestDatabase
            Seed(db)
            ' Shop C, with order 3, sorts after Shop B.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder) VALUES (3,'Shop C',3)")
            db.Execute("INSERT INTO MemberGroupProp (MemberGroupID, MemberShopID) VALUES (2,1)")
            Dim m As New CMembers
            ' Group 2 is already linked to shop 1, so only Shop B and Shop C are offered, in
            ' ProductLevelOrder.
            Assert.Equal({"Shop B", "Shop C"}, Column(m.GetShopInfo(2, -1, "", db.Connection), "ProductLevelName"))
            ' This pair already exists and the call still returns True.
            Assert.True(m.AddMemberAccess(2, 1, db.Connection))
            Assert.True(m.AddMemberAccess(2, 2, db.Connection))
            Assert.True(m.AddMemberAccess(3, 2, db.Connection))
            ' Group 0 is refused.
            Assert.False(m.AddMemberAccess(0, 2, db.Connection))
            ' With the group given and shop 0, the shops of group 2 are listed; with the roles
            ' swapped, the next line lists the groups of shop 2.
            Assert.Equal({"Shop A", "Shop B"}, Column(m.MemberAccessInfo(2, 0, db.Connection), "ProductLevelName"))
            Assert.Equal({"Gold", "Silver"}, Column(m.MemberAccessInfo(0, 2, db.Connection), "MemberGroupName"))
            Assert.True(m.DelMemberAccess(2, 2, db.Connection))
            ' Shop -1 is refused.
            Assert.False(m.DelMemberAccess(2, -1, db.Connection))
            ' After the removal, only (2,1) and (3,2) are left; a count of 2 shows that re-adding
            ' (2,1) did not create a second row.
            Assert.Equal(2, m.MemberAccessInfo(0, 0, db.Connection).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SearchWithTextsAndGroups()
        Using db As New TestDatabase
            Seed(db)
            ' Member 12's earlier code is recorded as OLD7, while its current code stays 12.
            db.Execute("INSERT INTO HistoryOfChangeMemberCode (MemberID, ChangeFromMemberCode) VALUES (12,'OLD7')")
            Dim m As New CMembers
            ' The fourth text argument is the last name: Lee matches Ann and Bob.
            Assert.Equal({"Ann", "Bob"}, Column(m.SearchMember("", "", "", "Lee", "", "", "MemberID", db.Connection), "MemberFirstName"))
            ' A group of "3" keeps the Silver members.
            Assert.Equal({"Bob", "Cid"}, Column(m.SearchMember("3", "", "", "", "", "", "MemberID", db.Connection), "MemberFirstName"))
            ' "-1" means every group (three rows), while "0" matches no group and returns nothing.
            Assert.Equal(3, m.SearchMember("-1", "", "", "", "", "", "", db.Connection).Rows.Count)
            Assert.Empty(m.SearchMember("0", "", "", "", "", "", "", db.Connection).Rows)
            ' 12-arg: old member codes, province names, and the input-date range with its end day included
            Assert.Equal({"Cid"}, Column(m.SearchMember("", "OLD7", "", "", "", "", True, "", 1, db.Connection), "MemberFirstName"))
            ' With language 1 the province names are joined in: North for Ann, South for Bob.
            Assert.Equal({"North", "South"}, Column(m.SearchMember("", "", "", "Lee", "", "", "MemberID", 1, db.Connection), "ProvinceName"))
            ' The range 2024-02-01 to 2024-03-10 keeps Bob (02-10) and Cid (exactly 03-10, the end
            ' day) and leaves out Ann (01-10).
            Dim t As DataTable = m.SearchMember("-1", "", "", "", "", "", New DateTime(2024, 2, 1), New DateTime(2024, 3, 10), False, "MemberID", 1, db.Connection)
            Assert.Equal({"Bob", "Cid"}, Column(t, "MemberFirstName"))
            ' No criteria and no group: no rows, as the 8-arg overload gives
            Assert.Empty(m.SearchMember("", "", "", "", "", "", "", 1, db.Connection).Rows)
            ' Head office hides members never updated
            db.Execute("UPDATE Property SET HeadOrBranch=1")
            ' With HeadOrBranch set, Bob, whose UpdateDate is NULL, drops out of the Lee search in
            ' both overloads.
            Assert.Equal({"Ann"}, Column(m.SearchMember("", "", "", "Lee", "", "", "", db.Connection), "MemberFirstName"))
            Assert.Equal({"Ann"}, Column(m.SearchMember("", "", "", "Lee", "", "", "", 1, db.Connection), "MemberFirstName"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchWithListControlsAndDynamicData()
        Using db As New TestDatabase
            Seed(db)
            SeedDynamic(db)
            Dim m As New CMembers
            ' SearchMember writes the found member IDs back into this variable, as the next
            ' assertions read.
            Dim ids As String = ""
            ' One blank per search column of staff 7, so no dynamic filter applies.
            Dim none() As String = {"", ""}
            Dim t As DataTable = m.SearchMember(ids, ListOf("-1"), "", "", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", none, 7, ListOf(), "", 0, False, 1, db.Connection)
            Assert.Equal({"Ann", "Bob", "Cid"}, Column(t, "MemberFirstName"))
            ' The returned list starts with -1 and is followed by each found ID.
            Assert.Equal("-1,10,11,12", ids)
            t = m.SearchMember(ids, ListOf("3"), "", "", "", "", "", 1, " ORDER BY MemberID", 0, "", "", "", "", "", "", "", "", none, 7, ListOf("5", "6"), "", 0, False, 1, db.Connection)
            Assert.Equal({"Cid"}, Column(t, "MemberFirstName"))
            ' The province name is joined in here just as in the 12-argument overload.
            Assert.Equal("North", t.Rows(0)("ProvinceName"))
            ' An empty group list returns no rows even though nothing else is filtered.
            Assert.Empty(m.SearchMember(ids, ListOf(), "", "", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", none, 7, ListOf(), "", 0, False, 0, db.Connection).Rows)
            ' Members 10 and 12 were born in 1990, so their age is computed from the current year.
            Dim age As String = (Now.Year - 1990).ToString
            ' sel picks the age mode and a() fills the eight age and birth strings that follow it
            ' in the argument list.
            Dim byAge = Function(sel As Integer, a() As String) Column(m.SearchMember(ids, ListOf("-1"), "", "", "", "", "", 0, " ORDER BY MemberID", sel, a(0), a(1), a(2), a(3), a(4), a(5), a(6), a(7), none, 7, ListOf(), "", 0, False, 0, db.Connection), "MemberID")
            ' Mode 1 with the same age at both ends keeps both 1990 births and drops Bob (1985).
            Assert.Equal({"10", "12"}, byAge(1, {age, age, "", "", "", "", "", ""}))
            ' Mode 2 with month 11 and year 1990 matches only Cid, born 1990-11-11.
            Assert.Equal({"12"}, byAge(2, {"", "", "11", "1990", "", "", "", ""}))
            ' Mode 3 from March 1985 to March 1990 keeps Bob (July 1985) and Ann (March 1990) and
            ' drops Cid (November 1990).
            Assert.Equal({"10", "11"}, byAge(3, {"", "", "", "", "3", "1985", "3", "1990"}))
            ' Months 7 to 12 with no years keep the July and November birthdays of Bob and Cid and
            ' drop Ann's March.
            Assert.Equal({"11", "12"}, byAge(3, {"", "", "", "", "7", "", "12", ""}))
            ' Years 1980 to 1989 with no months keep only Bob.
            Assert.Equal({"11"}, byAge(3, {"", "", "", "", "", "1980", "", "1989"}))
            ' Still valid or no expiry; expiring soon; city
            Dim find = Function(city As String, expire As Integer, notExpired As Boolean, dyn() As String) Column(m.SearchMember(ids, ListOf("-1"), "", "", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", dyn, 7, ListOf(), city, expire, notExpired, 0, db.Connection), "MemberFirstName")
            ' The not-expired flag keeps Ann (2030) and Bob (no expiry) and drops Cid (2020).
            Assert.Equal({"Ann", "Bob"}, find("", 0, True, none))
            ' A 30-day window returns Cid, whose date has already passed; Ann's 2030 date is
            ' outside it, and Bob's NULL date is not returned.
            Assert.Equal({"Cid"}, find("", 30, False, none))
            ' A part of the city name is enough: "Hill" finds both Hilltown members.
            Assert.Equal({"Ann", "Bob"}, find("Hill", 0, False, none))
            ' Dynamic data: a member must match every field filtered, not two options of one field
            Assert.Equal({"Ann"}, find("", 0, False, {"1,2", "3"}))
            ' Chess alone with no size filter matches both members 10 and 11.
            Assert.Equal({"Ann", "Bob"}, find("", 0, False, {"2", ""}))
            ' 28-arg: input-date range
            t = m.SearchMember(ids, ListOf("-1"), "", "", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", none, 7, ListOf(), "", 0, New DateTime(2024, 1, 10), New DateTime(2024, 2, 10), False, 0, db.Connection)
            Assert.Equal("-1,10,11", ids)
        End Using
    End Sub

    <Fact>
    Public Sub ExportReaders()
        Using db As New TestDatabase
            Seed(db)
            SeedDynamic(db)
            Dim m As New CMembers
            Dim names As New List(Of String)
            ' The reader is closed by Using before the next call, since MySQL connections allow
            ' only one open reader at a time.
            Using r As MySqlDataReader = m.MemberResult(1, "10,11", db.Connection)
                While r.Read()
                    names.Add(r("MemberFirstName").ToString & "/" & r("ProvinceName").ToString)
                End While
            End Using
            Assert.Equal({"Ann/North", "Bob/South"}, names.ToArray())
            For Each all As Boolean In {True, False}
                names.Clear()
                ' "-99" returns the dynamic values of both members that have any, while
                ' MemberUDDResult("11") returns only member 11's.
                Using r As MySqlDataReader = If(all, m.GetBussinessType("-99", db.Connection), m.MemberUDDResult("11", db.Connection))
                    While r.Read()
                        names.Add(r("MemberID").ToString & ":" & r("UDDTypeName").ToString & ":" & r("OptionName").ToString)
                    End While
                End Using
                ' Each of members 10 and 11 has two hobbies and one size, so the counts are 6 and
                ' 3.
                Assert.Equal(If(all, 6, 3), names.Count)
                Assert.Contains("11:Menu:L", names)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MemberSalesReport()
        Using db As New TestDatabase
            Seed(db)
            ' Rows 4 to 7 each differ from bill 3 in one column: receipt 0, status 9, date
            ' 2024-02-01 or shop 2. Their price of 999 would show in TotalSale if any of them were
            ' counted.
            db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, ReceiptID, DocType, TransactionStatusID, SaleDate, MemberDiscountID, ReceiptTotalAmount, ReceiptSalePrice) VALUES " &
                       "(1,1,1,1,8,2,'2024-01-05',10,2,100),(2,1,1,2,8,2,'2024-01-06',10,1,50),(3,1,1,3,8,2,'2024-01-07',11,3,200)," &
                       "(4,1,1,0,8,2,'2024-01-07',11,1,999),(5,1,1,5,8,9,'2024-01-07',11,1,999),(6,1,1,6,8,2,'2024-02-01',11,1,999),(7,1,2,7,8,2,'2024-01-07',11,1,999)")
            ' The dates are passed as quoted SQL literals, the shop as "1" and the members as a
            ' comma list.
            Dim t As DataTable = New CMembers().MemberSaleReports(0, "'2024-01-01'", "'2024-02-01'", "1", "10,11,12", db.Connection)
            ' Bob comes first with 200 in sales against Ann's 100 + 50 = 150.
            Assert.Equal({"Bob Lee", "Ann Lee"}, Column(t, "MemberFullName"))
            ' Sales 200 and 150, then quantities 3 (Bob's one bill) and 2 + 1 = 3 (Ann's).
            Assert.Equal({200D, 150D, 3D, 3D}, t.AsEnumerable().Select(Function(r) CDec(r("TotalSale"))).Concat(t.AsEnumerable().Select(Function(r) CDec(r("TotalQty")))).ToArray())
            ' Bob has one bill and Ann two. The row dated 2024-02-01 is left out even though that
            ' day is the end argument.
            Assert.Equal({"1", "2"}, Column(t, "TotalBill"))
        End Using
    End Sub

    <Fact>
    Public Sub CreditMoneyPayments()
        Using db As New TestDatabase
            Seed(db)
            db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ReceiptID, SaleDate, MemberDiscountID) VALUES (1,1,1,'2024-01-05',10),(2,1,2,'2024-01-06',11)")
            ' Bob's cash row (type 1) never appears in the credit results below.
            db.Execute("INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, PaidByName, Amount, Paid) VALUES (1,1,1,5,'Ann',100,0),(2,2,1,5,'Bob',80,0),(3,2,1,1,'Cash',5,0)")
            ' PayIDs count per credit-money bill: bill 9 has its own PayID 1
            db.Execute("INSERT INTO PayByCreditMoney (PayID, CMTransactionID) VALUES (1,9)")
            Dim m As New CMembers
            ' Request values pair up as key then value. The first entry stores 40 against
            ' transaction 1 for member 10, and the entry ending in 9 carries a blank value and
            ' writes nothing.
            Dim request As New FakeRequest("StaffID", "3", "ID:1:1:100:10:1", "40", "ID:1:2:80:11:2", "80", "ID:1:2:80:11:9", " ")
            Assert.Equal("OK", m.UpdateCreditMoney(request, 3, db.Connection))
            Dim pays As DataTable = db.Query("SELECT PayID, TransactionID, MemberID, PaidStaffID, PayAmount FROM PayByCreditMoney WHERE CMTransactionID=0 ORDER BY PayID")
            ' Each row joins PayID, TransactionID, MemberID, PaidStaffID and PayAmount, for
            ' example 1:1:10:3:40.0000.
            Assert.Equal({"1:1:10:3:40.0000", "2:2:11:3:80.0000"}, pays.AsEnumerable().Select(Function(r) String.Join(":", r.ItemArray)).ToArray())
            Dim none() As String = {"", "", ""}
            ' One blank per filter in the three-element array means no extra filter.
            Dim t As DataTable = m.SearchCreditMoney("'2024-01-01'", "'2024-01-31'", none, 1, "", db.Connection)
            Assert.Equal({"Ann", "Bob"}, Column(t, "PaidByName"))
            ' AmountPaid is what was just recorded: 40 of Ann's 100 and 80 of Bob's 80.
            Assert.Equal({40D, 80D}, t.AsEnumerable().Select(Function(r) CDec(r("AmountPaid"))).ToArray())
            ' Bob's row shows 1 after his 80 matched the 80 due, while Ann's shows 0 with 60 still
            ' open.
            Assert.Equal({"0", "1"}, Column(t, "Paid"))
            ' A third filter of "0" keeps only the unpaid row, Ann's.
            Assert.Equal({"Ann"}, Column(m.SearchCreditMoney("", "", {"", "", "0"}, 1, "", db.Connection), "PaidByName"))
            ' The name fragment "o" matches Bob and not Ann.
            Assert.Equal({"Bob"}, Column(m.SearchCreditMoney("", "", {"o", "1,2", "x"}, 1, "", db.Connection), "PaidByName"))
            ' Wrong amounts: nothing is written
            Assert.Equal("Error1", m.UpdateCreditMoney(New FakeRequest("ID:1:1:100:10:1", "ten"), 3, db.Connection))
            ' A second entry of 5 against 0 due gives Error2, and the valid first entry is not
            ' written either, as the count below shows.
            Assert.Equal("Error2", m.UpdateCreditMoney(New FakeRequest("ID:1:1:60:10:1", "20", "ID:1:2:0:11:2", "5"), 3, db.Connection))
            Assert.Equal(2, db.Query("SELECT * FROM PayByCreditMoney WHERE CMTransactionID=0").Rows.Count)
            ' Ann's further 60 brings her total to the 100 due and gets the next PayID, 3.
            Assert.Equal("OK", m.UpdateCreditMoney(New FakeRequest("ID:1:1:60:10:1", "60"), 3, db.Connection))
            Assert.Equal(3, CInt(db.Query("SELECT MAX(PayID) FROM PayByCreditMoney").Rows(0)(0)))
            ' Status by PayDetailID list
            Assert.True(m.ChangeCreditMoneyStatus(2, "1,2", db.Connection))
            Assert.Equal({"0", "0"}, Column(m.SearchCreditMoney("", "", none, 1, "", db.Connection), "Paid"))
            Assert.True(m.ChangeCreditMoneyStatus(1, "2", db.Connection))
            ' Status 3 and an empty ID list are both refused.
            Assert.False(m.ChangeCreditMoneyStatus(3, "2", db.Connection))
            Assert.False(m.ChangeCreditMoneyStatus(1, "", db.Connection))
            Assert.Equal({"0", "1"}, Column(m.SearchCreditMoney("", "", none, 1, "", db.Connection), "Paid"))
        End Using
    End Sub

    <Fact>
    Public Sub SmartCards()
        Using db As New TestDatabase
            db.Execute("INSERT INTO SmartcardUserType (SmartcardTypeID, Description) VALUES (1,'Member'),(2,'Staff')")
            ' Card 4 is marked deleted and does not appear in the results.
            db.Execute("INSERT INTO SmartCard (SmartcardID, UserType, UserID, Deleted) VALUES (1,1,10,0),(2,1,11,0),(3,2,5,0),(4,1,12,1)")
            ' History is matched on both card and user type, so card 1 sums 100 - 30 = 70 and
            ' ignores the type-2 row; card 2 has no history and gets an empty total.
            db.Execute("INSERT INTO SmartcardHistory (SmartcardID, UserType, MoneyValue) VALUES (1,1,100),(1,1,-30),(3,2,20),(4,1,50),(1,2,7)")
            Dim m As New CMembers
            ' {-1} covers every user type.
            Dim t As DataTable = m.GetSmartCardInfo({-1}, {}, db.Connection)
            Assert.Equal({"1", "2", "3"}, Column(t, "SmartcardID"))
            Assert.Equal({"70.0000", "", "20.0000"}, Column(t, "TotalValue"))
            Assert.Equal({"Member", "Member", "Staff"}, Column(t, "Description"))
            ' Type 2 keeps only the staff card; Nothing for the second array is accepted.
            Assert.Equal({"3"}, Column(m.GetSmartCardInfo({2}, Nothing, db.Connection), "SmartcardID"))
        End Using
    End Sub

    <Fact>
    Public Sub DynamicDataWithHistory()
        Using db As New TestDatabase
            Seed(db)
            SeedDynamic(db)
            db.Execute("INSERT INTO UserDefineData (UDDID, UDDGID, UDDTypeID, UDDPropID, UDDName, MemberOrStaff) VALUES (5,1,1,2,'Note',1),(6,1,2,2,'Weight',1),(7,1,5,3,'Visit',1)")
            db.Execute("INSERT INTO Staffs (StaffID, StaffFirstName, StaffLastName) VALUES (4,'Dee','Roe')")
            db.Execute("UPDATE Property SET YearSetting=1")
            Dim m As New CMembers
            ' ID 0 is the newest member (12); the Buddhist year 2567 is 2024
            Dim first As New FakeRequest("MemberStaffID", "0", "MemberOrStaff", "1", "StaffID", "4", "t_ID:1:5", "it's", "n_ID:2:6", "12.5",
                                         "c_ID:4:1", "1,0,2", "dd_ID:5:7", "15", "mm_ID:5:7", "6", "yy_ID:5:7", "2567")
            ' Keys pair a prefix with ID:type:field: the checkbox "1,0,2" stores options 1 and 2,
            ' and 15/6/2567 is stored as 2024-06-15. All rows land in history group 1 with
            ' InputStaff 4.
            Assert.Equal("Success", m.AddUpdateUDDHistory(first, db.Connection))
            Dim second As New FakeRequest("MemberStaffID", "12", "MemberOrStaff", "1", "StaffID", "4", "t_ID:1:5", " ", "n_ID:2:6", "x",
                                          "c_ID:4:1", "2", "dd_ID:5:7", "31", "mm_ID:5:7", "2", "yy_ID:5:7", "2567")
            ' The blank text, the non-numeric weight and 31 February write nothing, so group 2
            ' holds only the Chess choice.
            Assert.Equal("Success", m.AddUpdateUDDHistory(second, db.Connection))
            Dim t As DataTable = db.Query("SELECT UDDID, OptionID, UDVText, UDVValue, UDVDate, HistoryGroupID, InputStaff FROM UserDefineValue WHERE MemberStaffID=12 ORDER BY HistoryGroupID, UDDID, OptionID")
            Assert.Equal({"1:1::0.0000:|1:4", "1:2::0.0000:|1:4", "5:0:it's:0.0000:|1:4", "6:0::12.5000:|1:4", "7:0::0.0000:2024-06-15|1:4", "1:2::0.0000:|2:4"},
                         t.AsEnumerable().Select(Function(r) String.Join(":", r.ItemArray.Take(4)) & ":" & If(IsDBNull(r(4)), "", CDate(r(4)).ToString("yyyy-MM-dd")) & "|" & r(5).ToString & ":" & r(6).ToString).ToArray())
            ' Member 12's UpdateDate is set by the history save.
            Assert.False(IsDBNull(db.Query("SELECT UpdateDate FROM Members WHERE MemberID=12").Rows(0)(0)))

            ' These arguments list the text, number and date fields 5, 6 and 7.
            Assert.Equal({"5", "6", "7"}, Column(m.UserDefineDataHistory(0, 0, 1, 12, db.Connection), "UDDID"))
            t = m.UserDefineDataHistory1(1, 1, 1, 12, db.Connection)
            ' Each option row carries its history group and the staff member who entered it.
            Assert.Equal({"Golf:1:Dee", "Chess:1:Dee", "Chess:2:Dee"}, t.AsEnumerable().Select(Function(r) r("OptionName").ToString & ":" & r("HistoryGroupID").ToString & ":" & r("StaffFirstName").ToString).ToArray())
            ' Two saves give groups 1 and 2.
            Assert.Equal(2, CInt(m.GetMaxHistory(0, 1, 1, 12, db.Connection).Rows(0)("MaxHistoryGroupID")))

            ' Deleting history group 1 of field 1 renumbers group 2 as 1
            Assert.True(m.DeleteHistory("12:1:1;2:1:1", 1, db.Connection))
            t = m.UserDefineDataHistory1(0, 1, 1, 12, db.Connection)
            ' Only Chess remains, now numbered 1.
            Assert.Equal({"Chess:1"}, t.AsEnumerable().Select(Function(r) r("OptionName").ToString & ":" & r("HistoryGroupID").ToString).ToArray())
            ' Members 10 and 11 keep their four field-1 values, so the deletion touched only
            ' member 12.
            Assert.Equal(4, db.Query("SELECT * FROM UserDefineValue WHERE MemberStaffID IN (10,11) AND UDDID=1").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DynamicFieldsForSearchAndFront()
        Using db As New TestDatabase
            SeedDynamic(db)
            ' These fields have no MemberOrStaff value, and Gone is marked deleted.
            db.Execute("INSERT INTO UserDefineData (UDDID, UDDTypeID, UDDPropID, UDDName, Deleted) VALUES (8,3,1,'Area',0),(9,1,1,'Code',0),(10,4,2,'Inner',0),(11,3,1,'Gone',1)")
            Dim m As New CMembers
            ' Staff 7 already has Hobby and Size; of the rest, only Area is offered, while Code,
            ' Inner and Gone are not.
            Assert.Equal({"Area"}, Column(m.UDDForDynamic(7, db.Connection), "UDDName"))
            ' Staff 8 has chosen nothing, so Hobby and Size are offered too, sorted by name.
            Assert.Equal({"Area", "Hobby", "Size"}, Column(m.UDDForDynamic(8, db.Connection), "UDDName"))
            Assert.Equal({"Area", "Hobby", "Size"}, Column(m.UDDSelection(8, db.Connection), "UDDName"))
            ' Options come back sorted by name.
            Assert.Equal({"Chess", "Golf"}, Column(m.UDDOption(1, db.Connection), "OptionName"))
            Assert.True(m.AddUDDForDynamic(8, 8, db.Connection))
            Assert.True(m.AddUDDForDynamic(8, 2, db.Connection))
            ' Adding field 8 again still returns True, and the listing below shows it only once.
            Assert.True(m.AddUDDForDynamic(8, 8, db.Connection))
            ' Area comes first because it was added before Size.
            Assert.Equal({"Area", "Size"}, Column(m.SelUDDForDynamic(8, db.Connection), "UDDName"))
            Assert.True(m.DelUDDForDynamic(8, 8, db.Connection))
            ' After field 8 is removed, Size moves from ordering 2 to 1.
            Assert.Equal({"2:1"}, db.Query("SELECT UDDID, Ordering FROM MemberSearchColumn WHERE StaffID=8").AsEnumerable().Select(Function(r) r(0).ToString & ":" & r(1).ToString).ToArray())

            Assert.True(m.AddUDDForFront(9, 1, db.Connection))
            Assert.True(m.AddUDDForFront(2, 0, db.Connection))
            Assert.True(m.AddUDDForFront(9, 0, db.Connection))
            ' Code carries an asterisk after being added with 1 as the second argument, and it
            ' lists ahead of Size, which was added later.
            Assert.Equal({"Code*", "Size"}, Column(m.SelUDDForFront(db.Connection), "UDDName"))
            ' The fields not on the front are listed: Area and Hobby, without Inner or the deleted
            ' Gone.
            Assert.Equal({"Area", "Hobby"}, Column(m.UDDForFront(db.Connection), "UDDName"))
            Assert.True(m.DelUDDForFront(9, db.Connection))
            ' Once Code is removed, Size's ordering drops to 1.
            Assert.Equal({"2:1"}, db.Query("SELECT UDDID, Ordering FROM MemberFrontUDD").AsEnumerable().Select(Function(r) r(0).ToString & ":" & r(1).ToString).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EditionLimitOnDynamicFields()
        Using db As New TestDatabase
            SeedDynamic(db)
            db.Execute("INSERT INTO UserDefineDataGroup (UDDGID, UDDGName) VALUES (1,'Main')")
            Dim m As New CMembers
            Dim link As String = "<a href=""../Preferences/definedata_edit.aspx?EditID=2&MemberOrStaff=1&UDDGID=3"">Add</a>"
            Dim groupLink As String = "<a href=""../Preferences/definedatagroup_edit.aspx?MemberOrStaff=1"">Add</a>"
            Assert.Equal(link, m.ChkDynamicAdd(1, 3, "Add", db.Connection))
            Assert.Equal(groupLink, m.ChkDynamicGroupAdd(1, "Add", db.Connection))
            db.Execute("UPDATE Property SET SystemEditionID=1")
            ' With SystemEditionID 1 and no ProgramPropertyValue row, the message gives a limit of
            ' 0.
            Assert.Equal("<span class=""redText"">You can add only 0 dynamic member data</span>", m.ChkDynamicAdd(1, 3, "Add", db.Connection))
            db.Execute("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,6,1,2)")
            ' The inserted value 2 becomes the limit, and with two member fields in place the add
            ' link is withheld.
            Assert.Equal("<span class=""redText"">You can add only 2 dynamic member data</span>", m.ChkDynamicAdd(1, 3, "Add", db.Connection))
            ' Only one group exists, which is under the limit of 2, so the group link still shows.
            Assert.Equal(groupLink, m.ChkDynamicGroupAdd(1, "Add", db.Connection))
            db.Execute("UPDATE Property SET SystemEditionID=2")
            db.Execute("UPDATE UserDefineData SET Deleted=1 WHERE UDDID=2")
            ' With field 2 marked deleted and the edition changed, the add link comes back.
            Assert.Equal(link, m.ChkDynamicAdd(1, 3, "Add", db.Connection))
            db.Execute("INSERT INTO UserDefineDataGroup (UDDGID, UDDGName) VALUES (2,'More')")
            ' A second group reaches the limit of 2 groups, so the group link is withheld.
            Assert.Equal("<span class=""redText"">You can add only 2 dynamic member groups</span>", m.ChkDynamicGroupAdd(1, "Add", db.Connection))
        End Using
    End Sub

    ' Shop 1 (VAT 7%) sells the package P1 and the services S1 Massage (107 with VAT) and S2 Facial (50, no VAT); staff 4.
    ' Bill 1/1 line 2 is a Massage by staff 4, and member 10 bought package 1 on line 1 for 150.
    Private Shared Sub SeedSales(db As TestDatabase)
        ' This 7% VAT rate gives 107 / 1.07 = 100 as the Massage price before VAT.
        db.Execute("INSERT INTO CompanyProfile (CompanyID, CompanyVAT) VALUES (1,7)")
        db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductLevelID) VALUES (1,1)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID, ProductGroupID) VALUES (1,1)")
        ' ProductSet 2 marks the package, 3 the services and 0 the Tea product; Facial has VAT
        ' type 0.
        db.Execute("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet, VATType) VALUES (20,1,'P1','Spa pack',2,1),(21,1,'S1','Massage',3,1),(22,1,'S2','Facial',3,0),(23,1,'T1','Tea',0,1)")
        ' Massage has two prices; only the main one (107) serves as its weight when commission is
        ' shared.
        db.Execute("INSERT INTO ProductPrice (ProductPriceID, ProductID, ProductPrice, MainPrice, FromDate, ToDate) VALUES (1,21,107,1,'2024-01-01','2030-01-01'),(2,21,99,0,'2024-01-01','2030-01-01'),(3,22,50,1,'2024-01-01','2030-01-01')")
        db.Execute("INSERT INTO Staffs (StaffID, StaffFirstName, StaffLastName) VALUES (4,'Dee','Roe'),(5,'Eve','Poe')")
        ' Document type 8 supplies the RC header shown with the used package item.
        db.Execute("INSERT INTO DocumentType (DocumentTypeID, LangID, ShopID, ComputerID, DocumentTypeName, DocumentTypeHeader) VALUES (8,1,0,1,'Receipt','RC')")
        db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, CloseComputerID, ReceiptID, ReceiptYear, SaleDate, MemberDiscountID) VALUES (1,1,1,5,2024,'2024-01-05',10)")
        db.Execute("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType, Amount, StaffID, StartTime) VALUES (1,1,1,20,2,1,4,NULL),(2,1,1,21,3,1,4,'2024-01-05 10:00')")
        db.Execute("INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, SalePrice, TotalRetailPrice) VALUES (1,1,1,150,150),(2,1,1,0,0)")
        db.Execute("INSERT INTO OrderStaffDetail (OrderDetailID, TransactionID, ComputerID, StaffID, StartTime, DurationTime) VALUES (2,1,1,4,'2024-01-05 10:00',60)")
    End Sub

    <Fact>
    Public Sub ServicePackages()
        Using db As New TestDatabase
            Seed(db)
            SeedSales(db)
            db.Execute("INSERT INTO PackageDetail (PackageID, ProductLevelID, MemberID, ProductCode, VATType, OrderDetailID, TransactionID, ComputerID, ExpireDate) VALUES (1,1,10,'P1',1,1,1,1,'2025-01-01')")
            ' Package 2 numbers its items on its own
            db.Execute("INSERT INTO PackageHistory (PackageID, ProductLevelID, PackageHistoryID, ProductCode, PackageStatus, CommissionPrice, CommissionPriceVAT, TransactionID, ComputerID, OrderDetailID) VALUES " &
                       "(1,1,1,'S1',1,60,4.2,1,1,2),(1,1,2,'S1',0,60,4.2,0,0,0),(1,1,3,'S2',0,30,0,0,0,0),(2,1,4,'S1',1,0,0,0,0,0)")
            Dim m As New CMembers
            Dim t As DataTable = m.GetPackageData(1, 1, 10, db.Connection)
            ' The key joins the history ID with the item's bill references, which are zeros for
            ' unused items.
            Assert.Equal({"1:2:1:1", "2:0:0:0", "3:0:0:0"}, Column(t, "PrimaryKey"))
            ' Each price is commission plus VAT: 60 + 4.2 = 64.2 for Massage and 30 + 0 for
            ' Facial.
            Assert.Equal({64.2D, 64.2D, 30D}, t.AsEnumerable().Select(Function(r) CDec(r("EachPackagePrice"))).ToArray())
            ' Only the used item has a staff member and a document header.
            Assert.Equal({"Dee", "", ""}, Column(t, "StaffFirstName"))
            Assert.Equal({"RC", "", ""}, Column(t, "DocumentTypeHeader"))
            ' Member 11 owns no packages, so nothing comes back.
            Assert.Empty(m.GetPackageData(0, 0, 11, db.Connection).Rows)
            t = m.GetMemberPackage(10, db.Connection)
            ' Of package 1's three items one is used; package 2's item is not counted. SalePrice
            ' is the 150 from the bill line.
            Assert.Equal({"P1:1:3:150.0000"}, t.AsEnumerable().Select(Function(r) r("ProductCode").ToString & ":" & r("totalUsed").ToString & ":" & r("totalNum").ToString & ":" & r("SalePrice").ToString).ToArray())
            ' Shop 1's services only, by name; Spa pack and Tea are not services.
            Assert.Equal({"Facial", "Massage"}, Column(m.ServiceData(1, db.Connection), "ProductName"))
            Assert.Equal({"Dee:60"}, m.GetServiceStaff(1, 1, 2, db.Connection).AsEnumerable().Select(Function(r) r("StaffFirstName").ToString & ":" & r("DurationTime").ToString).ToArray())

            ' Two more Facials: the unused total 90 is shared by main price before VAT (100, 50, 50, 50)
            Assert.True(m.AddServiceToPackage(22, 1, 1, 2, 4, "extra", db.Connection))
            Dim history = Function() db.Query("SELECT PackageHistoryID, PackageStatus, CommissionPrice, CommissionPriceVAT FROM PackageHistory WHERE PackageID=1 ORDER BY PackageHistoryID").AsEnumerable().Select(Function(r) String.Join(":", r.ItemArray.Select(Function(v) CDec(v).ToString("0.##")))).ToArray()
            Assert.Equal({"1:1:60:4.2", "2:0:36:2.52", "3:0:18:0", "4:0:18:0", "5:0:18:0"}, history())
            ' Dropping two unused items restores the unused total 90 over the rest; the used item keeps its price
            Assert.True(m.AlterPackageInfo("3,4", 1, 1, 5, "drop", db.Connection))
            Assert.Equal({"1:1:60:4.2", "2:0:60:4.2", "5:0:30:0"}, history())
            ' An empty ID list is refused.
            Assert.False(m.AlterPackageInfo("", 1, 1, 5, "drop", db.Connection))
            t = m.PackageHistoryData(1, 1, db.Connection)
            ' The two dropped items show status -2 under staff 5 (Eve), and the two added ones
            ' show 0 under staff 4 (Dee), each at 18.
            Assert.Equal({"-2:18:Eve Poe", "-2:18:Eve Poe", "0:18:Dee Roe", "0:18:Dee Roe"}, t.AsEnumerable().Select(Function(r) r("HistoryStatus").ToString & ":" & CDec(r("CommissionPrice")).ToString("0.##") & ":" & r("StaffName").ToString).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
            Assert.True(m.ReCalculatePackage(1, 1, 1, 1, db.Connection))
            ' With no price to share by (a free service), the unused commission stays where it was
            db.Execute("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet, VATType) VALUES (24,1,'S3','Sauna',3,0)")
            db.Execute("INSERT INTO ProductPrice (ProductPriceID, ProductID, ProductPrice, MainPrice, FromDate, ToDate) VALUES (4,24,0,1,'2024-01-01','2030-01-01')")
            db.Execute("INSERT INTO PackageHistory (PackageID, ProductLevelID, PackageHistoryID, ProductCode, PackageStatus, CommissionPrice, CommissionPriceVAT) VALUES (3,1,1,'S3',0,20,0)")
            ' Package 3's old item and the new Sauna both weigh 0, so the old item keeps 20 and
            ' the new one gets 0.
            Assert.True(m.AddServiceToPackage(24, 3, 1, 1, 4, "extra", db.Connection))
            Assert.Equal({"3:1:20", "3:2:0"}, db.Query("SELECT PackageID, PackageHistoryID, CommissionPrice FROM PackageHistory WHERE PackageID>2 ORDER BY 1, 2").AsEnumerable().Select(Function(r) r(0).ToString & ":" & r(1).ToString & ":" & CDec(r(2)).ToString("0.##")).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseHistory()
        Using db As New TestDatabase
            Seed(db)
            SeedSales(db)
            ' Bill 2 of member 10: Facial by Eve, 2 Tea, a Cake (other food), a voided Massage, a Massage by Dee; bill 3 of member 11: a Massage
            db.Execute("INSERT INTO OrderTransaction (TransactionID, ComputerID, ReceiptID, SaleDate, MemberDiscountID) VALUES (2,1,6,'2024-02-01',10),(3,1,7,'2024-02-02',11)")
            db.Execute("INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, OtherFoodName, ProductSetType, OrderStatusID, Amount, StaffID) VALUES " &
                       "(1,2,1,22,'',3,1,1,5),(2,2,1,23,'',0,1,2,4),(3,2,1,0,'Cake',1,5,1,4),(4,2,1,21,'',3,3,1,5),(5,2,1,21,'',-1,1,1,4),(1,3,1,21,'',3,1,1,4)")
            db.Execute("INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, SalePrice, TotalRetailPrice) VALUES (1,2,1,50,50),(2,2,1,20,20),(3,2,1,5,5),(4,2,1,107,107),(5,2,1,107,107),(1,3,1,107,107)")
            db.Execute("INSERT INTO OrderStaffDetail (OrderDetailID, TransactionID, ComputerID, StaffID) VALUES (1,2,1,5),(4,2,1,5),(5,2,1,4),(1,3,1,4)")
            Dim m As New CMembers
            Dim pairs = Function(d As DataTable, a As String, b As String) d.AsEnumerable().Select(Function(r) r(a).ToString & ":" & CDec(r(b)).ToString("0.##")).ToArray()
            Assert.Equal({"Massage:2", "Facial:1"}, pairs(m.GetTopService(10, 5, db.Connection), "ProductName", "totalAmount"))
            ' Member 0 covers every member, and a limit of 1 keeps only the top service: Massage
            ' 3, including member 11's bill.
            Assert.Equal({"Massage:3"}, pairs(m.GetTopService(0, 1, db.Connection), "ProductName", "totalAmount"))
            ' Dee served two counted Massages and Eve the Facial.
            Assert.Equal({"Dee:2", "Eve:1"}, pairs(m.GetTopStaff(10, 5, db.Connection), "StaffFirstName", "totalNum"))
            ' Tea is the only product sold in quantity 2; the Cake is not listed.
            Assert.Equal({"Tea:2"}, pairs(m.GetTopProduct(10, 5, db.Connection), "ProductName", "totalAmount"))
            Dim t As DataTable = m.GetHistoryData(10, 0, db.Connection)
            ' The projection is sorted here, so the order returned by GetHistoryData is not
            ' checked on this line.
            Assert.Equal({"Facial:Eve", "Massage:Dee", "Massage:Dee"}, t.AsEnumerable().Select(Function(r) r("ProductName").ToString & ":" & r("StaffFirstName").ToString).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
            ' Bill 1's January sale is in the third row, so the older sale comes last.
            Assert.Equal(#1/5/2024#, CDate(t.Rows(2)("SaleDate")))
            ' Mode 1 returns a single row.
            Assert.Single(m.GetHistoryData(10, 1, db.Connection).Rows)
            ' The other-food line shows with an asterisk at its 5 price, and Tea shows its 20 sale
            ' price.
            Assert.Equal({"Cake*:5", "Tea:20"}, pairs(m.GetHistoryDataProduct(10, 0, db.Connection), "ProductName", "SalePrice").OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        End Using
    End Sub
End Class
