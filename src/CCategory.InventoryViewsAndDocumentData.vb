' Reads and writes inventory-view links, document-type headers, package product codes and
' inventory document data on a MySQL connection. An inventory view row links a viewing product
' level to an inventory and keeps a copy of that inventory's name, database name and IP address
' taken from ProductLevel when the row is written. All SQL is built as strings and run through
' objDB. Text values pass through SqlTextValue or MySqlHelper.EscapeString before they go between
' quotes. DocumentData depends on cost tables named within that call, which it passes to
' CostInfo.MaterialStdCost, joins in its detail query and drops before returning.
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSDBSQLFront


Partial Public Class CCategory

    ''' <summary>
    ''' Deletes one link between a viewing product level and an inventory. It returns True whenever
    ''' both IDs are positive, even if no row matched, and returns False without touching the
    ''' database otherwise.
    ''' </summary>
    Public Function DelInventoryView(ByVal ViewFromProductLevelID As Integer, ByVal InventoryID As Integer, _
                                     ByVal objCnn As MySqlConnection) As Boolean
        If ViewFromProductLevelID > 0 And InventoryID > 0 Then
            objDB.sqlExecute("DELETE FROM InventoryView WHERE InventoryID=" & InventoryID.ToString & " AND ViewFromProductLevelID=" & ViewFromProductLevelID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Links an inventory to a viewing product level by reading the inventory's ProductLevel row
    ''' and inserting a copy of its name, database name and IP address. It returns False when either
    ''' ID is not positive or when no ProductLevel row exists for InventoryID. No check is made for
    ''' an existing link, so repeated calls with the same pair each issue an insert.
    ''' </summary>
    Public Function AddInventoryView(ByVal ViewFromProductLevelID As Integer, ByVal InventoryID As Integer, _
                                     ByVal objCnn As MySqlConnection) As Boolean
        If ViewFromProductLevelID > 0 And InventoryID > 0 Then
            Dim strSQL As String
            Dim dtInventory As DataTable

            ' InventoryID is a ProductLevelID here, so the inventory must already exist as a
            ' product level before it can be linked.
            strSQL = "SELECT * FROM ProductLevel WHERE ProductLevelID=" & InventoryID.ToString
            dtInventory = objDB.List(strSQL, objCnn)
            If dtInventory.Rows.Count > 0 Then
                ' Only the first row of the lookup is used. SqlTextValue writes a null column as
                ' an empty string inside the quotes.
                strSQL = "INSERT INTO InventoryView (ViewFromProductLevelID,InventoryID,InventoryName,DatabaseName,IPAddress) Values (" & _
                    ViewFromProductLevelID.ToString & "," & InventoryID.ToString & ",'" & SqlTextValue(dtInventory.Rows(0)("ProductLevelName")) & "','" & _
                    SqlTextValue(dtInventory.Rows(0)("DatabaseName")) & "','" & SqlTextValue(dtInventory.Rows(0)("IPAddress")) & "')"
                objDB.sqlExecute(strSQL, objCnn)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same steps as the overload above, but both the ProductLevel lookup and the insert run on the
    ''' caller's transaction. Committing or rolling back that transaction is left to the caller.
    ''' </summary>
    Public Function AddInventoryView(ByVal ViewFromProductLevelID As Integer, ByVal InventoryID As Integer, _
                                     ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Boolean
        If ViewFromProductLevelID > 0 And InventoryID > 0 Then
            Dim strSQL As String
            Dim dtInventory As DataTable

            strSQL = "SELECT * FROM ProductLevel WHERE ProductLevelID=" & InventoryID.ToString
            dtInventory = objDB.List(strSQL, objCnn, objTrans)
            If dtInventory.Rows.Count > 0 Then
                strSQL = "INSERT INTO InventoryView (ViewFromProductLevelID,InventoryID,InventoryName,DatabaseName,IPAddress) Values (" & _
                    ViewFromProductLevelID.ToString & "," & InventoryID.ToString & ",'" & SqlTextValue(dtInventory.Rows(0)("ProductLevelName")) & "','" & _
                    SqlTextValue(dtInventory.Rows(0)("DatabaseName")) & "','" & SqlTextValue(dtInventory.Rows(0)("IPAddress")) & "')"
                objDB.sqlExecute(strSQL, objCnn, objTrans)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the filter from whichever IDs are positive. A zero or negative ID drops that
    ''' condition, so passing 0 for both returns every InventoryView row.
    ''' </summary>
    Public Function InventoryViewInfo(ByVal ViewFromProductLevelID As Integer, ByVal InventoryID As Integer, _
                                      ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String

        ' The constant true condition 0=0 lets each optional filter be appended with a leading
        ' AND.
        strSQL = "SELECT * FROM InventoryView WHERE 0=0 "
        If ViewFromProductLevelID > 0 Then
            strSQL = strSQL & " AND ViewFromProductLevelID=" & ViewFromProductLevelID.ToString
        End If
        If InventoryID > 0 Then
            strSQL = strSQL & " AND InventoryID=" & InventoryID.ToString
        End If

        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Replaces the whole set of inventories linked to one viewing product level with the IDs in a
    ''' comma-separated list. A TypeID of 1 uses InventoryView, and any other TypeID uses
    ''' InventoryViewForStaffRoleView rows with ViewType 3. It returns False only when
    ''' ViewFromProductLevelID is not positive.
    ''' </summary>
    Public Function AddInventoryView2(ByVal TypeID As Integer, ByVal ViewFromProductLevelID As Integer, _
                                      ByVal ProductLevelIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        If ViewFromProductLevelID > 0 Then
            ' The existing rows for this viewer are deleted first, so IDs missing from the new
            ' list end up unlinked.
            If TypeID = 1 Then
                objDB.sqlExecute("DELETE FROM InventoryView WHERE ViewFromProductLevelID=" & ViewFromProductLevelID.ToString, objCnn)
            Else
                objDB.sqlExecute("DELETE FROM InventoryViewForStaffRoleView WHERE ViewType=3 AND ViewFromProductLevelID=" & ViewFromProductLevelID.ToString, objCnn)
            End If

            ' A blank list leaves the viewer with no linked inventories after the delete above,
            ' and the method still returns True.
            If Trim(ProductLevelIDList) <> "" Then
                Dim LoopA As Integer
                Dim dtInventory As DataTable
                ' For example, "5, x,0,7" splits into "5", " x", "0" and "7". " x" fails IsNumeric
                ' and "0" fails the positive test, so only 5 and 7 are looked up. A repeated ID is
                ' looked up and inserted again each time it appears.
                Dim Data() As String = ProductLevelIDList.Split(",")
                For LoopA = 0 To Data.Length - 1
                    If IsNumeric(Data(LoopA)) AndAlso CDbl(Data(LoopA)) > 0 Then
                        dtInventory = objDB.List("SELECT * FROM ProductLevel WHERE ProductLevelID=" & Data(LoopA).ToString, objCnn)
                        ' IDs with no ProductLevel row are skipped silently, and the loop carries
                        ' on with the next entry.
                        If dtInventory.Rows.Count > 0 Then
                            If TypeID = 1 Then
                                objDB.sqlExecute("INSERT INTO InventoryView (ViewFromProductLevelID,InventoryID,InventoryName,DatabaseName,IPAddress) values (" & _
                                                 ViewFromProductLevelID.ToString & "," & Data(LoopA).ToString & ",'" & SqlTextValue(dtInventory.Rows(0)("ProductLevelName")) & "','" & _
                                                 SqlTextValue(dtInventory.Rows(0)("DatabaseName")) & "','" & SqlTextValue(dtInventory.Rows(0)("IPAddress")) & "')", objCnn)
                            Else
                                objDB.sqlExecute("INSERT INTO InventoryViewForStaffRoleView (ViewType,ViewFromProductLevelID,InventoryID,InventoryName,DatabaseName,IPAddress) values (3," & _
                                                 ViewFromProductLevelID.ToString & "," & Data(LoopA).ToString & ",'" & SqlTextValue(dtInventory.Rows(0)("ProductLevelName")) & "','" & _
                                                 SqlTextValue(dtInventory.Rows(0)("DatabaseName")) & "','" & SqlTextValue(dtInventory.Rows(0)("IPAddress")) & "')", objCnn)
                            End If
                        End If
                    End If
                Next LoopA
                Return True
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns a column value into text for use inside single quotes in SQL. Nothing and DBNull
    ''' become an empty string. Any other value is converted with ToString and escaped by
    ''' MySqlHelper.EscapeString, so a quote inside a name cannot end the literal.
    ''' </summary>
    Private Shared Function SqlTextValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value.ToString())
    End Function

    ''' <summary>
    ''' Returns the InventoryIDs linked to a viewing product level, read from the same table that
    ''' AddInventoryView2 writes for the same TypeID. A TypeID of 1 reads InventoryView, and any
    ''' other value reads the ViewType 3 rows of InventoryViewForStaffRoleView.
    ''' </summary>
    Public Function InventoryViewData(ByVal TypeID As Integer, ByVal ViewFromProductLevelID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strList As String
        Dim strSQL As String
        If TypeID = 1 Then
            strSQL = "select * from InventoryView where ViewFromProductLevelID=" & ViewFromProductLevelID.ToString
        Else
            strSQL = "select * from InventoryViewForStaffRoleView where ViewType=3 AND ViewFromProductLevelID=" & ViewFromProductLevelID.ToString
        End If
        strList = objDB.GetDBList(strSQL, "InventoryID", objCnn)
        ' A comma is added before and after the list returned by GetDBList.
        Return "," & strList & ","
    End Function

#Region "Document"
    ''' <summary>
    ''' Lists document types for one shop and language, leaving out type IDs 8, 9, 11 and 33. When
    ''' ShopID or LangID is not positive, the query gets AND 0=1 and returns an empty table instead
    ''' of every shop or language.
    ''' </summary>
    Public Function DocumentInfo(ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, strSort As String
        Dim dtSystemEdition As DataTable = getProp.PropertyInfo(1, objCnn)

        ' Only row 0 of the property table is read, so it must contain at least one row. With
        ' SystemEditionID 1, inner joins keep only types that have a DocumentTypeGroupValue row
        ' and a matching Language row. Otherwise every type is listed, with language columns left
        ' null when none match.
        If dtSystemEdition.Rows(0)("SystemEditionID") = 1 Then
            strSQL = "SELECT * FROM DocumentTypeGroupValue c, DocumentType a, Language b WHERE c.DocumentTypeID=a.DocumentTypeID AND a.LangID=b.LangID AND a.DocumentTypeID NOT IN (8,9,11,33) "
        Else
            strSQL = "SELECT * FROM DocumentType a LEFT OUTER JOIN Language b ON a.LangID=b.LangID WHERE a.DocumentTypeID NOT IN (8,9,11,33) "
        End If
        ' The sort clause is held apart and added after all conditions have been appended.
        strSort = " Order By a.DocumentTypeID,a.LangID"

        If ShopID > 0 Then
            strSQL = strSQL & " AND a.ShopID=" & ShopID.ToString
        Else
            strSQL = strSQL & " AND 0=1"
        End If
        If LangID > 0 Then
            strSQL = strSQL & " AND a.LangID=" & LangID.ToString
        Else
            strSQL = strSQL & " AND 0=1"
        End If

        Return objDB.List(strSQL & strSort, objCnn)
    End Function

    ''' <summary>
    ''' Saves document type headers posted in a form. Request is late-bound and must expose
    ''' QueryString and Form. The ProductLevelID query value is only tested for being numeric, and a
    ''' non-numeric value returns "Invalid Shop ID" without any update.
    ''' </summary>
    Public Function UpdateDocHeader(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim ListField() As String
        Dim strSQL, Value, strType, strTextA, ArrHeaderTextA() As String
        Dim dtInfo As DataTable
        Dim objCol As System.Collections.Specialized.NameValueCollection

        If IsNumeric(Request.QueryString("ProductLevelID")) Then
            strSQL = ""
            dtInfo = New DataTable
            objCol = Request.Form
            ListField = objCol.AllKeys
            For Index As Integer = 0 To ListField.GetUpperBound(0)
                ' Only form keys containing "_ID" are treated as header fields.
                If ListField(Index).IndexOf("_ID") <> -1 Then
                    ' A matching key must have at least four colon-separated parts, or the index
                    ' reads below throw. For the key "Hdr_ID:3:5:x", part 1 gives shop 3 and part
                    ' 2 gives document type 5.
                    ArrHeaderTextA = ListField(Index).Split(":")
                    Value = ArrHeaderTextA(1)
                    strType = ArrHeaderTextA(2)
                    strTextA = ArrHeaderTextA(3)

                    ' A blank posted value is skipped, so a header cannot be cleared through this
                    ' method. Both key parts must be numeric, because they are placed unquoted in
                    ' the WHERE clause.
                    If Trim(Request.Form(ListField(Index)).ToString) <> "" AndAlso IsNumeric(Value) AndAlso IsNumeric(strType) Then
                        objDB.sqlExecute("UPDATE DocumentType SET DocumentTypeHeader='" & SqlTextValue(Trim(Request.Form(ListField(Index)).ToString)) & "' WHERE ShopID=" & Value & " AND DocumentTypeID=" & strType, objCnn)
                    End If
                End If
            Next Index
            Return "Success"
        Else
            Return "Invalid Shop ID"
        End If
    End Function

    ''' <summary>
    ''' Moves references from ProductCode to NewProductCode after a product code change. It returns
    ''' True once an update has been issued, whatever the number of rows changed.
    ''' </summary>
    Public Function UpdatePackage(ByVal ProductTypeID As Integer, ByVal ProductCode As String, ByVal NewProductCode As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim strPackageDetail, strPackageHistory As String

        strPackageDetail = ""
        strPackageHistory = ""

        ' For a Package, the update changes only PackageDetail rows with deleted=0. For a
        ' GiftVoucher, it changes only PackageHistory rows with PackageStatus=0. Any other product
        ' type returns False with no SQL run.
        If ProductTypeID = POSDBSQLFront.pRoMiSeCubeProduct.POSProductType.Package Then
            ' Both codes are trimmed and their single quotes are doubled, so the WHERE clause
            ' matches the trimmed form of the old code.
            strPackageDetail = "update PackageDetail set ProductCode='" & Trim(Replace(NewProductCode, "'", "''")) & "' where deleted=0 AND ProductCode='" & Trim(Replace(ProductCode, "'", "''")) & "'"
        ElseIf ProductTypeID = POSDBSQLFront.pRoMiSeCubeProduct.POSProductType.GiftVoucher Then
            strPackageDetail = "update PackageHistory set ProductCode='" & Trim(Replace(NewProductCode, "'", "''")) & "' where PackageStatus=0 AND ProductCode='" & Trim(Replace(ProductCode, "'", "''")) & "'"
        End If

        If Trim(strPackageDetail) <> "" Then
            objDB.sqlExecute(strPackageDetail, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tells whether a product code still has an open package or voucher entry. It returns False
    ''' for product types other than Package and GiftVoucher.
    ''' </summary>
    Public Function ChkPackage(ByVal ProductTypeID As Integer, ByVal ProductCode As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim dtTable As DataTable
        Dim strSQL As String
        Dim strCondition As String
        strCondition = ""
        If ProductTypeID = POSDBSQLFront.pRoMiSeCubeProduct.POSProductType.Package Then
            ' The inner joins count a package only when its product, department, group, level and
            ' order discount detail rows all exist. HAVING keeps a group when its row count
            ' exceeds the sum of PackageStatus; with statuses 1, 1 and 0, the count 3 minus the
            ' sum 2 leaves 1, so it passes. LIMIT 0,1 is enough because only existence matters.
            strSQL = "SELECT a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate, sum(PackageStatus) AS totalUsed, count(PackageStatus) AS totalNum, od.SalePrice, od.TotalRetailPrice, a.ComputerID, a.TransactionID " & _
                  "FROM PackageDetail a, PackageHistory b, Products c, ProductDept d, ProductGroup e, ProductLevel f, OrderDiscountDetail od " & _
                  "WHERE a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID AND a.ProductCode=c.ProductCode AND c.ProductDeptID=d.ProductDeptID AND d.ProductGroupID=e.ProductGroupID AND e.ProductLevelID=f.ProductLevelID AND a.ProductLevelID=f.ProductLevelID AND a.OrderDetailID=od.OrderDetailID AND a.TransactionID=od.TransactionID AND a.ComputerID=od.ComputerID " & _
                            "AND a.Deleted=0 And c.Deleted=0 AND PackageStatus>=0 AND a.ProductCode='" & MySqlHelper.EscapeString(ProductCode) & "' " & _
                  "GROUP BY a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate HAVING (count(PackageStatus) - sum(PackageStatus) > 0) LIMIT 0,1"
            dtTable = objDB.List(strSQL, objCnn)
            If dtTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf ProductTypeID = POSDBSQLFront.pRoMiSeCubeProduct.POSProductType.GiftVoucher Then
            ' A voucher code counts as open when any PackageHistory row with that code has
            ' PackageStatus 0.
            strSQL = "select * From PackageHistory WHERE PackageStatus=0 AND ProductCode='" & MySqlHelper.EscapeString(ProductCode) & "' LIMIT 0,1"
            dtTable = objDB.List(strSQL, objCnn)
            If dtTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the detail lines of a document with the current and previous month cost figures for
    ''' each material, and passes the document's header row back through VendorData. MaterialID is
    ''' not used in the queries.
    ''' </summary>
    Public Function DocumentData(ByRef VendorData As DataTable, ByVal MaterialID As Integer, ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, strCmmSort, CurrCostTable, PrevCostTable, SQLCostTable, SQLCostTablePrevious, SqlPrev, strTimeStamp As String
        Dim SelMonth, SelYear, SelMonthPrev, SelYearPrev, CostingTypeID As Integer
        strSQL = ""
        If ShopID > 0 Then
            strSQL = strSQL & " AND a.ShopID = " & ShopID.ToString
        End If
        If DocumentID > 0 Then
            strSQL = strSQL & " AND a.DocumentID=" & DocumentID.ToString
        End If
        ' The filter is copied before strSQL is reused for the detail query, so the header query
        ' below gets the same shop and document conditions.
        strCmmSort = strSQL

        ' This lookup uses DocumentID and ShopID as given, even when they are 0, so it reads only
        ' the month and year of that exact document.
        Dim dtDocInfo As DataTable = objDB.List("select * from document where DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)

        ' When no document row is found, the current month and year are used for the costs.
        SelMonth = Now.Month
        SelYear = Now.Year
        If dtDocInfo.Rows.Count > 0 Then
            SelMonth = dtDocInfo.Rows(0)("DocumentMonth")
            SelYear = dtDocInfo.Rows(0)("DocumentYear")
        End If

        ' The previous period wraps at January: month 1 of year Y gives month 12 of year Y-1, and
        ' any other month keeps the year and subtracts one.
        SelYearPrev = SelYear
        If SelMonth = 1 Then
            SelMonthPrev = 12
            SelYearPrev = SelYear - 1
        Else
            SelMonthPrev = SelMonth - 1
        End If

        ' The cost table names are built by joining the current date and time parts, down to
        ' milliseconds, with no separators.
        strTimeStamp = String.Concat(New String() {Now.Year.ToString, Now.Month.ToString, Now.Day.ToString, Now.Hour.ToString, Now.Minute.ToString, Now.Second.ToString, Now.Millisecond.ToString})
        CurrCostTable = "StandardCost_" & strTimeStamp
        PrevCostTable = "StandardCostPrevious_" & strTimeStamp

        ' The two names are passed here and then joined as tables in the detail query. So by the
        ' time that query runs, they must exist as tables with MaterialID, TotalPrice and
        ' TotalAmount columns.
        CostInfo.MaterialStdCost(CurrCostTable, SelMonth, SelYear, ShopID, objCnn)
        CostInfo.MaterialStdCost(PrevCostTable, SelMonthPrev, SelYearPrev, ShopID, objCnn)

        ' The left joins keep a detail line when a material has no cost row, and IF(... is NULL,
        ' 0, ...) then reports 0 instead of null. With no document filter at all, every document
        ' is returned along with its lines.
        strSQL = "select a.*,b.*,b.ProductID As MaterialID,m.MaterialCode,m.MaterialName,IF(std.TotalPrice is NULL,0,std.TotalPrice) As TotalPrice, IF(std.TotalAmount is NULL,0,std.TotalAmount) As TotalAmount, IF(std2.TotalPrice is NULL,0,std2.TotalPrice) As TotalPricePrevious,IF(std2.TotalAmount is NULL,0,std2.TotalAmount) As TotalAmountPrevious " & _
                 "from document a left outer join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID " & _
                 " left outer join " & CurrCostTable & " std ON b.ProductID=std.MaterialID" & _
                 " left outer join " & PrevCostTable & " std2 ON b.ProductID=std2.MaterialID " & _
                 " left outer join Materials m ON b.ProductID=m.MaterialID " & _
                 "Where 0=0 " & strSQL & _
                 " Order By a.DocumentID,b.DocDetailID"
        DocumentData = objDB.List(strSQL, objCnn)

        ' The header query joins Vendors on VendorID alone, while DocumentDataPreFinish also
        ' matches VendorGroupID and VendorShopID. The staff, type, status, payment term,
        ' inventory, province and referenced-document joins are all outer joins, so a missing
        ' lookup leaves nulls and never drops the document.
        strSQL = "select a.*,v.*,CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) AS InputStaff,CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) AS UpdateStaff, " & _
                 "CONCAT(s3.StaffFirstName, ' ', s3.StaffLastName) AS ApproveStaff,CONCAT(s4.StaffFirstName, ' ', s4.StaffLastName) AS VoidStaff, " & _
                 "CONCAT(s5.StaffFirstName, ' ', s5.StaffLastName) AS ReceiveStaff,dt.DocumentTypeHeader,dt.DocumentTypeName,ds.Description AS DocumentStatusText,tp.Description AS TermOfPaymentText,p.ProductLevelName AS ToInvName,pv.ProvinceName,dc.DocumentTypeID AS DocumentTypeIDRef, p1.ProductLevelName AS FromInvName " & _
                  "From document a left outer join Vendors v ON a.VendorID=v.VendorID" & _
                  " left outer join Staffs s1 ON a.InputBy=s1.StaffID " & _
                  " left outer join Staffs s2 ON a.UpdateBy=s2.StaffID" & _
                  " left outer join Staffs s3 ON a.ApproveBy=s3.StaffID " & _
                  " left outer join Staffs s4 ON a.VoidBy=s4.StaffID" & _
                  " left outer join Staffs s5 ON a.ReceiveBy=s5.StaffID " & _
                  " left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=" & LangID.ToString & _
                  " left outer join DocumentStatus ds ON a.DocumentStatus=ds.DocumentStatusID " & _
                  " left outer join TermOfPayment tp ON a.TermOfPayment=tp.TermOfPaymentID AND tp.LangID=" & LangID.ToString & _
                  " left outer join ProductLevel p ON a.ProductLevelID=p.ProductLevelID" & _
                  " left outer join ProductLevel p1 ON a.FromInvID=p1.ProductLevelID " & _
                  " left outer join Provinces pv ON v.VendorProvince=pv.ProvinceID AND pv.LangID=" & LangID.ToString & _
                  " left outer join document dc ON a.DocumentIDRef=dc.DocumentID AND a.DocIDRefShopID=dc.ShopID " & _
                  " Where 0=0 " & strCmmSort

        VendorData = objDB.List(strSQL, objCnn)

        ' The cost tables are dropped only after both result tables have been read, because both
        ' queries are built around this call's tables.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & CurrCostTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & PrevCostTable, objCnn)

        Return DocumentData
    End Function

    ''' <summary>
    ''' Returns the detail lines of the documents whose reference points to the given document,
    ''' while VendorData receives the header of the given document itself. MaterialID is not used in
    ''' the queries.
    ''' </summary>
    Public Function DocumentDataPreFinish(ByRef VendorData As DataTable, ByVal MaterialID As Integer, ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strSQL2 As String
        strSQL = ""
        strSQL2 = ""
        ' Two filters are built side by side: strSQL matches the document itself, and strSQL2
        ' matches documents that reference it through documentidref and docidrefshopid.
        If ShopID > 0 Then
            strSQL = strSQL & " AND a.ShopID = " & ShopID.ToString
            strSQL2 = strSQL2 & " AND a.docidrefshopid = " & ShopID.ToString
        End If
        If DocumentID > 0 Then
            strSQL = strSQL & " AND a.DocumentID=" & DocumentID.ToString
            strSQL2 = strSQL2 & " AND a.documentidref=" & DocumentID.ToString
        End If


        ' Document and detail are inner-joined, so referencing documents with no detail lines do
        ' not appear. Material columns stay null when no material matches ProductID.
        strSQL2 = "select m.MaterialID,m.MaterialCode,m.MaterialName,a.*,b.* from document a, docdetail b left outer join materials m ON b.ProductID=m.MaterialID where a.documentid=b.documentid and a.shopid=b.shopid " & strSQL2 & " Order By a.DocumentID,b.DocDetailID"
        DocumentDataPreFinish = objDB.List(strSQL2, objCnn)

        ' The vendor is matched on all three of VendorID, VendorGroupID and VendorShopID, so a
        ' document whose group or shop does not match gets null vendor columns.
        strSQL = "select a.*,v.*,CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) AS InputStaff,CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) AS UpdateStaff," & _
                  "CONCAT(s3.StaffFirstName, ' ', s3.StaffLastName) AS ApproveStaff,CONCAT(s4.StaffFirstName, ' ', s4.StaffLastName) AS VoidStaff," & _
                  "CONCAT(s5.StaffFirstName, ' ', s5.StaffLastName) AS ReceiveStaff,dt.DocumentTypeHeader,dt.DocumentTypeName,ds.Description AS DocumentStatusText,tp.Description AS TermOfPaymentText,p.ProductLevelName AS ToInvName,pv.ProvinceName,dc.DocumentTypeID AS DocumentTypeIDRef, p1.ProductLevelName AS FromInvName " & _
                    "from document a left outer join Vendors v ON a.VendorID=v.VendorID AND a.VendorGroupID=v.VendorGroupID AND a.VendorShopID=v.ShopID" & _
                    " left outer join Staffs s1 ON a.InputBy=s1.StaffID" & _
                    " left outer join Staffs s2 ON a.UpdateBy=s2.StaffID" & _
                    " left outer join Staffs s3 ON a.ApproveBy=s3.StaffID" & _
                    " left outer join Staffs s4 ON a.VoidBy=s4.StaffID" & _
                    " left outer join Staffs s5 ON a.ReceiveBy=s5.StaffID" & _
                    " left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=" & LangID.ToString & _
                    " left outer join DocumentStatus ds ON a.DocumentStatus=ds.DocumentStatusID" & _
                    " left outer join TermOfPayment tp ON a.TermOfPayment=tp.TermOfPaymentID AND tp.LangID=" & LangID.ToString & _
                    " left outer join ProductLevel p ON a.ProductLevelID=p.ProductLevelID" & _
                    " left outer join ProductLevel p1 ON a.FromInvID=p1.ProductLevelID" & _
                    " left outer join Provinces pv ON v.VendorProvince=pv.ProvinceID AND pv.LangID=" & LangID.ToString & _
                    " left outer join document dc ON a.DocumentIDRef=dc.DocumentID AND a.DocIDRefShopID=dc.ShopID " & _
                  "where 0=0 " & strSQL

        VendorData = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the full Document row for the ID and shop, from which a caller can read its type. An
    ''' unknown pair gives an empty table.
    ''' </summary>
    Public Function GetDocTypeID(ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        GetDocTypeID = objDB.List("SELECT * FROM Document WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)
    End Function

    ''' <summary>
    ''' Lists finished document detail lines for a material in one calendar month, with material,
    ''' unit and vendor names. Only document types with CalculateInProfitLoss=1 are included, and
    ''' the query returns one row per detail line with no grouping.
    ''' </summary>
    Public Function MaterialAvgRealCost(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, DateStart, DateFinish As String
        Dim SelectMonth, SelectYear, NextMonth, NextYear As Integer
        Dim strCondition As String
        ' The range runs from the first of the month up to, but not including, the first of the
        ' next month. Month 12 of year Y ends at month 1 of year Y+1.
        If SelMonth = 12 Then
            SelectMonth = SelMonth
            NextMonth = 1
            SelectYear = SelYear
            NextYear = SelYear + 1
        Else
            SelectMonth = SelMonth
            NextMonth = SelMonth + 1
            SelectYear = SelYear
            NextYear = SelYear
        End If
        ' The dates are concatenated into the SQL without added quotes, so FormatDate must return
        ' a complete SQL literal.
        DateStart = DateTimeUtil.FormatDate(1, SelectMonth, SelectYear)
        DateFinish = DateTimeUtil.FormatDate(1, NextMonth, NextYear)
        strCondition = ""
        ' Each filter applies only when its value is positive. With 0 for every value, the query
        ' returns every finished line in the month.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strCondition = strCondition & " AND c.ProductID=" & MaterialID.ToString
        End If
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            strCondition = strCondition & " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            strCondition = strCondition & " AND a.LangID=" & LangID.ToString
        End If

        strSQL = "select a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialName,d.UnitSmallName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName from (documenttype a, document b, docdetail c) left outer join materials m ON c.ProductID=m.MaterialID left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID where a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND a.CalculateInProfitLoss=1 AND b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID AND b.DocumentStatus=" & POSDBSQLFront.pRoMiSeCubeDocumentType.DocumentStatusType.DocumentFinish & " AND b.DocumentDate >= " & DateStart & " AND b.DocumentDate < " & DateFinish & strCondition
        Return objDB.List(strSQL, objCnn)

    End Function

#End Region

End Class
