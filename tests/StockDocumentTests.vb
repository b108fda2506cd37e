' Area B: stock documents, costing, exports, product links and inventory access (CCategory parts 9 to 16).
Public Class StockDocumentTests
    Private Const Day1 As String = "{ d '2026-03-10' }"
    Private ReadOnly cat As New CCategory

    ' Levels 1 (HQ), 2 and 3, a vendor, a staff member, two materials with units, document types of shop 2.
    Private Shared Sub Seed(db As TestDatabase)
        db.Execute("INSERT INTO ProductLevel (ProductLevelID,ProductLevelCode,ProductLevelName,IsShop,IsInv,DatabaseName,IPAddress) VALUES (1,'HQ','Head',0,1,'d1','h1'),(2,'S2','Shop 2',1,1,'d2','h2'),(3,'S3','Shop 3',1,1,'d3','h3')")
        db.Execute("INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeName,DocumentTypeHeader,ShowOnSearch,MovementInStock,CalculateInProfitLoss,CalculateStandardProfitLoss) VALUES (1,1,2,'Receive','S2RC',1,1,1,1),(3,1,2,'Transfer','S2TR',0,-1,0,0),(7,1,2,'Count','S2CT',1,0,0,0)")
        db.Execute("INSERT INTO Vendors (VendorID,ShopID,VendorCode,VendorName) VALUES (1,2,'V1','Acme Foods'),(2,2,'V2','Best Meat')")
        db.Execute("INSERT INTO StaffRole (StaffRoleID,StaffRoleName) VALUES (1,'Clerk'),(2,'Cook')")
        db.Execute("INSERT INTO Staffs (StaffID,StaffRoleID,StaffFirstName,StaffLastName) VALUES (5,1,'Ann','Lee'),(6,2,'Bob','Ray'),(7,2,'Cy','Dee')")
        db.Execute("INSERT INTO UnitSmall VALUES (1,'g')")
        db.Execute("INSERT INTO UnitLarge VALUES (2,'kg')")
        db.Execute("INSERT INTO UnitRatio VALUES (2,1,1000,1)")
        db.Execute("INSERT INTO MaterialGroup (MaterialGroupID,MaterialGroupName) VALUES (1,'Dry')")
        db.Execute("INSERT INTO MaterialDept (MaterialDeptID,MaterialGroupID,MaterialDeptName) VALUES (1,1,'Baking')")
        db.Execute("INSERT INTO Materials (MaterialID,MaterialDeptID,MaterialCode,MaterialName,UnitSmallID,UnitLargeID) VALUES (11,1,'M11','Flour',1,2),(12,1,'M12','Sugar',1,2)")
    End Sub

    Private Shared Sub TempLine(db As TestDatabase, id As Integer, type As Integer, docID As Integer, staff As Integer, product As Integer, amount As Decimal, price As Decimal)
        db.Execute("INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,StaffID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,UnitName,UnitSmallAmount,UnitID) VALUES (@p0,@p1,@p2,@p3,2,@p4,1,@p5,@p6,'g',@p5,1)", id, type, docID, staff, product, amount, price)
    End Sub

    Private Shared Function Scalar(db As TestDatabase, sql As String) As String
        Return db.Query(sql).Rows(0)(0).ToString()
    End Function

    Private Function Doc(action As String, docID As Integer, vendor As Integer, type As Integer, status As Integer, ref As Integer, ParamArray extra() As String) As String
        Return cat.AddUpdateDocument(action, 2, docID, vendor, 2, type, Day1, 5, 6, status, 0, "INV-1", ref, 2, extra, Nothing)
    End Function

    <Fact>
    Public Sub J1_Documents_CreateEditSetStatusDelete()
        Using db As New TestDatabase
            Seed(db)
            Dim c = db.Connection
            TempLine(db, 1, 1, 0, 5, 11, 2, 30) : TempLine(db, 2, 1, 0, 5, 12, 3, 10) : TempLine(db, 3, 1, 0, 9, 12, 1, 1)
            Assert.Equal("1", cat.AddUpdateDocument("Add", 2, 0, 1, 2, 1, Day1, 5, 5, 0, 0, "INV-1", 0, 2, {"it's new", "NULL", "2", "30"}, c))
            Assert.Equal("1|1|0|it's new|2|30|INV-1", String.Join("|", db.Query("SELECT DocumentNumber,VendorID,DocumentStatus,Remark,TermOfPayment,CreditDay,InvoiceRef FROM Document").Rows(0).ItemArray))
            Assert.Equal("11:2.0000:30.0000,12:3.0000:10.0000", Scalar(db, "SELECT GROUP_CONCAT(ProductID,':',ProductAmount,':',ProductPricePerUnit ORDER BY DocDetailID) FROM DocDetail WHERE DocumentID=1"))
            Assert.Equal("9", Scalar(db, "SELECT GROUP_CONCAT(StaffID) FROM DocDetailTemp"))
            Assert.Equal("Success", cat.AddUpdateDocument("Update", 2, 1, 2, 2, 1, Day1, 5, 6, 0, 0, "", 0, 2, {"", "{ d '2026-04-01' }", "NULL", "NULL"}, c))
            Assert.Equal("2|6|2026-04-01", String.Join("|", db.Query("SELECT VendorID,UpdateBy,DATE_FORMAT(DueDate,'%Y-%m-%d') FROM Document").Rows(0).ItemArray))
            For Each s In {"1|6|0|0", "0|0|0|0", "99|0|6|0", "2|6|6|6"}
                Assert.Equal("Success", cat.AddUpdateDocument("SetStatus", 2, 1, 0, 0, 1, Day1, 5, 6, CInt(s.Split("|"c)(0)), 0, "", 0, 2, {""}, c))
                Assert.Equal(s, String.Join("|", db.Query("SELECT DocumentStatus,ApproveBy,VoidBy,ReceiveBy FROM Document").Rows(0).ItemArray))
            Next
            ' Transfer and modify keep the source inventory and small units; a number per type and year.
            TempLine(db, 4, 3, 0, 5, 11, 1, 0) : TempLine(db, 5, 3, 0, 6, 12, 4, 0)
            Assert.Equal("2", cat.AddUpdateDocument("AddTransfer", 2, 0, 3, 0, 3, Day1, 5, 5, 0, 0, "", 0, 2, {""}, c))
            TempLine(db, 6, 3, 0, 5, 11, 1, 0)
            Assert.Equal("3", cat.AddUpdateDocument("AddModify", 2, 0, 3, 0, 3, Day1, 5, 5, 0, 0, "", 0, 2, {"", "'HDR'"}, c))
            Assert.Equal("1|3|1|2,3|2|1|HDR", String.Join("|", db.Query("SELECT MIN(DocumentNumber),MAX(FromInvID),MIN(IsSmallUnit),GROUP_CONCAT(DocumentID),(SELECT COUNT(*) FROM DocDetail WHERE DocumentID=2),(SELECT COUNT(*) FROM DocDetail WHERE DocumentID=3),MAX(DocumentHeader) FROM Document WHERE DocumentTypeID=3").Rows(0).ItemArray))
            ' Receiving against document 2 finishes both; UpdateRec saves the non-zero lines as finished.
            TempLine(db, 7, 3, 2, 5, 11, 1, 0) : TempLine(db, 8, 3, 2, 6, 12, 4, 0)
            Assert.Equal("4", cat.AddUpdateDocument("AddRec", 2, 0, 0, 0, 3, Day1, 5, 5, 0, 0, "", 2, 2, {""}, c))
            Assert.Equal("2:2,3:0,4:2", Scalar(db, "SELECT GROUP_CONCAT(DocumentID,':',DocumentStatus ORDER BY DocumentID) FROM Document WHERE DocumentTypeID=3"))
            TempLine(db, 9, 7, 0, 5, 11, 5, 0) : TempLine(db, 10, 7, 0, 5, 12, 0, 0)
            Assert.Equal("Success", cat.AddUpdateDocument("UpdateRec", 2, 0, 0, 0, 7, Day1, 5, 5, 0, 0, "", 0, 2, {""}, c))
            Assert.Equal("2|1|0", String.Join("|", db.Query("SELECT DocumentStatus,(SELECT COUNT(*) FROM DocDetail d WHERE d.DocumentID=Document.DocumentID),(SELECT COUNT(*) FROM DocDetailTemp WHERE DocumentTypeID=7) FROM Document WHERE DocumentTypeID=7").Rows(0).ItemArray))
            Assert.Equal(2, cat.GetAmountDiff(4, 2, 12, c).Rows(0)("DocumentIDRef"))
            Assert.Equal(3, cat.GetDocTypeID(2, 2, c).Rows(0)("DocumentTypeID"))
            ' The older form: Modify inserts and writes the lines from the "<MaterialID>_ID" form keys.
            Dim req As New FakeRequest("11_ID", "2.5", "12_ID", "1")
            Assert.Equal("6", cat.AddUpdateDocument1("Modify", 0, 3, 5, Day1, 5, 5, 0, 0, "", 0, 2, {"r", "'M'"}, req, c))
            Assert.Equal("11:2.5000,12:1.0000", Scalar(db, "SELECT GROUP_CONCAT(ProductID,':',ProductAmount ORDER BY ProductID) FROM DocDetail WHERE DocumentID=6"))
            req = New FakeRequest("11_ID", "4")
            Assert.Equal("Success", cat.AddUpdateDocument1("Update", 6, 3, 5, Day1, 5, 7, 0, 0, "", 0, 3, {"", "NULL"}, req, c))
            Assert.Equal("3|7|4.0000", String.Join("|", db.Query("SELECT ProductLevelID,UpdateBy,(SELECT ProductAmount FROM DocDetail WHERE DocumentID=6 AND ProductID=11) FROM Document WHERE DocumentID=6").Rows(0).ItemArray))
            Assert.Equal("Success", cat.DelDocument(6, "DocDetail", "DocumentID", 0, c))
            Assert.Equal("Success", cat.DelDocument(6, "Document", "DocumentID", 0, c))
            Assert.Equal("0", Scalar(db, "SELECT COUNT(*) FROM Document WHERE DocumentID=6"))
        End Using
    End Sub

    <Fact>
    Public Sub J1_Documents_BadInputChangesNothing()
        Using db As New TestDatabase
            Seed(db)
            Dim c = db.Connection
            Assert.Equal("Invalid Param", cat.AddUpdateDocument("Remove", 2, 1, 0, 0, 1, Day1, 5, 5, 0, 0, "", 0, 2, {""}, c))
            ' A blank in place of a NULL literal fails and rolls back: no header, the lines stay.
            TempLine(db, 1, 1, 0, 5, 11, 2, 30)
            Assert.Contains("Exception", cat.AddUpdateDocument("Add", 2, 0, 1, 2, 1, Day1, 5, 5, 0, 0, "", 0, 2, {"", "", "NULL", "NULL"}, c))
            Assert.Equal("0|1", String.Join("|", db.Query("SELECT (SELECT COUNT(*) FROM Document),(SELECT COUNT(*) FROM DocDetailTemp)").Rows(0).ItemArray))
            Assert.Contains("Exception", cat.DelDocument(1, "NoSuchTable", "DocumentID", 2, c))
        End Using
    End Sub

    ' Documents 1 and 2 (receive, vendors 1 and 2), 3 (transfer) and 4 (count), all of shop and level 2.
    Private Shared Sub SeedDocs(db As TestDatabase)
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,VendorID,VendorShopID,FromInvID,ProductLevelID,DocumentStatus,InputBy,ApproveBy,DocumentIDRef,DocIDRefShopID) VALUES " &
                   "(1,2,1,2026,3,1,'2026-03-02',1,2,0,2,0,5,0,0,0),(2,2,1,2026,3,2,'2026-03-20',2,2,0,2,2,5,6,0,0),(3,2,3,2026,3,1,'2026-03-05',0,0,3,2,1,6,0,1,2),(4,2,7,2026,3,1,'2026-03-06',0,0,0,2,2,5,5,0,0)")
        db.Execute("INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,ProductTax,UnitSmallAmount) VALUES " &
                   "(1,1,2,11,1,2,30,1,2000),(2,1,2,12,1,3,10,0,3000),(3,2,2,11,1,4,20,0,4000),(4,3,2,12,1,1,0,0,1000),(5,4,2,11,1,6,0,0,6000)")
    End Sub

    <Fact>
    Public Sub J2_CopyDocumentLines()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db)
            Assert.Equal("Success", cat.CopyDocument(0, 1, 1, db.Connection))
            Assert.Equal("1:11:2.0000:30.0000:1.0000,1:12:3.0000:10.0000:0.0000", Scalar(db, "SELECT GROUP_CONCAT(DocumentID,':',ProductID,':',ProductAmount,':',ProductPricePerUnit,':',ProductTax ORDER BY DocDetailID) FROM DocDetailTemp WHERE DocumentTypeID=1"))
            ' Another type copies product and unit only, and replaces the lines copied before.
            Assert.Equal("Success", cat.CopyDocument(1, 1, 2, db.Connection))
            Assert.Equal("2:11:1:0.0000", Scalar(db, "SELECT GROUP_CONCAT(DocumentID,':',ProductID,':',ProductUnit,':',ProductAmount) FROM DocDetailTemp"))
        End Using
    End Sub

    Private Function Search(type As Integer, status As String, Optional keyword As String = "", Optional status2 As String = "", Optional level As String = "", Optional dateFrom As String = "") As String
        Dim dt = cat.SearchDocument(2, type, 0, 0, 0, 0, status, dateFrom, If(dateFrom = "", "", "{ d '2026-03-31' }"), {keyword, status2, level}, 1, cn)
        Return String.Join(",", dt.AsEnumerable().Select(Function(r) r("DocumentID").ToString()))
    End Function
    Private cn As MySqlConnection

    <Fact>
    Public Sub J3_SearchDocumentsAndListTypes()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db) : cn = db.Connection
            Assert.Equal("1,2", Search(1, "-1"))
            Assert.Equal("1", Search(1, "0, 1", "acme"))
            Assert.Equal("2", Search(1, "", "", "2", "2", "{ d '2026-03-10' }"))
            Assert.Equal("", Search(1, "", "", "", "3"))
            ' A vendor keyword on a type without vendors is ignored (it failed with "Unknown column 'VendorName'").
            Assert.Equal("3", Search(3, "", "Acme"))
            Assert.Equal("", Search(2, "-1"))
            Assert.Equal("Count,Receive", String.Join(",", cat.GetDocType(0, "", 1, cn).AsEnumerable().Select(Function(r) r("DocumentTypeName"))))
            Assert.Equal(3, cat.GetDocType(1, 0, "3", 1, cn).Rows(0)("DocumentTypeID"))
            Assert.Equal(0, cat.GetDocType(1, 4, "", 1, cn).Rows.Count)
            Assert.Equal(3, cat.GetDocFrontType(2, "", 1, cn).Rows.Count)
            Assert.Equal(0, cat.GetDocFrontType(3, "0", 1, cn).Rows.Count)
            db.Execute("INSERT INTO DocTypeRI VALUES (1,'Receive',0,0),(2,'Count',0,0),(3,'Consign',1,0),(4,'Old',0,1)")
            Assert.Equal("Count,Receive|Consign|Receive", String.Join("|", {cat.GetDocTypeRI(0, "", cn), cat.GetDocTypeRI(5, "", cn), cat.GetDocTypeRI(0, "1", cn)}.Select(Function(t) String.Join(",", t.AsEnumerable().Select(Function(r) r("DocTypeName"))))))
            db.Execute("INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeName) VALUES (8,1,2,'Hidden'),(1,2,2,'Receive 2')")
            Assert.Equal("1,3,7", String.Join(",", cat.DocumentInfo(2, 1, cn).AsEnumerable().Select(Function(r) r("DocumentTypeID"))))
            Assert.Equal(0, cat.DocumentInfo(0, 1, cn).Rows.Count + cat.DocumentInfo(2, 0, cn).Rows.Count)
            ' Edition 1 lists only grouped types that have a language row.
            db.Execute("UPDATE Property SET SystemEditionID=1")
            db.Execute("INSERT INTO Language VALUES (1,'English')")
            db.Execute("INSERT INTO DocumentTypeGroup VALUES (1,'In',1),(2,'Out',2)")
            db.Execute("INSERT INTO DocumentTypeGroupValue VALUES (1,1),(2,3)")
            Assert.Equal("1,3", String.Join(",", cat.DocumentInfo(2, 1, cn).AsEnumerable().Select(Function(r) r("DocumentTypeID"))))
            Assert.Equal("2|Out", cat.DocumentTypeGroup(0, cn).Rows.Count & "|" & cat.DocumentTypeGroup(2, cn).Rows(0)("DocumentTypeGroupName").ToString)
            Assert.Equal("1|0", cat.CheckTRStock(2, 3, 2026, cn).Rows(0)(0).ToString & "|" & cat.CheckTRStock(2, 4, 2026, cn).Rows(0)(0).ToString)
        End Using
    End Sub

    <Fact>
    Public Sub J4_DocumentTypesPerLevelAndHeaders()
        Using db As New TestDatabase
            Seed(db) : cn = db.Connection
            db.Execute("INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeName,DocumentTypeHeader,MovementInStock) VALUES (1,1,1,'Receive','HQRC',1),(3,1,1,'Transfer','HQTR',-1),(8,1,1,'Eight','HQ8',0),(9,1,1,'Nine','HQ9',0),(1,2,1,'Receive 2','HQRC',1)")
            Dim types = Function(level As Integer) String.Join(",", db.Query("SELECT CONCAT(DocumentTypeID,'/',LangID,':',IFNULL(DocumentTypeHeader,'-'),':',MovementInStock) FROM DocumentType WHERE ShopID=" & level & " ORDER BY DocumentTypeID,LangID").AsEnumerable().Select(Function(r) r(0).ToString()))
            ' Level 0 means the highest level; headers are copied as they are, and types 8, 9 and 11 are left out.
            Assert.Equal("Success", cat.UpdateDocType(0, cn))
            Assert.Equal("1/1:HQRC:1,1/2:HQRC:1,3/1:HQTR:-1", types(3))
            ' The renaming forms put the level's code in place of the head office's, and leave
            ' alone a type the level has, even with no header (it was inserted again and failed).
            db.Execute("UPDATE DocumentType SET DocumentTypeHeader=NULL WHERE ShopID=2 AND DocumentTypeID=3")
            Assert.Equal("Success", cat.UpdateDocType(0, 2, "", cn))
            Assert.Equal("1/1:S2RC:1,1/2:S2RC:1,3/1:-:-1,7/1:S2CT:0,9/1:S29:0", types(2))
            Dim tr = cn.BeginTransaction()
            Assert.Equal("Success", cat.UpdateDocType(0, 3, "", cn, tr))
            tr.Commit()
            Assert.Equal("1/1:HQRC:1,1/2:HQRC:1,3/1:HQTR:-1,9/1:S39:0", types(3))
            Dim req As New FakeRequest("H_ID:2:1:a", " NEW'RC ", "H_ID:2:7:a", " ", "Other", "x")
            req.QueryString("ProductLevelID") = "2"
            Assert.Equal("Success", cat.UpdateDocHeader(req, cn))
            Assert.Equal("1/1:NEW'RC:1,1/2:NEW'RC:1,3/1:-:-1,7/1:S2CT:0,9/1:S29:0", types(2))
            req.QueryString("ProductLevelID") = "x"
            Assert.Equal("Invalid Shop ID", cat.UpdateDocHeader(New FakeRequest("H_ID:2:7:a", "Z"), cn))
        End Using
    End Sub

    <Fact>
    Public Sub J5_DocumentViewData()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db) : cn = db.Connection
            db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentDate,DocumentStatus) VALUES (5,2,1,2026,2,'2026-02-10',2)")
            db.Execute("INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductAmount,ProductPricePerUnit) VALUES (6,5,2,12,2,5)")
            db.Execute("UPDATE Document SET TermOfPayment=1 WHERE DocumentID=1")
            db.Execute("UPDATE Vendors SET VendorProvince=4")
            db.Execute("INSERT INTO DocumentStatus VALUES (0,'Draft'),(1,'Approved')")
            db.Execute("INSERT INTO TermOfPayment VALUES (1,1,'Cash')")
            db.Execute("INSERT INTO Provinces VALUES (4,1,'North')")
            Dim vd As DataTable = Nothing
            ' Costs of the document's month (finished documents 2 and 4) and of the month before (document 5).
            Dim lines = cat.DocumentData(vd, 0, 1, 2, 1, cn)
            Assert.Equal("11:Flour:80:10:0:0,12:Sugar:0:0:10:2", String.Join(",", lines.AsEnumerable().Select(Function(r) String.Join(":", r("MaterialID"), r("MaterialName"), CDbl(r("TotalPrice")), CDbl(r("TotalAmount")), CDbl(r("TotalPricePrevious")), CDbl(r("TotalAmountPrevious"))))))
            Assert.Equal("Acme Foods|Ann Lee|Receive|S2RC|Draft|Cash|North|Shop 2", String.Join("|", {"VendorName", "InputStaff", "DocumentTypeName", "DocumentTypeHeader", "DocumentStatusText", "TermOfPaymentText", "ProvinceName", "ToInvName"}.Select(Function(k) vd.Rows(0)(k).ToString())))
            Assert.Equal(0, db.Query("SHOW TABLES LIKE 'StandardCost%'").Rows.Count)
            cat.DocumentData(vd, 0, 3, 2, 1, cn)
            Assert.Equal("Shop 3|1|Bob Ray|Approved", String.Join("|", {"FromInvName", "DocumentTypeIDRef", "InputStaff", "DocumentStatusText"}.Select(Function(k) vd.Rows(0)(k).ToString())))
            ' Before finishing: the lines of the documents that refer to this one.
            lines = cat.DocumentDataPreFinish(vd, 0, 1, 2, 1, cn)
            Assert.Equal("3:12:Sugar|1:Receive", String.Join(",", lines.AsEnumerable().Select(Function(r) r("DocumentID") & ":" & r("MaterialID") & ":" & r("MaterialName").ToString())) & "|" & vd.Rows(0)("DocumentID") & ":" & vd.Rows(0)("DocumentTypeName").ToString())
        End Using
    End Sub

    ' Product 100 (set 0) uses materials 11 and 12; 200 (set 1) holds two of 100; 700 (set 7) holds one 200.
    ' In March 2026 the finished documents cost material 11 at 80/10 and material 12 at 10/2.
    Private Shared Sub SeedProducts(db As TestDatabase)
        db.Execute("INSERT INTO ProductGroup (ProductGroupID,ProductGroupCode,ProductGroupName,ProductLevelID) VALUES (1,'G1','Food',2),(2,'G2','Drink',2)")
        db.Execute("INSERT INTO ProductDept (ProductDeptID,ProductGroupID,ProductDeptName) VALUES (1,1,'Bread'),(2,1,'Cake'),(3,2,'Tea')")
        db.Execute("INSERT INTO Products (ProductID,ProductDeptID,ProductCode,ProductName,ProductSet) VALUES (100,1,'P100','Bun',0),(200,1,'P200','Two buns',1),(700,2,'P700','Set',7),(300,3,'P300','Tea',0),(301,3,'P301','Old tea',0),(302,3,'P302','Voucher',2)")
        db.Execute("UPDATE Products SET Deleted=1 WHERE ProductID=301")
        db.Execute("INSERT INTO PComponentGroup VALUES (1,100,NULL),(1,200,NULL),(2,200,'2025-01-01'),(1,700,NULL)")
        db.Execute("INSERT INTO ProductComponent (PGroupID,ProductID,SaleMode,MaterialID,MaterialAmount,UnitSmallID,Ordering) VALUES (1,100,1,11,0.2,1,1),(1,100,1,12,0.05,1,2),(1,200,1,100,2,0,1),(2,200,1,12,7,1,1),(1,700,1,200,1,0,1)")
        db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentDate,DocumentStatus,ProductLevelID) VALUES (6,2,1,2026,3,'2026-03-15',2,2)")
        db.Execute("INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductPricePerUnit,UnitSmallAmount) VALUES (7,6,2,12,1,2,5,2000)")
    End Sub

    Private Shared Function Rows(t As DataTable, ParamArray cols() As String) As String
        Return String.Join(",", t.AsEnumerable().Select(Function(r) String.Join(":", cols.Select(Function(k) If(TypeOf r(k) Is Decimal OrElse TypeOf r(k) Is Double, CDbl(r(k)).ToString(Globalization.CultureInfo.InvariantCulture), r(k).ToString())))))
    End Function

    Private Shared Function Sorted(list As String) As String
        Return String.Join(",", list.Split(","c).OrderBy(Function(x) x))
    End Function

    <Fact>
    Public Sub J6_ProductCostFromBillOfMaterials()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db) : SeedProducts(db) : cn = db.Connection
            Assert.Equal("11:0.2:80:10:Flour,12:0.05:10:2:Sugar", Rows(cat.ProductUnitCost(2, 100, 3, 2026, cn), "MaterialID", "MaterialAmount", "TotalPrice", "TotalAmount", "MaterialName"))
            ' Set 1 goes through its sub-product; the ended component group is left out.
            Assert.Equal({"11:0.4:Bun", "12:0.1:Bun"}, Rows(cat.ProductUnitCost(2, 200, 3, 2026, cn), "MaterialID", "MaterialAmount", "SubProductName").Split(","c).OrderBy(Function(x) x))
            ' Set 7 gives one cost a sub-product: 1 x 2 x (0.2 x 8 + 0.05 x 5).
            Assert.Equal("P200:3.7", Rows(cat.ProductUnitCost(2, 700, 3, 2026, cn), "ProductCode", "TotalCost"))
            Assert.Equal("2|0", cat.ProductUnitCost(2, 100, 3, 2026, 1, cn).Rows.Count & "|" & cat.ProductUnitCost(2, 100, 3, 2026, 2, cn).Rows.Count)
            Assert.Equal(0, db.Query("SHOW TABLES LIKE 'Dummy%'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub J7_MaterialReportsForAMonth()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db) : SeedProducts(db) : cn = db.Connection
            db.Execute("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentDate,DocumentStatus,ProductLevelID,FromInvID) VALUES (7,2,1,2026,4,'2026-04-01',2,2,0),(8,2,25,2026,3,'2026-03-09',2,2,3),(9,2,10,2026,3,'2026-03-09',2,2,0)")
            db.Execute("INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductAmount,UnitSmallAmount,ProductPricePerUnit) VALUES (8,7,2,11,1,1000,0),(9,8,2,12,1,1000,5),(10,9,2,11,1,500,8)")
            db.Execute("INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,DocumentTypeName,MovementInStock) VALUES (25,1,2,'Out',-1),(10,1,2,'Repack',1)")
            db.Execute("UPDATE Document SET FromTemplateID=1,FromTemplateShopID=2 WHERE DocumentID=2")
            db.Execute("INSERT INTO DocumentTemplate VALUES (1,2,'TPL')")
            db.Execute("INSERT INTO DocumentTypeGroup VALUES (1,'In',-2),(2,'Out',1)")
            db.Execute("INSERT INTO DocumentTypeGroupValue VALUES (1,1),(2,25)")
            Assert.Equal("6:12:Sugar::,2:11:Flour:Best Meat:Bob Ray", Rows(cat.MaterialAvgStdCost(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "MaterialName", "VendorName", "ApproveStaff"))
            ' A level that takes its costs from another level reports that level's documents.
            db.Execute("UPDATE ProductLevel SET CalculateCostType=2 WHERE ProductLevelID=3")
            Assert.Equal("6:12", Rows(cat.MaterialAvgStdCost(3, 12, 3, 2026, 0, cn), "DocumentID", "ProductID"))
            Assert.Equal("9:11::0,8:12::1,6:12::20000,2:11:TPL:20000", Rows(cat.MaterialMovement(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "TemplateCode", "Ordering"))
            Assert.Equal("7:11", Rows(cat.MaterialMovement(2, 11, 4, 2026, 1, cn), "DocumentID", "ProductID"))
            Assert.Equal("2:11,6:12|8:12|8:12", String.Join("|", {1, 2, 9999}.Select(Function(g) Sorted(Rows(cat.MaterialDocument(2, g, 0, 3, 2026, 1, cn), "DocumentID", "ProductID")))))
            ' Value of each document at the month's standard cost: 4000 x 8 and 2000 x 5; group 0 is type 10.
            Assert.Equal("2:32000,6:10000|9:4000", Rows(cat.MaterialTypeGroupDocument(2, 1, 3, 2026, 1, " ORDER BY b.DocumentID", cn), "DocumentID", "TotalDocPrice") & "|" & Rows(cat.MaterialTypeGroupDocument(2, 0, 3, 2026, 1, "", cn), "DocumentID", "TotalDocPrice"))
            Assert.Equal(0, db.Query("SHOW TABLES LIKE 'Dummy%'").Rows.Count)
            ' Real cost lines of finished profit-and-loss types (it failed with "Unknown column 'b.VendorID'").
            Assert.Equal({"2:11:Best Meat", "6:12:"}, Rows(cat.MaterialAvgRealCost(2, 0, 3, 2026, 1, cn), "DocumentID", "ProductID", "VendorName").Split(","c).OrderBy(Function(x) x))
        End Using
    End Sub

    <Fact>
    Public Sub J8_ClearCostingWorkTables()
        Using db As New TestDatabase
            db.Execute("CREATE TABLE DummyProducts_Costing_Temp (a int)")
            db.Execute("CREATE TABLE DummyFlexibleProducts_2 (a int)")
            Assert.Equal("Success", cat.ClearCostingTemp(db.Connection))
            Assert.Equal(0, db.Query("SHOW TABLES LIKE 'Dummy%'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub J9_MaterialStandardCostEntry()
        Using db As New TestDatabase
            Seed(db) : cn = db.Connection
            ' Material 12's unit is not a number, so only 11 is saved; commas are taken out of the price.
            Dim req As New FakeRequest("MaterialID:11", "1,250.50", "MaterialUnit:11", "2", "MaterialID:12", "3", "MaterialUnit:12", "", "MaterialID:x", "1", "Note", "y")
            Assert.Equal("Success", cat.UpdateMaterialCost(req, cn))
            Assert.Equal("11:2:1250.5000:1:1000.0000", Scalar(db, "SELECT GROUP_CONCAT(MaterialID,':',SelectUnitLargeID,':',MaterialPrice,':',UnitSmallID,':',UnitSmallRatio) FROM MaterialCostTable"))
            Assert.Equal("Success", cat.UpdateMaterialCost(New FakeRequest("MaterialID:11", "9", "MaterialUnit:11", "2", "MaterialID:12", "3", "MaterialUnit:12", "2"), cn))
            Assert.Equal("11:9.0000,12:3.0000", Scalar(db, "SELECT GROUP_CONCAT(MaterialID,':',MaterialPrice ORDER BY MaterialID) FROM MaterialCostTable"))
            Assert.Equal("11:9:kg,12:3:kg", Rows(cat.SetMaterialCost(0, 0, 0, "", "", cn), "MaterialID", "MaterialPrice", "UnitLargeName"))
            Assert.Equal("12|12,11|11,12|12|", String.Join("|", Rows(cat.SetMaterialCost(1, 1, 0, "sug", "", cn), "MaterialID"), Rows(cat.SetMaterialCost(0, 0, 0, "", "a.MaterialCode DESC", cn), "MaterialID"), Rows(cat.SetMaterialCost(0, 0, 0, "", "1; DROP TABLE Materials", cn), "MaterialID"), Rows(cat.SetMaterialCost(0, 0, 0, 12, "", "", cn), "MaterialID"), Rows(cat.SetMaterialCost(5, 0, 0, 0, "", "", cn), "MaterialID")))
        End Using
    End Sub

    <Fact>
    Public Sub J10_MaterialChecks()
        Using db As New TestDatabase
            Seed(db) : SeedDocs(db) : SeedProducts(db) : cn = db.Connection
            db.Execute("INSERT INTO ProductComponent (PGroupID,ProductID,MaterialID,MaterialAmount) VALUES (1,300,13,1)")
            Assert.Equal("False|False|True", String.Join("|", cat.CheckUnit(11, cn), cat.CheckUnit(13, cn), cat.CheckUnit(99, cn)))
            db.Execute("UPDATE Products SET ProductSet=1 WHERE ProductID=300")
            Assert.True(cat.CheckUnit(13, cn))
            db.Execute("INSERT INTO MaterialComponent VALUES (11,12),(11,13)")
            Assert.Equal("1|0", cat.DelSelMaterial(11, 12, cn) & "|" & cat.DelSelMaterial(11, 99, cn))
            Assert.Equal("13", Scalar(db, "SELECT GROUP_CONCAT(SelMaterialID) FROM MaterialComponent"))
        End Using
    End Sub

    <Fact>
    Public Sub J11_ExportLists()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            db.Execute("INSERT INTO ProductPrice (ProductID,ProductPrice,MainPrice) VALUES (100,5,1),(100,4,0),(300,2,1)")
            db.Execute("INSERT INTO ProductType VALUES (0,'Normal'),(7,'Set')")
            Assert.Equal("P100:5:Normal,P200::,P300:2:Normal,P302::,P700::Set", Rows(cat.ExportProductData("2", 0, 0, 0, "", "", "p.ProductCode", cn), "ProductCode", "ProductPrice", "ProductTypeName"))
            Assert.Equal("P300,P302|P100,P200|P100|", String.Join("|", Rows(cat.ExportProductData("2,3", 2, 3, 0, "", "", "", cn), "ProductCode"), Rows(cat.ExportProductData("2", 1, 0, 0, "", "P", "p.ProductCode", "7,2,x", cn), "ProductCode"), Rows(cat.ExportProductData("2", 0, 0, 100, "bun", "", "", cn), "ProductCode"), Rows(cat.ExportProductData("3", 0, 0, 0, "", "", "", cn), "ProductCode")))
            db.Execute("INSERT INTO MaterialPrice VALUES (11,7)")
            db.Execute("INSERT INTO MaterialType VALUES (0,1,'Raw'),(0,2,'Roh')")
            Assert.Equal("M11:Flour:7:Raw:g:Baking,M12:Sugar::Raw:g:Baking", Rows(cat.ExportMaterialData(0, 0, 0, "", "", "", 1, cn), "MaterialCode", "MaterialName", "MaterialPrice", "MaterialTypeName", "UnitSmallName", "MaterialDeptName"))
            Assert.Equal("M12|", Rows(cat.ExportMaterialData(1, 1, 0, "sugar", "M1", "m.MaterialCode", 2, cn), "MaterialCode") & "|" & Rows(cat.ExportMaterialData(2, 0, 0, "", "", "", 1, cn), "MaterialCode"))
        End Using
    End Sub

    ' Level 2 holds group 1 (dept 1: 100, 200; dept 2: 700) and group 2 (dept 3: 300, deleted 301, set-2 302).
    <Fact>
    Public Sub J12_LinkSelectedProductsByLevelGroupDept()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            Dim linked = Function() Scalar(db, "SELECT IFNULL(GROUP_CONCAT(ProductID ORDER BY ProductID),'') FROM CommissionProducts WHERE CommissionID=50")
            ' Listed groups, departments or products are linked; those dropped from the list are unlinked.
            For Each c In {"1|1|100,200,700", "1|2|300", "2|1,2|100,200,300,700", "2|2|300,700", "3|100|100,300,700"}
                Dim p = c.Split("|"c)
                Assert.Equal("Success", cat.AddUpdateSelectedProduct(If(p(0) = "1", 2, If(p(0) = "2", 1, 1)), 7, 50, CInt(p(0)), p(1), cn))
                Assert.Equal(p(2), linked())
            Next
            Assert.Equal("Success", cat.AddUpdateSelectedProduct(1, 7, 50, 3, "", cn))
            Assert.Equal("300,700", linked())
            ' Each TypeID writes its own table, and GetPromoProduct reads the same one back.
            For Each t In {"7:CommissionProducts", "6:PromotionBonusProduct", "2:PromotionDiscount", "99:SpaProductStaff", "999:SpaProductRoom", "10:RewardProducts"}
                Dim type = CInt(t.Split(":"c)(0))
                Assert.Equal("Success", cat.AddUpdateSelectedProduct(1, type, 60, 3, "200, x,100", cn))
                Assert.Equal("2", Scalar(db, "SELECT COUNT(*) FROM " & t.Split(":"c)(1) & " WHERE ProductID IN (100,200)"))
                Assert.Equal("100,200", Sorted(Rows(cat.GetPromoProduct(1, type, 60, 3, cn), "ProductID")))
                Assert.Equal(0, cat.GetPromoProduct(3, type, 60, 2, cn).Rows.Count)
            Next
            Assert.Equal("300,700|", Sorted(Rows(cat.GetPromoProduct(2, 7, 50, 1, cn), "ProductID")) & "|" & Rows(cat.GetPromoProduct(3, 7, 50, 1, cn), "ProductID"))
        End Using
    End Sub

    <Fact>
    Public Sub J12_LinkPromotionProductsOutsideTheList()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            Dim linked = Function() Scalar(db, "SELECT IFNULL(GROUP_CONCAT(ProductID ORDER BY ProductID),'') FROM PromotionDiscount WHERE PriceGroupID=9")
            ' The list names what stays unlinked: all live products at first, then group 2 is taken out.
            Assert.Equal("Success", cat.AddUpdatePromoProduct(2, 2, 9, 1, "", cn))
            Assert.Equal("100,200,300,302,700", linked())
            Assert.Equal("Success", cat.AddUpdatePromoProduct(2, 2, 9, 1, "2", cn))
            Assert.Equal("100,200,700", linked())
            Assert.Equal("Success", cat.AddUpdatePromoProduct(1, 2, 9, 2, "1", cn))
            Assert.Equal("700", linked())
            Assert.Equal("Success", cat.AddUpdatePromoProduct(2, 2, 9, 2, "", cn))
            Assert.Equal("300,302,700", linked())
            Assert.Equal("Success", cat.AddUpdatePromoProduct(1, 2, 9, 3, "200", cn))
            Assert.Equal("100,300,302,700", linked())
            Assert.Equal("100,300,700", Sorted(Rows(cat.GetPromoProduct(2, 2, 9, 1, cn), "ProductID")))
        End Using
    End Sub

    <Fact>
    Public Sub J13_SpaStaffAndRoomsPerProduct()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            db.Execute("INSERT INTO TableZone (ZoneID,ZoneName) VALUES (1,'Z1'),(2,'Z2')")
            db.Execute("INSERT INTO TableNo (TableID,ZoneID,TableName) VALUES (1,1,'R1'),(2,2,'R2'),(3,2,'R3')")
            db.Execute("INSERT INTO SpaProductStaff VALUES (300,6)")
            ' Category 1 lists roles (zones), category 2 the staff of role (rooms of zone) SelectID, any other relinks all.
            For Each c In {"1|0|2|6,7", "1|0|1|5", "2|2|7|5,7", "0|0||5,6,7"}
                Dim p = c.Split("|"c)
                Assert.Equal("Success", cat.AddUpdateStaffProduct(CInt(p(1)), 99, 100, CInt(p(0)), p(2), cn))
                Assert.Equal(p(3), Scalar(db, "SELECT GROUP_CONCAT(StaffID ORDER BY StaffID) FROM SpaProductStaff WHERE ProductID=100"))
                Assert.Equal("Success", cat.AddUpdateRoomProduct(CInt(p(1)), 999, 100, CInt(p(0)), p(2).Replace("7", "3").Replace("6", "2").Replace("5", "1"), cn))
                Assert.Equal(p(3).Replace("7", "3").Replace("6", "2").Replace("5", "1"), Scalar(db, "SELECT GROUP_CONCAT(RoomID ORDER BY RoomID) FROM SpaProductRoom WHERE ProductID=100"))
            Next
            Assert.Equal("6", Scalar(db, "SELECT GROUP_CONCAT(StaffID) FROM SpaProductStaff WHERE ProductID=300"))
            db.Execute("UPDATE Staffs SET Activated=0 WHERE StaffID=5")
            Assert.Equal("6:100,7:100|6:300|7:100", String.Join("|", Sorted(Rows(cat.GetSpaProductStaff(2, "0", 100, cn), "StaffID", "ProductID")), Rows(cat.GetSpaProductStaff(0, "6", 300, cn), "StaffID", "ProductID"), Rows(cat.GetSpaProductStaff(0, "7", 0, cn), "StaffID", "ProductID")))
            Assert.Equal("2:R2,3:R3|1:R1", Sorted(Rows(cat.GetSpaProductRoom(2, "0", 100, cn), "TableID", "TableName")) & "|" & Rows(cat.GetSpaProductRoom(0, "1", 0, cn), "TableID", "TableName"))
        End Using
    End Sub

    <Fact>
    Public Sub J14_FavouriteButtons()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            Assert.True(cat.FavoriteProductAction(2, 200, 2, 2, cn) And cat.FavoriteProductAction(2, 100, 2, 1, cn))
            Assert.Equal("2|1|P100,P200", cat.FavoriteProduct(1, 2, 0, 0, cn).Rows(0)("maxsortorder").ToString & "|" & cat.FavoriteProduct(2, 2, 100, 0, cn).Rows.Count & "|" & Rows(cat.FavoriteProduct(4, 2, 0, 0, cn), "ProductCode"))
            Assert.Equal("", Rows(cat.FavoriteProduct(3, 2, 0, 1, cn), "ProductCode"))
            ' A level with no favourites lists the whole department (it failed on "not in ()").
            Assert.Equal("P100,P200", Sorted(Rows(cat.FavoriteProduct(3, 3, 0, 1, cn), "ProductCode")))
            Assert.False(cat.FavoriteProductAction(1, 0, 2, 0, cn) OrElse cat.FavoriteProductAction(3, 100, 2, 0, cn))
            Assert.True(cat.FavoriteProductAction(1, 200, 2, 0, cn))
            Assert.Equal("P200|1", Rows(cat.FavoriteProduct(3, 2, 0, 1, cn), "ProductCode") & "|" & cat.FavoriteProduct(9, 2, 0, 0, cn).Rows(0)(0).ToString)
        End Using
    End Sub

    <Fact>
    Public Sub J15_ProductsNotOrderedTogether()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : cn = db.Connection
            Assert.Equal(1, cat.AddNewProductNotOrderTogether(100, 200, cn))
            Assert.Equal(1, cat.AddNewProductNotOrderTogether(100, 300, cn))
            Assert.Equal("P200,P300|P100", Rows(cat.ListProductNotOrderTogether(cn, 100), "ProductCode") & "|" & Rows(cat.ListProductNotOrderTogether(cn, 200), "ProductCode"))
            Assert.Equal(1, cat.DeleteProductNotOrderTogether(200, 100, cn))
            Assert.Equal("P300|", Rows(cat.ListProductNotOrderTogether(cn, 100), "ProductCode") & "|" & Rows(cat.ListProductNotOrderTogether(cn, 200), "ProductCode"))
        End Using
    End Sub

    ' Bill 1 of computer 1: two "other food" lines, a product line (discount detail) and a voided line; bill 2 one line.
    Private Shared Sub SeedBills(db As TestDatabase)
        db.Execute("INSERT INTO OrderTransaction VALUES (1,1,'2026-03-10'),(2,1,'2026-03-11'),(1,2,'2026-03-10')")
        db.Execute("INSERT INTO OrderDetail VALUES (1,1,1,0,1,'Fish soup'),(2,1,1,0,1,'Crab'),(3,1,1,100,1,''),(4,1,1,0,2,'Fish pie'),(1,2,1,0,1,'Fish cake'),(1,1,2,300,1,'')")
        db.Execute("INSERT INTO OrderBookRecord (OrderDetailID,TransactionID,ComputerID,BookName) VALUES (2,1,1,'Book A')")
        db.Execute("INSERT INTO OrderDiscountDetail VALUES (3,1,1,5,5),(1,1,2,2,2)")
    End Sub

    <Fact>
    Public Sub J16_OtherFoodLines()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : SeedBills(db) : cn = db.Connection
            Dim find = Function(dFrom As String, name As String, items As String, order As String) Rows(cat.SearchOtherFood(dFrom, If(dFrom = "", "", "{ d '2026-03-31' }"), {name, items}, 1, order, cn), "OtherFoodName", "BookName")
            Assert.Equal("Fish cake:,Fish soup:", find("{ d '2026-03-01' }", "fish", "", ""))
            Assert.Equal("Crab:Book A,Fish soup:", find("", "", "2:1:1, 1:1:1", "b.OrderDetailID DESC"))
            Assert.Equal("", find("", "", "", ""))
            Assert.Equal("Success", cat.MoveOtherFood("1:1:1,1:2:1", 300, cn))
            Assert.Equal("Crab:Book A", find("{ d '2026-03-01' }", "", "", ""))
            Assert.Equal("300,0,300", Scalar(db, "SELECT GROUP_CONCAT(ProductID ORDER BY TransactionID,OrderDetailID) FROM OrderDetail WHERE ComputerID=1 AND OrderDetailID IN (1,2)"))
            Assert.Equal("Invalid Param", cat.MoveOtherFood(" ", 300, cn))
        End Using
    End Sub

    <Fact>
    Public Sub J17_BillLookups()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : SeedBills(db) : cn = db.Connection
            db.Execute("INSERT INTO PayByCreditMoney (TransactionID,ComputerID,PaidStaffID,Amount,InsertDate) VALUES (1,1,9,3,'2026-03-10 10:00'),(1,1,5,2,'2026-03-10 09:00'),(1,2,5,1,NULL)")
            db.Execute("INSERT INTO PayType (TypeID,PayType) VALUES (1,'Cash'),(2,'Card')")
            db.Execute("INSERT INTO PayDetail (TransactionID,ComputerID,PayTypeID,PayAmount) VALUES (1,1,2,4),(1,1,1,3),(1,1,8,1),(2,1,1,9)")
            Assert.Equal("3:P100:5|1:P300,3:P100", Rows(cat.BillDetails(1, "1", cn), "OrderDetailID", "ProductCode", "SalePrice") & "|" & Sorted(Rows(cat.BillDetails(0, "0", cn), "OrderDetailID", "ProductCode")))
            Assert.Equal("2:Ann,3:|1:Ann", Rows(cat.GetPayDetail(1, "1", cn), "Amount", "StaffFirstName") & "|" & Rows(cat.GetPayDetail(2, "0", cn), "Amount", "StaffFirstName"))
            Assert.Equal("8:,1:Cash,2:Card|1:Cash", Rows(cat.GetPayType(1, "1", cn), "PayTypeID", "PayType") & "|" & Rows(cat.GetPayType(0, "2", cn), "PayTypeID", "PayType"))
        End Using
    End Sub

    <Fact>
    Public Sub J18_PackageAndVoucherCodes()
        Using db As New TestDatabase
            Seed(db) : SeedProducts(db) : SeedBills(db) : cn = db.Connection
            db.Execute("INSERT INTO PackageDetail (PackageID,ProductLevelID,ProductCode,OrderDetailID,TransactionID,ComputerID,Deleted) VALUES (1,2,'P100',3,1,1,0),(2,2,'P100',3,1,1,1),(3,3,'P100',0,0,0,0)")
            db.Execute("INSERT INTO PackageHistory (PackageID,ProductLevelID,ProductCode,PackageStatus) VALUES (1,2,'P100',1),(1,2,'P100',0),(9,2,'GV1',0),(9,2,'GV1',1)")
            Assert.Equal("False|True|False|False|True|True", String.Join("|", cat.CheckModifyProduct(1, "0", " P100 ", 2, cn), cat.CheckModifyProduct(1, "0", "PX", 2, cn), cat.CheckModifyProduct(1, "100", "", 0, cn), cat.CheckModifyProduct(2, "0", "P100", 2, cn), cat.CheckModifyProduct(2, "0", "GV1", 2, cn), cat.CheckModifyProduct(3, "0", "P100", 4, cn)))
            ' A package is outstanding while it has unused history rows; a voucher while a row has status 0.
            Assert.Equal("True|True|False", String.Join("|", cat.ChkPackage(8, "P100", cn), cat.ChkPackage(9, "GV1", cn), cat.ChkPackage(3, "P100", cn)))
            Assert.True(cat.UpdatePackageDetail(" P100", "P101 ", 2, cn) And cat.UpdatePackageHistory("P100", "P101", 2, cn))
            Assert.Equal("P101,P101,P100|P101,P101", Scalar(db, "SELECT GROUP_CONCAT(ProductCode ORDER BY PackageID) FROM PackageDetail") & "|" & Scalar(db, "SELECT GROUP_CONCAT(ProductCode) FROM PackageHistory WHERE PackageID=1"))
            Assert.True(cat.UpdatePackage(8, "P101", "P'2", cn) And cat.UpdatePackage(9, "GV1", "GV2", cn))
            Assert.False(cat.UpdatePackage(1, "P'2", "P3", cn))
            Assert.Equal("P'2,P101,P100|GV2,GV1", Scalar(db, "SELECT GROUP_CONCAT(ProductCode ORDER BY PackageID) FROM PackageDetail") & "|" & Scalar(db, "SELECT GROUP_CONCAT(ProductCode ORDER BY PackageStatus) FROM PackageHistory WHERE PackageID=9"))
            Assert.False(cat.ChkPackage(9, "GV1", cn))
        End Using
    End Sub

    <Fact>
    Public Sub J19_StaffRoleInventoryAccess()
        Using db As New TestDatabase
            Seed(db) : cn = db.Connection
            Assert.True(cat.AddStaffAccessInv(1, 2, cn) And cat.AddStaffAccessInv(1, 3, cn) And cat.AddStaffAccess(2, 2, cn) And cat.AddStaffAccess(1, 3, cn))
            Assert.False(cat.AddStaffAccessInv(0, 2, cn) OrElse cat.AddStaffAccess(1, 0, cn) OrElse cat.DelStaffAccessInv(1, 0, cn) OrElse cat.DelStaffAccess(0, 1, cn))
            Assert.Equal("Shop 2,Shop 3|Clerk|Clerk:Shop 3,Cook:Shop 2", Sorted(Rows(cat.StaffAccessInvInfo(1, 0, cn), "ProductLevelName")) & "|" & Rows(cat.StaffAccessInvInfo(0, 3, cn), "StaffRoleName") & "|" & Sorted(Rows(cat.StaffAccessInfo(0, 0, cn), "StaffRoleName", "ProductLevelName")))
            Assert.True(cat.DelStaffAccessInv(1, 2, cn) And cat.DelStaffAccess(2, 2, cn))
            Assert.Equal(",3,|,3,", cat.StaffAccessInvData(0, 1, 0, cn) & "|" & cat.StaffAccessInfo(0, 0, cn).Rows(0)("ProductLevelID").ToString.Replace("3", ",3,"))
            ' The whole set is replaced: access (type 0) or view grants of the given type; bad entries are skipped.
            db.Execute("UPDATE ProductLevel SET IsInv=0 WHERE ProductLevelID=1")
            Assert.True(cat.AddStaffAccessInv2(0, 1, "1,2, x,0", cn) And cat.AddStaffAccessInv2(2, 1, "3", cn) And cat.AddStaffAccessInv2(4, 1, "2,3", cn))
            Assert.Equal(",2,|,3,|,2,3,|,,", String.Join("|", cat.StaffAccessInvData(0, 1, 0, cn), cat.StaffAccessInvData(2, 1, 0, cn), cat.StaffAccessInvData(4, 0, 0, cn), cat.StaffAccessInvData(4, 1, 1, cn)))
            Assert.True(cat.AddStaffAccessInv2(2, 1, " ", cn))
            Assert.Equal(",,|1", cat.StaffAccessInvData(2, 1, 0, cn) & "|" & Scalar(db, "SELECT COUNT(*) FROM StaffRoleAccessInventory WHERE ProductLevelID=1"))
            Assert.False(cat.AddStaffAccessInv2(0, 0, "2", cn))
        End Using
    End Sub

    <Fact>
    Public Sub J20_InventoryViewGrants()
        Using db As New TestDatabase
            Seed(db) : cn = db.Connection
            db.Execute("UPDATE ProductLevel SET ProductLevelName='Shop ''3' WHERE ProductLevelID=3")
            Assert.True(cat.AddInventoryView(2, 1, cn) And cat.AddInventoryView(2, 3, cn))
            Assert.False(cat.AddInventoryView(2, 9, cn) OrElse cat.AddInventoryView(0, 1, cn) OrElse cat.DelInventoryView(2, 0, cn))
            Dim tr = cn.BeginTransaction()
            Assert.True(cat.AddInventoryView(3, 2, cn, tr))
            tr.Commit()
            Assert.Equal("1:Head:d1:h1,3:Shop '3:d3:h3|2:Shop 2", Rows(cat.InventoryViewInfo(2, 0, cn), "InventoryID", "InventoryName", "DatabaseName", "IPAddress") & "|" & Rows(cat.InventoryViewInfo(0, 2, cn), "InventoryID", "InventoryName"))
            Assert.True(cat.DelInventoryView(2, 1, cn))
            Assert.Equal(",3,", cat.InventoryViewData(1, 2, cn))
            ' The set is replaced: type 1 in InventoryView, any other as staff-role view type 3.
            Assert.True(cat.AddInventoryView2(1, 2, "1, x,9,0,2", cn) And cat.AddInventoryView2(2, 2, "3", cn))
            Assert.Equal(",1,2,|,3,|3", cat.InventoryViewData(1, 2, cn) & "|" & cat.InventoryViewData(5, 2, cn) & "|" & Scalar(db, "SELECT ViewType FROM InventoryViewForStaffRoleView"))
            Assert.True(cat.AddInventoryView2(1, 2, "", cn))
            Assert.Equal(",,|,2,", cat.InventoryViewData(1, 2, cn) & "|" & cat.InventoryViewData(1, 3, cn))
            Assert.False(cat.AddInventoryView2(1, 0, "2", cn))
        End Using
    End Sub
End Class
