' Reads and writes material data for a back office. The lookup functions build MySQL SELECT text
' over the MaterialLevel, MaterialGroup, MaterialDept and Materials hierarchy, adding units from
' UnitLarge, UnitSmall and UnitRatio and detail lines from DocDetail or DocDetailTemp. Each passes
' its text and the caller's open connection to objDB.List and returns the resulting DataTable.
' Filters are appended to a Value string as " AND ..." fragments after fixed Deleted=0 conditions,
' and a zero level, group, dept or material ID adds no filter. Caller-supplied sort orders go
' through CheckOrderBy before reaching ORDER BY. AddUpdateStockCard turns posted form fields into
' detail lines and SynTransferDoc pads a document with zero-amount lines; both number new rows as
' the current maximum DocDetailID plus one.
Imports System.Web.HttpRequest
Imports BackOfficeClass.DynamicProperty.DynamicPropertys
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions

Partial Public Class CCategory

#Region "Material Management"
    ''' <summary>
    ''' Matches one ORDER BY term. A term is a plain or backtick-quoted identifier, which may be
    ''' qualified by one table prefix such as a.MaterialCode, or it is a bare column number. An
    ''' optional ASC or DESC may follow, in any case. Parentheses, quotes and semicolons do not
    ''' match, so a function call such as RAND() is rejected.
    ''' </summary>
    Private Shared ReadOnly OrderByTermPattern As New Regex("^\s*((`[^`]+`|[A-Za-z_][A-Za-z0-9_]*)(\.(`[^`]+`|[A-Za-z_][A-Za-z0-9_]*))?|[0-9]+)(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Checks a caller-supplied sort list term by term and returns it unchanged, so it can be
    ''' concatenated directly after ORDER BY. Nothing, an empty string or any term that does not
    ''' match raises ArgumentException, and the Search functions do not catch it. An empty string
    ''' splits into one empty term, which fails the pattern. For example, "CodeOrder, a.MaterialName
    ''' DESC" passes, while "CodeOrder;x" fails on its first term.
    ''' </summary>
    Private Shared Function CheckOrderBy(ByVal OrderByParam As String) As String
        If OrderByParam Is Nothing Then Throw New ArgumentException("Invalid sort order.", "OrderByParam")
        For Each Term As String In OrderByParam.Split(","c)
            If Not OrderByTermPattern.IsMatch(Term) Then Throw New ArgumentException("Invalid sort order.", "OrderByParam")
        Next
        Return OrderByParam
    End Function

    ''' <summary>
    ''' Returns one of seven query shapes chosen by Type. Types 1 to 3 list groups, depts or
    ''' materials used in that month's documents of types 2, 5 or 10 at the shop. Types 4 and 5
    ''' count one document's non-zero lines per group or per dept. Type 6 lists that document's
    ''' non-zero materials, and Type 7 lists the month's materials with the document's lines where
    ''' present. Any other Type leaves sql empty, as do Types 1 to 3 when SelMonth, SelYear or
    ''' ShopID is zero; objDB.List then receives an empty string.
    ''' </summary>
    Public Function GetMaterialSel(ByVal MaterialLevelID As Integer, ByVal MaterialGroupID As Integer, _
     ByVal MaterialDeptID As Integer, ByVal Type As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal DocumentID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        Dim sql As String = ""
        ' The alias used for each filter column follows the query shape that Type selects below,
        ' because each shape joins its tables under different letters; in Types 4 and 5, d is
        ' MaterialGroup.
        If MaterialLevelID > 0 And IsNumeric(MaterialLevelID) Then
            If Type = 4 Or Type = 5 Or Type = 6 Then
                Value = Value & " AND d.MaterialLevelID=" & MaterialLevelID.ToString
            Else
                Value = Value & " AND a.MaterialLevelID=" & MaterialLevelID.ToString
            End If
        End If
        If MaterialGroupID > 0 And IsNumeric(MaterialGroupID) Then
            If Type = 4 Or Type = 5 Or Type = 6 Then
                Value = Value & " AND d.MaterialGroupID=" & MaterialGroupID.ToString
            Else
                Value = Value & " AND b.MaterialGroupID=" & MaterialGroupID.ToString
            End If
        End If
        ' The dept filter uses c where MaterialDept is joined as c (Types 2, 4 and 5) and a
        ' otherwise. A MaterialDeptID of -1 appends AND 0=1, which no row satisfies, so the result
        ' is an empty table that still has the query's columns.
        If MaterialDeptID > 0 And IsNumeric(MaterialDeptID) Then
            If Type = 2 Or Type = 4 Or Type = 5 Then
                Value = Value & " AND c.MaterialDeptID=" & MaterialDeptID.ToString
            Else
                Value = Value & " AND a.MaterialDeptID=" & MaterialDeptID.ToString
            End If
        ElseIf MaterialDeptID = -1 Then
            Value = Value & " AND 0=1"
        End If
        ' The shop, month and year restriction applies to Types 1 to 3 only when all three values
        ' are non-zero. Types 4 and above skip to the document-based branches, where Type 7
        ' applies the same restriction without this check.
        If SelMonth <> 0 And SelYear <> 0 And ShopID <> 0 And Type < 4 Then
            If Type = 1 Then
                ' The subquery collects the distinct groups of materials that appear on any detail
                ' line of a document of type 2, 5 or 10. That document must be dated in SelMonth
                ' of SelYear and have ProductLevelID equal to ShopID. Types 2 and 3 repeat the
                ' same subquery for depts and materials.
                Value = Value & " AND b.MaterialGroupID IN (SELECT distinct(ee.MaterialGroupID) FROM Document aa, DocDetail bb, Materials cc,MaterialDept dd, MaterialGroup ee "
                Value = Value & " WHERE(aa.DocumentID = bb.DocumentID And bb.ProductID = cc.MaterialID And cc.MaterialDeptID = dd.MaterialDeptID And dd.MaterialGroupID = ee.MaterialGroupID) "
                Value = Value & "AND MONTH(aa.DocumentDate)=" & SelMonth.ToString & " AND YEAR(aa.DocumentDate)=" & SelYear.ToString & " AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentTypeID IN (2,5,10))"
                ' CodeOrder casts the code text to an unsigned number, so numeric codes sort by
                ' value: codes "2" and "10" come out 2 then 10, whereas text order would put "10"
                ' first. The code columns then break ties. Because b.Deleted=0 sits in WHERE, a
                ' level with no group gets NULL b columns and is dropped.
                sql = "SELECT CAST(MaterialGroupCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.* FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode"
            ElseIf Type = 2 Then
                Value = Value & " AND c.MaterialDeptID IN (SELECT distinct(dd.MaterialDeptID) FROM Document aa, DocDetail bb, Materials cc,MaterialDept dd, MaterialGroup ee "
                Value = Value & " WHERE(aa.DocumentID = bb.DocumentID And bb.ProductID = cc.MaterialID And cc.MaterialDeptID = dd.MaterialDeptID And dd.MaterialGroupID = ee.MaterialGroupID) "
                Value = Value & "AND MONTH(aa.DocumentDate)=" & SelMonth.ToString & " AND YEAR(aa.DocumentDate)=" & SelYear.ToString & " AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentTypeID IN (2,5,10))"
                sql = "SELECT CAST(MaterialDeptCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.* FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID LEFT OUTER JOIN MaterialDept c ON b.MaterialGroupID=c.MaterialGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode,MaterialDeptCode"
            ElseIf Type = 3 Then
                Value = Value & " AND a.MaterialID IN (SELECT distinct(cc.MaterialID) FROM Document aa, DocDetail bb, Materials cc,MaterialDept dd, MaterialGroup ee "
                Value = Value & " WHERE(aa.DocumentID = bb.DocumentID And bb.ProductID = cc.MaterialID And cc.MaterialDeptID = dd.MaterialDeptID And dd.MaterialGroupID = ee.MaterialGroupID) "
                Value = Value & "AND MONTH(aa.DocumentDate)=" & SelMonth.ToString & " AND YEAR(aa.DocumentDate)=" & SelYear.ToString & " AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentTypeID IN (2,5,10))"
                ' Each material row is joined to the DocDetailTemp line of type 7 for the same
                ' material, the line that AddUpdateStockCard keeps with Type 1. The UnitSmall join
                ' uses a scalar subquery, so each UnitLargeID may have at most one UnitRatio row;
                ' MySQL raises an error when the subquery returns more than one.
                sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM Materials a LEFT OUTER JOIN DocDetailTemp b ON a.MaterialID=b.ProductID AND b.DocumentTypeID=7 " & _
                    " LEFT OUTER JOIN UnitSmall c ON (SELECT UnitSmallID FROM UnitRatio WHERE UnitLargeID=a.UnitLargeID)=c.UnitSmallID " & _
                    " LEFT OUTER JOIN UnitLarge d ON a.UnitLargeID=d.UnitLargeID " & _
                    " LEFT OUTER JOIN UnitRatio e ON a.UnitLargeID=e.UnitLargeID AND c.UnitSmallID=e.UnitSmallID " & _
                    " WHERE a.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialCode"
            End If
        ElseIf Type = 4 Then
            ' Groups one document's detail lines by material group and counts those whose
            ' ProductAmount is not zero. Only groups with at least one such line appear, since all
            ' four tables are joined through the WHERE clause.
            sql = " SELECT CAST(MaterialGroupCode AS UNSIGNED INTEGER) AS CodeOrder,count(*),d.MaterialGroupName,d.MaterialGroupID FROM DocDetail a, Materials b, MaterialDept c, MaterialGroup d" & _
                " WHERE(a.ProductID = b.MaterialID And b.MaterialDeptID = c.MaterialDeptID And c.MaterialGroupID = d.MaterialGroupID) " & _
                " AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 AND a.ProductAmount <> 0 AND a.DocumentID=" & DocumentID.ToString & Value & " Group By d.MaterialGroupName,d.MaterialGroupID,d.MaterialGroupCode " & _
                " Order By CodeOrder"
        ElseIf Type = 5 Then
            ' Works like Type 4 one level down: it counts lines per dept and also returns each
            ' dept's parent MaterialGroupID.
            sql = " SELECT CAST(MaterialDeptCode AS UNSIGNED INTEGER) AS CodeOrder,count(*),c.MaterialDeptName,c.MaterialDeptID,d.MaterialGroupID FROM DocDetail a, Materials b, MaterialDept c, MaterialGroup d" & _
                " WHERE(a.ProductID = b.MaterialID And b.MaterialDeptID = c.MaterialDeptID And c.MaterialGroupID = d.MaterialGroupID) " & _
                " AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 AND a.ProductAmount <> 0 AND a.DocumentID=" & DocumentID.ToString & Value & " Group By c.MaterialDeptName,c.MaterialDeptID,c.MaterialDeptCode,d.MaterialGroupID " & _
                " Order By CodeOrder"
        ElseIf Type = 6 Then
            ' The test b.ProductAmount <> 0 in WHERE discards materials that have no detail line
            ' on this document, because their b columns are NULL. Only materials that are on the
            ' document with a non-zero amount remain.
            sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM Materials a LEFT OUTER JOIN DocDetail b ON a.MaterialID=b.ProductID AND b.DocumentID=" & DocumentID.ToString & _
                " LEFT OUTER JOIN UnitSmall c ON (SELECT UnitSmallID FROM UnitRatio WHERE UnitLargeID=a.UnitLargeID)=c.UnitSmallID " & _
                " LEFT OUTER JOIN UnitLarge d ON a.UnitLargeID=d.UnitLargeID " & _
                " LEFT OUTER JOIN UnitRatio e ON a.UnitLargeID=e.UnitLargeID AND c.UnitSmallID=e.UnitSmallID " & _
                " WHERE a.Deleted=0 AND b.ProductAmount <> 0 " & Value & " ORDER BY CodeOrder,MaterialCode"
        ElseIf Type = 7 Then
            ' Unlike Type 6, this lists materials used in the month's documents even when the
            ' given document has no line for them; their detail columns are NULL. The month, year
            ' and shop values are inserted without the non-zero check used for Types 1 to 3.
            Value = Value & " AND a.MaterialID IN (SELECT distinct(cc.MaterialID) FROM Document aa, DocDetail bb, Materials cc,MaterialDept dd, MaterialGroup ee "
            Value = Value & " WHERE(aa.DocumentID = bb.DocumentID And bb.ProductID = cc.MaterialID And cc.MaterialDeptID = dd.MaterialDeptID And dd.MaterialGroupID = ee.MaterialGroupID) "
            Value = Value & "AND MONTH(aa.DocumentDate)=" & SelMonth.ToString & " AND YEAR(aa.DocumentDate)=" & SelYear.ToString & " AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentTypeID IN (2,5,10))"
            sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM Materials a LEFT OUTER JOIN DocDetail b ON a.MaterialID=b.ProductID AND b.DocumentID=" & DocumentID.ToString & _
               " LEFT OUTER JOIN UnitSmall c ON (SELECT UnitSmallID FROM UnitRatio WHERE UnitLargeID=a.UnitLargeID)=c.UnitSmallID " & _
               " LEFT OUTER JOIN UnitLarge d ON a.UnitLargeID=d.UnitLargeID " & _
               " LEFT OUTER JOIN UnitRatio e ON a.UnitLargeID=e.UnitLargeID AND c.UnitSmallID=e.UnitSmallID " & _
               " WHERE a.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialCode"
        End If
        ' Every branch hands its finished text and the caller's connection to objDB.List and
        ' returns that table as it comes back.
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Lists depts with their group and level columns. MaterialGroupID filters whenever it is
    ''' non-zero, so a negative value is applied too, while MaterialDeptID filters only when
    ''' positive. With both zero, every non-deleted dept under a non-deleted group and level is
    ''' returned.
    ''' </summary>
    Public Function GetMaterialDept(ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        Dim sql As String = ""
        If MaterialGroupID <> 0 And IsNumeric(MaterialGroupID) Then
            Value = Value & " AND b.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 And IsNumeric(MaterialDeptID) Then
            Value = Value & " AND c.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        sql = "SELECT CAST(MaterialDeptCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.* FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID LEFT OUTER JOIN MaterialDept c ON b.MaterialGroupID=c.MaterialGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode,MaterialDeptCode"
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Lists materials with their full dept, group and level rows, ordered like GetMaterialDept
    ''' with MaterialCode last. A non-zero MaterialDeptID limits the result to one dept, and a
    ''' positive MaterialID limits it to one material. A material in a deleted dept, group or level
    ''' is left out, because every Deleted=0 test sits in WHERE.
    ''' </summary>
    Public Function GetMaterialInfo(ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        Dim sql As String = ""
        If MaterialDeptID <> 0 And IsNumeric(MaterialDeptID) Then
            Value = Value & " AND c.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            Value = Value & " AND d.MaterialID=" & MaterialID.ToString
        End If
        sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.* FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID" & _
        " LEFT OUTER JOIN MaterialDept c ON b.MaterialGroupID=c.MaterialGroupID LEFT OUTER JOIN Materials d ON c.MaterialDeptID=d.MaterialDeptID" & _
        " WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode,MaterialDeptCode,MaterialCode"
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Finds materials whose code or name contains Keyword, together with their dept and group. A
    ''' blank or all-space keyword adds AND 0=1, which gives an empty table rather than every
    ''' material. OrderByParam is still checked in that case and may throw.
    ''' </summary>
    Public Function SearchMaterial(ByVal Keyword As String, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        If Trim(Keyword) <> "" Then
            ' EscapeString is applied to the keyword before it is placed between the quotes of
            ' each LIKE pattern, so a quote typed in the keyword stays part of the literal.
            Value = Value & " AND (MaterialCode LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%' OR MaterialName LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%')"
        Else
            Value = Value & " AND 0=1 "
        End If
        Dim sql As String = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.* FROM Materials a left outer join MaterialDept b ON a.MaterialDeptID=b.MaterialDeptID left outer join MaterialGroup c ON b.MaterialGroupID=c.MaterialGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 " & Value & " ORDER BY " & CheckOrderBy(OrderByParam)
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Finds products by code or name, with their level, group and dept and the price row in force
    ''' today. The price conditions are in the ON clause, so a product with no current ProductPrice
    ''' row still appears with NULL price columns. A product with several overlapping price rows
    ''' appears once per row.
    ''' </summary>
    Public Function SearchProduct(ByVal Keyword As String, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        If Trim(Keyword) <> "" Then
            Value = Value & " AND (ProductCode LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%' OR ProductName LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%' )"
        Else
            Value = Value & " AND 0=1 "
        End If
        ' This value is placed in the SQL without quotes, so it must be text that MySQL can
        ' compare with FromDate and ToDate exactly as it stands.
        Dim CurrentDate As String = DateTimeUtil.CurrentDate
        Dim sql As String = "SELECT CAST(ProductCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID" & _
        " LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID" & _
        " LEFT OUTER JOIN ProductPrice e ON d.ProductID=e.ProductID AND FromDate <= " & CurrentDate & " AND ToDate >= " & CurrentDate & _
        " WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & Value & " ORDER BY " & CheckOrderBy(OrderByParam)
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Lists materials with unit information and any matching detail line. Type 1 reads the
    ''' DocDetailTemp line of type 7 for each material and ignores DocumentID; any other Type reads
    ''' DocDetail for DocumentID. OptionValue 1 keeps only rows whose amount is positive. That also
    ''' drops materials with no detail line, because NULL &gt; 0 is not true.
    ''' </summary>
    Public Function GetMaterialDocInfo(ByVal Type As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal DocumentID As Integer, ByVal OptionValue As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Value As String = ""
        Dim sql As String = ""
        Dim DBName As String = "DocDetailTemp"
        If Type = 1 Then
            DBName = "DocDetail"
        End If
        If MaterialDeptID <> 0 And IsNumeric(MaterialDeptID) Then
            Value = Value & " AND a.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            Value = Value & " AND a.MaterialID=" & MaterialID.ToString
        End If
        If OptionValue = 1 Then
            Value = Value & " AND b.ProductAmount > 0"
        End If
        If Type = 1 Then
            sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM Materials a LEFT OUTER JOIN DocDetailTemp b ON a.MaterialID=b.ProductID AND b.DocumentTypeID=7 " & _
              " LEFT OUTER JOIN UnitSmall c ON (SELECT UnitSmallID FROM UnitRatio WHERE UnitLargeID=a.UnitLargeID)=c.UnitSmallID " & _
               " LEFT OUTER JOIN UnitLarge d ON a.UnitLargeID=d.UnitLargeID " & _
               " LEFT OUTER JOIN UnitRatio e ON a.UnitLargeID=e.UnitLargeID AND c.UnitSmallID=e.UnitSmallID " & _
               " WHERE a.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialCode"
        Else
            sql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM Materials a LEFT OUTER JOIN DocDetail b ON a.MaterialID=b.ProductID AND b.DocumentID=" & DocumentID.ToString & _
             " LEFT OUTER JOIN UnitSmall c ON (SELECT UnitSmallID FROM UnitRatio WHERE UnitLargeID=a.UnitLargeID)=c.UnitSmallID " & _
               " LEFT OUTER JOIN UnitLarge d ON a.UnitLargeID=d.UnitLargeID " & _
               " LEFT OUTER JOIN UnitRatio e ON a.UnitLargeID=e.UnitLargeID AND c.UnitSmallID=e.UnitSmallID " & _
               " WHERE a.Deleted=0 " & Value & " ORDER BY CodeOrder,MaterialCode"
        End If
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Saves posted quantities. Each form key containing "_ID" names a material, so key "125_ID"
    ''' gives MaterialID 125, and the field's value holds the quantity. Type 1 writes one
    ''' DocDetailTemp line of type 7 per material; other Types write DocDetail lines for a document.
    ''' Returns "Success", or the full exception text from the first key that fails. Statements
    ''' already run for earlier keys are not undone here.
    ''' </summary>
    Public Function AddUpdateStockCard(ByVal Type As Integer, ByVal Request As Object, ByVal DocumentID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim Msg As String = ""
        Dim RequestName As System.Collections.Specialized.NameValueCollection = Request.Form
        Dim RequestKey() As String = RequestName.AllKeys
        Dim Trans As System.Data.DataTable
        Dim Value As String = ""
        Dim Dt As New DataTable
        Try
            For i As Integer = 0 To RequestKey.GetUpperBound(0)
                If RequestKey(i).IndexOf("_ID") <> -1 Then
                    ' Replace removes every "_ID" and CLng then requires the rest to be a whole
                    ' number. Any other form field with "_ID" in its name, such as "Shop_ID",
                    ' therefore throws and ends the loop.
                    Dim MaterialID As String = CLng(Replace(RequestKey(i), "_ID", "")).ToString
                    Dt = objDB.List("SELECT UnitLargeID FROM Materials WHERE MaterialID=" & MaterialID, objCnn)
                    Dim UnitLargeID As String
                    ' A material that is not found falls back to UnitLargeID 0. The UnitRatio
                    ' lookup that follows still needs a row for that ID, or Rows(0) throws and the
                    ' error text is returned.
                    If Dt.Rows.Count > 0 Then
                        UnitLargeID = Dt.Rows(0).Item("UnitLargeID").ToString
                    Else
                        UnitLargeID = "0"
                    End If
                    Dim SQL As String
                    If Type = 1 Then
                        Dim Array() As String = Request.Form(RequestKey(i)).Split(","c)
                        Dim dt3 As DataTable = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" & UnitLargeID, objCnn)
                        Dim TotalLargeAmount As Double
                        ' Converts "small,large" into large units: the small count times
                        ' UnitSmallRatio, divided by UnitLargeRatio, plus the large count. For
                        ' "6,2" with ratios 1 and 12, this gives 6*1/12 + 2 = 2.5. A value without
                        ' a comma leaves Array(1) out of range and throws.
                        TotalLargeAmount = ((CDbl(Array(0)) * dt3.Rows(0).Item("UnitSmallRatio")) / dt3.Rows(0).Item("UnitLargeRatio")) + CDbl(Array(1))
                        Dim ProductAmount As String = TotalLargeAmount.ToString
                        Trans = objDB.List("SELECT count(*) As totalRecord FROM DocDetailTemp WHERE DocumentTypeID=7 AND ProductID=" & MaterialID, objCnn)
                        ' One DocDetailTemp line of type 7 is kept per material: a line is
                        ' inserted when none exists, otherwise the existing line's amount is
                        ' overwritten.
                        If Trans.Rows(0).Item("totalRecord") = 0 Then
                            Dim dtMax As DataTable = objDB.List("SELECT MAX(DocDetailID) AS MaxNumber FROM DocDetailTemp", objCnn)
                            Dim MaxNumber As Integer
                            ' On an empty table MAX returns NULL, which is not numeric, so
                            ' numbering starts at 1; otherwise the new ID is one above the largest
                            ' in use.
                            If IsNumeric(dtMax.Rows(0).Item("MaxNumber")) Then
                                MaxNumber = dtMax.Rows(0).Item("MaxNumber") + 1
                            Else
                                MaxNumber = 1
                            End If
                            ' The line is stored with DocumentID 0 and with the ratio row's small
                            ' unit ID as ProductUnit, while the amount is the large-unit total
                            ' computed above.
                            SQL = "INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,ProductID,ProductUnit,ProductAmount) values (" & MaxNumber.ToString & ",7,0," & MaterialID & "," & dt3.Rows(0).Item("UnitSmallID").ToString & "," & ProductAmount & ")"
                        Else
                            SQL = "UPDATE DocDetailTemp SET ProductAmount=" & ProductAmount & " WHERE DocumentTypeID=7 AND ProductID=" & MaterialID
                        End If
                    Else
                        If IsNumeric(Request.Form("DocumentID")) Or IsNumeric(DocumentID) Then
                            Dim dtMax As DataTable
                            Dim ProductAmount As String
                            Dim DDocumentID As Integer
                            Dim dt3 As DataTable
                            ' With Type -1 the form value is already a large-unit amount and the
                            ' DocumentID argument is used. Other types read the document from the
                            ' "DocumentID" form field (else the argument) and the value as "small,large".
                            If Type = -1 Then
                                DDocumentID = DocumentID
                                ProductAmount = CDbl(Request.Form(RequestKey(i)).ToString).ToString
                                dt3 = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" & UnitLargeID, objCnn)
                            Else
                                ' A numeric "DocumentID" form field overrides the argument, and
                                ' its text is converted to Integer on assignment.
                                DDocumentID = If(IsNumeric(Request.Form("DocumentID")), Request.Form("DocumentID"), DocumentID)
                                Dim Array() As String = Request.Form(RequestKey(i)).Split(","c)
                                dt3 = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" & UnitLargeID, objCnn)
                                Dim TotalLargeAmount As Double
                                TotalLargeAmount = ((CDbl(Array(0)) * dt3.Rows(0).Item("UnitSmallRatio")) / dt3.Rows(0).Item("UnitLargeRatio")) + CDbl(Array(1))
                                ProductAmount = TotalLargeAmount.ToString
                                Value = ProductAmount & "<br>"
                            End If
                            ' Uses the same insert-or-update rule as Type 1, keyed on document and
                            ' material in DocDetail. IFNULL turns the MAX of an empty table into
                            ' 0, so the first ID is 1.
                            Trans = objDB.List("SELECT count(*) As totalRecord FROM DocDetail WHERE DocumentID=" & DDocumentID.ToString & " AND ProductID=" & MaterialID, objCnn)
                            If Trans.Rows(0).Item("totalRecord") = 0 Then
                                dtMax = objDB.List("SELECT IFNULL(MAX(DocDetailID),0)+1 AS MaxNumber FROM DocDetail", objCnn)
                                SQL = "INSERT INTO DocDetail (DocDetailID,DocumentID,ProductID,ProductUnit,ProductAmount) values (" & dtMax.Rows(0).Item("MaxNumber").ToString & "," & DDocumentID.ToString & "," & MaterialID & "," & dt3.Rows(0).Item("UnitSmallID").ToString & "," & ProductAmount & ")"
                            Else
                                SQL = "UPDATE DocDetail SET ProductAmount=" & ProductAmount & " WHERE DocumentID=" & DDocumentID.ToString & " AND ProductID=" & MaterialID
                            End If
                        Else
                            SQL = ""
                        End If
                    End If
                    ' An empty SQL, set when no usable document ID exists, skips this key without
                    ' raising an error.
                    If SQL <> "" Then objDB.sqlExecute(SQL, objCnn)
                End If
            Next
        Catch ex As Exception
            ' ex.ToString includes the exception type, message and stack trace, and all of it
            ' becomes the function's return value.
            Msg = ex.ToString
            GoTo ErrorExit
        End Try
        AddUpdateStockCard = "Success"
        Exit Function
ErrorExit:
        AddUpdateStockCard = Msg
    End Function
    ''' <summary>
    ''' Adds a zero-amount DocDetail line to DocumentID for every non-deleted material that the
    ''' document does not yet have, so the document ends up listing all such materials.
    ''' </summary>
    Public Function SynTransferDoc(ByVal DocumentID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim i As Integer
        Dim Value As String = ""
        ' The result is placed inside NOT IN (...), so it must be a comma-separated ID list. When
        ' the document has no lines it is empty, and "0" is used instead so the statement stays
        ' valid SQL.
        Value = objDB.GetDBList("SELECT ProductID From DocDetail WHERE DocumentID=" & DocumentID.ToString, "ProductID", objCnn)
        dt = objDB.List("select MaterialID,UnitLargeID from materials where deleted=0 and materialID NOT IN (" & IIf(Value = "", "0", Value) & ")", objCnn)
        For i = 0 To dt.Rows.Count - 1
            ' MAX is read again before each insert, so consecutive rows get consecutive IDs; after
            ' a maximum of 40 they are 41, 42, 43.
            dt1 = objDB.List("SELECT IFNULL(MAX(DocDetailID),0)+1 AS MaxNumber FROM DocDetail", objCnn)
            ' ProductUnit is filled here with the material's UnitLargeID, and the amount starts at
            ' 0.
            Dim SQL As String = "INSERT INTO DocDetail (DocDetailID,DocumentID,ProductID,ProductUnit,ProductAmount) values (" & dt1.Rows(0).Item("MaxNumber").ToString & "," & DocumentID.ToString & "," & dt.Rows(i).Item("MaterialID").ToString & "," & dt.Rows(i).Item("UnitLargeID").ToString & ",0)"
            objDB.sqlExecute(SQL, objCnn)
        Next
        ' Returns "Ok" once the loop ends. A failing statement is not caught in this method and
        ' reaches the caller.
        Return "Ok"
    End Function

#End Region


End Class
