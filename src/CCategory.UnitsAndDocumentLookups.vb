Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports Microsoft.VisualBasic.ControlChars
Imports POSMySQL.POSControl
Imports System.Web
Imports System.Math

Partial Public Class CCategory

#Region "Declare"
#End Region

    ''' <summary>
    ''' Builds up to five SQL statements for the requested Action, then runs them in order (strSQL,
    ''' then strSQL1 to strSQL4) inside one serializable transaction on objCnn, so the connection
    ''' must already be open. It returns "Success", the full exception text after a rollback, or
    ''' "Invalid Param" for any Action other than Add, AddOld, Update or Delete. Request is
    ''' late-bound and must expose Form and QueryString collections.
    ''' </summary>
    Public Function AUDUnit(ByVal Action As String, ByVal Request As Object, ByVal UnitLargeID As Integer, ByVal UnitSmallID As Integer, ByVal UnitID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strSQL, strSQL1, strSQL2, strSQL3, strSQL4 As String
        Dim UnitLargeName, UnitSmallName, UnitSmallRatio As String
        Dim dsUnitLarge, dsUnitSmall As DataTable
        Dim RunLargeID, RunSmallID, i, SmallRatio As Integer
        Dim arrUnit As String()
        Dim tran As MySqlTransaction
        strSQL = ""
        strSQL1 = ""
        strSQL2 = ""
        strSQL3 = ""
        strSQL4 = ""
        ' Both names are trimmed and escaped with MySqlHelper.EscapeString because they are placed
        ' inside quoted SQL literals below.
        UnitLargeName = MySqlHelper.EscapeString(Trim(Request.Form("UnitLargeName")))
        UnitSmallName = MySqlHelper.EscapeString(Trim(Request.Form("UnitSmallName")))
        ' SmallRatio starts at 1. In AddOld it is the neutral start of a running product. In
        ' Update it stays 1 when the edited row is the first one.
        SmallRatio = 1
        ' A page may pass the IDs as arguments only; they stand in for absent or empty fields.
        Dim FormUnitSmallID As String = If(IsNumeric(Request.Form("UnitSmallID")), Request.Form("UnitSmallID"), UnitSmallID.ToString())
        Dim FormUnitID As String = If(IsNumeric(Request.Form("UnitID")), Request.Form("UnitID"), UnitID.ToString())
        Dim QueryUnitID As String = If(IsNumeric(Request.QueryString("UnitID")), Request.QueryString("UnitID"), UnitID.ToString())
        ' Any other Action skips every query and falls through to the "Invalid Param" result.
        If Action = "Add" Or Action = "Update" Or Action = "Delete" Or Action = "AddOld" Then
            If Action = "Add" Then
                'Select Max UnitLargeID
                dsUnitLarge = objDB.List("SELECT MAX(UnitLargeID)+1 As MaxLargeID FROM UnitLarge", objCnn)
                'Select Max UnitSmallID
                dsUnitSmall = objDB.List("SELECT MAX(UnitSmallID)+1 As MaxSmallID FROM UnitSmall", objCnn)
                ' MAX(...)+1 returns NULL on an empty table, which fails IsNumeric, so the first
                ' ID becomes 1. For example, with an existing maximum of 7, RunLargeID becomes 8.
                If IsNumeric(dsUnitLarge.Rows(0).Item("MaxLargeID")) Then
                    RunLargeID = CInt(dsUnitLarge.Rows(0).Item("MaxLargeID"))
                Else
                    RunLargeID = 1
                End If
                If IsNumeric(dsUnitSmall.Rows(0).Item("MaxSmallID")) Then
                    RunSmallID = CInt(dsUnitSmall.Rows(0).Item("MaxSmallID"))
                Else
                    RunSmallID = 1
                End If
                ' Add creates a new large unit, a new small unit and a UnitRatio row linking them.
                ' Val turns blank or non-numeric ratio fields into 0 rather than failing.
                strSQL = "INSERT INTO UnitLarge (UnitLargeID,UnitLargeName) values (" & RunLargeID.ToString() & ",'" & UnitLargeName & "')"
                strSQL1 = "INSERT INTO UnitSmall (UnitSmallID,UnitSmallName) values (" & RunSmallID.ToString() & ",'" & UnitSmallName & "')"
                strSQL2 = "INSERT INTO UnitRatio (UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio) values (" & RunLargeID.ToString() & "," & RunSmallID.ToString() & "," & Val(Request.Form("UnitLargeRatio")).ToString() & "," & Val(Request.Form("UnitSmallRatio")).ToString() & ")"
                ' When the small ratio exceeds 1, the small unit's name is also inserted into
                ' UnitLarge under the next ID, with a 1:1 ratio row back to the new small unit.
                ' For example, RunLargeID 8 and ratio 12 add UnitLarge 9 and a ratio row (9,
                ' RunSmallID, 1, 1). The comparison of form text with 1 relies on late-bound
                ' conversion.
                If Request.Form("UnitSmallRatio") > 1 Then
                    strSQL3 = "INSERT INTO UnitLarge (UnitLargeID,UnitLargeName) values (" & (RunLargeID + 1).ToString() & ",'" & UnitSmallName & "')"
                    strSQL4 = "INSERT INTO UnitRatio (UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio) values (" & (RunLargeID + 1).ToString() & "," & RunSmallID.ToString() & ",1,1)"
                End If
            ElseIf Action = "AddOld" Then
                ' Only the first ':'-separated part is checked. An empty selectedUnit splits into
                ' one empty element and so takes the Else branch.
                arrUnit = Request.Form("selectedUnit").Split(":"c)
                If arrUnit(0) = "S" Then
                    ' For "S", the ratio typed on the form is used as it stands against the
                    ' existing small unit.
                    UnitSmallRatio = Val(Request.Form("UnitRatioSmall")).ToString()
                Else
                    ' MAX returns a single row, so the loop multiplies the starting 1 by the
                    ' largest existing ratio for this small unit. The result is then scaled by the
                    ' form value. For example, an existing maximum of 12 and a form value of 10
                    ' give 120 small units per new large unit.
                    dsUnitSmall = objDB.List("SELECT MAX(UnitSmallRatio) AS UnitSmallRatio FROM UnitRatio WHERE UnitSmallID=" & Val(FormUnitSmallID).ToString(), objCnn)
                    For i = 0 To dsUnitSmall.Rows.Count - 1
                        SmallRatio = SmallRatio * dsUnitSmall.Rows(i).Item("UnitSmallRatio")
                    Next
                    SmallRatio = SmallRatio * Request.Form("UnitRatioSmall")
                    UnitSmallRatio = SmallRatio.ToString()
                End If
                'Select Max UnitLargeID
                dsUnitLarge = objDB.List("SELECT MAX(UnitLargeID)+1 As MaxLargeID FROM UnitLarge", objCnn)
                If IsNumeric(dsUnitLarge.Rows(0).Item("MaxLargeID")) Then
                    RunLargeID = CInt(dsUnitLarge.Rows(0).Item("MaxLargeID"))
                Else
                    RunLargeID = 1
                End If
                ' AddOld reuses an existing small unit, so no UnitSmall row is inserted and
                ' strSQL1 stays empty. FormUnitSmallID is numeric text here because of the
                ' fallback above.
                RunSmallID = CInt(FormUnitSmallID)

                strSQL = "INSERT INTO UnitLarge (UnitLargeID,UnitLargeName) values (" & RunLargeID.ToString() & ",'" & UnitLargeName & "')"
                strSQL1 = ""
                ' The new large unit always gets UnitLargeRatio 1; all scaling is carried in
                ' UnitSmallRatio.
                strSQL2 = "INSERT INTO UnitRatio (UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio) values (" & RunLargeID.ToString() & "," & RunSmallID.ToString() & ",1," & UnitSmallRatio & ")"
            ElseIf Action = "Update" Then
                'Check First Row Of UnitSmallRatio
                dsUnitSmall = objDB.List("SELECT * FROM UnitRatio WHERE UnitSmallID=" & Val(FormUnitSmallID).ToString() & " ORDER BY UnitSmallRatio", objCnn)
                For i = 0 To dsUnitSmall.Rows.Count - 1
                    ' This compares a database value with form text through late-bound conversion.
                    ' If no row matches, i ends at the row count and RunLargeID stays 0.
                    If dsUnitSmall.Rows(i).Item("UnitID") = FormUnitID Then
                        RunLargeID = dsUnitSmall.Rows(i).Item("UnitLargeID")
                        Exit For
                    End If
                    SmallRatio = dsUnitSmall.Rows(i).Item("UnitSmallRatio")
                Next
                SmallRatio = SmallRatio * Request.Form("UnitSmallRatio")
                UnitSmallRatio = SmallRatio.ToString()

                ' i is 0 when the edited row is the lowest-ratio row, which also renames the
                ' shared small unit. With no matching rows at all, the loop leaves i at 0 too, so
                ' this branch runs with RunLargeID 0.
                If i = 0 Then     'Case First Row
                    strSQL = "UPDATE UnitLarge SET UnitLargeName='" & UnitLargeName & "' WHERE UnitLargeID=" & RunLargeID.ToString()
                    strSQL1 = "UPDATE UnitSmall SET UnitSmallName='" & UnitSmallName & "' WHERE UnitSmallID=" & Val(FormUnitSmallID).ToString()
                    strSQL2 = "UPDATE UnitRatio SET UnitSmallRatio=" & UnitSmallRatio & " WHERE UnitID=" & Val(FormUnitID).ToString()
                Else     'Case Normal Row (Update Only Large)
                    strSQL = "UPDATE UnitLarge SET UnitLargeName='" & UnitLargeName & "' WHERE UnitLargeID=" & RunLargeID.ToString()
                    strSQL1 = ""
                    strSQL2 = "UPDATE UnitRatio SET UnitSmallRatio=" & UnitSmallRatio & " WHERE UnitID=" & Val(FormUnitID).ToString()
                End If

            ElseIf Action = "Delete" Then
                'Check UnitID     OK
                If QueryUnitID > 0 Then
                    ' Delete takes the UnitID from the query string, falling back to the argument,
                    ' and reads that ratio row to learn its small unit.
                    dsUnitLarge = objDB.List("SELECT * FROM UnitRatio WHERE UnitID=" & Val(QueryUnitID).ToString(), objCnn)
                    If dsUnitLarge.Rows.Count > 0 Then
                        dsUnitSmall = objDB.List("SELECT * FROM UnitRatio WHERE UnitSmallID=" & dsUnitLarge.Rows(0).Item("UnitSmallID").ToString() & " order by UnitID", objCnn)

                        ' A ratio of 1 marks the base row of a small unit. Deleting it flags every
                        ' ratio row of that small unit as Deleted, but only if no non-deleted
                        ' material uses the small unit; otherwise strSQL stays empty. Any other
                        ' row is flagged on its own.
                        If dsUnitLarge.Rows(0).Item("UnitSmallRatio") = 1 Then
                            dsUnitSmall = objDB.List("select count(*) AS TotalRecord from Materials where Deleted=0 AND UnitSmallID=" & dsUnitLarge.Rows(0).Item("UnitSmallID").ToString(), objCnn)
                            If dsUnitSmall.Rows(0).Item("TotalRecord") = 0 Then
                                strSQL = "UPDATE UnitRatio SET Deleted=1 WHERE UnitSmallID=" & dsUnitLarge.Rows(0).Item("UnitSmallID").ToString()
                            End If
                        Else
                            strSQL = "UPDATE UnitRatio SET Deleted=1 WHERE UnitID=" & dsUnitLarge.Rows(0).Item("UnitID").ToString()
                        End If
                    End If
                End If
            End If

            ' Every statement shares this transaction, so one failing statement rolls back all
            ' earlier ones in the same call.
            tran = objCnn.BeginTransaction(IsolationLevel.Serializable)

            Try
                ' Unlike the four statements after it, strSQL is passed to sqlExecute without a
                ' check for an empty string.
                objDB.sqlExecute(strSQL, objCnn, tran)
                If Trim(strSQL1) <> "" Then
                    objDB.sqlExecute(strSQL1, objCnn, tran)
                End If
                If Trim(strSQL2) <> "" Then
                    objDB.sqlExecute(strSQL2, objCnn, tran)
                End If
                If Trim(strSQL3) <> "" Then
                    objDB.sqlExecute(strSQL3, objCnn, tran)
                End If
                If Trim(strSQL4) <> "" Then
                    objDB.sqlExecute(strSQL4, objCnn, tran)
                End If

                tran.Commit()
                AUDUnit = "Success"
            Catch ex As Exception
                tran.Rollback()
                ' The caller gets the whole exception text instead of "Success", so any result
                ' other than "Success" means nothing was committed.
                AUDUnit = ex.ToString()
            End Try
        Else
            AUDUnit = "Invalid Param"
        End If

        Return AUDUnit
    End Function

    ''' <summary>
    ''' Type 1 lists vendor groups and Type 2 joins vendors to their group within the same shop. Any
    ''' other Type leaves the base query empty, so only the filter text reaches List. A zero ID or a
    ''' blank code means "no filter"; IsNumeric on an Integer is always true, so only the
    ''' comparisons decide.
    ''' </summary>
    Public Function GetVendorInfo(ByVal ShopID As Integer, ByVal Type As Integer, ByVal VendorGroupID As Integer, ByVal VendorGroupCode As String, ByVal VendorID As Integer, ByVal VendorCode As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, Condition As String
        strSQL = ""
        Condition = ""

        If Type = 1 Then
            strSQL = "SELECT * FROM VendorGroup a WHERE a.Deleted=0"
        ElseIf Type = 2 Then
            strSQL = "SELECT * FROM VendorGroup a, Vendors b WHERE a.VendorGroupID=b.VendorGroupID AND a.ShopID=b.ShopID AND a.Deleted=0 AND b.Deleted=0"

            ' The vendor filters are added only for Type 2, the only query that joins Vendors.
            ' They are unqualified, so they resolve against the Vendors columns.
            If VendorID <> 0 And IsNumeric(VendorID) Then
                Condition += " AND VendorID=" & VendorID.ToString()
            End If

            If Trim(VendorCode) <> "" Then
                ' Single quotes in the code are doubled so the value stays inside its SQL literal.
                Condition += " AND VendorCode='" & VendorCode.Replace("'", "''") & "'"
            End If

        End If


        ' The group and shop filters use alias a in both types. For example, Type 1 with ShopID 3
        ' gives "SELECT * FROM VendorGroup a WHERE a.Deleted=0 AND a.ShopID=3".
        If VendorGroupID <> 0 And IsNumeric(VendorGroupID) Then
            Condition += " AND a.VendorGroupID=" & VendorGroupID.ToString()
        End If

        If Trim(VendorGroupCode) <> "" Then
            Condition += " AND a.VendorGroupCode='" & VendorGroupCode.Replace("'", "''") & "'"
        End If

        If ShopID > 0 And IsNumeric(ShopID) Then
            Condition += " AND a.ShopID=" & ShopID.ToString()
        End If

        strSQL += Condition

        GetVendorInfo = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' The "0=0" base lets each optional filter start with AND. Passing 0 for DocumentTypeID and 2
    ''' for LangID returns every document type in language 2, sorted by name.
    ''' </summary>
    Public Function GetDocumentType(ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, Condition As String
        Condition = ""
        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition += " AND DocumentTypeID=" & DocumentTypeID.ToString()
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            Condition += " AND LangID=" & LangID.ToString()
        End If

        strSQL = "SELECT * FROM DocumentType WHERE 0=0 " & Condition & " ORDER BY DocumentTypeName"

        GetDocumentType = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' This overload adds a ShopID filter; a zero or negative value leaves that column unfiltered,
    ''' as with the other two arguments.
    ''' </summary>
    Public Function GetDocumentType(ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As System.Data.DataTable
        Dim Condition As String = ""
        Dim strSQL As String

        'Condition for Document Type
        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition += " AND DocumentTypeID=" & DocumentTypeID.ToString()
        End If

        'Condition for LangID
        If LangID > 0 And IsNumeric(LangID) Then
            Condition += " AND LangID=" & LangID.ToString()
        End If

        'Condition for ShopID
        If ShopID > 0 And IsNumeric(ShopID) Then
            Condition += " AND ShopID=" & ShopID.ToString()
        End If

        strSQL = "SELECT * FROM DocumentType WHERE 0=0 " & Condition & " ORDER BY DocumentTypeName"
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Works in two steps: it reads the document's DocumentTypeID, then loads the DocumentType rows
    ''' for it. A missing document or a NULL type leaves the ID at "0", so the second query looks
    ''' for DocumentTypeID 0.
    ''' </summary>
    Public Function GetDocumentTypeByID(ByVal DocumentID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, Condition As String
        Dim DocumentTypeID As String
        Condition = ""
        If LangID > 0 And IsNumeric(LangID) Then
            Condition += " AND LangID=" & LangID.ToString()
        End If

        Dim dtDoc As New DataTable
        dtDoc = objDB.List("SELECT DocumentTypeID FROM Document WHERE DocumentID=" & DocumentID.ToString(), objCnn)
        DocumentTypeID = "0"
        If dtDoc.Rows.Count > 0 Then
            If Not IsDBNull(dtDoc.Rows(0).Item("DocumentTypeID")) Then
                DocumentTypeID = dtDoc.Rows(0).Item("DocumentTypeID").ToString()
            End If
        End If

        strSQL = "SELECT * FROM DocumentType WHERE DocumentTypeID = " & DocumentTypeID & Condition & " ORDER BY DocumentTypeName"

        GetDocumentTypeByID = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Uses the same optional-filter pattern as GetDocumentType, with results sorted by TermHeader.
    ''' </summary>
    Public Function GetTermOfPayment(ByVal TermOfPaymentID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, Condition As String
        Condition = ""
        If TermOfPaymentID > 0 And IsNumeric(TermOfPaymentID) Then
            Condition += " AND TermOfPaymentID=" & TermOfPaymentID.ToString()
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            Condition += " AND LangID=" & LangID.ToString()
        End If

        strSQL = "SELECT * FROM TermOfPayment WHERE 0 = 0" & Condition & " ORDER BY TermHeader"

        GetTermOfPayment = objDB.List(strSQL, objCnn)
    End Function


    ''' <summary>
    ''' DocumentStatus uses -1 as "any status", so 0 is a real filter value here, unlike the other
    ''' arguments, where 0 means no filter.
    ''' </summary>
    Public Function GetDocInfo(ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal DocumentStatus As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Condition, strSQL As String
        Condition = ""
        If ShopID > 0 And IsNumeric(ShopID) Then
            Condition += " AND Document.ShopID=" & ShopID.ToString()
        End If
        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition += " AND Document.DocumentTypeID=" & DocumentTypeID.ToString()
        End If
        If DocumentID > 0 And IsNumeric(DocumentID) Then
            Condition += " AND DocumentID=" & DocumentID.ToString()
        End If
        If DocumentStatus > -1 And IsNumeric(DocumentStatus) Then
            Condition += " AND DocumentStatus=" & DocumentStatus.ToString()
        End If

        ' When DocumentTypeID is 0, 3, 5, 6 or 7, the Vendors join is left out. For every other
        ' type the inner join with Vendors drops documents whose VendorID has no matching vendor.
        If DocumentTypeID = 0 Or DocumentTypeID = 3 Or DocumentTypeID = 5 Or DocumentTypeID = 6 Or DocumentTypeID = 7 Then
            strSQL = "SELECT * FROM Document, DocumentType WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID " & Condition
        Else
            strSQL = "SELECT * FROM Document, DocumentType, Vendors WHERE Document.DocumentTypeID=DocumentType.DocumentTypeID And Document.VendorID=Vendors.VendorID " & Condition
        End If

        GetDocInfo = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Type picks one of seven query shapes; any other value sends an empty query to List. For Type
    ''' 7 the numeric arguments are reused with different meanings (see below). The other types
    ''' share the optional filters collected in Condition.
    ''' </summary>
    Public Function GetDocumentInfo(ByVal Type As Integer, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal DocDetailID As Integer, ByVal MaterialID As Integer, ByVal LangID As Integer, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Condition, strSQL, Order, DocID, Head As String
        Dim dsDoc As DataTable
        Condition = ""
        Head = ""
        If Type = 1 Then Head = "Temp"      'Case Menu List Define For Temp 

        ' Types 1, 2 and 4 default to descending detail order and the rest to ascending. Only
        ' types 1, 2, 4, 5 and 6 append Order.
        Order = " ASC"
        If Type = 1 Or Type = 4 Or Type = 2 Then
            Order = " DESC"
        End If

        dsDoc = New DataTable
        ' When the document exists in this shop with DocumentStatus 1 or 2, ascending order
        ' replaces the default. For a document not found, the default stays.
        If DocumentID > 0 Then
            dsDoc = objDB.List("SELECT DocumentStatus FROM Document WHERE DocumentID=" & DocumentID.ToString() & " AND ShopID=" & ShopID.ToString(), objCnn)
            If dsDoc.Rows.Count > 0 Then
                If dsDoc.Rows(0).Item("DocumentStatus") = 1 Or dsDoc.Rows(0).Item("DocumentStatus") = 2 Then
                    Order = " ASC"
                End If
            End If
        End If

        If StaffID > 0 And IsNumeric(StaffID) Then
            Condition += " AND b.StaffID=" & StaffID.ToString()
        End If
        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition += " AND a.DocumentTypeID=" & DocumentTypeID.ToString()
        End If
        If DocumentID > 0 And IsNumeric(DocumentID) Then
            Condition += " AND b.DocumentID=" & DocumentID.ToString()
        End If
        If ShopID > 0 And IsNumeric(ShopID) Then
            Condition += " AND b.ShopID=" & ShopID.ToString()
        End If
        If DocDetailID > 0 And IsNumeric(DocDetailID) Then
            ' Type 3 joins both DocDetailTemp b and DocDetail e, which both carry these columns,
            ' so they are qualified with b. In every other type they are left unqualified.
            Condition += " AND " & IIf(Type = 3, "b.", "") & "DocDetailID=" & DocDetailID.ToString()
        End If
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            Condition += " AND " & IIf(Type = 3, "b.", "") & "ProductID=" & MaterialID.ToString()
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            Condition += " AND a.LangID=" & LangID.ToString()
        End If

        If Type = 1 Then
            ' Type 1 lists temporary detail lines, with the material's small-unit name exposed as
            ' UnitName.
            strSQL = "SELECT *,d.UnitSmallName As UnitName " & _
                    "FROM DocumentType a, DocDetailTemp b, Materials c, UnitSmall d " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
                        "AND b.ProductID=c.MaterialID AND c.UnitSmallID=d.UnitSmallID" & Condition & _
                    " ORDER BY DocumentTypeName,DocDetailID" & Order
        ElseIf Type = 2 Then
            ' Type 2 lists saved detail lines of saved documents, with the small-unit name as
            ' UnitName.
            strSQL = "SELECT *,e.UnitSmallName As UnitName " & _
                    "FROM DocumentType a, Document b, DocDetail c, Materials d, UnitSmall e " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
                        "AND b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID " & _
                        "AND c.ProductID=d.MaterialID AND d.UnitSmallID=e.UnitSmallID" & Condition & _
                    " ORDER BY DocumentTypeName,b.DocumentID,DocDetailID" & Order
        ElseIf Type = 3 Then
            ' Type 3 pairs each temporary line with the saved detail of the same document, shop
            ' and product. The saved values come back under the Org* aliases next to the temporary
            ' ones, sorted by product.
            strSQL = "SELECT a.*,b.*,c.UnitSmallID AS OrgProductUnit,e.ProductAmount AS OrgProductAmount,e.ProductDiscount AS OrgProductDiscount," & _
                         "e.ProductTax AS OrgProductTax,e.ProductPricePerUnit AS OrgProductPricePerUnit,c.*,d.* " & _
                    "FROM DocumentType a, DocDetailTemp b, Materials c, UnitSmall d, DocDetail e " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
                        "AND b.ProductID=c.MaterialID AND c.UnitSmallID=d.UnitSmallID " & _
                        "AND b.DocumentID=e.DocumentID AND b.ShopID=e.ShopID AND b.ProductID=e.ProductID" & Condition & _
                    " ORDER BY b.ProductID"
        ElseIf Type = 4 Then
            ' Type 4 reaches units through the material's large unit and UnitRatio, so a temporary
            ' line appears once for each ratio row of that large unit. UnitName comes from the
            ' small unit of each row.
            strSQL = "SELECT *,d.UnitSmallName As UnitName " & _
                    "FROM DocumentType a, DocDetailTemp b, Materials c, UnitSmall d, UnitLarge e, UnitRatio f " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
                        "AND b.ProductID=c.MaterialID AND c.UnitLargeID=e.UnitLargeID " & _
                        "AND e.UnitLargeID=f.UnitLargeID AND f.UnitSmallID=d.UnitSmallID" & Condition & _
                    " ORDER BY DocumentTypeName,DocDetailID" & Order
        ElseIf Type = 5 Then
            ' Type 5 is the saved-document version of Type 4, with one row per ratio row and the
            ' small-unit name as UnitName.
            strSQL = "SELECT *,e.UnitSmallName As UnitName " & _
                    "FROM DocumentType a, Document b, DocDetail c, Materials d, UnitSmall e, UnitLarge f, UnitRatio g " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND b.DocumentID=c.DocumentID " & _
                        "AND c.ProductID=d.MaterialID AND d.UnitLargeID=f.UnitLargeID " & _
                        "AND f.UnitLargeID=g.UnitLargeID AND g.UnitSmallID=e.UnitSmallID" & Condition & _
                    " ORDER BY DocumentTypeName,b.DocumentID,DocDetailID" & Order
        ElseIf Type = 6 Then
            ' Type 6 joins the same way as Type 5, but UnitName is taken from the large unit
            ' instead.
            strSQL = "SELECT *,e.UnitLargeName As UnitName " & _
                    "FROM DocumentType a, Document b, DocDetail c, Materials d, UnitLarge e, UnitSmall f, UnitRatio g " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND b.DocumentID=c.DocumentID " & _
                        "AND c.ProductID=d.MaterialID AND d.UnitLargeID=e.UnitLargeID " & _
                        "AND e.UnitLargeID=g.UnitLargeID AND g.UnitSmallID=f.UnitSmallID" & Condition & _
                    " ORDER BY DocumentTypeName,b.DocumentID,DocDetailID" & Order
        ElseIf Type = 7 Then
            ' Type 7 ignores Condition and reuses the arguments: DocumentTypeID is the month,
            ' DocumentID the year and DocDetailID the ProductLevelID. Only the first Property
            ' row's YearSetting is read.
            Dim dtSet As DataTable
            dtSet = objDB.List("SELECT * FROM Property", objCnn)
            Dim year As Integer
            ' With YearSetting 2 the year is reduced by 543. For example, arguments 4, 2600 and 1
            ' filter month 4 of year 2057 at product level 1.
            If dtSet.Rows(0).Item("YearSetting") = 2 Then
                year = DocumentID - 543
            Else
                year = DocumentID
            End If
            strSQL = "SELECT * FROM DocumentType a, Document b " & _
                    "WHERE a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND b.DocumentTypeID=7 " & _
                    "AND MONTH(DocumentDate)=" & DocumentTypeID.ToString() & " AND YEAR(DocumentDate)=" & year.ToString() & _
                    " AND ProductLevelID=" & DocDetailID.ToString() & IIf(LangID > 0, " AND a.LangID=" & LangID.ToString(), "")
        Else
            ' Any unlisted Type leaves the query empty, and it is still passed to List.
            strSQL = ""
        End If

        GetDocumentInfo = objDB.List(strSQL, objCnn)
    End Function

 
End Class
