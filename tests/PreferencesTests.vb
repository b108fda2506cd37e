''' <summary>
''' Integration tests that drive CPreferences against a TestDatabase. Each test opens its own
''' database in a Using block, seeds rows with raw SQL through Execute, then calls CPreferences
''' methods with db.Connection and checks the returned DataTables, strings, booleans or new IDs.
''' Where several columns are compared at once, the Column helper's values are written joined by
''' colons, as in "TypeID:Name". Some tests also read tables directly with db.Query to check side
''' effects the CPreferences getters don't expose. Tests that change the thread culture or the
''' filesystem undo it in Finally blocks.
''' </summary>
Public Class PreferencesTests
    ''' <summary>
    ''' Adds two pay types, lists them, deletes the first, and checks that the survivor keeps its
    ''' discount percentage.
    ''' </summary>
    <Fact>
    Public Sub PayTypes_AddTwoListDeleteOne()
        Using db As New TestDatabase
            ' Seeds pay type group 1 in language 1, which the later PayTypeData(1, 0, 1, ...)
            ' calls pass in.
            db.Execute("INSERT INTO PayTypeGroup (PayTypeGroupID, LangID, PayTypeGroupName) VALUES (1, 1, 'Cash')")
            Dim prefs As New CPreferences
            ' A TypeID of 0 asks for an insert, and success is reported as the literal string
            ' "Success".
            Assert.Equal("Success", prefs.AddUpdatePayType(0, 1, "Cash", "Cash", "0", 0, 0, db.Connection))
            ' The discount is passed as the string "2.5", and the last line of this test reads it
            ' back as the decimal 2.5.
            Assert.Equal("Success", prefs.AddUpdatePayType(0, 1, "Card", "Credit card", "2.5", 1, 0, db.Connection))
            Dim list As DataTable = prefs.PayTypeData(1, 0, 1, db.Connection)
            ' The list is expected in insertion order: Cash, then Card.
            Assert.Equal({"Cash", "Card"}, list.AsEnumerable().Select(Function(r) r("PayType").ToString()).ToArray())

            ' Deletes by the TypeID taken from the first listed row, which is Cash.
            Assert.True(prefs.DelPayType(CInt(list.Rows(0)("TypeID")), db.Connection))
            list = prefs.PayTypeData(1, 0, 1, db.Connection)
            Assert.Equal("Card", list.Rows.Cast(Of DataRow).Single()("PayType"))
            ' After Cash is gone, the first row of PayTypeInfo(0, ...) is Card, whose stored
            ' percentage must equal exactly 2.5.
            Assert.Equal(2.5D, CDec(prefs.PayTypeInfo(0, db.Connection).Rows(0)("PrepaidDiscountPercent")))
        End Using
    End Sub

    ''' <summary>
    ''' Reads settings and lookup lists: property rows, key-filtered property values, the report
    ''' flag, and several small reference tables with their ordering and filters.
    ''' </summary>
    <Fact>
    Public Sub Settings_PropertiesAndLookupLists()
        Using db As New TestDatabase
            ' Property row 1 gets edition 2, and program 2 / property 5 gets two key rows with
            ' values 1 and 0.
            db.Execute("UPDATE Property SET YearSetting=1, SystemEditionID=2 WHERE ID=1; INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2,5,1,1), (2,5,2,0)")
            db.Execute("INSERT INTO SystemType (SystemTypeID) VALUES (2), (1); INSERT INTO SystemEdition (SystemEditionID, SystemEditionName) VALUES (2,'Pro'), (1,'Std')")
            db.Execute("INSERT INTO PermissionItemName (PermissionItemID, LangID, PermissionItemName) VALUES (7,1,'Sale'), (7,2,'Khai'); INSERT INTO DisplayListMemberDescription (DisplayID, DisplayName) VALUES (-1,'None'), (0,'Name'), (1,'Code')")
            db.Execute("INSERT INTO DiscountType (TypeID, Deleted) VALUES (2,0), (1,0), (3,1)")
            Dim p As New CPreferences, c = db.Connection
            Assert.Equal(2, CInt(p.PropertyInfo(5, c).Rows(0)("SystemEditionID")))
            ' Passing key 1 narrows the two seeded rows to one.
            Assert.Equal(1, p.PropertyValue(2, 5, 1, c).Rows.Count)
            ' ChkMySQL5Report is True while the seeded values still include a 1, and False once
            ' every PropertyValue is set to 0.
            Assert.True(p.ChkMySQL5Report(c))
            db.Execute("UPDATE ProgramPropertyValue SET PropertyValue=0")
            Assert.False(p.ChkMySQL5Report(c))
            ' The types were inserted as 2 then 1 but come back ascending.
            Assert.Equal({"1", "2"}, Column(p.GetSystemType(c), "SystemTypeID"))
            ' Editions come back in ID order, so Std (1) comes before Pro (2).
            Assert.Equal({"Std", "Pro"}, Column(p.GetSystemEdition(c), "SystemEditionName"))
            ' Only the language-2 name of permission 7 is returned.
            Assert.Equal({"Khai"}, Column(p.PermissionName(7, 2, c), "PermissionItemName"))
            ' An argument of -2 returns all three display rows, including DisplayID -1. An
            ' argument of -1 selects only that row, so -1 is a real key here and not an "all"
            ' value.
            Assert.Equal(3, p.DisplayListMember(-2, c).Rows.Count)
            Assert.Equal({"None"}, Column(p.DisplayListMember(-1, c), "DisplayName"))
            ' Deleted type 3 is left out, and the others come back ascending even though they were
            ' inserted as 2, 1.
            Assert.Equal({"1", "2"}, Column(p.DiscountTypeInfo(0, c), "TypeID"))
        End Using
    End Sub

    ''' <summary>
    ''' TableInfo works in two modes. Mode 1 lists zones, filtered by shop. Mode 2 lists tables,
    ''' filtered by zone or table ID. The test also checks deletion of zones and tables.
    ''' </summary>
    <Fact>
    Public Sub Tables_ListByZoneAndDelete()
        Using db As New TestDatabase
            ' Zones 1 and 2 belong to shop 2 and zone 3 to shop 3. Zone 1 holds P2 (number 2) and
            ' P1 (number 1), and zone 2 holds H1.
            db.Execute("INSERT INTO TableZone (ZoneID, ZoneName, ShopID) VALUES (1,'Patio',2), (2,'Hall',2), (3,'Bar',3); INSERT INTO TableNo (TableID, ZoneID, TableNumber, TableName) VALUES (1,1,2,'P2'), (2,1,1,'P1'), (3,2,1,'H1')")
            Dim p As New CPreferences, c = db.Connection
            ' Mode 1 with shop 0 lists every zone, sorted by name.
            Assert.Equal({"Bar", "Hall", "Patio"}, Column(p.TableInfo(1, 0, 0, 0, c), "ZoneName"))
            Assert.Equal({"Hall", "Patio"}, Column(p.TableInfo(1, 2, 0, 0, c), "ZoneName"))
            ' Shop -1 matches no zone, so the result is empty.
            Assert.Equal(0, p.TableInfo(1, -1, 0, 0, c).Rows.Count)
            ' Mode 2 with no filters lists all three tables, in the order H1, P1, P2.
            Assert.Equal({"H1", "P1", "P2"}, Column(p.TableInfo(2, 0, 0, 0, c), "TableName"))
            ' Filtering by zone 1 leaves P1 and P2, which is also their TableNumber order.
            Assert.Equal({"P1", "P2"}, Column(p.TableInfo(2, 0, 1, 0, c), "TableName"))
            ' The fourth argument selects a single table by TableID: ID 1 is P2.
            Assert.Equal({"P2"}, Column(p.TableInfo(2, 0, 0, 1, c), "TableName"))
            Assert.Equal(0, p.TableInfo(2, 0, -1, 0, c).Rows.Count)
            ' The first argument picks a zone (1) or a table (2) to delete. Deleting zone 1 and
            ' table 3 succeeds, while ID 0 returns False.
            Assert.Equal({True, True, False}, {p.DelTableInfo(1, 1, c), p.DelTableInfo(2, 3, c), p.DelTableInfo(2, 0, c)})
            Assert.Equal({"Bar", "Hall"}, Column(p.TableInfo(1, 0, 0, 0, c), "ZoneName"))
            ' With zone 1 deleted and table 3 deleted, no tables are listed at all, so P1 and P2
            ' vanish along with their zone.
            Assert.Equal(0, p.TableInfo(2, 0, 0, 0, c).Rows.Count)
            ' An unknown zone ID gives an empty string, not Nothing.
            Assert.Equal({"Hall", ""}, {p.GetTableZoneName(2, c), p.GetTableZoneName(9, c)})
        End Using
    End Sub

    ''' <summary>
    ''' Lists and deletes terminals, then adds, deletes and replaces their shop access. Both the
    ''' plain and the transaction overloads are used.
    ''' </summary>
    <Fact>
    Public Sub Terminals_ListDeleteAndShopAccess()
        Using db As New TestDatabase
            ' HQ (level 1) is not a shop. POS1 and POS2 sit in level 2, and POS3 in level 3.
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, IsShop) VALUES (1,'HQ','Head',0), (2,'B1','Shop 1',1), (3,'B2','Shop 2',1); INSERT INTO ComputerName (ComputerID, ComputerName, ProductLevelID) VALUES (1,'POS1',2), (2,'POS2',2), (3,'POS3',3)")
            Dim p As New CPreferences, c = db.Connection
            Assert.Equal({"POS1", "POS2"}, Column(p.ComputerInfo(2, 0, c), "ComputerName"))
            ' A level of -1 matches nothing, while level 0 (used below) lists every terminal.
            Assert.Equal(0, p.ComputerInfo(-1, 0, c).Rows.Count)
            Assert.True(p.DelComputerInfo(2, c))
            Assert.Equal({"POS1", "POS3"}, Column(p.ComputerInfo(0, 0, c), "ComputerName"))

            Assert.Equal({True, True}, {p.AddComputerAccess(1, 2, c), p.AddComputerAccess(1, 3, 2, c)})
            Using tr As MySqlTransaction = c.BeginTransaction()
                ' The transaction overloads take the MySqlTransaction started on the same
                ' connection, so their changes become visible only after Commit.
                Assert.Equal({True, True, True}, {p.AddComputerAccess(3, 3, c, tr), p.AddComputerAccess(3, 2, 3, c, tr), p.DelComputerAccess(3, 2, c, tr)})
                tr.Commit()
            End Using
            ' Computer 0 and level 0 are rejected with False. UpdateComputerAccess accepts a
            ' comma-and-space level list.
            Assert.Equal({False, False, True}, {p.AddComputerAccess(0, 2, c), p.DelComputerAccess(1, 0, c), p.UpdateComputerAccess(1, "2, 3", c)})
            ' Rows are ComputerID:ProductLevelID:StockToInvID:StockName. StockName is the name of
            ' the StockToInvID level, for example stock 3 gives "Shop 2".
            Assert.Equal({"1:2:3:Shop 2", "1:3:2:Shop 1", "3:3:3:Shop 2"}, Column(p.ComputerStockInfo(0, 0, c), "ComputerID", "ProductLevelID", "StockToInvID", "StockName"))
            ' Removing level 3 from computer 1 leaves only its level-2 access, which is named Shop
            ' 1.
            Assert.True(p.DelComputerAccess(1, 3, c))
            Assert.Equal({"Shop 1"}, Column(p.ComputerAccessInfo(1, 0, c), "ProductLevelName"))
        End Using
    End Sub

    ''' <summary>
    ''' Clones terminal 1 into new terminals built from numbered request fields. The clone copies
    ''' access, receipt headers, checker printers, product groups and program property values. A bad
    ''' value must leave no partial clone.
    ''' </summary>
    <Fact>
    Public Sub SaveAsComputer_ClonesTemplateTerminal()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, IsShop) VALUES (1,'HQ',0), (2,'B1',1); INSERT INTO Language (LangID, LangName) VALUES (1,'E'), (2,'T')")
            ' Template terminal 1 has pay types ",1,", an empty discount list, default pay type 1,
            ' and access to level 2 with stock 2.
            db.Execute("INSERT INTO ComputerName (ComputerID, ComputerName, RegistrationNumber, IPAddress, PayTypeAvailable, DiscountTypeAvailable, PayTypeDefault, ProductLevelID) VALUES (1,'POS1','R1','10.0.0.1',',1,',',',1,2); INSERT INTO ComputerAccess (ComputerID, ProductLevelID, StockToInvID) VALUES (1,2,2)")
            db.Execute("INSERT INTO CheckerAccessPrinter (ComputerID, PrinterID) VALUES (1,5), (1,6); INSERT INTO ProductGroupByComputer (ComputerID, ProductGroupCode) VALUES (1,'G1')")
            ' Property 10 has a value of 7 for key 1, but property 11 has none. Both have
            ' KeyTypeID 3.
            db.Execute("INSERT INTO ProgramProperty (ProgramTypeID, PropertyID, KeyTypeID) VALUES (1,10,3), (1,11,3); INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,10,1,7)")
            Dim p As New CPreferences, c = db.Connection
            ' The numeric suffixes 1 to 3 mark one new terminal each. Slot 2's name is a single
            ' space, so only slots 1 and 3 produce terminals, which receive IDs 2 and 3.
            Dim req As New FakeRequest("ComputerID", "1", "ComputerName1", "POS2", "RegistrationNumber1", "R2", "IPAddress1", "10.0.0.2",
                                       "DocumentTypeHeader1", "Joe's", "DocumentTypeHeaderFT1", "FT", "DocumentTypeHeaderCM1", "", "ComputerName2", " ",
                                       "ComputerName3", "POS3", "PayTypeList", "1,2", "DiscountTypeList", "3", "PayTypeDefault", "2", "ProductLevelID", "2", "StockToInvID", "1")
            Assert.Equal("Success", p.SaveAsComputer(req, 3, 1, c))
            ' Template 1 keeps ",1,". Each clone gets PayTypeList "1,2" wrapped in commas as
            ' ",1,2,".
            Assert.Equal({"1:POS1:,1,", "2:POS2:,1,2,", "3:POS3:,1,2,"}, Column(p.ComputerInfo(0, 0, c), "ComputerID", "ComputerName", "PayTypeAvailable"))
            ' Filtering by computer 2 shows slot 1's registration number, DiscountTypeList "3"
            ' stored as ",3,", and default pay type 2.
            Assert.Equal({"R2:,3,:2"}, Column(p.ComputerInfo(0, 2, c), "RegistrationNumber", "DiscountTypeAvailable", "PayTypeDefault"))
            ' The clone's access uses the request's level 2 and StockToInvID 1, not the template's
            ' stock 2.
            Assert.Equal({"3:2:1"}, Column(p.ComputerStockInfo(3, 0, c), "ComputerID", "ProductLevelID", "StockToInvID"))
            ' Slot 1's header, apostrophe included, is stored for language 2 as well.
            Assert.Equal("Joe's", p.ComputerReceipt(2, 2, c).Rows(0)("DocumentTypeHeader"))
            ' For document type 4, the same header is stored with "B" appended, giving "Joe'sB".
            Assert.Equal("Joe'sB", p.ComputerReceipt(2, 4, 1, c).Rows(0)("DocumentTypeHeader"))
            ' The empty CM header for document type 33 is stored as NULL.
            Assert.IsType(Of DBNull)(p.ComputerReceipt(2, 33, 1, c).Rows(0)("DocumentTypeHeader"))
            ' Terminal 3 gets the template's checker printers 5 and 6.
            Assert.Equal(",5,6,", p.CheckerPrinterDataList(0, 3, c))
            Assert.Equal(",G1,", p.ComputerProductGroupDataList(0, 2, c))
            ' For properties with KeyTypeID 3, new key 3 gets the template's value (10 becomes 7).
            ' Property 11, which has no template value, gets 0.
            Assert.Equal({"10:7", "11:0"}, Column(db.Query("SELECT * FROM ProgramPropertyValue WHERE KeyID=3 ORDER BY PropertyID"), "PropertyID", "PropertyValue"))

            ' A non-numeric level rolls the whole clone back.
            Assert.StartsWith("Falied : ", p.SaveAsComputer(New FakeRequest("ComputerID", "1", "ComputerName1", "X", "ProductLevelID", "x"), 1, 1, c))
            ' The count stays at 3, so the failed call added no terminal.
            Assert.Equal(3, p.ComputerInfo(0, 0, c).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Writes receipt headers for terminal 4 through the one-, three- and four-header overloads,
    ''' and checks which document types and languages each one fills.
    ''' </summary>
    <Fact>
    Public Sub ComputerReceipt_HeadersPerLanguage()
        Using db As New TestDatabase
            db.Execute("INSERT INTO Language (LangID, LangName) VALUES (1,'E'), (2,'T')")
            Dim p As New CPreferences, c = db.Connection
            ' The single header is written for every language, so it can be read back for language
            ' 2.
            Assert.True(p.UpdateComputerReceipt(4, "O'Neil", 1, c))
            Assert.Equal("O'Neil", p.ComputerReceipt(4, 2, c).Rows(0)("DocumentTypeHeader"))
            ' The three headers go to document types 8, 11 and 33. The whitespace-only header for
            ' 11 is stored empty, as the next line shows.
            Assert.True(p.UpdateComputerReceipt(4, "R1", "  ", "CM", 1, c))
            Assert.Equal({"8:1:R1", "8:2:R1", "11:1:", "11:2:", "33:1:CM", "33:2:CM"}, Column(db.Query("SELECT * FROM DocumentType WHERE ComputerID=4 ORDER BY DocumentTypeID, LangID"), "DocumentTypeID", "LangID", "DocumentTypeHeader"))
            Using tr As MySqlTransaction = c.BeginTransaction()
                ' With four headers, the first goes to types 4 (with "B" appended) and 8, and the
                ' rest go to 11, 33 and 61.
                Assert.True(p.UpdateComputerReceipt(4, "N", "F", "", "D", 1, c, tr))
                tr.Commit()
            End Using
            Assert.Equal({"4:NB", "8:N", "11:F", "33:", "61:D"}, Column(db.Query("SELECT * FROM DocumentType WHERE ComputerID=4 AND LangID=2 AND ShopID=0 ORDER BY DocumentTypeID"), "DocumentTypeID", "DocumentTypeHeader"))
            ' Ten rows in total are five document types times two languages, so repeated updates
            ' replace rows instead of adding more.
            Assert.Equal(10, db.Query("SELECT * FROM DocumentType").Rows.Count)
            ' Language 0 matches no stored header, and so does document type 8 in language 0.
            Assert.Equal(0, p.ComputerReceipt(4, 0, c).Rows.Count)
            Assert.Equal(0, p.ComputerReceipt(4, 8, 0, c).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Assigns checker printers and product groups to terminal 5 from comma lists, then reads them
    ''' back as lists and as tables.
    ''' </summary>
    <Fact>
    Public Sub CheckerPrintersAndProductGroups_PerTerminal()
        Using db As New TestDatabase
            ' Printer 4 is marked deleted.
            db.Execute("INSERT INTO Printers (PrinterID, PrinterName, Deleted) VALUES (1,'Main',0), (3,'Bar',0), (2,'Kitchen',0), (4,'Old',1)")
            db.Execute("INSERT INTO ProductGroup (ProductGroupCode, ProductGroupName, ProductLevelID, IsComment, Deleted) VALUES ('G2','Drinks',2,0,0), ('G1','Food',2,0,0), ('GC','Note',2,1,0), ('G3','Other',3,0,0), ('G9','Gone',2,0,1); INSERT INTO ComputerAccess (ComputerID, ProductLevelID, StockToInvID) VALUES (5,2,2)")
            Dim p As New CPreferences, c = db.Connection
            ' Entries "x" and "0" are dropped, so "2,x,0,3" is stored as ",2,3,".
            Assert.True(p.CheckerPrinter_Add(0, 5, "2,x,0,3", c))
            Assert.Equal(",2,3,", p.CheckerPrinterDataList(0, 5, c))
            ' A second call replaces the set instead of adding to it.
            Assert.True(p.CheckerPrinter_Add(0, 5, "3", c))
            Assert.Equal(",3,", p.CheckerPrinterDataList(0, 5, c))
            ' Computer 0 is rejected with False.
            Assert.False(p.CheckerPrinter_Add(0, 0, "3", c))
            ' Main (ID 1) and the deleted printer Old are absent, and the rest are sorted by the
            ' given column.
            Assert.Equal({"Bar", "Kitchen"}, Column(p.CheckerPrinterData(0, "PrinterName", c), "PrinterName"))
            Assert.Equal({"3", "2"}, Column(p.CheckerPrinterData(0, "PrinterID DESC", c), "PrinterID"))
            ' An unknown sort column falls back to PrinterID ascending instead of failing.
            Assert.Equal({"2", "3"}, Column(p.CheckerPrinterData(0, "Nope DESC", c), "PrinterID"))
            ' A non-zero first argument selects one printer by ID.
            Assert.Equal({"Kitchen"}, Column(p.CheckerPrinterData(2, "", c), "PrinterName"))

            ' The blank entry in "G1, ,G2" is dropped and the spaces are trimmed.
            Assert.True(p.ComputerProductGroup_Add(0, 5, "G1, ,G2", c))
            Assert.Equal(",G1,G2,", p.ComputerProductGroupDataList(0, 5, c))
            ' Only G1 and G2 come back. The comment group GC, the deleted G9 and level 3's G3 are
            ' all absent.
            Assert.Equal({"G1", "G2"}, Column(p.ComputerProductGroup(5, c), "ProductGroupCode"))
            ' Computer 6 has no access row, so no groups are returned.
            Assert.Equal(0, p.ComputerProductGroup(6, c).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Adds, edits and deletes receipt lines for shop 2. Line orders are checked after each change.
    ''' </summary>
    <Fact>
    Public Sub ReceiptLines_OneShopAddUpdateDelete()
        Using db As New TestDatabase
            Dim p As New CPreferences, c = db.Connection
            ' The positions used are -99 (append), -1 (top) and 1 (after the first line). Position
            ' 99 names no line, so it returns False. Line type 2 numbers its own lines separately.
            Assert.Equal({True, True, True, True, False, True, True}, {p.ReceiptAdd(2, -99, 1, "Second", c), p.ReceiptAdd(2, -1, 1, "First", c), p.ReceiptAdd(2, 1, 1, "Middle", c), p.ReceiptAdd(2, -99, 2, "Foot", c), p.ReceiptAdd(2, 99, 1, "X", c), p.ReceiptUpdate(2, 3, "Mid's", c), p.ReceiptUpdate(2, 4, " ", c)})
            ' Line type -1 returns both types. Orders run in steps of 2: First 2, Mid's 4, Second
            ' 6. The footer's text of one space is stored empty.
            Assert.Equal({"1:2:First", "1:4:Mid's", "1:6:Second", "2:2:"}, Column(p.ReceiptInfo(2, -1, c), "LineType", "LineOrder", "TextInLine"))
            ' Deletes the line of type 1 at order 2. An order of 0 returns False.
            Assert.Equal({True, False}, {p.ReceiptDel(2, 1, 2, c), p.ReceiptDel(2, 1, 0, c)})
            ' After the delete, the remaining lines are renumbered from 2 in steps of 2.
            Assert.Equal({"2:Mid's", "4:Second"}, Column(p.ReceiptInfo(2, 1, c), "LineOrder", "TextInLine"))
            Assert.Equal(0, p.ReceiptInfo(0, 1, c).Rows.Count)
            Assert.Equal(0, p.ReceiptInfo(2, -99, c).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Applies receipt-line adds, updates and deletes to several shops at once, and checks each
    ''' shop's resulting lines.
    ''' </summary>
    <Fact>
    Public Sub ReceiptLines_SeveralShopsAtOnce()
        Using db As New TestDatabase
            Dim p As New CPreferences, c = db.Connection, shops = {2, 3}
            Dim lines = Function(shop As Integer) Column(p.ReceiptInfo(shop, 1, c), "LineOrder", "TextInLine")
            ' Each add inserts one row per listed shop. Thanks gets IDs 1 and 2, Welcome gets IDs
            ' 3 and 4, and Mid, for shop 2 only, gets ID 5.
            Assert.Equal({True, True, True}, {p.ReceiptAddForGlobalConfig(-99, 1, "Thanks", shops, c), p.ReceiptAddForGlobalConfig(-1, 1, "Welcome", shops, c), p.ReceiptAddForGlobalConfig(1, 1, "Mid", {2}, c)})
            Assert.Equal({"1:2", "2:3", "3:2", "4:3", "5:2"}, Column(db.Query("SELECT * FROM ReceiptHeaderFooter ORDER BY ID"), "ID", "ProductLevelID"))
            ' Updating ID 3 (shop 2's Welcome) also changes shop 3's Welcome. ID 99 returns False.
            Assert.Equal({True, False}, {p.ReceiptUpdateForGlobalConfig(3, "Hello", shops, c), p.ReceiptUpdateForGlobalConfig(99, "x", shops, c)})
            Assert.Equal({"2:Hello", "4:Mid", "6:Thanks"}, lines(2))
            Assert.Equal({"2:Hello", "4:Thanks"}, lines(3))
            ' Deleting ID 4 (shop 3's Hello) also removes shop 2's Hello, and both shops are
            ' renumbered from 2.
            Assert.Equal({True, False}, {p.ReceiptDelForGlobalConfig(1, 4, shops, c), p.ReceiptDelForGlobalConfig(1, 99, shops, c)})
            Assert.Equal({"2:Mid", "4:Thanks"}, lines(2))
            Assert.Equal({"2:Thanks"}, lines(3))
            ' Expects the reorder call to return 0 for line type 1.
            Assert.Equal(0, p.ReceiptReOrderForGlobalConfig(1, shops, c))
        End Using
    End Sub

    ''' <summary>
    ''' Reads user-defined field definitions, groups and options with their filters, deletes options
    ''' and fields, and checks the group counts.
    ''' </summary>
    <Fact>
    Public Sub UserDefinedFields_DefinitionsGroupsOptions()
        Using db As New TestDatabase
            db.Execute("INSERT INTO UDDType (UDDTypeID, UDDTypeName) VALUES (1,'Text'), (3,'Check'); INSERT INTO UDDProp (UDDPropID, UDDPropName) VALUES (1,'Member'), (2,'Staff'), (3,'Both')")
            db.Execute("INSERT INTO UserDefineDataGroup (UDDGID, UDDGName, UDDGOrder, MemberOrStaff, Deleted) VALUES (1,'Personal',2,1,0), (2,'Work',1,1,0), (3,'Old',0,1,1)")
            ' Field 4 is deleted, and field 5 belongs to staff (MemberOrStaff 2). The rest belong
            ' to members.
            db.Execute("INSERT INTO UserDefineData (UDDID, UDDGID, UDDTypeID, UDDPropID, MemberOrStaff, Deleted) VALUES (1,1,1,1,1,0), (2,1,3,3,1,0), (3,2,1,2,1,0), (4,2,1,1,1,1), (5,2,1,2,2,0)")
            ' Option 1 is referenced by a stored value, and option 2 is not.
            db.Execute("INSERT INTO UserDefineOption (OptionID, UDDID, OptionName) VALUES (1,2,'Golf'), (2,2,'Chess'), (3,3,'x'); INSERT INTO UserDefineValue (MemberStaffID, MemberOrStaff, UDDID, OptionID) VALUES (10,1,2,1)")
            Dim p As New CPreferences, c = db.Connection
            ' Member fields that are not deleted are 1, 2 and 3.
            Assert.Equal({"1", "2", "3"}, Column(p.UserDefineData(0, 1, c), "UDDID"))
            Assert.Equal({"Check:Both"}, Column(p.UserDefineData(2, 0, c), "UDDTypeName", "UDDPropName"))
            ' For group 2, a last argument of 0 returns both member field 3 and staff field 5. A
            ' value of 1 narrows the result to field 3.
            Assert.Equal({"3", "5"}, Column(p.UserDefineData(2, 0, 0, c), "UDDID"))
            Assert.Equal({"3"}, Column(p.UserDefineData(2, 0, 1, c), "UDDID"))
            Assert.Equal({"Staff"}, Column(p.UDDProp(2, c), "UDDPropName"))
            Assert.Equal({"Chess", "Golf"}, Column(p.UDDOption(2, c), "OptionName"))
            Assert.Equal({"1", "2"}, Column(p.GetOptionInfo(2, c), "OptionID"))
            ' Option 1 is still used by member 10's value, so deletion is refused with a message.
            Assert.StartsWith("Cannot be deleted", p.DeleteOption(1, c))
            Assert.Equal("Success", p.DeleteOption(2, c))
            ' After option 2 is removed, options 1 and 3 remain.
            Assert.Equal(2, p.UDDOption(0, c).Rows.Count)
            ' Groups are ordered by UDDGOrder, so Work (1) comes before Personal (2). The deleted
            ' group Old is absent.
            Assert.Equal({"Work", "Personal"}, Column(p.GetUDDGInfo(0, 1, c), "UDDGName"))
            ' With a first argument of 1, Personal counts fields 1 and 2. Work, whose only
            ' property-1 field (4) is deleted, is absent.
            Assert.Equal({"Personal:2"}, Column(p.GetUDDGInfo1(1, 0, 1, c), "UDDGName", "total"))
            Assert.Equal({"Work:2", "Personal:1"}, Column(p.GetUDDGInfo1(2, 0, 1, c), "UDDGName", "total"))
            Assert.All({p.DelUDD(2, 2, c), p.DelUDD(1, 1, c)}, Sub(r) Assert.Equal("Success", r))
            ' Judged by what remains, the two calls deleted group 2 along with its fields, and
            ' field 1. Only field 2 is left.
            Assert.Equal({"2"}, Column(p.UserDefineData(0, 0, c), "UDDID"))
            Assert.Equal({"Personal"}, Column(p.GetUDDGInfo(0, 0, c), "UDDGName"))
        End Using
    End Sub

    ''' <summary>
    ''' Saves user-defined values from request fields for a member and for a staff record, then
    ''' checks text, number, checkbox and date storage and the update rules.
    ''' </summary>
    <Fact>
    Public Sub UserDefinedValues_SaveAndReadForMember()
        Using db As New TestDatabase
            ' YearSetting 1 switches on the year conversion seen below. Fields 1, 2, 3 and 4 have
            ' types 1, 2, 3 and 5.
            db.Execute("UPDATE Property SET YearSetting=1 WHERE ID=1; INSERT INTO Members (MemberID) VALUES (5), (100001); INSERT INTO UserDefineData (UDDID, UDDGID, UDDName, UDDTypeID) VALUES (1,1,'Nick',1), (2,1,'Age',2), (3,1,'Hobby',3), (4,1,'Born',5)")
            db.Execute("INSERT INTO UserDefineOption (OptionID, UDDID, OptionName) VALUES (1,3,'Golf'), (2,3,'Chess')")
            Dim p As New CPreferences, c = db.Connection
            ' Field keys take the form prefix_ID:type:UDDID. MemberStaffID 0 makes the values land
            ' on member 5.
            Dim req As New FakeRequest("MemberOrStaff", "1", "MemberStaffID", "0", "txt_ID:1:1", "Bob's", "num_ID:2:2", "42", "chk_ID:3:3", "1,2",
                                       "dd_ID:5:4", "5", "mm_ID:5:4", "1", "yy_ID:5:4", "2567")
            Assert.Equal("Success", p.AddUpdateUDD(req, c))
            ' CONCAT_WS skips NULLs, so field 2 shows no text part. Each checked option gets its
            ' own row. Year 2567 is stored as 2024, a difference of 543, giving 2024-01-05.
            Assert.Equal({"1:Bob's:0:0", "2:42:0", "3:0:1", "3:0:2", "4:0:0:2024-01-05"}, Column(db.Query("SELECT CONCAT_WS(':', UDDID, UDVText, ROUND(UDVValue), OptionID, UDVDate) AS v FROM UserDefineValue WHERE MemberStaffID=5 AND HistoryGroupID=0 ORDER BY UDDID, OptionID"), "v"))
            ' The test sorts the names itself because the method's order isn't asserted.
            Assert.Equal({"Chess", "Golf"}, Column(p.UDDValue(5, 1, 3, 0, c), "OptionName").OrderBy(Function(x) x).ToArray())
            Assert.Equal(5, p.UDDValue1(5, 1, 0, 0, c).Rows.Count)
            Assert.Equal(2, p.UDDValueGroup(1, 5, 1, 3, 0, c).Rows.Count)

            ' Blank text and a non-numeric number keep the stored values; the options are replaced; a bad date removes the date.
            req = New FakeRequest("MemberOrStaff", "1", "MemberStaffID", "5", "txt_ID:1:1", " ", "num_ID:2:2", "abc", "chk_ID:3:3", "2",
                                  "dd_ID:5:4", "31", "mm_ID:5:4", "2", "yy_ID:5:4", "2567")
            Assert.Equal("Success", p.AddUpdateUDD(req, c))
            ' Bob's and 42 are kept. The options are now only 2. Day 31 of month 2 is invalid, so
            ' field 4's date row is gone.
            Assert.Equal({"1:Bob's:0.0000:0", "2::42.0000:0", "3::0.0000:2"}, Column(p.UDDValueGroup(0, 5, 1, 0, 0, c), "UDDID", "UDVText", "UDVValue", "OptionID"))
            ' A non-numeric MemberOrStaff returns an empty string, not "Success".
            Assert.Equal("", p.AddUpdateUDD(New FakeRequest("MemberOrStaff", "x"), c))
            ' A new staff record (ID 0) gets its own values, not the newest member.
            db.Execute("INSERT INTO Staffs (StaffID) VALUES (7)")
            Assert.Equal("Success", p.AddUpdateUDD(New FakeRequest("MemberOrStaff", "2", "MemberStaffID", "0", "txt_ID:1:1", "Chef"), c))
            ' Expects the values to be stored under staff 7.
            Assert.Equal({"7:Chef"}, Column(db.Query("SELECT CONCAT_WS(':', MemberStaffID, UDVText) AS v FROM UserDefineValue WHERE MemberOrStaff=2"), "v"))
        End Using
    End Sub

    ''' <summary>
    ''' Calls each AddUpdatePayType overload. The early ones return "Success" and the later ones
    ''' return the TypeID. The test checks IDs, codes, other-receipt document types, culture
    ''' handling, rollback on errors, and deletion.
    ''' </summary>
    <Fact>
    Public Sub PayTypes_EveryOverloadAddsAndUpdates()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode) VALUES (1,'HQ'), (2,'B1'), (3,'BR01'); INSERT INTO Language (LangID) VALUES (1), (2)")
            Dim p As New CPreferences, c = db.Connection
            ' Each of these eight overloads reports success with the string "Success".
            Assert.All({p.AddUpdatePayType(0, 1, "Voucher", "Voucher", "0", 0, 0, 1, c),
                        p.AddUpdatePayType(0, 1, "Card", "Card", "1.5", 1, 0, 0, "3", c),
                        p.AddUpdatePayType(0, 1, "Cheque", "Cheque", "0", 0, 0, 0, "4", 1, c),
                        p.AddUpdatePayType(0, 1, "Coupon", "Coupon", "0", 0, 0, 0, "5", 0, 2, 1, c),
                        p.AddUpdatePayType(0, 1, "QR", "QR", "0", 0, 0, 0, "6", 0, 0, 0, "QR1", c),
                        p.AddUpdatePayType(0, 1, "Gift", "Gift", "0", 0, 0, 0, "7", 0, 0, 0, "GF", "50", 1, "10", "100", c),
                        p.AddUpdatePayType(0, 1, "Sign", "Sign", "0", 0, 0, 0, "8", 0, 0, 0, "SG", "0", 0, "0", "0", 1, "2", c),
                        p.AddUpdatePayType(0, 1, "Prop", "Prop", "0", 0, 0, 0, "9", 0, 0, 0, "PR", "0", 0, "0", "0", 0, "1", "P1", c)}, Sub(r) Assert.Equal("Success", r))
            ' The longer overloads return the new TypeID as an integer instead of a status string.
            Assert.Equal(104, p.AddUpdatePayType(0, 1, "T22", "T22", "0", 0, 0, 2, "10", 0, 0, 0, "C22", "0", 0, "0", "0", 0, "1", "", 1, c))
            Assert.Equal(105, p.AddUpdatePayType(0, 1, "T24", "T24", "0", 0, 0, 0, "11", 0, 0, 0, "C24", "0", 0, "0", "0", 0, "1", "", 0, 3, 4, c))
            Assert.Equal(106, p.AddUpdatePayType(0, 1, "C30", "T30", "T30", 12D, 0D, 0, 0, 0, 0, 0, 0, 1, 0, 0D, 0, 0D, 0D, 1, 0, 7, 0, 1, "1", "", 0, 0, 0, c))
            ' The first four types get IDs 1 to 4 and codes of "c" plus their ID. Later types keep
            ' the code they were given, with IDs starting at 100. PayTypeOrdering comes from the
            ' numeric string argument.
            Assert.Equal({"1:c1:1:0:0", "2:c2:0:3:0", "3:c3:0:4:0", "4:c4:0:5:2", "100:QR1:0:6:0", "101:GF:0:7:0", "102:SG:0:8:0", "103:PR:0:9:0", "104:C22:1:10:0", "105:C24:0:11:0", "106:C30:0:12:0"},
                         Column(db.Query("SELECT * FROM PayType ORDER BY TypeID"), "TypeID", "PayTypeCode", "IsOtherReceipt", "PayTypeOrdering", "ConvertPayTypeTo"))
            ' Language-2 headers for pay type 1's document types in shops 2 and 3.
            Assert.Equal({"101:2:B1S1", "101:3:HQS1", "102:2:B1V1", "102:3:HQV1"}, Column(db.Query("SELECT * FROM DocumentType WHERE LangID=2 AND DocumentTypeID IN (101,102) AND ShopID>1 ORDER BY 1, 3"), "DocumentTypeID", "ShopID", "DocumentTypeHeader"))
            ' Each other-receipt pay type gets a sale and void document type pair: 101/102 for
            ' type 1, and 103/104 for type 104.
            Assert.Equal({"1:101:102", "104:103:104"}, Column(db.Query("SELECT * FROM PaymentTypeMaterialDocument ORDER BY PayTypeID"), "PayTypeID", "SaleDocumentTypeID", "VoidDocumentTypeID"))

            ' Updates keep the TypeID; an other receipt chosen on update gets its document types then.
            Assert.Equal("Success", p.AddUpdatePayType(2, 1, "Card2", "Card2", "2", 0, 0, 0, "3", 0, 9, 0, c))
            ' Updating 105 returns the same ID. The last numeric argument, 8, lands in
            ' DefaultBankName, as checked below.
            Assert.Equal(105, p.AddUpdatePayType(105, 1, "T24", "T24", "0", 0, 0, 0, "11", 0, 0, 0, "C24", "0", 0, "0", "0", 0, "1", "", 0, 3, 8, c))
            ' The other-receipt flag is turned on during this update, so its material-document row
            ' is created now.
            Assert.Equal(106, p.AddUpdatePayType(106, 1, "C30", "T30b", "T30", 12D, 0D, 0, 0, 1, 1, 0, 0, 1, 0, 0D, 0, 0D, 0D, 1, 0, 9, 0, 1, "1", "", 0, 0, 0, c))
            Assert.Equal({"2:Card2:9:0", "105:T24:0:8", "106:T30b:0:0"}, Column(db.Query("SELECT * FROM PayType WHERE TypeID IN (2,105,106) ORDER BY TypeID"), "TypeID", "PayType", "ConvertPayTypeTo", "DefaultBankName"))
            Assert.Equal({"106:9:1:1"}, Column(db.Query("SELECT * FROM PaymentTypeMaterialDocument a, PayType b WHERE a.PayTypeID=b.TypeID AND TypeID=106"), "TypeID", "OtherReceiptPrinterID", "IsPrintOtherReceipt", "UseNoRoundingPrice"))
            ' Fractional amounts are written the same under a comma-decimal culture.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' Under de-DE the decimal separator is a comma, so the amounts would be written
            ' wrongly if they were formatted with the current culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.Equal(106, p.AddUpdatePayType(106, 1, "C30", "T30b", "T30", 12D, 1.5D, 0, 0, 1, 1, 0, 0, 1, 0, 2.5D, 0, 0.5D, 99.5D, 1, 0, 9, 0, 1, "1", "", 0, 0, 0, c))
            Finally
                ' Restores the original culture so later tests aren't affected.
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            ' Adding 0e0 turns the decimals into doubles, which print without padding zeros, for
            ' example 99.5.
            Assert.Equal({"1.5:2.5:0.5:99.5"}, Column(db.Query("SELECT PrepaidDiscountPercent + 0e0 AS a, DefaultPayPrice + 0e0 AS b, MinimumCanPayPrice + 0e0 AS c, MaximumCanPayPrice + 0e0 AS d FROM PayType WHERE TypeID=106"), "a", "b", "c", "d"))

            ' A non-numeric amount rolls the insert back and the error reaches the caller.
            Assert.ThrowsAny(Of Exception)(Function() p.AddUpdatePayType(0, 1, "Bad", "Bad", "x", 0, 0, 0, "1", 0, 0, 0, "B", "0", 0, "0", "0", 0, "1", "", 0, 0, 0, c))
            ' The failed insert left no pay type 107 behind.
            Assert.Equal(0, p.PayTypeInfo(107, c).Rows.Count)
            ' So does an other-receipt pay type whose document types cannot be made without shop 1.
            db.Execute("UPDATE ProductLevel SET ProductLevelID=4 WHERE ProductLevelID=1")
            Assert.ThrowsAny(Of Exception)(Function() p.AddUpdatePayType(0, 1, "Bad", "Bad", "0", 0, 0, 1, "13", 0, 0, 0, "BD", c))
            Assert.Equal(0, db.Query("SELECT * FROM PayType WHERE PayTypeCode='BD'").Rows.Count)
            db.Execute("UPDATE ProductLevel SET ProductLevelID=1 WHERE ProductLevelID=4")
            Assert.True(p.DelPayType(1, c))
            ' Deleting pay type 1 flags its document types 101 and 102 in every shop and language:
            ' 2 types × 3 shops × 2 languages = 12 rows.
            Assert.Equal(12, db.Query("SELECT * FROM DocumentType WHERE DocumentTypeID IN (101,102) AND Deleted=1").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Adds and renames payment groups in two languages, counts the pay types in each group, and
    ''' deletes a group.
    ''' </summary>
    <Fact>
    Public Sub PayTypeGroups_AddUpdateCountDelete()
        Using db As New TestDatabase
            db.Execute("INSERT INTO PayType (TypeID, PayType, PayTypeGroupID, Deleted) VALUES (1,'a',1,0), (2,'b',1,0), (3,'c',1,1)")
            Dim p As New CPreferences, c = db.Connection
            ' -1 asks for a new group. The call with an empty first name still reports success. ID
            ' 2 renames Card in both languages.
            Assert.All({p.AddUpdatePayTypeGroup(-1, "Cash", "Ngoen", c), p.AddUpdatePayTypeGroup(-1, "Card", "Bat", c), p.AddUpdatePayTypeGroup(-1, "", "Nothing", c), p.AddUpdatePayTypeGroup(2, "Cards", "Bat's", c)}, Sub(r) Assert.Equal("Success", r))
            ' Group 1 counts pay types a and b but not the deleted c, giving 2. The group added
            ' with an empty name is not listed.
            Assert.Equal({"1:Cash:2", "2:Cards:0"}, Column(p.PaymentGroup(-1, 1, c), "PayTypeGroupID", "PayTypeGroupName", "totalRecord"))
            ' Group 2 comes back as one row per language.
            Assert.Equal({"Cards", "Bat's"}, Column(p.PaymentGroup(2, 0, c), "PayTypeGroupName"))
            Assert.True(p.DelPayTypeGroup(2, c))
            ' After group 2 is deleted, only group 1's two language rows remain.
            Assert.Equal({"1", "1"}, Column(p.PaymentGroup(-1, 0, c), "PayTypeGroupID"))
            ' No helper table named DummyPayTypeGroup is left behind.
            Assert.Equal(0, db.Query("SHOW TABLES LIKE 'DummyPayTypeGroup'").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Reports which shops offer pay type 5 on their terminals, then adds pay type 5 to the listed
    ''' shops and removes it from the rest.
    ''' </summary>
    <Fact>
    Public Sub PayTypesPerShop_ListAndApply()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop) VALUES (1,'HQ',1), (2,'Shop 1',1), (3,'Shop 2',1), (4,'Shop 3',1)")
            db.Execute("INSERT INTO ComputerName (ComputerID, ComputerName, PayTypeAvailable, ProductLevelID) VALUES (1,'P1',',1,5,',2), (2,'P2',',5,',2), (3,'P3',',1,',3), (4,'P4','',3)")
            Dim p As New CPreferences, c = db.Connection
            Dim cols As DataTable = Nothing, sel As DataTable = Nothing
            ' The two tables come back through the ByRef arguments, and the return value is "Ok".
            Assert.Equal("Ok", p.ShopPayType(cols, sel, 5, c))
            Assert.Equal({"2", "4"}, Column(sel, "ProductLevelID"))
            Assert.Equal({"Shop 2"}, Column(cols, "ProductLevelName"))
            Dim list As New System.Web.UI.WebControls.ListBox
            list.Items.Add(New System.Web.UI.WebControls.ListItem("Shop 2", "3"))
            ' Only Shop 2 (level 3) is listed. Its terminals gain ",5,", while level 2's terminals
            ' lose 5. P2's ",5," shrinks to ",".
            Assert.Equal("Success", p.ApplyPayTypeToShop(Nothing, list, 5, c))
            Assert.Equal({",1,", ",", ",1,5,", ",5,"}, Column(db.Query("SELECT * FROM ComputerName ORDER BY ComputerID"), "PayTypeAvailable"))
            p.ShopPayType(cols, sel, 5, c)
            ' After the apply, levels 3 and 4 are reported instead of 2 and 4.
            Assert.Equal({"3", "4"}, Column(sel, "ProductLevelID"))
        End Using
    End Sub

    ''' <summary>
    ''' Adds, updates, lists and deletes deposit banks from request fields.
    ''' </summary>
    <Fact>
    Public Sub DepositBanks_AddUpdateListDelete()
        Using db As New TestDatabase
            Dim p As New CPreferences, c = db.Connection
            ' BankID 0 adds a bank, and BankID 1 updates the first one. The apostrophe and
            ' trailing backslash must survive storage.
            Assert.All({p.AddUpdateDepositBank(New FakeRequest("BankID", "0", "BankName", "KBank", "BankDesp", "Main", "BankAccountNo", "111"), c), p.AddUpdateDepositBank(New FakeRequest("BankID", "0", "BankName", "O'Bank\", "BankDesp", "Alt", "BankAccountNo", "222"), c), p.AddUpdateDepositBank(New FakeRequest("BankID", "1", "BankName", "KBank", "BankDesp", "Main2", "BankAccountNo", "333"), c)}, Sub(r) Assert.Equal("Success", r))
            Assert.Equal({"1:KBank:333", "2:O'Bank\:222"}, Column(p.DepositBankData(0, "", c), "BankID", "BankName", "BankAccountNo"))
            Assert.Equal({"Main2"}, Column(p.DepositBankData(1, "", c), "BankDesp"))
            ' The display list starts with a placeholder row, followed by "Desp:Name:Account"
            ' entries in text order.
            Assert.Equal({"--Select Bank--", "Alt:O'Bank\:222", "Main2:KBank:333"}, Column(p.DepositBankData2(0, "", c), "DisplayBankA"))
            Assert.True(p.DepositBankDel(2, c))
            Assert.Equal({"KBank"}, Column(p.DepositBankData(0, "BankID DESC", c), "BankName"))
        End Using
    End Sub

    ''' <summary>
    ''' Stores up to two deposit banks per shop from fields named ShopIDslot:shop, then reads them
    ''' back per shop.
    ''' </summary>
    <Fact>
    Public Sub DepositBanksPerShop_SlotsWrittenAndRead()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop) VALUES (1,'HQ',0), (2,'Shop 1',1), (3,'Shop 2',1); INSERT INTO DepositBank (BankID, BankName, BankDesp, BankAccountNo) VALUES (1,'K','d1','111'), (2,'S','d2','222'), (3,'B','d3','333')")
            Dim p As New CPreferences, c = db.Connection
            ' Shop 2 gets banks 1 and 2. Shop 3 gets bank 3 in slot 1, and slot 2's "x" is
            ' ignored, as is the unrelated field Other.
            Dim req As New FakeRequest("ShopID1:2", "1", "ShopID2:2", "2", "ShopID1:3", "3", "ShopID2:3", "x", "Other", "1")
            Assert.Equal("Success", p.DepositBankShopLinkUpdate(req, c))
            ' Shop 3's empty second slot shows up as blank name and account columns.
            Assert.Equal({"2:1:2:S:222", "3:3:::"}, Column(p.DepositBankShopLink(0, 0, "", c), "ShopID", "BankID1", "BankID2", "BankName2", "BankAccountNo_A2"))
            Assert.Equal({"K:S"}, Column(p.DepositBankShopLink(2, 0, 2, "", c), "BankName1", "BankName2"))
            Assert.Equal({"K", "S"}, Column(p.DepositBankShopData(0, 2, "", c), "BankName"))
            Assert.Equal({"3"}, Column(p.DepositBankShopData(3, 0, "", c), "ShopID"))
            ' A bank already in an earlier slot only clears the later slot.
            Assert.Equal("Success", p.DepositBankShopLinkUpdate(New FakeRequest("ShopID2:2", "1"), c))
            ' Slot 1's bank is the default bank. Putting bank 1 into shop 2's slot 2 left a single
            ' row with BankID 1 and DefaultBank 1.
            Assert.Equal({"1:1"}, Column(db.Query("SELECT * FROM DepositShopBank WHERE ShopID=2"), "BankID", "DefaultBank"))
        End Using
    End Sub

    ''' <summary>
    ''' Maps departments to report groups from request fields, then lists the mappings and group
    ''' types.
    ''' </summary>
    <Fact>
    Public Sub DepartmentGroups_MapAndList()
        Using db As New TestDatabase
            db.Execute("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName) VALUES (1,'G1','Food'); INSERT INTO ProductDept (ProductDeptID, ProductDeptCode, ProductDeptName, ProductGroupID) VALUES (1,'D1','Soup',1), (2,'D2','Rice',1), (3,'D3','Tea',1)")
            db.Execute("INSERT INTO ProductNewGroupType (ProductNewGroupType, ProductNewGroupTypeName) VALUES (1,'Report'), (2,'Menu')")
            db.Execute("INSERT INTO ProductNewGroup (ProductNewGroupID, ProductNewGroupName, ProductNewGroupType, ProductNewGroupOrdering) VALUES (1,'Hot',1,2), (2,'Cold',1,1), (3,'Drinks',2,1); INSERT INTO ProductNewGroupMapping (ProductNewGroupID, ProductDeptCode) VALUES (3,'D3'), (1,'D3')")
            Dim p As New CPreferences, c = db.Connection
            ' Each field maps a department to a group of type 1. A value of 0 removes D3's
            ' mapping. D9 and its "x" produce no mapping.
            Dim req As New FakeRequest("ProductDeptCode:D1", "1", "ProductDeptCode:D2", "2", "ProductDeptCode:D3", "0", "ProductDeptCode:D9", "x")
            Assert.Equal("Success", p.AddUpdateProductNewGroup(1, req, c))
            ' D3 now has no Report group, so its columns are blank.
            Assert.Equal({"D1:Hot:Report", "D2:Cold:Report", "D3::"}, Column(p.ProductNewGroupData(1, c), "ProductDeptCode", "ProductNewGroupName", "ProductNewGroupTypeName"))
            ' Type 0 shows D3's Menu group, which was untouched because only type 1 was updated.
            Assert.Equal({"D1:Hot", "D2:Cold", "D3:Drinks"}, Column(p.ProductNewGroupData(0, c), "ProductDeptCode", "ProductNewGroupName"))
            ' No Dummy helper tables other than DummyDate remain afterwards.
            Assert.Equal(0, db.Query("SHOW TABLE STATUS WHERE Name LIKE 'Dummy%' AND Name<>'DummyDate'").Rows.Count)
            Assert.Equal({"Report", "Menu"}, Column(p.ProductNewGroupTypeInfo(0, c), "ProductNewGroupTypeName"))
            ' Groups are ordered by ProductNewGroupOrdering: Cold (1), then Hot (2).
            Assert.Equal({"Cold", "Hot"}, Column(p.ProductNewGroup(1, c), "ProductNewGroupName"))
            Assert.Equal({"Food:Rice"}, Column(p.GetProductDeptByCode("D2", c), "ProductGroupName", "ProductDeptName"))
        End Using
    End Sub

    ''' <summary>
    ''' ExpenseMaterialProduct rebuilds the expense mapping tables only when the edition is 1.
    ''' </summary>
    <Fact>
    Public Sub ExpenseSetup_RefilledOnlyForEditionOne()
        Using db As New TestDatabase
            ' The stale row 9/9 and the duplicated G1 check how the tables are rebuilt.
            db.Execute("UPDATE Property SET SystemEditionID=1 WHERE ID=1; INSERT INTO MaterialGroup (MaterialGroupID) VALUES (1), (2); INSERT INTO ProductGroup (ProductGroupCode) VALUES ('G1'), ('G2'), ('G1'); INSERT INTO ExpenseMaterial (PMGroupID, PMMaterialGroupID) VALUES (9,9)")
            Dim p As New CPreferences, c = db.Connection
            ' The call returns no rows, but it rewrites both tables.
            Assert.Equal(0, p.ExpenseMaterialProduct(c).Rows.Count)
            ' The stale row is gone, and each material group is linked to PMGroupID 1.
            Assert.Equal({"1:1", "1:2"}, Column(db.Query("SELECT * FROM ExpenseMaterial ORDER BY PMMaterialGroupID"), "PMGroupID", "PMMaterialGroupID"))
            ' The duplicate G1 is stored once.
            Assert.Equal({"1:G1", "1:G2"}, Column(db.Query("SELECT * FROM ExpenseProduct ORDER BY PMProductGroupCode"), "PMGroupID", "PMProductGroupCode"))
            db.Execute("UPDATE Property SET SystemEditionID=2; INSERT INTO MaterialGroup (MaterialGroupID) VALUES (3)")
            p.ExpenseMaterialProduct(c)
            ' Under edition 2, the new material group 3 is not added, so the count stays at 2.
            Assert.Equal(2, db.Query("SELECT * FROM ExpenseMaterial").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Probes the schema for columns and tables.
    ''' </summary>
    <Fact>
    Public Sub SchemaProbes_ColumnsAndTables()
        Using db As New TestDatabase
            Dim p As New CPreferences, c = db.Connection
            ' CheckTableColumn returns True for a missing column and False for an existing one,
            ' the opposite of TableColCheck and CheckColumnExist.
            Assert.Equal({True, False, True, False, True, False, True, False}, {p.CheckTableColumn("PayType", "NoSuch", c), p.CheckTableColumn("PayType", "TypeID", c), p.TableColCheck("PayType", "PayTypeCode", c), p.TableColCheck("PayType", "NoSuch", c), p.CheckColumnExist("ComputerName", "PayTypeAvailable", c), p.CheckColumnExist("ComputerName", "NoSuch", c), p.CheckTableExist("PayType", c), p.CheckTableExist("NoSuchTable", c)})
        End Using
    End Sub

    ''' <summary>
    ''' GetFolder reuses a record's non-zero image folder, or otherwise returns the highest folder
    ''' plus one.
    ''' </summary>
    <Fact>
    Public Sub ImageFolder_ReusedOrNext()
        Using db As New TestDatabase
            db.Execute("CREATE TABLE Photos (PhotoID int, ImageFolder int NOT NULL DEFAULT 0); INSERT INTO Photos (PhotoID, ImageFolder) VALUES (1,12), (2,0), (3,7)")
            Dim p As New CPreferences, c = db.Connection
            ' New ID 0, folder-less ID 2 and unknown ID 99 all get 12 + 1 = 13. ID 3 keeps its
            ' folder 7.
            Assert.Equal({13, 13, 7, 13}, {0, 2, 3, 99}.Select(Function(id) p.GetFolder("Photos", "PhotoID", id, c)).ToArray())
            db.Execute("DELETE FROM Photos")
            ' With no rows, the next folder is 1.
            Assert.Equal(1, p.GetFolder("Photos", "PhotoID", 0, c))
        End Using
    End Sub

    ''' <summary>
    ''' Reads page texts from an XML resource file under the application path, and builds the HTML
    ''' language switcher from the available languages.
    ''' </summary>
    <Fact>
    Public Sub PageTexts_AndLanguageSwitcher()
        ' A unique temporary folder stands in for the application root.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Resources"))
        Try
            Dim xml As String = "<Texts>"
            For Each t In {"4,1,1,Save", "4,1,2,Back", "5,1,1,Else"}
                Dim f() As String = t.Split(","c)
                ' Each entry "page,type,id,value" becomes one Text element in language 1.
                xml &= "<Text><PageID>" & f(0) & "</PageID><TextType>" & f(1) & "</TextType><TextID>" & f(2) & "</TextID><LangID>1</LangID><TextValue>" & f(3) & "</TextValue></Text>"
            Next
            ' The file for language 1 is named with a two-digit number.
            IO.File.WriteAllText(IO.Path.Combine(dir, "Resources", "Language01.xml"), xml & "</Texts>")
            Using db As New TestDatabase
                db.Execute("INSERT INTO Language (LangID, LangName, LangFileLetter, IsAvailable) VALUES (1,'English','E',1), (2,'Thai','T',1), (3,'Lao',NULL,0)")
                Dim p As New CPreferences, c = db.Connection
                ' The path ends with a separator, so the resource folder can be appended directly.
                Dim req As New FakeRequest() With {.PhysicalApplicationPath = dir & IO.Path.DirectorySeparatorChar}
                Dim text As String = Nothing, langs As DataTable = Nothing
                ' Page 4 gives Save and Back. Page 5's text is left out.
                Assert.Equal({"Save", "Back"}, Column(p.GetLang(text, langs, "page.aspx?x=1", 4, 0, 0, req, c), "TextValue"))
                ' Lao is unavailable and has no file letter, so only E and T appear.
                Assert.Equal({"flag_E.png", "flag_T.png"}, Column(langs, "LangFileName"))
                ' Each link adds "&ToLangID=" to the given URL, which already has a query, and is
                ' preceded by a non-breaking space.
                Assert.Equal("&nbsp;<a href=""page.aspx?x=1&ToLangID=1""><img src=""../images/backoffice/flag_E.png"" border=""0"" title=""English""></a>" &
                             "&nbsp;<a href=""page.aspx?x=1&ToLangID=2""><img src=""../images/backoffice/flag_T.png"" border=""0"" title=""Thai""></a>", text)
                ' Text ID 2 on page 4 is Back.
                Assert.Equal({"Back"}, Column(p.GetLangData(4, 1, 2, req), "TextValue"))
                db.Execute("UPDATE Language SET IsAvailable=0 WHERE LangID=2")
                p.GetLang(text, langs, "page.aspx", 4, 0, 0, req, c)
                ' With only one language still available, no switcher HTML is produced.
                Assert.Equal("", text)
            End Using
        Finally
            ' Removes the temporary folder and its files even when an assertion fails.
            IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
