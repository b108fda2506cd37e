' Rebuilds the product rows tied to one link ID in a product link table from a selection made in
' the product hierarchy (level, group or department), and also lists receiving document types.
' Each update method first runs read-only lookups through objDB.List to turn the selection into
' product-ID lists and SQL filter fragments. It then runs the resulting DELETE and INSERT
' statements through objDB.sqlExecute inside one serializable transaction on the caller's
' connection. The hierarchy is always joined as ProductLevel a → ProductGroup b → ProductDept c →
' Products d, so the filter fragments can refer to these aliases. ToIDList cleans product-ID lists
' before they are placed into SQL.
Imports System.Web
Imports MySql.Data.MySqlClient
Imports POSMySQL

Partial Public Class CCategory

    ' Get only counting/already receive document
    Public Function GetDocTypeRI(ByVal Type As Integer, ByVal DocumentTypeID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim str As String = ""
        ' Only Type 0 maps to Type=0; every other value, including negatives, selects Type=1 rows.
        If Type = 0 Then
            str &= " AND Type=0" ' get normal and stock asset
        Else
            str &= " AND Type=1" ' get consignment
        End If
        ' A non-numeric, empty, zero or negative DocumentTypeID adds no filter, so all non-deleted
        ' document types of that Type are returned; the > 0 test relies on VB converting the
        ' string to a number.
        If IsNumeric(DocumentTypeID) AndAlso DocumentTypeID > 0 Then
            str &= " AND DocTypeID=" & DocumentTypeID.ToString
        End If
        Dim SQL As String = "SELECT * FROM DocTypeRI WHERE Deleted=0 " & str & " Order By DocTypeName"
        Return objDB.List(SQL, objCnn)
    End Function
    ''' <summary>
    ''' Always works on PromotionDiscount keyed by PriceGroupID. SelectID is a level (Category 1),
    ''' group (2) or department (3), and CategoryIDList holds group, department or product IDs. A
    ''' Category outside 1–3 leaves every filter empty: all products linked to LinkID are deleted
    ''' and then every non-deleted product is inserted.
    ''' </summary>
    Public Function AddUpdatePromoProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, ByVal Category As Integer, ByVal CategoryIDList As String, ByVal objCnn As MySqlConnection) As String
        Dim strSearchSel As String = ""
        Dim strSearchSelDisplay As String = ""
        Dim strSearchSelUnDisplay As String = ""
        Dim str As String = ""
        Dim strSel As String = ""
        Dim strNotFound As String = ""
        Dim strFound As String = ""
        Dim strSELFound As String = ""
        Dim ds As New DataTable
        Dim dsNot As New DataTable
        Dim i As Integer
        Dim unselProduct As String = ""
        Dim strSQLInsert As String = ""
        Dim objTrans As MySqlTransaction
        Dim str1 As String
        Dim str2 As String
        Dim str3 As String = ""
        Dim strall As String = ""
        Dim strstr As String = ""
        Dim str4 As String = ""
        Dim ds2 As New DataTable
        Dim tableproduct As String
        Dim totablename As String
        Dim str5 As String

        tableproduct = "PromotionDiscount"
        totablename = "PriceGroupID"
        ' Products currently linked to LinkID, joined through the full hierarchy so that the a/b/c
        ' filter fragments built below can be appended directly.
        str = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, " & tableproduct & " e " _
            & "WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID " _
            & "AND d.ProductID=e.ProductID AND e.PriceGroupID=" & LinkID.ToString
        ' The body of a SELECT without the keyword; str4 prefixes it with "SELECT LinkID," to form
        ' an INSERT ... SELECT.
        strstr = "d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d " _
            & "WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.Deleted=0"
        ' Wrapping in commas makes IndexOf match whole IDs only: with list "3,12", str1 is
        ' ",3,12,", so ",1," is not found even though "12" contains a 1. Entries written with
        ' spaces, such as "3, 12", will not match.
        str1 = "," & CategoryIDList & ","
        If Category = 1 Then
            ' add by product level-----------------------------------
            unselProduct = ""
            ' Builds the comma list of products already linked to LinkID, e.g. rows 5 and 9 give
            ' ",5,9", then Right drops the first comma to leave "5,9"; no rows gives "0" so the
            ' NOT IN clause stays valid.
            ds2 = objDB.List("SELECT ProductID FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString, objCnn)
            For i = 0 To ds2.Rows.Count - 1
                unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
            Next
            If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
                unselProduct = "0"
            Else
                unselProduct = Right(unselProduct, Len(unselProduct) - 1)
            End If

            ' Groups under this level that still have at least one non-deleted product not yet
            ' linked to LinkID.
            ds = objDB.List("SELECT distinct(b.ProductGroupID) FROM  ProductLevel a, ProductGroup b, ProductDept c, Products d WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID NOT IN (" & unselProduct & ") AND a.ProductLevelID=" & SelectID.ToString & " AND a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0", objCnn)
            If ds.Rows.Count > 0 Then
                For i = 0 To ds.Rows.Count - 1
                    strSel = strSel & "," & ds.Rows(i).Item("ProductGroupID").ToString
                    str2 = "," & ds.Rows(i).Item("ProductGroupID") & ","
                    ' Such a group that is not in CategoryIDList goes to strNotFound, and all of
                    ' its products are inserted below.
                    If str1.IndexOf(str2) = -1 Then
                        strNotFound = strNotFound & "," & ds.Rows(i).Item("ProductGroupID").ToString
                    End If
                Next
                strSel = strSel & ","
            Else
                strSel = "0"
            End If
            If strSel <> "" Then
                ' Turns ",4,7," into "0,4,7,0" so the list is valid inside NOT IN.
                strSel = "0" & strSel & "0"
            Else
                strSel = "0"
            End If
            If Trim(strNotFound) <> "" Then
                ' The leading "0" absorbs the first comma: ",4,7" becomes "0,4,7".
                strNotFound = "0" & strNotFound
            End If
            ' The remaining groups of the level, meaning those whose products are all already
            ' linked or that have no products.
            dsNot = objDB.List("SELECT ProductGroupID FROM ProductGroup WHERE Deleted=0 AND  ProductLevelID=" & SelectID.ToString & " AND ProductGroupID NOT IN (" & strSel & ")", objCnn)
            For i = 0 To dsNot.Rows.Count - 1
                str2 = "," & dsNot.Rows(i).Item("ProductGroupID") & ","
                ' Such a group that is listed in CategoryIDList goes to strFound, and its linked
                ' products are deleted through str3.
                If str1.IndexOf(str2) <> -1 Then
                    strFound = strFound & "," & dsNot.Rows(i).Item("ProductGroupID").ToString
                End If
            Next

            If Trim(strFound) <> "" Then
                strFound = "0" & strFound
                strSearchSel = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strFound & ")"
            Else
                ' The -999 ID takes the place of an IN clause when the group list is empty.
                strSearchSel = " AND a.ProductLevelID=-999"
            End If
            If Trim(strNotFound) <> "" Then
                ' Display drives the insert (str4). UnDisplay drives str5, which first removes the
                ' already-linked products of the same groups so that inserting whole groups does
                ' not produce duplicate rows.
                strSearchSelDisplay = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strNotFound & ")"
                strSearchSelUnDisplay = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strNotFound & ")"
            Else
                strSearchSelDisplay = " AND a.ProductLevelID=-999"
                strSearchSelUnDisplay = " AND a.ProductLevelID=-999"
            End If
        ElseIf Category = 2 Then
            unselProduct = ""
            ds2 = objDB.List("SELECT ProductID FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString, objCnn)
            For i = 0 To ds2.Rows.Count - 1
                unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
            Next
            If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
                unselProduct = "0"
            Else
                unselProduct = Right(unselProduct, Len(unselProduct) - 1)
            End If
            ' Same steps one level down: SelectID is a group, and departments play the role that
            ' groups played above.
            ds = objDB.List("SELECT distinct(c.ProductDeptID) FROM  ProductGroup b, ProductDept c, Products d WHERE b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID NOT IN (" & unselProduct & ") AND b.ProductGroupID=" & SelectID.ToString & " AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0", objCnn)
            If ds.Rows.Count > 0 Then
                For i = 0 To ds.Rows.Count - 1
                    strSel = strSel & "," & ds.Rows(i).Item("ProductDeptID").ToString
                    str2 = "," & ds.Rows(i).Item("ProductDeptID") & ","
                    If str1.IndexOf(str2) = -1 Then
                        strNotFound = strNotFound & "," & ds.Rows(i).Item("ProductDeptID").ToString
                    End If
                Next
                strSel = strSel & ","
            Else
                strSel = "0"
            End If
            If strSel <> "" Then
                strSel = "0" & strSel & "0"
            Else
                strSel = "0"
            End If
            If Trim(strNotFound) <> "" Then
                strNotFound = "0" & strNotFound
            End If
            ' Departments of the group that have no unlinked products left.
            dsNot = objDB.List("SELECT b.ProductDeptID FROM ProductGroup a, ProductDept b WHERE a.ProductGroupID=b.ProductGroupID AND a.Deleted=0 ANd b.Deleted=0 AND a.ProductGroupID=" & SelectID.ToString & " AND b.ProductDeptID NOT IN (" & strSel & ")", objCnn)
            For i = 0 To dsNot.Rows.Count - 1
                str2 = "," & dsNot.Rows(i).Item("ProductDeptID") & ","
                If str1.IndexOf(str2) <> -1 Then
                    strFound = strFound & "," & dsNot.Rows(i).Item("ProductDeptID").ToString
                End If
            Next
            If Trim(strFound) <> "" Then
                strFound = "0" & strFound
                strSearchSel = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strFound & ")"
            Else
                strSearchSel = " AND b.ProductGroupID=-999"
            End If
            If Trim(strNotFound) <> "" Then
                strSearchSelDisplay = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strNotFound & ")"
                strSearchSelUnDisplay = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strNotFound & ")"
            Else
                strSearchSelDisplay = " AND b.ProductGroupID=-999"
                strSearchSelUnDisplay = " AND b.ProductGroupID=-999"
            End If
        ElseIf Category = 3 Then
            ' For a department, every linked product in it is deleted, then every product in it is
            ' reinserted except the IDs in CategoryIDList. For example, a list of "8,x" is cleaned
            ' to "8", giving NOT IN (8).
            strSearchSel = " AND c.ProductDeptID=" & SelectID.ToString
            strSearchSelDisplay = strSearchSel
            If Trim(CategoryIDList) <> "" Then
                strSearchSelDisplay = strSearchSelDisplay & " AND d.ProductID NOT IN (" & ToIDList(CategoryIDList) & ")"
            End If
            ' No second delete is needed here; str5 ends up as IN (0).
            strSearchSelUnDisplay = " AND c.ProductDeptID=-999"
        End If

        unselProduct = ""
        ' Resolves the delete filter to a fixed product-ID list now, before the transaction
        ' starts.
        ds2 = objDB.List(str & strSearchSel, objCnn)
        For i = 0 To ds2.Rows.Count - 1
            unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
        Next
        If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
            unselProduct = "0"
        Else
            unselProduct = Right(unselProduct, Len(unselProduct) - 1)
        End If
        str3 = "DELETE FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString & " AND ProductID IN (" & unselProduct & ")"
        ' The INSERT chooses its rows from strSearchSelDisplay when it runs inside the
        ' transaction, not from a precomputed list.
        str4 = "INSERT INTO " & tableproduct & " (" & totablename & ",ProductID) SELECT " & LinkID.ToString & "," & strstr & "" & strSearchSelDisplay

        unselProduct = ""
        ' Products already linked within the groups about to be inserted; str5 deletes them before
        ' str4 runs.
        ds2 = objDB.List(str & strSearchSelUnDisplay, objCnn)
        For i = 0 To ds2.Rows.Count - 1
            unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
        Next
        If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
            unselProduct = "0"
        Else
            unselProduct = Right(unselProduct, Len(unselProduct) - 1)
        End If
        str5 = "DELETE FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString & " AND ProductID IN (" & unselProduct & ")"
        ' The order is fixed: the str3 delete, then the str5 delete, then the str4 insert, all
        ' committed or rolled back together.
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(str3, objCnn, objTrans)
            If Trim(str4) <> "" Then
                If Trim(str5) <> "" Then
                    objDB.sqlExecute(str5, objCnn, objTrans)
                End If
                objDB.sqlExecute(str4, objCnn, objTrans)
            End If
            objTrans.Commit()
            Return "Success"
        Catch ex As Exception
            objTrans.Rollback()
            ' Failure does not throw; it returns the SQL text and exception joined by "<p>", so
            ' callers must compare the result with "Success".
            Return str3 & "<p>" & str4 & "<p>" & ex.ToString
        End Try
    End Function
    '----------------------------------------------
    Public Function AddUpdateSelectedProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, ByVal Category As Integer, ByVal CategoryIDList As String, ByVal objCnn As MySqlConnection) As String
        Dim strSearchSel As String = ""
        Dim strSearchSelDisplay As String = ""
        Dim strSearchSelUnDisplay As String = ""
        Dim str As String = ""
        Dim strSel As String = ""
        Dim strNotFound As String = ""
        Dim strFound As String = ""
        Dim strSELFound As String = ""
        Dim ds As New DataTable
        Dim dsNot As New DataTable
        Dim i As Integer
        Dim unselProduct As String = ""
        Dim strSQLInsert As String = ""
        Dim objTrans As MySqlTransaction
        Dim str1 As String
        Dim str2 As String
        Dim str3 As String = ""
        Dim strall As String = ""
        Dim strstr As String = ""
        Dim str4 As String = ""
        Dim ds2 As New DataTable
        Dim tableproduct As String
        Dim totablename As String
        Dim str5 As String

        ' Any TypeID not listed here leaves the table and column names empty.
        If TypeID = 7 Then ' commision
            tableproduct = "CommissionProducts"
            totablename = "CommissionID"
        ElseIf TypeID = 6 Then
            tableproduct = "PromotionBonusProduct"
            totablename = "PriceGroupID"
        ElseIf TypeID = 99 Then
            tableproduct = "SpaProductStaff"
            totablename = "StaffID"
        ElseIf TypeID = 999 Then
            tableproduct = "SpaProductRoom"
            totablename = "RoomID"
        ElseIf TypeID = 10 Then
            tableproduct = "RewardProducts"
            totablename = "RewardPointID"
        ElseIf TypeID = 2 Then
            tableproduct = "PromotionDiscount"
            totablename = "PriceGroupID"
        Else
            tableproduct = ""
            totablename = ""
        End If

        ' Unlike the promotion query, this one does not filter on LinkID, so it matches products
        ' linked under any link ID. Only str3 narrows the delete to LinkID.
        str = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, " & tableproduct & " e " _
            & "WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID " _
            & "AND d.ProductID=e.ProductID"
        ' Products with ProductSet=2 are never inserted.
        strstr = "d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d " _
            & "WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.Deleted=0 AND d.ProductSet<>2"
        str1 = "," & CategoryIDList & ","
        If Category = 1 Then
            ' add by product level-----------------------------------
            unselProduct = ""
            ds2 = objDB.List("SELECT ProductID FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString, objCnn)
            For i = 0 To ds2.Rows.Count - 1
                unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
            Next
            If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
                unselProduct = "0"
            Else
                unselProduct = Right(unselProduct, Len(unselProduct) - 1)
            End If

            ' Here the query uses IN, not NOT IN: it finds the groups of this level that already
            ' hold at least one product linked to LinkID.
            ds = objDB.List("SELECT distinct(b.ProductGroupID) FROM  ProductLevel a, ProductGroup b, ProductDept c, Products d WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID IN (" & unselProduct & ") AND a.ProductLevelID=" & SelectID.ToString & " AND a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0", objCnn)
            If ds.Rows.Count > 0 Then
                For i = 0 To ds.Rows.Count - 1
                    strSel = strSel & "," & ds.Rows(i).Item("ProductGroupID").ToString
                    str2 = "," & ds.Rows(i).Item("ProductGroupID") & ","
                    ' A linked group missing from CategoryIDList goes to strNotFound, and its
                    ' links are removed.
                    If str1.IndexOf(str2) = -1 Then
                        strNotFound = strNotFound & "," & ds.Rows(i).Item("ProductGroupID").ToString
                    End If
                Next
                strSel = strSel & ","
            Else
                strSel = "0"
            End If
            If strSel <> "" Then
                strSel = "0" & strSel & "0"
            Else
                strSel = "0"
            End If
            If Trim(strNotFound) <> "" Then
                strNotFound = "0" & strNotFound
            End If
            ' Groups of the level with no product linked to LinkID.
            dsNot = objDB.List("SELECT ProductGroupID FROM ProductGroup WHERE Deleted=0 AND  ProductLevelID=" & SelectID.ToString & " AND ProductGroupID NOT IN (" & strSel & ")", objCnn)
            For i = 0 To dsNot.Rows.Count - 1
                str2 = "," & dsNot.Rows(i).Item("ProductGroupID") & ","
                ' Such a group that is in CategoryIDList goes to strFound, and all of its products
                ' are inserted.
                If str1.IndexOf(str2) <> -1 Then
                    strFound = strFound & "," & dsNot.Rows(i).Item("ProductGroupID").ToString
                End If
            Next

            ' A group that is both linked and listed lands in neither list, so a partial selection
            ' inside it is kept. For example, with groups 4 and 7 linked, group 9 unlinked and a
            ' list of "7,9", group 4's links are deleted, group 9's products are inserted, and
            ' group 7 is left untouched.
            If Trim(strNotFound) <> "" Then
                strSearchSel = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strNotFound & ")"
            Else
                strSearchSel = " AND a.ProductLevelID=-999"
            End If
            If Trim(strFound) <> "" Then
                strFound = "0" & strFound
                strSearchSelDisplay = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strFound & ")"
                strSearchSelUnDisplay = " AND a.ProductLevelID=" & SelectID.ToString & " AND b.ProductGroupID IN (" & strFound & ")"
            Else
                strSearchSelDisplay = " AND a.ProductLevelID=-999"
                strSearchSelUnDisplay = " AND a.ProductLevelID=-999"
            End If
        ElseIf Category = 2 Then
            unselProduct = ""
            ds2 = objDB.List("SELECT ProductID FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString, objCnn)
            For i = 0 To ds2.Rows.Count - 1
                unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
            Next
            If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
                unselProduct = "0"
            Else
                unselProduct = Right(unselProduct, Len(unselProduct) - 1)
            End If
            ' Same steps with departments of group SelectID in place of groups of a level.
            ds = objDB.List("SELECT distinct(c.ProductDeptID) FROM  ProductGroup b, ProductDept c, Products d WHERE b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID IN (" & unselProduct & ") AND b.ProductGroupID=" & SelectID.ToString & " AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0", objCnn)
            If ds.Rows.Count > 0 Then
                For i = 0 To ds.Rows.Count - 1
                    strSel = strSel & "," & ds.Rows(i).Item("ProductDeptID").ToString
                    str2 = "," & ds.Rows(i).Item("ProductDeptID") & ","
                    If str1.IndexOf(str2) = -1 Then
                        strNotFound = strNotFound & "," & ds.Rows(i).Item("ProductDeptID").ToString
                    End If
                Next
                strSel = strSel & ","
            Else
                strSel = "0"
            End If
            If strSel <> "" Then
                strSel = "0" & strSel & "0"
            Else
                strSel = "0"
            End If
            If Trim(strNotFound) <> "" Then
                strNotFound = "0" & strNotFound
            End If
            dsNot = objDB.List("SELECT b.ProductDeptID FROM ProductGroup a, ProductDept b WHERE a.ProductGroupID=b.ProductGroupID AND a.Deleted=0 ANd b.Deleted=0 AND a.ProductGroupID=" & SelectID.ToString & " AND b.ProductDeptID NOT IN (" & strSel & ")", objCnn)
            For i = 0 To dsNot.Rows.Count - 1
                str2 = "," & dsNot.Rows(i).Item("ProductDeptID") & ","
                If str1.IndexOf(str2) <> -1 Then
                    strFound = strFound & "," & dsNot.Rows(i).Item("ProductDeptID").ToString
                End If
            Next
            If Trim(strNotFound) <> "" Then
                strSearchSel = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strNotFound & ")"
            Else
                strSearchSel = " AND b.ProductGroupID=-999"
            End If
            If Trim(strFound) <> "" Then
                strFound = "0" & strFound
                strSearchSelDisplay = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strFound & ")"
                strSearchSelUnDisplay = " AND b.ProductGroupID=" & SelectID.ToString & " AND c.ProductDeptID IN (" & strFound & ")"
            Else
                strSearchSelDisplay = " AND b.ProductGroupID=-999"
                strSearchSelUnDisplay = " AND b.ProductGroupID=-999"
            End If
        ElseIf Category = 3 Then
            ' For a department, all of its links are deleted and only the listed products in it
            ' are inserted; an empty list becomes IN (0), which clears the department.
            strSearchSel = " AND c.ProductDeptID=" & SelectID.ToString
            strSearchSelDisplay = strSearchSel
            If Trim(CategoryIDList) <> "" Then
                strSearchSelDisplay = strSearchSelDisplay & " AND d.ProductID IN (" & ToIDList(CategoryIDList) & ")"
            Else
                strSearchSelDisplay = strSearchSelDisplay & " AND d.ProductID IN (0)"
            End If
            strSearchSelUnDisplay = " AND c.ProductDeptID=-999"
        End If

        unselProduct = ""
        ' The delete list is fixed before the transaction starts, as in the promotion method.
        ds2 = objDB.List(str & strSearchSel, objCnn)
        For i = 0 To ds2.Rows.Count - 1
            unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
        Next
        If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
            unselProduct = "0"
        Else
            unselProduct = Right(unselProduct, Len(unselProduct) - 1)
        End If
        str3 = "DELETE FROM " & tableproduct & " WHERE " & totablename & "=" & LinkID.ToString & " AND ProductID IN (" & unselProduct & ")"
        str4 = "INSERT INTO " & tableproduct & " (" & totablename & ",ProductID) SELECT " & LinkID.ToString & "," & strstr & "" & strSearchSelDisplay

        unselProduct = ""
        ds2 = objDB.List(str & strSearchSelUnDisplay, objCnn)
        For i = 0 To ds2.Rows.Count - 1
            unselProduct = unselProduct & "," & ds2.Rows(i).Item("ProductID").ToString
        Next
        If Trim(unselProduct) = "," Or Trim(unselProduct) = "" Then
            unselProduct = "0"
        Else
            unselProduct = Right(unselProduct, Len(unselProduct) - 1)
        End If

        ' No pre-insert delete is needed. Inserts target only groups or departments with no
        ' product linked to LinkID, and in Category 3 str3 has already cleared the whole
        ' department.
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(str3, objCnn, objTrans)

            If Trim(str4) <> "" Then
                objDB.sqlExecute(str4, objCnn, objTrans)
            End If
            objTrans.Commit()
            Return "Success"
        Catch ex As Exception
            objTrans.Rollback()
            ' Same failure contract: returns the SQL text and exception text instead of "Success".
            Return str3 & "<p>" & str4 & "<p>" & ex.ToString
        End Try
    End Function

    ' Keeps only the numeric IDs of a comma separated list
    Private Function ToIDList(ByVal IDList As String) As String
        ' Rebuilds a comma list from only the entries that parse as whole numbers, for example "
        ' 12, x,007" gives "12,7".
        Dim strResult As String = ""
        Dim lngID As Long
        ' Nothing returns "0" so that an IN or NOT IN clause built from the result stays valid.
        If IDList Is Nothing Then
            Return "0"
        End If
        ' Each piece is trimmed before parsing; Long.TryParse also accepts a leading sign, and
        ' reformatting drops leading zeros.
        For Each strID As String In IDList.Split(","c)
            If Long.TryParse(Trim(strID), lngID) Then
                strResult &= "," & lngID.ToString
            End If
        Next
        ' An input with no valid IDs also yields "0".
        If strResult = "" Then
            Return "0"
        End If
        ' Mid from position 2 removes the leading comma added by the loop.
        Return Mid(strResult, 2)
    End Function
End Class
