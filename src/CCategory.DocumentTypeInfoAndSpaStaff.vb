Imports POSMySQL.POSControl
Imports POSDBSQLFront.DataFrontEnd
Imports BackOfficeClass
Imports MySql.Data.MySqlClient
Imports System.Data
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Text
Imports pRoMiSeLanguage.CLanguage
Imports CostingClass
Imports DynamicProperty
Imports POSMySQL.POSControl.CDBUtil
Imports System.Web
Imports POSMySQL.POSFunction.CStringUtil
Partial Public Class CCategory


    ''' <summary>
    ''' Walks every posted form key shaped like "Field:TypeID" and applies the three field kinds it
    ''' recognises. Keys without a colon are skipped, and a non-numeric TypeID part makes CInt
    ''' throw. Returns "Success" once the loop finishes.
    ''' </summary>
    Public Function UpdateDocumentTypeInfo(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String

        Dim strsql, str, strField As String

        Dim TypeID As Integer

        ' Only non-deleted product levels get header updates. Level 1 supplies the fallback prefix
        ' code.
        Dim tbProductLevel As DataTable = objDB.List("select * from ProductLevel where Deleted=0", objCnn)

        Dim FirstShop As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=1", objCnn)

        Dim tbLanguage As DataTable = objDB.List("select * from Language", objCnn)

        Dim ds As New DataTable

        Dim nvc As System.Collections.Specialized.NameValueCollection = Request.Form

        Dim F() As String = nvc.AllKeys

        Dim num, i As Integer

        Dim Data() As String

        For i = 0 To F.GetUpperBound(0)
            Data = F(i).Split(":"c)
            If Data.Length >= 2 Then
                Dim FieldName As String = Data(0)
                TypeID = CInt(Data(1))
                If FieldName = "DocumentTypeHeader" Then
                    For num = 0 To tbProductLevel.Rows.Count - 1
                        If Trim(Request.Form(F(i))) <> "" Then
                            ' The header is prefixed with the level's own code when that code has
                            ' the same length as level 1's, otherwise with level 1's code. For
                            ' example, with level 1 "S01", level 2 "S02" and a posted "PO", level
                            ' 2 gets "S02PO" and a level coded "X" gets "S01PO". Only ComputerID 0
                            ' rows of each shop are touched.
                            If Len(tbProductLevel.Rows(num)("ProductLevelCode")) = Len(FirstShop.Rows(0)("ProductLevelCode")) Then
                                str = tbProductLevel.Rows(num)("ProductLevelCode") & Request.Form(F(i))
                            Else
                                str = FirstShop.Rows(0)("ProductLevelCode") & Request.Form(F(i))
                            End If
                            strsql = "UPDATE DocumentType SET DocumentTypeHeader='" & Replace(str, "'", "''") & "' WHERE DocumentTypeID=" & TypeID.ToString & " AND ShopID=" & tbProductLevel.Rows(num)("ProductLevelID").ToString & " AND ComputerID=0"
                            objDB.sqlExecute(strsql, objCnn)
                        End If
                    Next
                ElseIf FieldName = "DocumentTypeName" Then
                    strField = "DocumentTypeNameThai:" & TypeID.ToString

                    ' Both names must be non-blank or neither is written. LangID 1 takes the
                    ' DocumentTypeName field and LangID 2 the matching DocumentTypeNameThai field,
                    ' across every shop.
                    If (Trim(Request.Form(F(i))) <> "" And Trim(Request.Form(strField)) <> "") Then
                        strsql = "UPDATE DocumentType SET DocumentTypeName='" & Replace(Request.Form(F(i)), "'", "''") & "' WHERE DocumentTypeID=" & TypeID.ToString & " AND ComputerID=0 AND LangID=1"
                        str = "UPDATE DocumentType SET DocumentTypeName='" & Replace(Request.Form(strField), "'", "''") & "' WHERE DocumentTypeID=" & TypeID.ToString & " AND ComputerID=0 AND LangID=2"
                        objDB.sqlExecute(strsql, objCnn)
                        objDB.sqlExecute(str, objCnn)
                    End If
                ElseIf FieldName = "GroupHeader" Then
                    ' A positive group ID replaces the type's group link by deleting and
                    ' re-inserting it, leaving one link per type. Zero leaves the link as it is,
                    ' and a non-numeric value throws on the comparison.
                    If Request.Form(F(i)) > 0 Then
                        strsql = "DELETE FROM DocumentTypeGroupValue WHERE DocumentTypeID=" & TypeID.ToString
                        str = "INSERT INTO DocumentTypeGroupValue (DocumentTypeGroupID,DocumentTypeID) values (" & CInt(Request.Form(F(i))).ToString & "," & TypeID.ToString & ")"
                        objDB.sqlExecute(strsql, objCnn)
                        objDB.sqlExecute(str, objCnn)
                    End If
                End If
            End If
        Next

        Return "Success"

    End Function

    ''' <summary>
    ''' Rebuilds two scratch tables from shop 1's non-deleted document types on each call, one per
    ''' language, then joins them with group and payment type mappings. TypeID picks the group
    ''' ordering range, and a positive DocumentTypeID narrows the result to one type.
    ''' </summary>
    Public Function DocumentTypeData(ByVal TypeID As Integer, ByVal DocumentTypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim strWhere, str, LangID As String
        Dim ds As DataTable
        strWhere = ""
        LangID = ""
        ' This variable holds the list placed in NOT IN, so type 9 is always excluded.
        LangID = "9"
        ' Dropping first lets the create statement succeed on every call.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocumentType", objCnn)
        str = "select count(*) AS TotalNum,DocumentTypeID,DocumentTypeHeader,DocumentTypeName,MovementInStock,IsAddReduceDoc,CalculateInProfitLoss,CalculateNetUse,CalculateStandardProfitLoss from DocumentType where Deleted=0 AND LangID=1 AND ShopID=1 AND DocumentTypeID NOT IN (" & LangID & ") group by DocumentTypeID,DocumentTypeHeader,DocumentTypeName,MovementInStock,IsAddReduceDoc,CalculateInProfitLoss,CalculateNetUse,CalculateStandardProfitLoss,Deleted"

        objDB.sqlExecute("create table DummyDocumentType (TotalNum int, DocumentTypeID int, DocumentTypeHeader varchar(20), DocumentTypeName varchar(100),`MovementInStock` tinyint(4) NOT NULL default '0',`IsAddReduceDoc` tinyint(1) NOT NULL default '0',`CalculateInProfitLoss` tinyint(4) NOT NULL default '0',`CalculateNetUse` tinyint(4) NOT NULL default '0',`CalculateStandardProfitLoss` tinyint(4) NOT NULL default '0')", objCnn)

        ' INSERT ... SELECT fills columns by position, so the select's column order must match the
        ' create statement.
        objDB.sqlExecute("insert into DummyDocumentType " & str, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocumentTypeThai", objCnn)

        str = "select count(*) AS TotalNum,DocumentTypeID,DocumentTypeName from DocumentType where Deleted=0 AND LangID=2 AND ShopID=1 AND DocumentTypeID NOT IN (" & LangID & ") group by DocumentTypeID,DocumentTypeName"

        objDB.sqlExecute("create table DummyDocumentTypeThai (TotalNum int, DocumentTypeID int, DocumentTypeNameThai varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDocumentTypeThai " & str, objCnn)

        If DocumentTypeID > 0 Then
            strWhere += " AND a.DocumentTypeID=" & DocumentTypeID.ToString
        End If

        ' TypeID 1 keeps groups with a positive Ordering, plus types with no group, whose Ordering
        ' is NULL through the outer join. TypeID -1 keeps negative Ordering. Any other value
        ' applies no Ordering filter.
        If TypeID = 1 Then
            strWhere += " AND (Ordering > 0 Or Ordering is NULL) "
        ElseIf TypeID = -1 Then
            strWhere += " AND Ordering < 0"
        End If

        ' The inner join with the second-language table drops any type lacking a LangID 2 row. A
        ' type matched by several payment mapping rows appears once per match.
        str = "select a.*,b.DocumentTypeNameThai,d.*,e.PayTypeID AS SalePayTypeID,f.PayTypeID AS VoidPayTypeID from dummydocumenttype a inner join dummydocumenttypethai b ON a.DocumentTypeID=b.DocumentTypeID left outer join DocumentTypeGroupValue c ON a.DocumentTypeID=c.DocumentTypeID left outer join DocumentTypeGroup d ON c.DocumentTypeGroupID=d.DocumentTypeGroupID left outer join paymenttypematerialdocument e ON a.DocumentTypeID=e.SaleDocumentTypeID left outer join paymenttypematerialdocument f ON a.DocumentTypeID=f.VoidDocumentTypeID where 0=0 " & strWhere & " order by d.Ordering,a.DocumentTypeID"

        ds = objDB.List(str, objCnn)

        Return ds

    End Function

    ''' <summary>
    ''' Creates a document type for every product level and language, then links it to a group. If
    ''' any input is blank or not positive, nothing is written, yet "Success" is still returned.
    ''' </summary>
    Public Function AddUpdateDocumentType(ByVal DocumentTypeGroupID As Integer, ByVal DocumentHeader As String, ByVal DocName As String, ByVal DocNameThai As String, ByVal DocType As Integer, ByVal objCnn As MySqlConnection) As String
        Dim str, strValue, NameField, LangField As String

        Dim CountNum, i As Integer
        Dim DocumentTypeID As Integer

        str = ""

        Dim tbProductLevel As DataTable = objDB.List("select * from ProductLevel", objCnn)

        Dim FirstShop As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=1", objCnn)

        Dim tbLanguage As DataTable = objDB.List("select * from Language", objCnn)

        If Trim(DocumentHeader) <> "" And Trim(DocName) <> "" And Trim(DocNameThai) <> "" And DocumentTypeGroupID > 0 And DocType > 0 Then
            Dim tbDocumentTypeID As DataTable = objDB.List("select Max(DocumentTypeID) AS MaxID from DocumentType", objCnn)
            If IsNumeric(tbDocumentTypeID.Rows(0)("MaxID")) Then
                ' New type IDs start above 100: a maximum of 100 or less, or NULL, gives 101, and
                ' a maximum of 130 gives 131.
                If tbDocumentTypeID.Rows(0)("MaxID") <= 100 Then
                    DocumentTypeID = 101
                Else
                    DocumentTypeID = tbDocumentTypeID.Rows(0)("MaxID") + 1
                End If
            Else
                DocumentTypeID = 101
            End If

            If DocType = 1 Then
                ' These six values fill ShowOnSearch, MovementInStock, IsAddReduceDoc,
                ' CalculateInProfitLoss, CalculateNetUse and CalculateStandardProfitLoss. DocType
                ' 1 gives MovementInStock -1 and CalculateNetUse 1; other types give 1 and 0.
                strValue = "1,-1,1,1,1,0"
            Else
                strValue = "1,1,1,1,0,0"
            End If
            CountNum = 0
            Dim strBuild As New StringBuilder
            ' One value tuple per product level and language goes into a single INSERT, so 3
            ' levels and 2 languages give 6 rows. CountNum places the commas between tuples.
            For i = 0 To tbProductLevel.Rows.Count - 1
                For j As Integer = 0 To tbLanguage.Rows.Count - 1
                    If CountNum > 0 Then
                        strBuild = strBuild.Append(",")
                    End If
                    If tbLanguage.Rows(j)("LangID") = 1 Then
                        NameField = DocName
                    Else
                        NameField = DocNameThai
                    End If

                    ' The header prefix follows the same length rule as UpdateDocumentTypeInfo,
                    ' and a NULL level code also falls back to level 1's code.
                    If Not IsDBNull(tbProductLevel.Rows(i)("ProductLevelCode")) Then
                        If Len(tbProductLevel.Rows(i)("ProductLevelCode")) = Len(FirstShop.Rows(0)("ProductLevelCode")) Then
                            LangField = tbProductLevel.Rows(i)("ProductLevelCode") & DocumentHeader
                        Else
                            LangField = FirstShop.Rows(0)("ProductLevelCode") & DocumentHeader
                        End If
                    Else
                        LangField = FirstShop.Rows(0)("ProductLevelCode") & DocumentHeader
                    End If

                    strBuild = strBuild.Append("(" & DocumentTypeID.ToString & "," & tbLanguage.Rows(j)("LangID").ToString & "," & tbProductLevel.Rows(i)("ProductLevelID").ToString & ",0,'" & Replace(LangField, "'", "''") & "','" & Replace(NameField, "'", "''") & "'," & strValue & ")")

                    CountNum += 1

                Next

            Next
            str = "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch,MovementInStock,IsAddReduceDoc,CalculateInProfitLoss,CalculateNetUse,CalculateStandardProfitLoss) values " & strBuild.ToString
            objDB.sqlExecute(str, objCnn)
            objDB.sqlExecute("insert into DocumentTypeGroupValue (DocumentTypeGroupID,DocumentTypeID) values (" & DocumentTypeGroupID.ToString & "," & DocumentTypeID.ToString & ")", objCnn)
        End If

        Return "Success"

    End Function

    Public Function SpaProductStaffNumber(ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim str, strWhere As String
        Dim ds As DataTable

        strWhere = ""

        ' ProductID 0 or less returns the staff rows of every product.
        If ProductID > 0 Then
            strWhere += " AND ProductID = " & ProductID.ToString
        End If

        str = "select * from SpaProductStaffNumber where 0=0 " & strWhere & " order by StaffNumber"

        ds = objDB.List(str, objCnn)

        Return ds

    End Function

    ''' <summary>
    ''' Replaces a product's staff durations: all of its rows are deleted, then each numeric
    ''' duration is inserted with consecutive StaffNumber values. With Staff1 blank, Staff2 "30" and
    ''' Staff3 "45", the rows become StaffNumber 1 = 30 and 2 = 45. CDbl parses with the current
    ''' culture, and the value is written with the invariant culture.
    ''' </summary>
    Public Function UpdateStaffDuration(ByVal ProductID As Integer, ByVal Staff1Duration As String, ByVal Staff2Duration As String, ByVal Staff3Duration As String, ByVal objCnn As MySqlConnection) As String

        Dim FromID, num As Integer

        FromID = ProductID

        objDB.sqlExecute("delete from SpaProductStaffNumber where ProductID=" & FromID.ToString, objCnn)

        num = 1
        If IsNumeric(Staff1Duration) Then
            objDB.sqlExecute("insert into SpaProductStaffNumber (ProductID,StaffNumber,DurationTime) values (" & FromID.ToString & "," & num.ToString & "," & CDbl(Staff1Duration).ToString(System.Globalization.CultureInfo.InvariantCulture) & ")", objCnn)
            num += 1
        End If

        If IsNumeric(Staff2Duration) Then
            objDB.sqlExecute("insert into SpaProductStaffNumber (ProductID,StaffNumber,DurationTime) values (" & FromID.ToString & "," & num.ToString & "," & CDbl(Staff2Duration).ToString(System.Globalization.CultureInfo.InvariantCulture) & ")", objCnn)
            num += 1
        End If

        If IsNumeric(Staff3Duration) Then
            objDB.sqlExecute("insert into SpaProductStaffNumber (ProductID,StaffNumber,DurationTime) values (" & FromID.ToString & "," & num.ToString & "," & CDbl(Staff3Duration).ToString(System.Globalization.CultureInfo.InvariantCulture) & ")", objCnn)
            num += 1
        End If

        Return "Success"

    End Function

    Public Function DelProductPrice(ByVal ProductID As Integer, ByVal MainPrice As Integer, ByVal objCnn As MySqlConnection) As String

        Dim str As String

        str = ""

        If MainPrice > 0 Then
            str += " AND MainPrice=" & MainPrice.ToString
        End If

        ' Removes only rows whose ToDate equals the literal in the ODBC date escape, which MySQL
        ' accepts. MainPrice 0 or less removes those rows regardless of MainPrice.
        objDB.sqlExecute("DELETE FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " AND ToDate = { d '9999-01-01' } " & str, objCnn)

        Return "Success"

    End Function

    ''' <summary>
    ''' Returns the largest existing key inside the shop's ID range for the given range type, not
    ''' the next free one. It returns -1 when the range row is missing or no key falls in the range.
    ''' TableName and TableKey are spliced in as identifiers.
    ''' </summary>
    Public Function GetInsertID(ByVal TableName As String, ByVal TableKey As String, ByVal RangeTypeID As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As Integer

        Dim tbIDRange As DataTable = objDB.List("select * from IDRange WHERE ProductLevelID=" & ShopID.ToString & " AND IDRangeTypeID=" & RangeTypeID.ToString, objCnn)
        Dim tb As DataTable
        Dim strSQL As String

        Dim InsertID As Integer = -1

        If tbIDRange.Rows.Count > 0 Then
            strSQL = "SELECT MAX(" & TableKey & ") AS MaxID FROM " & TableName & " WHERE " & TableKey & " between " & tbIDRange.Rows(0)("MinID").ToString & " AND " & tbIDRange.Rows(0)("MaxID").ToString
            tb = objDB.List(strSQL, objCnn)
            If IsNumeric(tb.Rows(0)("MaxID")) Then
                InsertID = tb.Rows(0)("MaxID")
            End If
        End If

        Return InsertID

    End Function

    Public Function GetInsertPriceID(ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As Integer

        ' The product's level comes from its department's group. A product without that chain
        ' leaves PriceID at 0.
        Dim tbProduct As DataTable = objDB.List("select ProductLevelID from ProductGroup pg, ProductDept pd, Products p where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND p.ProductID=" & ProductID.ToString, objCnn)
        Dim tbIDRange, tb As DataTable
        Dim PriceID, ProductLevelID As Integer
        ProductLevelID = 0
        PriceID = 0
        If tbProduct.Rows.Count > 0 Then

            ProductLevelID = tbProduct.Rows(0)("ProductLevelID")
            tbIDRange = objDB.List("select * from IDRange WHERE ProductLevelID=" & ProductLevelID.ToString & " AND IDRangeTypeID=3", objCnn)

            If tbIDRange.Rows.Count > 0 Then
                ' The next price ID is the range maximum plus one, or MinID for an empty range.
                ' For a range of 5000 to 5999 with 5003 in use, the result is 5004. No range row
                ' for type 3 leaves PriceID at 0.
                tb = objDB.List("SELECT MAX(ProductPriceID) AS MaxID FROM ProductPrice WHERE ProductPriceID between " & tbIDRange.Rows(0)("MinID").ToString & " AND " & tbIDRange.Rows(0)("MaxID").ToString, objCnn)
                If IsNumeric(tb.Rows(0)("MaxID")) Then
                    PriceID = tb.Rows(0)("MaxID") + 1
                Else
                    PriceID = tbIDRange.Rows(0)("MinID")
                End If
            End If
        End If

        Return PriceID

    End Function

End Class
