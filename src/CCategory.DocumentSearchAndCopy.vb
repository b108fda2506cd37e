Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class CCategory

    ''' <summary>
    ''' Inserts a new Document row when Action is "Modify" or updates an existing one when Action is
    ''' "Update"; any other Action runs no SQL and returns "Success". After a write it calls
    ''' AddUpdateStockCard with -1, the Request and the document's ID. Failures are not thrown but
    ''' returned as exception text. DocumentDate and ExtraVar(1) are spliced into the SQL as they
    ''' stand, so the caller must pass them already written as SQL literals.
    ''' </summary>
    Public Function AddUpdateDocument1(ByVal Action As String, ByVal DocumentID As Integer, ByVal VendorID As Integer, _
                                       ByVal DocumentTypeID As Integer, ByVal DocumentDate As String, ByVal InputBy As Integer, _
                                       ByVal UpdateBy As Integer, ByVal DocumentStatus As Integer, ByVal ReceiveBy As Integer, ByVal InvoiceRef As String, _
                                       ByVal DocumentIDRef As Integer, ByVal ProductLevelID As Integer, _
                                       ByVal ExtraVar() As String, ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        '//1=Head of table
        '//0=Body of table

        Dim strSQL, strReturnID, strRemark As String
        Dim intDocID, intDocNumber As Integer
        Dim DocID As Integer
        Dim objDocID, objDocNumber As DataTable
        Dim customInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' Both counters start at 1, so the first document in the table gets ID 1 and the first
        ' document of a type in a given year gets number 1.
        intDocID = 1
        intDocNumber = 1

        ' Document numbers restart per type and per calendar year, because this MAX only covers
        ' rows with the same DocumentTypeID and the current year. The ID query below takes the
        ' maximum over the whole table. The invariant culture keeps "yyyy" on the Gregorian
        ' calendar whatever culture the server runs under.
        objDocNumber = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentYear=" & Date.Now.ToString("yyyy", customInfo), objCnn)
        objDocID = objDB.List("SELECT MAX(DocumentID) AS MaxID FROM Document", objCnn)

        ' MAX returns NULL on an empty table, and that case leaves intDocID at 1. A maximum of 0
        ' or less also leaves it at 1. Otherwise the ID is the maximum plus one, e.g. MaxID 57
        ' gives 58.
        If IsDBNull(objDocID.Rows(0).Item("MaxID")) = False Then

            If IsNumeric(objDocID.Rows(0).Item("MaxID")) = True And objDocID.Rows(0).Item("MaxID") > 0 Then

                intDocID = objDocID.Rows(0).Item("MaxID") + 1

            End If

        End If

        ' The same rule applies to the number. If the last document of this type this year is
        ' number 12, the new one gets 13. The first document of a new year matches no rows and
        ' gets 1.
        If IsDBNull(objDocNumber.Rows(0).Item("MaxNumber")) = False Then

            If IsNumeric(objDocNumber.Rows(0).Item("MaxNumber")) = True And objDocNumber.Rows(0).Item("MaxNumber") > 0 Then

                intDocNumber = objDocNumber.Rows(0).Item("MaxNumber") + 1

            End If

        End If

        ' ExtraVar(0) carries the remark; it is trimmed, escaped and quoted. A blank remark is
        ' stored as SQL NULL rather than an empty string.
        If Trim(ExtraVar(0)) <> "" Then
            strRemark = "'" & MySqlHelper.EscapeString(Trim(ExtraVar(0))) & "'"
        Else
            strRemark = "NULL"
        End If

        If Action = "Modify" Then

            ' The insert always writes DocumentStatus 0 and IsSmallUnit 1 and puts VendorID into
            ' FromInvID. Year and month come from the current clock, not from DocumentDate, so
            ' they match the number chosen above. DocumentHeader is taken from ExtraVar(1).
            strSQL = "INSERT INTO Document (DocumentID,FromInvID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,InputBy,UpdateBy,DocumentStatus,IsSmallUnit,ReceiveBy,DocumentIDRef,ProductLevelID,Remark,DocumentHeader) values " & _
                     "(" & intDocID.ToString & "," & VendorID.ToString & "," & DocumentTypeID.ToString & "," & Date.Now.ToString("yyyy", customInfo) & "," & Date.Now.Month.ToString & "," & intDocNumber.ToString & "," & DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",0,1," & ReceiveBy.ToString & "," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & strRemark & "," & ExtraVar(1) & ")"
            ' DocID is the document the stock card call is made against; on insert that is the ID
            ' just computed.
            DocID = intDocID

        ElseIf Action = "Update" Then

            ' An update changes only the product level, date, updater, remark and header; ID,
            ' number, year, month and status keep their stored values.
            strSQL = "UPDATE Document SET ProductLevelID=" & ProductLevelID.ToString & ",DocumentDate=" & DocumentDate & ",UpdateBy=" & UpdateBy.ToString & ",Remark=" & strRemark & ",DocumentHeader=" & ExtraVar(1) & " WHERE DocumentID=" & DocumentID.ToString
            DocID = DocumentID

        Else
            ' An empty statement tells the Try block to skip both the write and the stock card
            ' call.
            strSQL = ""
        End If

        Try

            '//execute the product database

            If Trim(strSQL) <> "" Then
                objDB.sqlExecute(strSQL, objCnn)
                ' The stock card call runs on the same connection after the document statement
                ' with no transaction around them, so if it throws, the document change has
                ' already been executed and only the exception text is returned.
                strReturnID = AddUpdateStockCard(-1, Request, DocID, objCnn)
            Else
                strReturnID = "Success"
            End If

            ' A "Modify" caller receives the new DocumentID as text and never the stock card
            ' result; an "Update" caller receives whatever AddUpdateStockCard returned.
            If Action = "Modify" Then
                AddUpdateDocument1 = intDocID.ToString
            Else
                AddUpdateDocument1 = strReturnID
            End If

        Catch ex As Exception

            AddUpdateDocument1 = ex.ToString

        End Try

    End Function

    ''' <summary>
    ''' Returns every joined Document and DocDetail column for one product's lines in one document,
    ''' but only if that document's DocumentIDRef matches; otherwise the table is empty.
    ''' </summary>
    Public Function GetAmountDiff(ByVal DocumentID As Integer, ByVal DocumentIDRef As Integer, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return objDB.List("SELECT * FROM Document a, DocDetail b WHERE a.DocumentID=b.DocumentID AND a.DocumentID=" & DocumentID.ToString & " AND DocumentIDRef=" & DocumentIDRef.ToString & " AND ProductID=" & ProductID.ToString, objCnn)
    End Function

    ''' <summary>
    ''' Builds a string of AND conditions from every filter that has a value, then chooses one of
    ''' three join shapes by DocumentTypeID and runs the query. For numeric filters, zero or a
    ''' negative value means "any"; the &gt; 0 test is what decides, since IsNumeric on an Integer
    ''' argument is true.
    ''' </summary>
    Public Function SearchDocument(ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentMonth As Integer, ByVal DocumentYear As Integer, _
                                   ByVal DocumentNumber As Integer, ByVal DocumentID As Integer, ByVal DocumentStatus As String, _
                                   ByVal DateFrom As String, ByVal DateTo As String, _
                                   ByVal ExtraVar() As String, ByVal LangID As Integer, _
                                   ByVal objCnn As MySqlConnection) As DataTable

        Dim strSQL1, strSearch As String
        strSearch = ""

        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) = True Then
            strSearch += " AND Document.DocumentTypeID=" & DocumentTypeID.ToString
        End If

        If DocumentID > 0 And IsNumeric(DocumentID) = True Then
            strSearch += " AND DocumentID=" & DocumentID.ToString
        End If

        If DocumentMonth > 0 And IsNumeric(DocumentMonth) = True Then
            strSearch += " AND DocumentMonth=" & DocumentMonth.ToString
        End If

        If DocumentYear > 0 And IsNumeric(DocumentYear) = True Then
            strSearch += " AND DocumentYear=" & DocumentYear.ToString
        End If


        If DocumentNumber > 0 And IsNumeric(DocumentNumber) = True Then
            strSearch += " AND Document.DocumentNumber=" & DocumentNumber.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) = True Then
            strSearch += " AND DocumentType.LangID=" & LangID.ToString
        End If

        ' DocumentStatus is a comma list such as "0, 2", which becomes IN (0,2) after ToIdLiteral
        ' parses each item. An item that is not an integer throws FormatException out of this
        ' method. "-1" or blank means any status.
        If DocumentStatus <> "-1" And Trim(DocumentStatus) <> "" Then
            Dim arrStatus() As String = DocumentStatus.Split(","c)
            For i As Integer = 0 To arrStatus.Length - 1
                arrStatus(i) = ToIdLiteral(arrStatus(i))
            Next
            strSearch += " AND DocumentStatus IN (" & String.Join(",", arrStatus) & ")"
        End If

        ' Both dates must be non-blank for the range to apply; one alone is ignored. They go in
        ' verbatim, so they must arrive as quoted SQL date literals.
        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            strSearch += " AND DocumentDate BETWEEN " & DateFrom & " AND " & DateTo
        End If

        ' The vendor keyword is only added for types whose query joins Vendors; for types 3, 5, 6
        ' and 7 the query has no Vendors table, so the keyword is dropped.
        If Trim(ExtraVar(0)) <> "" AndAlso Not (DocumentTypeID = 3 OrElse DocumentTypeID = 5 OrElse DocumentTypeID = 6 OrElse DocumentTypeID = 7) Then
            Dim strKeyword As String = MySqlHelper.EscapeString(ExtraVar(0))
            strSearch += " AND (VendorName LIKE '%" & strKeyword & "%' OR VendorCode LIKE '%" & strKeyword & "%' OR VendorFirstName LIKE '%" & strKeyword & "%' OR VendorLastName LIKE '%" & strKeyword & "%' OR VendorAddress1 LIKE '%" & strKeyword & "%' OR VendorAddress2 LIKE '%" & strKeyword & "%')"
        End If

        ' This single-status test is ANDed with the IN list above when both are given, so the two
        ' must agree for any row to match.
        If Trim(ExtraVar(1)) <> "" And IsNumeric(ExtraVar(1)) = True Then
            strSearch += " AND DocumentStatus=" & ExtraVar(1)
        End If

        If Trim(ExtraVar(2)) <> "" And IsNumeric(ExtraVar(2)) = True Then
            strSearch += " AND Document.ProductLevelID=" & ExtraVar(2)
        End If

        If ShopID > 0 And IsNumeric(ShopID) = True Then
            strSearch += " AND Document.ShopID=" & ShopID.ToString
        End If

        ' Types 3, 5, 6 and 7 use outer joins without Vendors, so documents with no matching type
        ' or product level row still appear. Type 1 inner joins Vendors but not ProductLevel.
        ' Every other type, including 0, inner joins both, so a document lacking either row is
        ' left out.
        If DocumentTypeID = 3 Or DocumentTypeID = 5 Or DocumentTypeID = 6 Or DocumentTypeID = 7 Then
            strSQL1 = "SELECT * FROM Document LEFT OUTER JOIN DocumentType ON Document.DocumentTypeID=DocumentType.DocumentTypeID AND Document.ShopID=DocumentType.ShopID LEFT OUTER JOIN ProductLevel ON Document.ProductLevelID=ProductLevel.ProductLevelID WHERE 0=0 " & strSearch & " Order By DocumentYear,DocumentMonth,DocumentNumber"
        ElseIf DocumentTypeID <> 1 Then
            strSQL1 = "SELECT * FROM Document, DocumentType, Vendors, ProductLevel WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID AND Document.ShopID=DocumentType.ShopID And Document.VendorID=Vendors.VendorID AND Document.VendorShopID=Vendors.ShopID AND Document.ProductLevelID=ProductLevel.ProductLevelID " & strSearch & " Order By DocumentYear,DocumentMonth,DocumentNumber"
        Else
            strSQL1 = "SELECT * FROM Document, DocumentType, Vendors WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID AND Document.ShopID=DocumentType.ShopID And Document.VendorID=Vendors.VendorID AND Document.VendorShopID=Vendors.ShopID " & strSearch & " Order By DocumentYear,DocumentMonth,DocumentNumber"
        End If

        Return objDB.List(strSQL1, objCnn)
    End Function

    ''' <summary>
    ''' Lists order lines with ProductID 0 and OrderStatusID 1, each joined to its transaction and,
    ''' where one exists, its booking record. They can be filtered by sale date, name keyword or an
    ''' explicit list of line keys.
    ''' </summary>
    Public Function SearchOtherFood(ByVal DateFrom As String, ByVal DateTo As String, _
                                    ByVal ExtraVar() As String, ByVal LangID As Integer, ByVal OrderParam As String, _
                                    ByVal objCnn As MySqlConnection) As DataTable

        Dim strSQL1, strSearch, strArraySearch, strText1, strText2, strText3 As String
        Dim arrData() As String
        Dim arrText() As String
        Dim data As Integer

        strSearch = ""
        strArraySearch = ""

        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            strSearch += " AND SaleDate BETWEEN " & DateFrom & " AND " & DateTo
        End If

        If Trim(ExtraVar(0)) <> "" Then
            strSearch += " AND (OtherFoodName LIKE '%" & MySqlHelper.EscapeString(ExtraVar(0)) & "%')"
        End If

        ' ExtraVar(1) is a comma list of OrderDetailID:TransactionID:ComputerID triples. For
        ' example, "5:100:2,6:100:2" becomes "(b.OrderDetailID = 5 AND b.TransactionID = 100 AND
        ' b.ComputerID = 2 ) OR (...6...)", all wrapped in one AND group. A triple with fewer than
        ' three parts throws IndexOutOfRangeException.
        If Trim(ExtraVar(1)) <> "" Then
            strText1 = ""
            strText2 = ""
            strText3 = ""
            arrData = ExtraVar(1).Split(",")

            For data = 0 To arrData.Length - 1

                arrText = arrData(data).Split(":")
                strText1 &= "," & arrText(0)
                strText2 &= "," & arrText(1)
                strText3 &= "," & arrText(2)

                If data = 0 Then
                    strArraySearch &= " (b.OrderDetailID = " & ToIdLiteral(arrText(0)) & " AND b.TransactionID = " & ToIdLiteral(arrText(1)) & " AND b.ComputerID = " & ToIdLiteral(arrText(2)) & " )"
                Else
                    strArraySearch &= " OR (b.OrderDetailID = " & ToIdLiteral(arrText(0)) & " AND b.TransactionID = " & ToIdLiteral(arrText(1)) & " AND b.ComputerID = " & ToIdLiteral(arrText(2)) & " )"
                End If
            Next

            strArraySearch = " AND ( " & strArraySearch & " )"
        End If


        ' With no filter at all, "AND 0=1" makes the query return nothing rather than every open
        ' line.
        If Trim(strSearch) = "" And Trim(strArraySearch) = "" Then 'no paramater for search
            strSearch = " AND 0=1"
        End If

        OrderParam = OrderColumnsOrDefault(OrderParam, "OtherFoodName")

        strSQL1 = "SELECT * FROM OrderTransaction a, OrderDetail b left outer join OrderBookRecord c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID  WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.ProductID=0 AND b.OrderStatusID=1 " & strSearch & strArraySearch & " Order By " & OrderParam

        Return objDB.List(strSQL1, objCnn)
    End Function

    ''' <summary>
    ''' Sets ProductID on each order line named by the same triple format that SearchOtherFood
    ''' accepts, one UPDATE per triple. No transaction is used, so if a later triple fails to parse,
    ''' the earlier lines stay updated and the exception propagates. Triples that match no row still
    ''' give "Success". A blank list returns "Invalid Param" without touching the database.
    ''' </summary>
    Public Function MoveOtherFood(ByVal ItemList As String, ByVal ProductID As Integer, _
                                             ByVal objCnn As MySqlConnection) As String

        Dim strSQL, strAllSQL As String
        Dim arrData() As String
        Dim arrText() As String
        Dim data As Integer
        Dim dt As New DataTable


        strAllSQL = ""
        If Trim(ItemList) <> "" Then
            arrData = ItemList.Split(",")
            For data = 0 To arrData.Length - 1
                arrText = arrData(data).Split(":")

                strSQL = "UPDATE OrderDetail SET ProductID=" & ProductID.ToString & " WHERE OrderDetailID=" & ToIdLiteral(arrText(0)) & " AND TransactionID=" & ToIdLiteral(arrText(1)) & " AND ComputerID=" & ToIdLiteral(arrText(2))
                strAllSQL &= "<br>" & strSQL
                objDB.sqlExecute(strSQL, objCnn)
            Next
            Return "Success"
        Else
            Return "Invalid Param"
        End If
    End Function

    ''' <summary>
    ''' Trims the text, parses it as a Long with the invariant culture and prints it again, so only
    ''' a plain integer reaches the SQL. For example, " 007" becomes "7" and "-3" stays "-3". Text
    ''' like "1.5" or an empty string throws FormatException, and values beyond Long's range throw
    ''' OverflowException.
    ''' </summary>
    Private Shared Function ToIdLiteral(ByVal value As String) As String
        Return Long.Parse(Trim(value), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Public Function DeleteProductNotOrderTogether(ByVal productID As Integer, _
                                                  ByVal notTogetherProductID As Integer, _
                                                  ByVal objCnn As MySqlConnection) As Integer
        Dim strSql As String
        ' Both directions of the pair are deleted, so argument order does not matter; the method
        ' returns 1 whether or not any row existed.
        strSql = "Delete From ProductNotOrderTogether Where ProductID = " & productID & " AND NotTogetherProductID = " & notTogetherProductID
        objDB.sqlExecute(strSql, objCnn)
        strSql = "Delete From ProductNotOrderTogether Where ProductID = " & notTogetherProductID & " AND NotTogetherProductID = " & productID
        objDB.sqlExecute(strSql, objCnn)
        Return 1
    End Function

    Public Function AddNewProductNotOrderTogether(ByVal productID As Integer, ByVal notTogetherProductID As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim strSql As String
        ' Both directions go in as one statement, so ListProductNotOrderTogether finds the pair
        ' when asked about either product.
        strSql = "Insert INTO ProductNotOrderTogether(ProductID, NotTogetherProductID) " & _
        "VALUES(" & productID & ", " & notTogetherProductID & "), " & _
        "(" & notTogetherProductID & ", " & productID & "); "

        objDB.sqlExecute(strSql, objCnn)
        Return 1
    End Function

    Public Function ListProductNotOrderTogether(ByVal objCnn As MySqlConnection, ByVal productID As Integer) As DataTable
        Dim strSQL As String
        ' Only rows keyed on productID are read, and deleted products are skipped; results are
        ' sorted by code, then name.
        strSQL = "Select p.ProductID, p.ProductCode, p.ProductName From ProductNotOrderTogether pn, Products p " & _
        "Where pn.NotTogetherProductID = p.ProductID AND p.Deleted = 0 AND pn.ProductID = " & productID & " " & _
        "Order By p.ProductCode, p.ProductName "

        Return objDB.List(strSQL, objCnn)
    End Function
#Region "Old Functions"
    ' THis function is for reference only
    Public Function SearchDocumentTest(ByVal DocumentTypeID As Integer, ByVal DocumentYear As Integer, _
                                   ByVal DocumentNumber As Integer, ByVal DocumentID As Integer, _
                                   ByVal DocumentStatus As Integer, ByVal DateFrom As String, ByVal DateTo As String, _
                                   ByVal ExtraVar() As String, ByVal LangID As Integer, _
                                   ByVal objCnn As MySqlConnection) As String

        ' Returns the SQL text instead of running it. Unlike SearchDocument, it has no month, shop
        ' or product level filter. DocumentStatus is a single integer where -1 means any, and the
        ' vendor keyword uses N-prefixed literals.
        Dim strSQL1, strSearch As String
        strSearch = ""

        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) = True Then
            strSearch += " AND Document.DocumentTypeID=" & DocumentTypeID.ToString
        End If

        If DocumentID > 0 And IsNumeric(DocumentID) = True Then
            strSearch += " AND DocumentID=" & DocumentID.ToString
        End If

        If DocumentYear > 0 And IsNumeric(DocumentYear) = True Then
            strSearch += " AND DocumentYear=" & DocumentYear.ToString
        End If


        If DocumentNumber > 0 And IsNumeric(DocumentNumber) = True Then
            strSearch += " AND Document.DocumentNumber=" & DocumentNumber.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) = True Then
            strSearch += " AND DocumentType.LangID=" & LangID.ToString
        End If

        If DocumentStatus > -1 And IsNumeric(DocumentStatus) = True Then
            strSearch += " AND DocumentStatus=" & DocumentStatus.ToString
        End If

        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            strSearch += " AND DocumentDate BETWEEN " & DateFrom & " AND " & DateTo
        End If

        If Trim(ExtraVar(0)) <> "" Then
            Dim strKeyword As String = MySqlHelper.EscapeString(ExtraVar(0))
            strSearch += " AND (VendorName LIKE N'%" & strKeyword & "%' OR VendorCode LIKE N'%" & strKeyword & "%' OR VendorFirstName LIKE N'%" & strKeyword & "%' OR VendorLastName LIKE N'%" & strKeyword & "%' OR VendorAddress1 LIKE N'%" & strKeyword & "%' OR VendorAddress2 LIKE N'%" & strKeyword & "%')"
        End If

        ' Neither branch matches ShopID between Document and DocumentType, and types 3, 5, 6 and 7
        ' join DocumentType with an inner join.
        If DocumentTypeID = 3 Or DocumentTypeID = 5 Or DocumentTypeID = 6 Or DocumentTypeID = 7 Then
            strSQL1 = "SELECT * FROM Document, DocumentType WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID " & strSearch & " Order By DocumentYear,DocumentMonth,DocumentNumber"
        Else
            strSQL1 = "SELECT * FROM Document, DocumentType, Vendors WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID And Document.VendorID=Vendors.VendorID " & strSearch & " Order By DocumentYear,DocumentMonth,DocumentNumber"
        End If

        Return strSQL1
    End Function


    ''' <summary>
    ''' Rebuilds DocDetailTemp for one DocumentTypeID from the detail lines of a source document
    ''' inside a serializable transaction. Type 0 copies amounts, prices, taxes and discounts; any
    ''' other Type copies only the product and unit. Returns "Success" or the exception text.
    ''' </summary>
    Public Function CopyDocument(ByVal Type As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strSQL, strSQL1, strLocation As String
        Dim rs, rs1 As DataTable
        Dim data, intDocDetailID As Integer
        Dim objTrans As MySqlTransaction
        strSQL = ""
        strSQL1 = ""
        strLocation = ""
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try
            ' Clears this type's earlier copies before refilling. Rows with DocumentID 0 or less
            ' are kept.
            strLocation = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID > 0"
            objDB.sqlExecute(strLocation, objCnn, objTrans)

            intDocDetailID = 1
            rs = objDB.List("SELECT MAX(DocDetailID) AS MaxID FROM DocDetailTemp", objCnn)

            If IsDBNull(rs.Rows(0).Item("MaxID")) = False Then

                If IsNumeric(rs.Rows(0).Item("MaxID")) = True And rs.Rows(0).Item("MaxID") > 0 Then

                    intDocDetailID = rs.Rows(0).Item("MaxID") + 1

                End If

            End If

            ' If the source document has no lines, the loop does nothing and the commit keeps only
            ' the delete.
            strSQL = "SELECT * FROM Document a, DocDetail b WHERE a.DocumentID=b.DocumentID AND a.DocumentID=" & DocumentID.ToString
            rs1 = objDB.List(strSQL, objCnn)

            For data = 0 To rs1.Rows.Count - 1

                If Type = 0 Then

                    strSQL1 = "INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount) values " & _
                       "(" & intDocDetailID.ToString & "," & DocumentTypeID.ToString & "," & rs1.Rows(data).Item("DocumentID").ToString & "," & rs1.Rows(data).Item("ProductID").ToString & "," & rs1.Rows(data).Item("ProductUnit").ToString & "," & rs1.Rows(data).Item("ProductAmount").ToString & "," & rs1.Rows(data).Item("ProductDiscount").ToString & "," & rs1.Rows(data).Item("ProductTax").ToString & "," & rs1.Rows(data).Item("ProductPricePerUnit").ToString & "," & rs1.Rows(data).Item("ProductTaxType").ToString & "," & rs1.Rows(data).Item("ProductTaxIn").ToString & "," & rs1.Rows(data).Item("ProductDiscountAmount").ToString & ")"
                Else

                    strSQL1 = "INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,ProductID,ProductUnit) values " & _
                       "(" & intDocDetailID.ToString & "," & DocumentTypeID.ToString & "," & rs1.Rows(data).Item("DocumentID").ToString & "," & rs1.Rows(data).Item("ProductID").ToString & "," & rs1.Rows(data).Item("ProductUnit").ToString & ")"
                End If
                objDB.sqlExecute(strSQL1, objCnn, objTrans)

                intDocDetailID += 1
            Next

            objTrans.Commit()

            CopyDocument = "Success"
        Catch ex As Exception

            ' Rollback also undoes the delete, so a failed copy leaves the earlier temp rows in
            ' place.
            objTrans.Rollback()
            CopyDocument = ex.ToString

        End Try

    End Function

    ''' <summary>
    ''' Type 0 limits results to types flagged ShowOnSearch. DocumentTypeID arrives as text and is
    ''' applied only when it is numeric and positive. AndAlso keeps non-numeric text away from the
    ''' numeric comparison, which would throw on conversion.
    ''' </summary>
    Public Function GetDocType(ByVal Type As Integer, ByVal DocumentTypeID As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, strCriteria As String
        strCriteria = ""

        If Type = 0 Then
            strCriteria &= " AND ShowOnSearch=1"
        End If

        If IsNumeric(DocumentTypeID) = True AndAlso DocumentTypeID > 0 Then
            strCriteria += " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If

        strSQL = "SELECT * FROM DocumentType WHERE LangID=" & LangID.ToString & " " & strCriteria & " Order By DocumentTypeName"

        GetDocType = objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Same as the overload above but also filters on ComputerID whenever it is 0 or more; pass a
    ''' negative value to skip that filter.
    ''' </summary>
    Public Function GetDocType(ByVal Type As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, strCriteria As String
        strCriteria = ""

        If Type = 0 Then
            strCriteria &= " AND ShowOnSearch=1"
        End If

        If ComputerID >= 0 Then
            strCriteria &= " AND ComputerID=" & ComputerID.ToString
        End If

        If IsNumeric(DocumentTypeID) = True AndAlso DocumentTypeID > 0 Then
            strCriteria += " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If

        strSQL = "SELECT * FROM DocumentType WHERE LangID=" & LangID.ToString & " " & strCriteria & " Order By DocumentTypeName"

        GetDocType = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Filters on ShopID when it is 0 or more instead of on ShowOnSearch; the language and optional
    ''' type filters work as in GetDocType.
    ''' </summary>
    Public Function GetDocFrontType(ByVal ShopID As Integer, ByVal DocumentTypeID As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, strCriteria As String
        strCriteria = ""

        If ShopID >= 0 Then
            strCriteria &= " AND ShopID=" & ShopID.ToString
        End If

        If IsNumeric(DocumentTypeID) = True AndAlso DocumentTypeID > 0 Then
            strCriteria += " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If

        strSQL = "SELECT * FROM DocumentType WHERE LangID=" & LangID.ToString & " " & strCriteria & " Order By DocumentTypeName"

        GetDocFrontType = objDB.List(strSQL, objCnn)
    End Function
#End Region
End Class
