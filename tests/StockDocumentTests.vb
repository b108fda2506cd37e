' Stock documents, costing, exports, product links and inventory access.
Public Class StockDocumentTests
    Implements IDisposable
    ''' <summary>
    ''' An ODBC date escape rather than a plain quoted date. Doc passes it to AddUpdateDocument as
    ''' the date of every document it writes, and the searches pick their ranges around it.
    ''' </summary>
    Private Const Day1 As String = "{ d '2026-03-10' }"
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own CCategory
    ''' and its own TestDatabase.
    ''' </summary>
    Private ReadOnly cat As New CCategory
    Private ReadOnly db As New TestDatabase
    ''' <summary>
    ''' Every call to cat is handed this one connection. The rows inserted through db.Execute and
    ''' the transactions begun in the header and inventory-view tests therefore all go through the
    ''' same object.
    ''' </summary>
    Private ReadOnly cn As MySqlConnection = db.Connection

    ''' <summary>
    ''' xUnit calls this after each test, so the database built for one test is never seen by the
    ''' next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        db.Dispose()
    End Sub

    ' Levels 1-3, vendors, staff 5 (role 1), 6, 7 (role 2), materials 11, 12 (kg = 1000 g), types 1, 3, 7 of shop 2.
    Private Sub Seed()
        ' All the statements go in one call, separated by semicolons. The ids are fixed because
        ' the expected strings below name them directly. The 1000 ratio ties kg to g, which is why
        ' the detail rows store UnitSmallAmount as the amount times 1000.
        db.Execute("INSERT INTO ProductLevel (ProductLevelID,ProductLevelCode,ProductLevelName,IsShop,IsInv,DatabaseName,IPAddress) VALUES (1,'HQ','Head',0,1,'d1','h1'),(2,'S2','Shop 2',1,1,'d2','h2'),(3,'S3','Shop 3',1,1,'d3','h3');" &
            "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeName,DocumentTypeHeader,ShowOnSearch,MovementInStock,CalculateInProfitLoss,CalculateStandardProfitLoss) VALUES (1,1,2,'Receive','S2RC',1,1,1,1),(3,1,2,'Transfer','S2TR',0,-1,0,0),(7,1,2,'Count','S2CT',1,0,0,0);" &
            "INSERT INTO Vendors (VendorID,ShopID,VendorCode,VendorName) VALUES (1,2,'V1','Acme Foods'),(2,2,'V2','Best Meat');" &
            "INSERT INTO StaffRole (StaffRoleID,StaffRoleName) VALUES (1,'Clerk'),(2,'Cook');" &
            "INSERT INTO Staffs (StaffID,StaffRoleID,StaffFirstName,StaffLastName) VALUES (5,1,'Ann','Lee'),(6,2,'Bob','Ray'),(7,2,'Cy','Dee');" &
            "INSERT INTO UnitSmall (UnitSmallID,UnitSmallName) VALUES (1,'g'); INSERT INTO UnitLarge (UnitLargeID,UnitLargeName) VALUES (2,'kg'); INSERT INTO UnitRatio (UnitLargeID,UnitSmallID,UnitSmallRatio,UnitID) VALUES (2,1,1000,1);" &
            "INSERT INTO MaterialGroup (MaterialGroupID,MaterialGroupName) VALUES (1,'Dry'); INSERT INTO MaterialDept (MaterialDeptID,MaterialGroupID,MaterialDeptName) VALUES (1,1,'Baking');" &
            "INSERT INTO Materials (MaterialID,MaterialDeptID,MaterialCode,MaterialName,UnitSmallID,UnitLargeID) VALUES (11,1,'M11','Flour',1,2),(12,1,'M12','Sugar',1,2)")
    End Sub

    ' March 2026, shop 2: 1 receive (draft), 2 receive (finished), 3 transfer (refers to 1), 4 count (finished).
    Private Sub SeedDocs()
        ' Builds on Seed, so every id from Seed is also present here.
        Seed()
        ' Document 3 points back to document 1 through DocumentIDRef and takes stock from level 3
        ' through FromInvID. Only documents 2 and 4 are finished, so the month's cost of material
        ' 11 is 4 x 20 = 80 over 4 + 6 = 10 units. Document 4's price is 0.
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,VendorID,VendorShopID,FromInvID,ProductLevelID,DocumentStatus,InputBy,ApproveBy,DocumentIDRef,DocIDRefShopID) VALUES " &
            "(1,2,1,2026,3,1,'2026-03-02',1,2,0,2,0,5,0,0,0),(2,2,1,2026,3,2,'2026-03-20',2,2,0,2,2,5,6,0,0),(3,2,3,2026,3,1,'2026-03-05',0,0,3,2,1,6,0,1,2),(4,2,7,2026,3,1,'2026-03-06',0,0,0,2,2,5,5,0,0);" &
            "INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,ProductTax,UnitSmallAmount) VALUES (1,1,2,11,1,2,30,1,2000),(2,1,2,12,1,3,10,0,3000),(3,2,2,11,1,4,20,0,4000),(4,3,2,12,1,1,0,0,1000),(5,4,2,11,1,6,0,0,6000)")
    End Sub

    ' Group 1: dept 1 (100 of materials 11, 12; 200 of two 100s), dept 2 (set 700 of one 200); group 2: dept 3 (300,
    ' deleted 301, set-2 302). Finished March lines cost material 11 at 80/10, 12 at 10/2.
    Private Sub SeedProducts()
        ' Builds on SeedDocs. The finished document 6 added here gives material 12 a cost of 2 x 5
        ' = 10 over 2 units, which is 5 per unit.
        SeedDocs()
        ' Component group 2 of product 200 has an EndDate, so its recipe of 7 of material 12 is
        ' expected to stay out of costing. Product 200's current recipe refers to product 100
        ' instead of a material.
        db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (1,'G1','Food',2),(2,'G2','Drink',2);" &
            "INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptName) VALUES (1,1,'Bread'),(2,1,'Cake'),(3,2,'Tea');" &
            "INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductSet,Deleted) VALUES (100,1,'P100','Bun',0,0),(200,1,'P200','Two buns',1,0),(700,2,'P700','Set',7,0),(300,3,'P300','Tea',0,0),(301,3,'P301','Old',0,1),(302,3,'P302','Card',2,0);" &
            "INSERT INTO PComponentGroup (PGroupID,ProductID,EndDate) VALUES (1,100,NULL),(1,200,NULL),(2,200,'2025-01-01'),(1,700,NULL);" &
            "INSERT INTO ProductComponent (PGroupID,ProductID,SaleMode,MaterialID,MaterialAmount,UnitSmallID,Ordering) VALUES (1,100,1,11,0.2,1,1),(1,100,1,12,0.05,1,2),(1,200,1,100,2,0,1),(2,200,1,12,7,1,1),(1,700,1,200,1,0,1);" &
            "INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentDate,DocumentStatus,ProductLevelID) VALUES (6,2,1,2026,3,'2026-03-15',2,2);" &
            "INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,UnitSmallAmount) VALUES (7,6,2,12,1,2,5,2000)")
    End Sub

    Private Sub TempLine(id As Integer, type As Integer, docID As Integer, staff As Integer, product As Integer, amount As Decimal, price As Decimal)
        db.Execute("INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,StaffID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,UnitName,UnitSmallAmount,UnitID) VALUES (@p0,@p1,@p2,@p3,2,@p4,1,@p5,@p6,'g',@p5,1)", id, type, docID, staff, product, amount, price)
    End Sub

    ''' <summary>
    ''' Reads only the first row, so it suits aggregate queries, which always return one row.
    ''' Decimals come out as the database formats them, for example 2.0000, unlike the values R
    ''' returns.
    ''' </summary>
    Private Function Q(sql As String) As String
        Return String.Join("|", db.Query(sql).Rows(0).ItemArray)
    End Function

    ''' <summary>
    ''' Each row becomes its named columns joined by ':' and rows are joined by ','. Decimals go
    ''' through Double with the invariant culture so trailing zeros drop: 1250.5000 becomes 1250.5
    ''' and 0.2000 becomes 0.2. A DBNull becomes an empty field.
    ''' </summary>
    Private Shared Function R(t As DataTable, ParamArray cols() As String) As String
        Return String.Join(",", t.AsEnumerable().Select(Function(x) String.Join(":", cols.Select(Function(k) If(TypeOf x(k) Is Decimal, CDbl(x(k)).ToString(Globalization.CultureInfo.InvariantCulture), x(k).ToString())))))
    End Function

    ''' <summary>
    ''' Sorts the comma-separated entries. It is used where the method under test does not fix the
    ''' row order, so the expected text can name one order.
    ''' </summary>
    Private Shared Function S(list As String) As String
        Return String.Join(",", list.Split(","c).OrderBy(Function(x) x))
    End Function

    ''' <summary>
    ''' Fixes shop 2, vendor shop 2, the date Day1, staff 5 and 6, invoice INV-1 and reference shop
    ''' 2. Only the action, ids, type, status, reference and the free-form extra values vary between
    ''' calls.
    ''' </summary>
    Private Function Doc(action As String, docID As Integer, vendor As Integer, type As Integer, status As Integer, ref As Integer, ParamArray extra() As String) As String
        Return cat.AddUpdateDocument(action, 2, docID, vendor, 2, type, Day1, 5, 6, status, 0, "INV-1", ref, 2, extra, cn)
    End Function

    <Fact>
    Public Sub Documents_CreateEditSetStatusDelete()
        Seed()
        ' The third line belongs to staff 9 rather than staff 5, and the assertions below expect
        ' it to stay in DocDetailTemp after every save.
        TempLine(1, 1, 0, 5, 11, 2, 30) : TempLine(2, 1, 0, 5, 12, 3, 10) : TempLine(3, 1, 0, 9, 12, 1, 1)
        ' A blank in place of a NULL literal fails and rolls back; an unknown action does nothing.
        Assert.Contains("Exception", Doc("Add", 0, 1, 1, 0, 0, "", "", "NULL", "NULL"))
        ' The counts read after the unknown action also show that the failed Add above left no
        ' document behind and kept all three temporary lines.
        Assert.Equal("Invalid Param|0|3", Doc("Remove", 1, 0, 1, 0, 0, "") & "|" & Q("SELECT (SELECT COUNT(*) FROM Document),(SELECT COUNT(*) FROM DocDetailTemp)"))
        ' On success Add returns the new DocumentID as text. The extra values are remark, due
        ' date, term of payment and credit days. The remark with an apostrophe must come back
        ' unchanged.
        Assert.Equal("1", Doc("Add", 0, 1, 1, 0, 0, "it's new", "NULL", "2", "30"))
        ' The document is numbered 1 and saved as draft. It takes only staff 5's temporary lines,
        ' in line order, which leaves staff 9's line as the only one in DocDetailTemp.
        Assert.Equal("1|0|it's new|2|30|INV-1|11:2.0000:30.0000,12:3.0000:10.0000|9", Q("SELECT DocumentNumber,DocumentStatus,Remark,TermOfPayment,CreditDay,InvoiceRef,(SELECT GROUP_CONCAT(ProductID,':',ProductAmount,':',ProductPricePerUnit ORDER BY DocDetailID) FROM DocDetail),(SELECT GROUP_CONCAT(StaffID) FROM DocDetailTemp) FROM Document"))
        Assert.Equal("Success", Doc("Update", 1, 2, 1, 0, 0, "", "{ d '2026-04-01' }", "NULL", "NULL"))
        ' UpdateBy takes the second staff id that Doc passes, and the due date comes from the
        ' escape given as the second extra value.
        Assert.Equal("2|6|4", Q("SELECT VendorID,UpdateBy,MONTH(DueDate) FROM Document"))
        ' The same document is updated once for each of several types at level 3. The expectation
        ' below is read after the last pass, type 9, and the quoted 'H' is stored without its
        ' quotes.
        For Each t In {3, 5, 2, 9}
            Assert.Equal("Success", cat.AddUpdateDocument("Update", 2, 1, 2, 2, t, Day1, 5, 6, 0, 0, "", 0, 3, {"u" & t, "'H'"}, cn))
        Next
        Assert.Equal("u9|3|H|2", Q("SELECT Remark,ProductLevelID,DocumentHeader,FromInvID FROM Document"))
        ' The steps run in this order and each one sees the previous state. Status 1 sets
        ' ApproveBy, 0 clears it, 99 sets VoidBy and clears approval, and 2 sets ApproveBy and
        ' ReceiveBy while VoidBy stays 6.
        For Each st In {"1|6|0|0", "0|0|0|0", "99|0|6|0", "2|6|6|6"}
            Assert.Equal("Success", Doc("SetStatus", 1, 0, 1, CInt(st.Split("|"c)(0)), 0, ""))
            Assert.Equal(st, Q("SELECT DocumentStatus,ApproveBy,VoidBy,ReceiveBy FROM Document"))
        Next
        ' Transfer and modify: source inventory, small units, numbered per type.
        TempLine(4, 3, 0, 5, 11, 1, 0) : TempLine(5, 3, 0, 6, 12, 4, 0)
        ' AddTransfer returns the new id, 2, and takes both staff 5 and staff 6 transfer lines, as
        ' the two detail rows counted below show.
        Assert.Equal("2", Doc("AddTransfer", 0, 3, 3, 0, 0, ""))
        TempLine(6, 3, 0, 5, 11, 1, 0)
        ' The header comes from the second extra value. The single staff 5 line becomes document
        ' 3's only detail row.
        Assert.Equal("3", Doc("AddModify", 0, 3, 3, 0, 0, "", "'HDR'"))
        ' Both type-3 documents carry FromInvID 3 and small-unit lines. The minimum number 1 shows
        ' that numbering restarts for this type, separately from the receive numbered 1 above.
        Assert.Equal("1|3|1|2|1|HDR", Q("SELECT MIN(DocumentNumber),MAX(FromInvID),MIN(IsSmallUnit),(SELECT COUNT(*) FROM DocDetail WHERE DocumentID=2),(SELECT COUNT(*) FROM DocDetail WHERE DocumentID=3),MAX(DocumentHeader) FROM Document WHERE DocumentTypeID=3"))
        ' Receiving against 2 finishes both; UpdateRec saves the non-zero lines, finished.
        TempLine(7, 3, 2, 5, 11, 1, 0) : TempLine(8, 3, 2, 6, 12, 4, 0)
        ' The temporary lines name document 2 as their DocumentID, and Doc passes 2 as the
        ' reference, so the new document 4 is tied to transfer 2.
        Assert.Equal("4", Doc("AddRec", 0, 0, 3, 0, 2, ""))
        TempLine(9, 7, 0, 5, 11, 5, 0) : TempLine(10, 7, 0, 5, 12, 0, 0)
        ' UpdateRec saves a new document from the type-7 temporary lines. The line with amount 0
        ' is dropped, as the single detail row of document 5 shows.
        Assert.Equal("Success", Doc("UpdateRec", 0, 0, 7, 0, 0, ""))
        ' Transfer 2 and both new documents end finished (status 2) while transfer 3 stays draft.
        ' The one temporary line left is staff 9's line from the start.
        Assert.Equal("2:2,3:0,4:2,5:2|1|1", Q("SELECT GROUP_CONCAT(DocumentID,':',DocumentStatus ORDER BY DocumentID),(SELECT COUNT(*) FROM DocDetail WHERE DocumentID=5),(SELECT COUNT(*) FROM DocDetailTemp) FROM Document WHERE DocumentTypeID IN (3,7)"))
        ' These lookups are expected to return one row each: reference 2 with product 12 from
        ' document 4, and type 3 for document 2.
        Assert.Equal("2:12|3", R(cat.GetAmountDiff(4, 2, 12, cn), "DocumentIDRef", "ProductID") & "|" & R(cat.GetDocTypeID(2, 2, cn), "DocumentTypeID"))
        ' The older form writes the lines from the "<MaterialID>_ID" form keys.
        Assert.Equal("6", cat.AddUpdateDocument1("Modify", 0, 3, 5, Day1, 5, 5, 0, 0, "", 0, 2, {"r", "'M'"}, New FakeRequest("11_ID", "2.5", "12_ID", "1"), cn))
        ' The update names only material 11. Material 11 becomes 4 while the earlier line for
        ' material 12 keeps its amount of 1.
        Assert.Equal("Success", cat.AddUpdateDocument1("Update", 6, 3, 5, Day1, 5, 7, 0, 0, "", 0, 3, {"", "NULL"}, New FakeRequest("11_ID", "4"), cn))
        Assert.Equal("3|7|11:4.0000,12:1.0000", Q("SELECT ProductLevelID,UpdateBy,(SELECT GROUP_CONCAT(ProductID,':',ProductAmount ORDER BY ProductID) FROM DocDetail WHERE DocumentID=6) FROM Document WHERE DocumentID=6"))
        ' The table and key column are passed in by name. An unknown table makes the call return
        ' text containing "Exception" instead of throwing.
        Assert.Equal("Success", cat.DelDocument(4, "Document", "DocumentID", 2, cn))
        Assert.Contains("Exception", cat.DelDocument(1, "NoSuchTable", "DocumentID", 2, cn))
        Assert.Equal("1,2,3,5,6", Q("SELECT GROUP_CONCAT(DocumentID ORDER BY DocumentID) FROM Document"))
        ' A document with no lines yet is saved too.
        Assert.Equal("7|0", Doc("Add", 0, 1, 1, 0, 0, "", "NULL", "NULL", "NULL") & "|" & Q("SELECT COUNT(*) FROM DocDetail WHERE DocumentID=7"))
    End Sub

    <Fact>
    Public Sub CopyDocumentLines()
        SeedDocs()
        ' Copies document 1's lines into DocDetailTemp with amount, price and tax intact, in line
        ' order.
        Assert.Equal("Success", cat.CopyDocument(0, 1, 1, cn))
        Assert.Equal("1:11:2.0000:30.0000:1.0000,1:12:3.0000:10.0000:0.0000", Q("SELECT GROUP_CONCAT(DocumentID,':',ProductID,':',ProductAmount,':',ProductPricePerUnit,':',ProductTax ORDER BY DocDetailID) FROM DocDetailTemp"))
        ' Another type copies product and unit only, and replaces the lines copied before.
        Assert.Equal("Success", cat.CopyDocument(1, 1, 2, cn))
        Assert.Equal("2:11:1:0.0000", Q("SELECT GROUP_CONCAT(DocumentID,':',ProductID,':',ProductUnit,':',ProductAmount) FROM DocDetailTemp"))
    End Sub

    ''' <summary>
    ''' The upper date bound is sent only when a lower bound is given. Keyword, second status and
    ''' level travel together in the array, and only DocumentID is read back.
    ''' </summary>
    Private Function Search(type As Integer, status As String, keyword As String, Optional status2 As String = "", Optional level As String = "", Optional dFrom As String = "") As String
        Return R(cat.SearchDocument(2, type, 0, 0, 0, 0, status, dFrom, If(dFrom = "", "", "{ d '2026-03-31' }"), {keyword, status2, level}, 1, cn), "DocumentID")
    End Function

    <Fact>
    Public Sub SearchDocumentsAndListTypes()
        SeedDocs()
        ' All type-1 documents, then only the draft Acme one, then the finished one at level 2
        ' inside the date range; type 2 has no documents. Transfer 3 is not in these type-1
        ' results.
        Assert.Equal("1,2|1|2|", String.Join("|", Search(1, "-1", ""), Search(1, "0, 1", "acme"), Search(1, "", "", "2", "2", "{ d '2026-03-10' }"), Search(2, "-1", "")))
        ' A vendor keyword on a type without vendors is ignored.
        Assert.Equal("3", Search(3, "", "Acme"))
        ' Documents of several years come in date order.
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,VendorID,VendorShopID,ProductLevelID) VALUES (9,2,1,2025,12,1,1,2,2)")
        Assert.Equal("9,1,2", Search(1, "-1", ""))
        ' The two GetDocType overloads list names for one language, and GetDocFrontType is
        ' expected to give three rows for level 2.
        Assert.Equal("Count,Receive|Transfer|3", R(cat.GetDocType(0, "", 1, cn), "DocumentTypeName") & "|" & R(cat.GetDocType(1, 0, "3", 1, cn), "DocumentTypeName") & "|" & cat.GetDocFrontType(2, "", 1, cn).Rows.Count)
        ' Type 4 is deleted. The extra DocumentType rows add type 8 in language 1 and type 1 in
        ' language 2, and type 8 must not appear in DocumentInfo below.
        db.Execute("INSERT INTO DocTypeRI (DocTypeID,DocTypeName,Type,Deleted) VALUES (1,'Receive',0,0),(2,'Count',0,0),(3,'Consign',1,0),(4,'Old',0,1); INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID) VALUES (8,1,2),(1,2,2)")
        ' DocTypeRI rows of type 0 are listed by name and deleted ones are skipped. DocumentInfo
        ' for level 2 gives 1, 3, 7, and level 0 gives nothing.
        Assert.Equal("Count,Receive|Consign|1,3,7|", R(cat.GetDocTypeRI(0, "", cn), "DocTypeName") & "|" & R(cat.GetDocTypeRI(5, "", cn), "DocTypeName") & "|" & R(cat.DocumentInfo(2, 1, cn), "DocumentTypeID") & "|" & R(cat.DocumentInfo(0, 1, cn), "DocumentTypeID"))
        ' Edition 1 lists only grouped types that have a language row.
        db.Execute("UPDATE Property SET SystemEditionID=1; INSERT INTO Language (LangID,LangName) VALUES (1,'English'); INSERT INTO DocumentTypeGroup (DocumentTypeGroupID,DocumentTypeGroupName,Ordering) VALUES (1,'In',1),(2,'Out',2); INSERT INTO DocumentTypeGroupValue (DocumentTypeGroupID,DocumentTypeID) VALUES (1,1),(2,3)")
        ' After the edition change, type 7 drops out because it is in no DocumentTypeGroup. Group
        ' 2 on its own lists only Out, and one record is counted for transfers of that month.
        Assert.Equal("1,3|In,Out|Out|1", R(cat.DocumentInfo(2, 1, cn), "DocumentTypeID") & "|" & R(cat.DocumentTypeGroup(0, cn), "DocumentTypeGroupName") & "|" & R(cat.DocumentTypeGroup(2, cn), "DocumentTypeGroupName") & "|" & R(cat.CheckTRStock(2, 3, 2026, cn), "totalRecord"))
    End Sub

    <Fact>
    Public Sub DocumentTypesPerLevelAndHeaders()
        Seed()
        ' Level 1 is the source level here. Types 8 and 9 exist only there, and type 1 has rows in
        ' two languages.
        db.Execute("INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeHeader,MovementInStock) VALUES (1,1,1,'HQRC',1),(3,1,1,'HQTR',-1),(8,1,1,'HQ8',0),(9,1,1,'HQ9',0),(1,2,1,'HQRC',1)")
        ' Lists each type of a level as id/language:header:movement, with '-' where the header is
        ' NULL, in a fixed order so whole lists can be compared.
        Dim types = Function(level As Integer) Q("SELECT GROUP_CONCAT(DocumentTypeID,'/',LangID,':',IFNULL(DocumentTypeHeader,'-'),':',MovementInStock ORDER BY DocumentTypeID,LangID) FROM DocumentType WHERE ShopID=" & level)
        ' Level 0 is the highest level; headers are copied; types 8, 9, 11 are left out.
        Assert.Equal("Success", cat.UpdateDocType(0, cn))
        ' Level 3 receives type 1 in both languages and type 3 with the source headers and
        ' movement signs. Types 8 and 9 are not copied.
        Assert.Equal("1/1:HQRC:1,1/2:HQRC:1,3/1:HQTR:-1", types(3))
        ' The renaming forms swap in the level's code, and skip a type the level has with no header.
        db.Execute("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE ShopID=2 AND DocumentTypeID=3")
        ' Level 2 gains type 1 in language 2 and type 9, with the level code swapped in for HQ
        ' (HQ9 becomes S29). Its NULL header on type 3 stays NULL.
        Assert.Equal("Success", cat.UpdateDocType(0, 2, "", cn))
        Assert.Equal("1/1:S2RC:1,1/2:S2RC:1,3/1:-:-1,7/1:S2CT:0,9/1:S29:0", types(2))
        ' The overload that takes a transaction writes inside it. Committing ends the transaction
        ' so the next read on the same connection sees settled rows.
        Dim tr = cn.BeginTransaction()
        Assert.Equal("Success", cat.UpdateDocType(0, 3, "", cn, tr))
        tr.Commit()
        ' Level 3 keeps the HQ headers it was given by the first call and gains only type 9,
        ' renamed to S39.
        Assert.Equal("1/1:HQRC:1,1/2:HQRC:1,3/1:HQTR:-1,9/1:S39:0", types(3))
        ' Keys of the form H_ID:level:type:… carry new headers. The value is trimmed and applies
        ' to every language of that type. A blank value and any other key leave headers untouched.
        Dim req As New FakeRequest("H_ID:2:1:a", " NEW'RC ", "H_ID:2:7:a", " ", "Other", "x")
        req.QueryString("ProductLevelID") = "2"
        ' Without ProductLevelID in the query string the call is expected to answer "Invalid Shop
        ' ID".
        Assert.Equal("Success|Invalid Shop ID", cat.UpdateDocHeader(req, cn) & "|" & cat.UpdateDocHeader(New FakeRequest("H_ID:2:7:a", "Z"), cn))
        Assert.Equal("1/1:NEW'RC:1,1/2:NEW'RC:1,3/1:-:-1,7/1:S2CT:0,9/1:S29:0", types(2))
        ' A backslash in a header is kept as typed.
        req = New FakeRequest("H_ID:2:7:a", "C:\RC")
        req.QueryString("ProductLevelID") = "2"
        Assert.Equal("Success", cat.UpdateDocHeader(req, cn))
        Assert.Equal("1/1:NEW'RC:1,1/2:NEW'RC:1,3/1:-:-1,7/1:C:\RC:0,9/1:S29:0", types(2))
    End Sub

    <Fact>
    Public Sub DocumentViewData()
        SeedDocs()
        ' Document 5 lies in the month before and gives material 12 a previous cost of 2 x 5 over
        ' 2. The lookup rows supply the status, payment and province texts read back below.
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentStatus) VALUES (5,2,1,2026,2,2); INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductAmount,ProductPricePerUnit) VALUES (6,5,2,12,2,5);" &
                   "UPDATE Document SET TermOfPayment=1 WHERE DocumentID=1; UPDATE Vendors SET VendorProvince=4; INSERT INTO DocumentStatus (DocumentStatusID,Description) VALUES (0,'Draft'),(1,'Approved'); INSERT INTO TermOfPayment (TermOfPaymentID,LangID,Description) VALUES (1,1,'Cash'); INSERT INTO Provinces (ProvinceID,LangID,ProvinceName) VALUES (4,1,'North')")
        ' DocumentData fills this table through its first argument with the header fields, while
        ' its return value holds the cost lines.
        Dim vd As DataTable = Nothing
        ' Costs of the document's month (documents 2, 4) and of the month before (5).
        Assert.Equal("11:Flour:80:10:0:0,12:Sugar:0:0:10:2", R(cat.DocumentData(vd, 0, 1, 2, 1, cn), "MaterialID", "MaterialName", "TotalPrice", "TotalAmount", "TotalPricePrevious", "TotalAmountPrevious"))
        Assert.Equal("Acme Foods:Ann Lee:Receive:S2RC:Draft:Cash:North:Shop 2", R(vd, "VendorName", "InputStaff", "DocumentTypeName", "DocumentTypeHeader", "DocumentStatusText", "TermOfPaymentText", "ProvinceName", "ToInvName"))
        ' Costing must leave no StandardCost work tables behind.
        Assert.Equal(0, db.Query("SHOW TABLES LIKE 'StandardCost%'").Rows.Count)
        ' For transfer 3 the header names the source level from FromInvID 3 and the type of
        ' referenced document 1.
        cat.DocumentData(vd, 0, 3, 2, 1, cn)
        Assert.Equal("Shop 3:1", R(vd, "FromInvName", "DocumentTypeIDRef"))
        ' Before finishing: lines of the documents referring to this one.
        Assert.Equal("3:12:Sugar|1:Receive", R(cat.DocumentDataPreFinish(vd, 0, 1, 2, 1, cn), "DocumentID", "MaterialID", "MaterialName") & "|" & R(vd, "DocumentID", "DocumentTypeName"))
    End Sub

    <Fact>
    Public Sub ProductCostFromBillOfMaterials()
        SeedProducts()
        ' Each material line carries the amount per product unit and the month's totals, 80 over
        ' 10 and 10 over 2, from which unit costs of 8 and 5 follow.
        Assert.Equal("11:0.2:80:10:Flour,12:0.05:10:2:Sugar", R(cat.ProductUnitCost(2, 100, 3, 2026, cn), "MaterialID", "MaterialAmount", "TotalPrice", "TotalAmount", "MaterialName"))
        ' Set 1 goes through its sub-product; the ended component group is left out.
        Assert.Equal("11:0.4:Bun,12:0.1:Bun", S(R(cat.ProductUnitCost(2, 200, 3, 2026, cn), "MaterialID", "MaterialAmount", "SubProductName")))
        ' Set 7 gives one cost a sub-product: 1 x 2 x (0.2 x 8 + 0.05 x 5).
        Assert.Equal("P200:3.7", R(cat.ProductUnitCost(2, 700, 3, 2026, cn), "ProductCode", "TotalCost"))
        ' The overload with one more argument gives two rows for value 1 and none for value 2.
        Assert.Equal("2|0", cat.ProductUnitCost(2, 100, 3, 2026, 1, cn).Rows.Count & "|" & cat.ProductUnitCost(2, 100, 3, 2026, 2, cn).Rows.Count)
        ' Product 0 costs every product.
        Assert.Equal("True|True", R(cat.ProductUnitCost(2, 0, 3, 2026, cn), "MaterialID", "MaterialAmount").Contains("11:0.2") & "|" & R(cat.ProductUnitCost(2, 0, 3, 2026, 1, cn), "MaterialID", "MaterialAmount").Contains("11:0.2"))
        ' Every costing call must drop its Dummy work tables. DummyDate is left out of the check.
        Assert.Equal(0, db.Query("SHOW TABLE STATUS WHERE Name LIKE 'Dummy%' AND Name<>'DummyDate'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductUnitCost_SetLeavesOutMembersEndedRecipe()
        SeedProducts()
        ' Set 701 of one bun (100), whose recipe of March 2026 costs 0.2 x 8 + 0.05 x 5; its ended recipe is left out.
        db.Execute("INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductSet) VALUES (701,2,'P701','Bun set',7);" &
            "INSERT INTO PComponentGroup (PGroupID,ProductID,EndDate) VALUES (1,701,NULL),(3,100,'2025-01-01');" &
            "INSERT INTO ProductComponent (PGroupID,ProductID,SaleMode,MaterialID,MaterialAmount,UnitSmallID,Ordering) VALUES (1,701,1,100,1,0,1),(3,100,1,12,7,1,1)")
        ' 0.2 x 8 + 0.05 x 5 = 1.6 + 0.25 = 1.85. If ended group 3 were included, its 7 x 5 = 35
        ' would be added.
        Assert.Equal("P100:1.85", R(cat.ProductUnitCost(2, 701, 3, 2026, 1, cn), "ProductCode", "TotalCost"))
    End Sub

    <Fact>
    Public Sub MaterialReportsForAMonth()
        SeedProducts()
        ' Document 8 of type 25 moves stock out from level 3 and document 9 of type 10 moves it
        ' in. Document 2 gains a template. Group 1 holds type 1 and group 2 holds type 25.
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentDate,DocumentStatus,ProductLevelID,FromInvID) VALUES (8,2,25,'2026-03-09',2,2,3),(9,2,10,'2026-03-09',2,2,0);" &
                   "INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductAmount,UnitSmallAmount,ProductPricePerUnit) VALUES (9,8,2,12,1,1000,5),(10,9,2,11,1,500,8);" &
                   "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,MovementInStock) VALUES (25,1,2,-1),(10,1,2,1); UPDATE Document SET FromTemplateID=1,FromTemplateShopID=2 WHERE DocumentID=2;" &
                   "INSERT INTO DocumentTemplate (TemplateID,TemplateShopID,TemplateCode) VALUES (1,2,'TPL'); INSERT INTO DocumentTypeGroup (DocumentTypeGroupID,DocumentTypeGroupName,Ordering) VALUES (1,'In',-2),(2,'Out',1); INSERT INTO DocumentTypeGroupValue (DocumentTypeGroupID,DocumentTypeID) VALUES (1,1),(2,25)")
        ' Finished priced lines come back with vendor and approving staff. Document 6 has neither,
        ' so both fields are empty.
        Assert.Equal("6:12:Sugar::,2:11:Flour:Best Meat:Bob Ray", R(cat.MaterialAvgStdCost(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "MaterialName", "VendorName", "ApproveStaff"))
        ' A level that takes its costs from another level reports that level's documents.
        db.Execute("UPDATE ProductLevel SET CalculateCostType=2 WHERE ProductLevelID=3")
        ' Level 3 reports only document 6's line for material 12, which belongs to level 2.
        Assert.Equal("6:12", R(cat.MaterialAvgStdCost(3, 12, 3, 2026, 0, cn), "DocumentID", "ProductID"))
        ' The expected order, by the returned Ordering column, puts documents 9 and 8 before 6 and
        ' 2. Only document 2 shows a template code.
        Assert.Equal("9:11::0,8:12::1,6:12::20000,2:11:TPL:20000", R(cat.MaterialMovement(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "TemplateCode", "Ordering"))
        ' Group 1 gives the type-1 documents, and groups 2 and 9999 both give document 8.
        Assert.Equal("2:11,6:12|8:12|8:12", String.Join("|", {1, 2, 9999}.Select(Function(g) S(R(cat.MaterialDocument(2, g, 0, 3, 2026, 1, cn), "DocumentID", "ProductID")))))
        ' Documents at the month's standard cost: 4000 x 8, 2000 x 5; group 0 is type 10.
        Assert.Equal("2:32000,6:10000|9:4000", R(cat.MaterialTypeGroupDocument(2, 1, 3, 2026, 1, " ORDER BY b.DocumentID", cn), "DocumentID", "TotalDocPrice") & "|" & R(cat.MaterialTypeGroupDocument(2, 0, 3, 2026, 1, "", cn), "DocumentID", "TotalDocPrice"))
        ' As in the costing test, these reports must leave no Dummy work tables.
        Assert.Equal(0, db.Query("SHOW TABLE STATUS WHERE Name LIKE 'Dummy%' AND Name<>'DummyDate'").Rows.Count)
        ' Real cost lines of finished profit-and-loss types.
        Assert.Equal("2:11:Best Meat,6:12:", S(R(cat.MaterialAvgRealCost(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "VendorName")))
    End Sub

    <Fact>
    Public Sub ClearCostingWorkTables()
        ' Work tables named like those costing creates; ClearCostingTemp is expected to drop both.
        db.Execute("CREATE TABLE DummyProducts_Costing_Temp (a int); CREATE TABLE DummyFlexibleProducts_2 (a int)")
        Assert.Equal("Success", cat.ClearCostingTemp(cn))
        Assert.Equal(0, db.Query("SHOW TABLE STATUS WHERE Name LIKE 'Dummy%' AND Name<>'DummyDate'").Rows.Count)
    End Sub

    <Fact>
    Public Sub MaterialStandardCostEntry()
        Seed()
        ' Only numeric units are saved; commas leave the price.
        Assert.Equal("Success", cat.UpdateMaterialCost(New FakeRequest("MaterialID:11", "1,250.50", "MaterialUnit:11", "2", "MaterialID:12", "3", "MaterialUnit:12", "", "MaterialID:x", "1", "Note", "y"), cn))
        ' The saved row holds the id, the unit, the price and the values 1 and 1000 that come from
        ' unit 2's ratio row.
        Assert.Equal("11|2|1250.5000|1|1000.0000", Q("SELECT * FROM MaterialCostTable"))
        ' Saving again gives material 11 the new price and adds material 12 now that its unit is
        ' numeric.
        Assert.Equal("Success", cat.UpdateMaterialCost(New FakeRequest("MaterialID:11", "9", "MaterialUnit:11", "2", "MaterialID:12", "3", "MaterialUnit:12", "2"), cn))
        Assert.Equal("11:9:kg,12:3:kg", R(cat.SetMaterialCost(0, 0, 0, "", "", cn), "MaterialID", "MaterialPrice", "UnitLargeName"))
        ' A name filter of "sug" keeps only material 12. The overload with an order clause lists
        ' 12 before 11, and the first argument 5 returns nothing.
        Assert.Equal("12|12,11|", R(cat.SetMaterialCost(1, 1, 0, "sug", "1; DROP TABLE x", cn), "MaterialID") & "|" & R(cat.SetMaterialCost(0, 0, 0, 0, "", "a.MaterialCode DESC", cn), "MaterialID") & "|" & R(cat.SetMaterialCost(5, 0, 0, 0, "", "", cn), "MaterialID"))
    End Sub

    <Fact>
    Public Sub MaterialChecks()
        SeedProducts()
        ' Product 300 uses material 13, which has no Materials row. Material 11 selects materials
        ' 12 and 13.
        db.Execute("INSERT INTO ProductComponent (PGroupID,ProductID,MaterialID) VALUES (1,300,13); INSERT INTO MaterialComponent (MaterialID,SelMaterialID) VALUES (11,12),(11,13)")
        ' Materials used by a product give False and an unused id gives True.
        Assert.Equal("False|False|True", String.Join("|", cat.CheckUnit(11, cn), cat.CheckUnit(13, cn), cat.CheckUnit(99, cn)))
        db.Execute("UPDATE Products SET ProductSet=1 WHERE ProductID=300")
        ' Once the only product using material 13 is a set, the check gives True.
        Assert.True(cat.CheckUnit(13, cn))
        ' The return value is the number of rows deleted, so an absent pair gives 0.
        Assert.Equal("1|0|13", cat.DelSelMaterial(11, 12, cn) & "|" & cat.DelSelMaterial(11, 99, cn) & "|" & Q("SELECT GROUP_CONCAT(SelMaterialID) FROM MaterialComponent"))
    End Sub

    <Fact>
    Public Sub ExportLists()
        SeedProducts()
        ' One date is bound to every @p0. Product 100 has a main price of 5 and a second price of
        ' 4, and only the main one should be exported.
        db.Execute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,FromDate,ToDate) VALUES (1,100,5,1,@p0,@p0),(2,100,4,0,@p0,@p0),(3,300,2,1,@p0,@p0); INSERT INTO ProductType (ProductTypeID,Description) VALUES (0,'Normal'),(7,'Set'); INSERT INTO MaterialPrice (MaterialID,MaterialPrice) VALUES (11,7); INSERT INTO MaterialType (MaterialTypeID,LangID,MaterialTypeName) VALUES (0,1,'Raw'),(0,2,'Roh')", "2026-01-01")
        ' Deleted product 301 is missing. Products without a main price, product type or price
        ' show empty fields, and product 700 shows its set type.
        Assert.Equal("P100:5:Normal,P200::,P300:2:Normal,P302::,P700::Set", R(cat.ExportProductData("2", 0, 0, 0, "", "", "p.ProductCode", cn), "ProductCode", "ProductPrice", "Description"))
        ' Level list "2,3" with these filters gives department 3's products. The other call also
        ' passes a type list containing a non-numeric entry.
        Assert.Equal("P300,P302|P100,P200", R(cat.ExportProductData("2,3", 2, 3, 0, "", "", "", cn), "ProductCode") & "|" & R(cat.ExportProductData("2", 1, 0, 0, "", "P", "p.ProductCode", "7,2,x", cn), "ProductCode"))
        ' A blank level list filters on no level.
        Assert.Equal("P100,P200,P300,P302,P700", R(cat.ExportProductData("", 0, 0, 0, "", "", "p.ProductCode", cn), "ProductCode"))
        ' Material 12 has no price and shows an empty field. Type names come from language 1.
        Assert.Equal("M11:7:Raw:g:Baking,M12::Raw:g:Baking", R(cat.ExportMaterialData(0, 0, 0, "", "", "", 1, cn), "MaterialCode", "MaterialPrice", "MaterialTypeName", "UnitSmallName", "MaterialDeptName"))
        ' Language 2 with name and code filters keeps only M12.
        Assert.Equal("M12", R(cat.ExportMaterialData(1, 1, 0, "sugar", "M1", "m.MaterialCode", 2, cn), "MaterialCode"))
    End Sub

    ''' <summary>
    ''' IFNULL turns an empty link set into an empty string, so Q can compare it with a blank
    ''' expected value.
    ''' </summary>
    Private Function Linked(table As String, col As String, id As Integer) As String
        Return Q("SELECT IFNULL(GROUP_CONCAT(ProductID ORDER BY ProductID),'') FROM " & table & " WHERE " & col & "=" & id)
    End Function

    <Fact>
    Public Sub LinkSelectedProductsByLevelGroupDept()
        SeedProducts()
        ' Listed groups (of level 2), depts (of group 1) or products (of dept 1) get linked; dropped ones unlinked.
        For Each c In {"1|1|100,200,700", "1|2|300", "2|1,2|100,200,300,700", "2|2|300,700", "3|100|100,300,700", "3||300,700"}
            Dim p = c.Split("|"c)
            ' Group scope passes 2 as the first argument and the other scopes pass 1.
            Assert.Equal("Success", cat.AddUpdateSelectedProduct(If(p(0) = "1", 2, 1), 7, 50, CInt(p(0)), p(1), cn))
            Assert.Equal(p(2), Linked("CommissionProducts", "CommissionID", 50))
        Next
        ' Read back for level 2 the links are 300 and 700, and for level 3 there are none.
        Assert.Equal("300,700|", S(R(cat.GetPromoProduct(2, 7, 50, 1, cn), "ProductID")) & "|" & R(cat.GetPromoProduct(3, 7, 50, 1, cn), "ProductID"))
        ' Each TypeID names a table that GetPromoProduct reads back.
        For Each t In {7, 6, 2, 99, 999, 10}
            ' The list " x" entry is skipped and the spaces are trimmed. Each type must read back
            ' exactly products 100 and 200.
            Assert.Equal("Success|100,200", cat.AddUpdateSelectedProduct(1, t, 60, 3, "200, x,100", cn) & "|" & S(R(cat.GetPromoProduct(1, t, 60, 3, cn), "ProductID")))
        Next
        ' Two of the tables written by the loop each hold two rows for id 60.
        Assert.Equal("2|2", Q("SELECT COUNT(*),(SELECT COUNT(*) FROM SpaProductRoom WHERE RoomID=60) FROM RewardProducts WHERE RewardPointID=60"))
    End Sub

    <Fact>
    Public Sub LinkPromotionProductsOutsideTheList()
        SeedProducts()
        ' The list names what stays unlinked.
        For Each c In {"2|1||100,200,300,302,700", "2|1|2|100,200,700", "1|2|1|700", "2|2||300,302,700", "1|3|200|100,300,302,700"}
            Dim p = c.Split("|"c)
            ' Each case gives the first argument, the scope kind, the excluded ids and the full
            ' link set expected afterwards. The cases again build on one another.
            Assert.Equal("Success", cat.AddUpdatePromoProduct(CInt(p(0)), 2, 9, CInt(p(1)), p(2), cn))
            Assert.Equal(p(3), Linked("PromotionDiscount", "PriceGroupID", 9))
        Next
        ' Read back for level 2 the links are 100, 300 and 700.
        Assert.Equal("100,300,700", S(R(cat.GetPromoProduct(2, 2, 9, 1, cn), "ProductID")))
    End Sub

    <Fact>
    Public Sub SpaStaffAndRoomsPerProduct()
        SeedProducts()
        ' Product 300's staff row must survive every relink of product 100, as the trailing 6 in
        ' each expectation checks.
        db.Execute("INSERT INTO TableZone (ZoneID,ZoneName) VALUES (1,'Z1'),(2,'Z2'); INSERT INTO TableNo (TableID,ZoneID,TableName) VALUES (1,1,'R1'),(2,2,'R2'),(3,2,'R3'); INSERT INTO SpaProductStaff (ProductID,StaffID) VALUES (300,6)")
        ' Maps staff 5, 6 and 7 to rooms 1, 2 and 3, so each staff case doubles as a room case,
        ' for example 6,7 to 2,3.
        Dim room = Function(x As String) x.Replace("7", "3").Replace("6", "2").Replace("5", "1")
        ' Category 1 lists roles (zones), 2 the staff of role (rooms of zone) SelectID, others relink all.
        For Each c In {"1|0|2|6,7", "1|0|1|5", "2|2|7|5,7", "0|0||5,6,7"}
            Dim p = c.Split("|"c)
            ' Staff and rooms are relinked with the same category and select id, and both calls
            ' must answer Success.
            Assert.Equal("Success|Success", cat.AddUpdateStaffProduct(CInt(p(1)), 99, 100, CInt(p(0)), p(2), cn) & "|" & cat.AddUpdateRoomProduct(CInt(p(1)), 999, 100, CInt(p(0)), room(p(2)), cn))
            Assert.Equal(p(3) & "|" & room(p(3)) & "|6", Q("SELECT (SELECT GROUP_CONCAT(StaffID ORDER BY StaffID) FROM SpaProductStaff WHERE ProductID=100),(SELECT GROUP_CONCAT(RoomID ORDER BY RoomID) FROM SpaProductRoom WHERE ProductID=100),(SELECT GROUP_CONCAT(StaffID) FROM SpaProductStaff WHERE ProductID=300)"))
        Next
        db.Execute("UPDATE Staffs SET Activated=0 WHERE StaffID=5")
        ' Inactive staff 5 is left out of the list for product 100. Zone 2's rooms are 2 and 3.
        Assert.Equal("6:100,7:100|6:300|2,3", S(R(cat.GetSpaProductStaff(2, "0", 100, cn), "StaffID", "ProductID")) & "|" & R(cat.GetSpaProductStaff(0, "6", 300, cn), "StaffID", "ProductID") & "|" & S(R(cat.GetSpaProductRoom(2, "0", 100, cn), "TableID")))
    End Sub

    <Fact>
    Public Sub FavouriteButtons()
        SeedProducts()
        ' Product 200 is added with button order 2 and product 100 with button order 1, both at
        ' level 2.
        Assert.True(cat.FavoriteProductAction(2, 200, 2, 2, cn) And cat.FavoriteProductAction(2, 100, 2, 1, cn))
        ' The highest order is 2 and product 100's order is 1. Mode 4 lists both favourites. Mode
        ' 3 for department 1 lists nothing, because both of its products are already favourites.
        Assert.Equal("2|1|P100,P200|", R(cat.FavoriteProduct(1, 2, 0, 0, cn), "maxsortorder") & "|" & R(cat.FavoriteProduct(2, 2, 100, 0, cn), "ButtonOrder") & "|" & R(cat.FavoriteProduct(4, 2, 0, 0, cn), "ProductCode") & "|" & R(cat.FavoriteProduct(3, 2, 0, 1, cn), "ProductCode"))
        ' A level with no favourites lists the whole department.
        Assert.Equal("P100,P200", S(R(cat.FavoriteProduct(3, 3, 0, 1, cn), "ProductCode")))
        ' Product id 0 is refused. Removing 200 succeeds, after which mode 3 lists it again.
        Assert.Equal("False|True|P200", cat.FavoriteProductAction(1, 0, 2, 0, cn) & "|" & cat.FavoriteProductAction(1, 200, 2, 0, cn) & "|" & R(cat.FavoriteProduct(3, 2, 0, 1, cn), "ProductCode"))
    End Sub

    <Fact>
    Public Sub ProductsNotOrderedTogether()
        SeedProducts()
        ' Each added pair returns 1, so the sum is 2.
        Assert.Equal(2, cat.AddNewProductNotOrderTogether(100, 200, cn) + cat.AddNewProductNotOrderTogether(100, 300, cn))
        Assert.Equal("P200,P300|P100", R(cat.ListProductNotOrderTogether(cn, 100), "ProductCode") & "|" & R(cat.ListProductNotOrderTogether(cn, 200), "ProductCode"))
        ' The pair is deleted with its products in the reverse order, and the list of 200 above
        ' shows that pairs are found from either side.
        Assert.Equal(1, cat.DeleteProductNotOrderTogether(200, 100, cn))
        Assert.Equal("P300|", R(cat.ListProductNotOrderTogether(cn, 100), "ProductCode") & "|" & R(cat.ListProductNotOrderTogether(cn, 200), "ProductCode"))
    End Sub

    ' Bill 1/1: "other food" lines 1, 2, product line 3 (discount detail), voided 4; bill 2/1 one line.
    Private Sub SeedBills()
        SeedProducts()
        ' Bills are keyed by TransactionID and ComputerID together. Bill 1 exists on both
        ' computers, so every lookup has to match both.
        db.Execute("INSERT INTO OrderTransaction (TransactionID,ComputerID,SaleDate) VALUES (1,1,'2026-03-10'),(2,1,'2026-03-11'),(1,2,'2026-03-10');" &
            "INSERT INTO OrderDetail (OrderDetailID,TransactionID,ComputerID,ProductID,OrderStatusID,OtherFoodName) VALUES (1,1,1,0,1,'Fish soup'),(2,1,1,0,1,'Crab'),(3,1,1,100,1,''),(4,1,1,0,2,'Fish pie'),(1,2,1,0,1,'Fish cake'),(1,1,2,300,1,'');" &
            "INSERT INTO OrderBookRecord (OrderDetailID,TransactionID,ComputerID,BookName) VALUES (2,1,1,'Book A'); INSERT INTO OrderDiscountDetail (OrderDetailID,TransactionID,ComputerID,SalePrice,TotalRetailPrice) VALUES (3,1,1,5,5),(1,1,2,2,2)")
    End Sub

    <Fact>
    Public Sub OtherFoodLines()
        SeedBills()
        ' Line keys are OrderDetailID:TransactionID:ComputerID. The end date is sent only with a
        ' start date, and name and keys go in the array.
        Dim find = Function(dFrom As String, name As String, items As String, order As String) R(cat.SearchOtherFood(dFrom, If(dFrom = "", "", "{ d '2026-03-31' }"), {name, items}, 1, order, cn), "OtherFoodName", "BookName")
        ' The name search skips voided Fish pie and product lines. Keys pick exactly the named
        ' lines, and a call with no filter at all returns nothing.
        Assert.Equal("Fish cake:,Fish soup:|Crab:Book A,Fish soup:|", find("{ d '2026-03-01' }", "fish", "", "") & "|" & find("", "", "2:1:1, 1:1:1", "b.OrderDetailID DESC") & "|" & find("", "", "", ""))
        ' A blank key list is refused with "Invalid Param".
        Assert.Equal("Success|Invalid Param", cat.MoveOtherFood("1:1:1,1:2:1", 300, cn) & "|" & cat.MoveOtherFood(" ", 300, cn))
        ' Moved lines get product 300 and stop being found as other food. Only Crab remains in the
        ' range.
        Assert.Equal("Crab:Book A|300,0,300", find("{ d '2026-03-01' }", "", "", "") & "|" & Q("SELECT GROUP_CONCAT(ProductID ORDER BY TransactionID,OrderDetailID) FROM OrderDetail WHERE ComputerID=1 AND OrderDetailID<3"))
    End Sub

    <Fact>
    Public Sub BillLookups()
        SeedBills()
        ' Payment type 8 has no PayType row. One credit payment has no insert time.
        db.Execute("INSERT INTO PayByCreditMoney (TransactionID,ComputerID,PaidStaffID,Amount,InsertDate) VALUES (1,1,9,3,'2026-03-10 10:00'),(1,1,5,2,'2026-03-10 09:00'),(1,2,5,1,NULL);" &
                   "INSERT INTO PayType (TypeID,PayType) VALUES (1,'Cash'),(2,'Card'); INSERT INTO PayDetail (TransactionID,ComputerID,PayTypeID) VALUES (1,1,2),(1,1,1),(1,1,8),(2,1,1)")
        Assert.Equal("3:P100:5|1:P300,3:P100", R(cat.BillDetails(1, "1", cn), "OrderDetailID", "ProductCode", "SalePrice") & "|" & S(R(cat.BillDetails(0, "0", cn), "OrderDetailID", "ProductCode")))
        ' Payments are listed by insert time. Staff 9 is unknown, so the first name is empty.
        Assert.Equal("2:Ann,3:|1:Ann", R(cat.GetPayDetail(1, "1", cn), "Amount", "StaffFirstName") & "|" & R(cat.GetPayDetail(2, "0", cn), "Amount", "StaffFirstName"))
        ' Type 8 is still listed, with an empty name.
        Assert.Equal("8:,1:Cash,2:Card", R(cat.GetPayType(1, "1", cn), "PayTypeID", "PayType"))
    End Sub

    <Fact>
    Public Sub PackageAndVoucherCodes()
        SeedBills()
        db.Execute("INSERT INTO PackageDetail (PackageID,ProductLevelID,ProductCode,OrderDetailID,TransactionID,ComputerID,Deleted) VALUES (1,2,'P100',3,1,1,0),(2,2,'P100',3,1,1,1),(3,3,'P100',0,0,0,0);" &
                   "INSERT INTO PackageHistory (PackageID,ProductLevelID,ProductCode,PackageStatus) VALUES (1,2,'P100',1),(1,2,'P100',0),(9,2,'GV1',0),(9,2,'GV1',1)")
        ' The code is expected to be trimmed. The results differ by level, by first argument and
        ' by code, and each one is fixed here.
        Assert.Equal("False|True|False|True", cat.CheckModifyProduct(1, "0", " P100 ", 2, cn) & "|" & cat.CheckModifyProduct(1, "0", "PX", 2, cn) & "|" & cat.CheckModifyProduct(2, "0", "P100", 2, cn) & "|" & cat.CheckModifyProduct(3, "0", "P100", 4, cn))
        ' A package is outstanding while it has unused history rows; a voucher while a row has status 0.
        Assert.Equal("True|True|False", String.Join("|", cat.ChkPackage(8, "P100", cn), cat.ChkPackage(9, "GV1", cn), cat.ChkPackage(3, "P100", cn)))
        ' Both updates trim the codes. They rename P100 to P101 in details and history for level 2
        ' only, leaving level 3's package unchanged.
        Assert.True(cat.UpdatePackageDetail(" P100", "P101 ", 2, cn) And cat.UpdatePackageHistory("P100", "P101", 2, cn))
        ' An apostrophe in the new code must be stored intact.
        Assert.True(cat.UpdatePackage(8, "P101", "P'2", cn) And cat.UpdatePackage(9, "GV1", "GV2", cn))
        ' Renaming under mode 1 fails. Once GV1 is renamed, it no longer counts as an outstanding
        ' voucher.
        Assert.False(cat.UpdatePackage(1, "P'2", "P3", cn) OrElse cat.ChkPackage(9, "GV1", cn))
        Assert.Equal("P'2,P101,P100|P101,P101,GV1,GV2", Q("SELECT GROUP_CONCAT(ProductCode ORDER BY PackageID) FROM PackageDetail") & "|" & Q("SELECT GROUP_CONCAT(ProductCode ORDER BY PackageID,PackageStatus DESC) FROM PackageHistory"))
    End Sub

    <Fact>
    Public Sub StaffRoleInventoryAccess()
        Seed()
        ' Each call grants one staff role access to one inventory level.
        Assert.True(cat.AddStaffAccessInv(1, 2, cn) And cat.AddStaffAccessInv(1, 3, cn) And cat.AddStaffAccess(2, 2, cn) And cat.AddStaffAccess(1, 3, cn))
        ' A zero role or level is refused.
        Assert.False(cat.AddStaffAccessInv(0, 2, cn) OrElse cat.DelStaffAccess(1, 0, cn))
        Assert.Equal("Shop 2,Shop 3|Clerk:Shop 3,Cook:Shop 2", S(R(cat.StaffAccessInvInfo(1, 0, cn), "ProductLevelName")) & "|" & S(R(cat.StaffAccessInfo(0, 0, cn), "StaffRoleName", "ProductLevelName")))
        Assert.True(cat.DelStaffAccessInv(1, 2, cn) And cat.DelStaffAccess(2, 2, cn))
        ' The data string brackets each level with commas, so ",3," holds only level 3.
        Assert.Equal(",3,|Clerk:3", cat.StaffAccessInvData(0, 1, 0, cn) & "|" & R(cat.StaffAccessInfo(0, 3, cn), "StaffRoleName", "ProductLevelID"))
        ' The whole set is replaced: access (type 0) or view grants of the given type; bad entries are skipped.
        db.Execute("UPDATE ProductLevel SET IsInv=0 WHERE ProductLevelID=1")
        ' Level 1 is no longer an inventory, and "x" and 0 are invalid, so only 2 is kept for
        ' access. Types 2 and 4 store their own sets.
        Assert.True(cat.AddStaffAccessInv2(0, 1, "1,2, x,0", cn) And cat.AddStaffAccessInv2(2, 1, "3", cn) And cat.AddStaffAccessInv2(4, 1, "2,3", cn))
        Assert.Equal(",2,|,3,|,2,3,|,,", String.Join("|", cat.StaffAccessInvData(0, 1, 0, cn), cat.StaffAccessInvData(2, 1, 0, cn), cat.StaffAccessInvData(4, 0, 0, cn), cat.StaffAccessInvData(4, 1, 1, cn)))
        ' A blank list clears the set and still returns True. Role 0 is refused.
        Assert.Equal("True|False|,,", cat.AddStaffAccessInv2(2, 1, " ", cn) & "|" & cat.AddStaffAccessInv2(0, 0, "2", cn) & "|" & cat.StaffAccessInvData(2, 1, 0, cn))
    End Sub

    <Fact>
    Public Sub InventoryViewGrants()
        Seed()
        ' The doubled quote stores a name containing an apostrophe, which must be read back
        ' intact.
        db.Execute("UPDATE ProductLevel SET ProductLevelName='Shop ''3' WHERE ProductLevelID=3")
        Assert.True(cat.AddInventoryView(2, 1, cn) And cat.AddInventoryView(2, 3, cn))
        ' An unknown level 9 is refused, and so is deleting with level 0.
        Assert.False(cat.AddInventoryView(2, 9, cn) OrElse cat.DelInventoryView(2, 0, cn))
        Dim tr = cn.BeginTransaction()
        ' The transaction overload adds a view grant for level 3, committed before it is read.
        Assert.True(cat.AddInventoryView(3, 2, cn, tr))
        tr.Commit()
        Assert.Equal("1:Head:d1:h1,3:Shop '3:d3:h3|2:Shop 2", R(cat.InventoryViewInfo(2, 0, cn), "InventoryID", "InventoryName", "DatabaseName", "IPAddress") & "|" & R(cat.InventoryViewInfo(0, 2, cn), "InventoryID", "InventoryName"))
        Assert.Equal("True|,3,", cat.DelInventoryView(2, 1, cn) & "|" & cat.InventoryViewData(1, 2, cn))
        ' The set is replaced: type 1 in InventoryView, any other as staff-role view type 3.
        Assert.True(cat.AddInventoryView2(1, 2, "1, x,9,0,2", cn) And cat.AddInventoryView2(2, 2, "3", cn))
        ' The staff-role set is read back with type 5, and its stored ViewType is 3.
        Assert.Equal(",1,2,|,3,|3", cat.InventoryViewData(1, 2, cn) & "|" & cat.InventoryViewData(5, 2, cn) & "|" & Q("SELECT ViewType FROM InventoryViewForStaffRoleView"))
        ' An empty list clears level 2's set, level 0 is refused, and level 3's grant from the
        ' transaction stays.
        Assert.Equal("True|False|,,|,2,", cat.AddInventoryView2(1, 2, "", cn) & "|" & cat.AddInventoryView2(1, 0, "2", cn) & "|" & cat.InventoryViewData(1, 2, cn) & "|" & cat.InventoryViewData(1, 3, cn))
    End Sub
End Class
