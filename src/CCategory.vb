Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Partial Public Class CCategory
    ''' <summary>
    ''' Shared data-access helper: every method here reads through objDB.List and writes through
    ''' objDB.sqlExecute, passing the transaction when one is open.
    ''' </summary>
    Private objDB As New CDBUtil
    ''' <summary>
    ''' Builds the generic insert or update statements for CompanyAction and AddUpdateCategory from
    ''' the posted form fields and the ExtraSQL array.
    ''' </summary>
    Private getDB As New DBInfo()
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    Private CostInfo As New CostingClass.pRoMiSeCosting.CostClass
    Private getProp As New CPreferences()
    ''' <summary>
    ''' Date bounds are in the ODBC escape form { d 'yyyy-MM-dd' }, the same literal form
    ''' AddUpdateCategory builds when it copies group start and end dates.
    ''' </summary>
    Private PriceBeginDate As String = "{ d '2000-01-01' }"
    Private PriceEndDate As String = "{ d '9999-01-01' }"
    ''' <summary>
    ''' Writes posted name, database and IP fields onto the inventoryview row whose InventoryID
    ''' equals the posted ProductLevelID. A numeric ID that is zero or negative skips the write but
    ''' still returns "Success"; a non-numeric one returns "no update". For example, ProductLevelID
    ''' "7" ends the statement with WHERE InventoryID=7.
    ''' </summary>
    Public Function UpdateInventoryView(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim strSQL As String
        If IsNumeric(Request.Form("ProductLevelID")) Then
            If Request.Form("ProductLevelID") > 0 Then
                ' Each text value is escaped and placed inside quotes, and the ID goes through
                ' CLng, so only a number reaches the WHERE clause; ProductLevelName is stored into
                ' InventoryName.
                strSQL = "update inventoryview set InventoryName='" & MySqlHelper.EscapeString(Convert.ToString(Request.Form("ProductLevelName"))) & "',DatabaseName='" & MySqlHelper.EscapeString(Convert.ToString(Request.Form("DatabaseName"))) & "',IPAddress='" & MySqlHelper.EscapeString(Convert.ToString(Request.Form("IPAddress"))) & "' WHERE InventoryID=" & CLng(Request.Form("ProductLevelID")).ToString
                objDB.sqlExecute(strSQL, objCnn)
            End If
            ' Also reached when the ID is zero or negative, so this result alone does not mean a
            ' row was written.
            Return "Success"
        Else
            Return "no update"
        End If
    End Function
    ''' <summary>
    ''' Has two modes. With DoCheck set, it ignores the form and only makes sure a CompanyProfile
    ''' row with CompanyID 1 exists, inserting a bare row when none does. Otherwise it saves the
    ''' posted company through AddUpdateQuery.
    ''' </summary>
    Public Function CompanyAction(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal DoCheck As Boolean, ByVal objCnn As MySqlConnection) As String
        Dim strSQL As String, strAction As String = "Update"
        Dim strErr(1) As String
        Dim ListTable As DataTable
        ' A posted CompanyID of 0 means a new record; any other value is treated as an update. The
        ' action only matters on the non-DoCheck branch.
        If Request.Form("CompanyID") = 0 Then
            strAction = "Add"
        End If
        If DoCheck Then
            ListTable = objDB.List("SELECT * FROM CompanyProfile WHERE CompanyID=1", objCnn)
            If ListTable.Rows.Count = 0 Then
                strSQL = "INSERT INTO CompanyProfile (CompanyID) Values (1)"
            Else
                ' An empty statement means the row already exists, and the guard below then skips
                ' execution.
                strSQL = ""
            End If
        Else
            strSQL = getDB.AddUpdateQuery("CompanyProfile", "CompanyID", Request, ExtraSQL, strAction, objCnn)
        End If
        Try
            If strSQL <> "" Then
                objDB.sqlExecute(strSQL, objCnn)
            End If
        Catch ex As Exception
            ' Failures come back as the exception text rather than being thrown, so callers must
            ' compare the result with "Success".
            Return ex.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' CompanyID 0 returns every profile sorted by name; any other value filters to that one ID.
    ''' </summary>
    Public Function GetCompanyInfo(ByVal CompanyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        If CompanyID = 0 Or Not IsNumeric(CompanyID) Then
            strSQL = "SELECT * FROM CompanyProfile ORDER BY CompanyName"
        Else
            strSQL = "SELECT * FROM CompanyProfile WHERE CompanyID=" & CompanyID.ToString & " ORDER BY CompanyName"
        End If
        Return objDB.List(strSQL, objCnn)
    End Function
    Public Function GetSaleMode(ByVal objCnn As MySqlConnection) As DataTable
        ' Only sale modes not flagged Deleted are returned, in ascending SaleModeID order.
        Dim strSQL As String = "SELECT * FROM SaleMode Where Deleted = 0 Order By SaleModeID "
        Return objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Picks one of three filters from TableID. A positive value returns the rows whose key equals
    ''' it, unordered. A value of -1 returns all non-deleted rows ordered by OrderParam. Zero or any
    ''' other negative returns non-deleted rows with key above 1; for example, TableID 0 with key
    ''' ProductLevelID yields levels 2 and up. The names and OrderParam go into the SQL text as
    ''' given, so they must be real table and column names and a valid ORDER BY list.
    ''' </summary>
    Public Function FirstLevel(ByVal TableName As String, ByVal TableKey As String, ByVal TableID As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = ""
        If IsNumeric(TableID) And TableID > 0 Then
            strSQL = "select * from " & TableName & " where deleted=0 AND " & TableKey & "=" & TableID.ToString
        ElseIf TableID = -1 Then
            strSQL = "select * from " & TableName & " where deleted=0 order by " & OrderParam
        Else
            strSQL = "select * from " & TableName & " where deleted=0 AND " & TableKey & " > 1 order by " & OrderParam
        End If
        Return objDB.List(strSQL, objCnn)

    End Function
    ''' <summary>
    ''' Joins two tables on a key column of the same name, aliased a and b, and keeps rows where
    ''' both are not deleted. OrderParam may therefore refer to a. or b. columns.
    ''' </summary>
    Public Function SecondLevel(ByVal TableName1 As String, ByVal TableName2 As String, ByVal TableKey As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = ""
        strSQL = "select * from " & TableName1 & " a," & TableName2 & " b where a.deleted=0 AND b.deleted=0 AND a." & TableKey & "=b." & TableKey & " order by " & OrderParam
        Return objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Chains three tables: a joins b on TableKey1, and b joins c on TableKey2. A row appears only
    ''' when none of the three joined records is flagged deleted.
    ''' </summary>
    Public Function ThirdLevel(ByVal TableName1 As String, ByVal TableName2 As String, ByVal TableName3 As String, ByVal TableKey1 As String, ByVal TableKey2 As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = ""
        strSQL = "select * from " & TableName1 & " a," & TableName2 & " b," & TableName3 & " c where a.deleted=0 AND b.deleted=0 AND c.deleted=0 AND a." & TableKey1 & "=b." & TableKey1 & " AND b." & TableKey2 & "=c." & TableKey2 & " order by " & OrderParam
        Return objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Saves one catalogue record through AddUpdateQuery inside a serializable transaction. For a
    ''' Products "save as", it also copies the source product's price groups and component lines
    ''' onto the new product in that same transaction.
    ''' </summary>
    Public Function AddUpdateCategory(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal TableName As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
        Dim strSQL As String
        Dim ListArray(1) As String
        Dim strInventoryCost As String = "", strProduct As String = "", strProductComponent As String = ""
        Dim strAction As String
        ' In save-as mode the action comes from ExtraSQL(1): empty means Update and anything else
        ' means Add. Otherwise a form key of 0 means Add.
        If Request.QueryString("SaveAs") = "yes" Then
            If ExtraSQL(1) = "" Then
                strAction = "Update"
            Else
                strAction = "Add"
            End If
        Else
            If Request.Form(TableKey) = 0 Then
                strAction = "Add"
            Else
                strAction = "Update"
            End If
        End If
        ' The statement is built before the transaction opens, and AddUpdateQuery receives only
        ' the connection.
        strSQL = getDB.AddUpdateQuery(TableName, TableKey, Request, ExtraSQL, strAction, objCnn)
        Dim strNewSQL As String = ""
        ' ProductID and PGroupID stay at 1 when the MAX lookups below return no numeric value.
        Dim ProductID As Integer = 1, PGroupID As Integer = 1, Counter As Integer, UpdateDate As String = DateTimeUtil.CurrentDate()
        ' Every statement below shares Trans, so the main save and all copied rows commit or roll
        ' back together.
        Dim Trans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(strSQL, objCnn, Trans)
            If Trim(strInventoryCost) <> "" Then
                objDB.sqlExecute(strInventoryCost, objCnn, Trans)
            End If
            ' The copy runs only when all three hold: the action is Add, the request is a save-as,
            ' and the table is Products.
            If strAction = "Add" And Request.QueryString("SaveAs") = "yes" And TableName = "Products" Then
                Dim tbID As Integer = 0, RangeTbl As DataTable, IDRange As DataTable, PGRangeTbl As DataTable
                ' This lookup is not passed the transaction. If no 'Products' range type exists,
                ' tbID stays 0.
                RangeTbl = objDB.List("select * from IDRangeType WHERE Description='Products'", objCnn)
                If RangeTbl.Rows.Count > 0 Then tbID = RangeTbl.Rows(0)("IDRangeTypeID")
                ' The level's IDRange row supplies MinID and MaxID. If no row matches, Rows(0)
                ' throws, and the catch rolls back the main save as well.
                IDRange = objDB.List("select * from IDRange WHERE ProductLevelID=" & CLng(Request.QueryString("ProductLevelID")).ToString & " AND IDRangeTypeID=" & tbID.ToString, objCnn, Trans)
                ' The product was inserted earlier in this transaction, so the highest ProductID
                ' inside the level's window is taken as the copy target. For example, MinID 1000
                ' and MaxID 1999 with IDs 1000 to 1042 present gives 1042.
                PGRangeTbl = objDB.List("SELECT MAX(ProductID) AS MAXID FROM Products WHERE ProductID between " & IDRange.Rows(0)("MinID").ToString & " AND " & IDRange.Rows(0)("MaxID").ToString, objCnn, Trans)
                If IsNumeric(PGRangeTbl.Rows(0)("MAXID")) Then
                    ProductID = PGRangeTbl.Rows(0)("MAXID")
                End If
                ' New group IDs start one past the global maximum; a maximum of 57 makes the first
                ' copied group 58.
                PGRangeTbl = objDB.List("SELECT MAX(PGroupID) AS MAXID FROM PComponentGroup", objCnn, Trans)
                If IsNumeric(PGRangeTbl.Rows(0)("MAXID")) Then
                    PGroupID = PGRangeTbl.Rows(0)("MAXID") + 1
                End If
                Dim usCulture As System.Globalization.CultureInfo
                usCulture = System.Globalization.CultureInfo.InvariantCulture
                ' Source groups are read for the posted ProductID, ordered by PGroupID, so that
                ' rows of the same old group sit next to each other, which firstOfGroup depends
                ' on.
                Dim PComGroupTbl As DataTable = objDB.List("select * from PComponentGroup WHERE ProductID=" & CLng(Request.Form("ProductID")).ToString & " ORDER BY PGroupID", objCnn, Trans)
                Dim d As Integer, beginDate As String, enddate As String, setgroupname As String
                For d = 0 To PComGroupTbl.Rows.Count - 1
                    Dim bd As Date
                    ' The sale-mode rows of one old group share one new PGroupID; its lines are copied once.
                    Dim firstOfGroup As Boolean = (d = 0 OrElse PComGroupTbl.Rows(d)("PGroupID") <> PComGroupTbl.Rows(d - 1)("PGroupID"))
                    ' The ID only advances when the old group changes. Old groups 10, 10, 11
                    ' become 58, 58, 59.
                    If d > 0 And firstOfGroup Then PGroupID += 1
                    ' Dates are formatted with the invariant culture so the yyyy-MM-dd literal
                    ' does not depend on server settings; DBNull becomes SQL NULL.
                    If Not IsDBNull(PComGroupTbl.Rows(d)("StartDate")) Then
                        bd = CDate(PComGroupTbl.Rows(d)("StartDate"))
                        beginDate = "{ d '" & bd.ToString("yyyy-MM-dd", usCulture) & "'}"
                    Else
                        beginDate = "NULL"
                    End If
                    If Not IsDBNull(PComGroupTbl.Rows(d)("EndDate")) Then
                        bd = CDate(PComGroupTbl.Rows(d)("EndDate"))
                        enddate = "{ d '" & bd.ToString("yyyy-MM-dd", usCulture) & "'}"
                    Else
                        enddate = "NULL"
                    End If
                    ' The set group name is escaped and quoted; a null name is written as NULL.
                    If Not IsDBNull(PComGroupTbl.Rows(d)("SetGroupName")) Then
                        setgroupname = "'" & MySqlHelper.EscapeString(Convert.ToString(PComGroupTbl.Rows(d)("SetGroupName"))) & "'"
                    Else
                        setgroupname = "NULL"
                    End If

                    ' Duplicate Price Group
                    strProduct = "INSERT INTO PComponentGroup (PGroupID,ProductID,StartDate,EndDate,AddingFromBranch,SaleMode,SetGroupNo,SetGroupName,RequireAddAmountForProduct) values (" & _
                        PGroupID.ToString & "," & ProductID.ToString & "," & beginDate & "," & enddate & "," & _
                        PComGroupTbl.Rows(d)("AddingFromBranch").ToString & "," & PComGroupTbl.Rows(d)("SaleMode").ToString & "," & PComGroupTbl.Rows(d)("SetGroupNo").ToString & "," & setgroupname & "," & PComGroupTbl.Rows(d)("RequireAddAmountForProduct").ToString & ")"
                    ' One PComponentGroup row is written per source row, so each sale-mode row of
                    ' an old group reappears under its new group ID.
                    objDB.sqlExecute(strProduct, objCnn, Trans)

                    ' Duplicate PComponent
                    strProductComponent = "INSERT INTO ProductComponent (ProductID,PGroupID,MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,DataType,AddingFromBranch,SaleMode,FlexibleProductIncludePrice,FlexibleProductPrice,Ordering) " & _
                        "SELECT " & ProductID.ToString & "," & PGroupID.ToString & ",MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,DataType,AddingFromBranch,SaleMode,FlexibleProductIncludePrice,FlexibleProductPrice,Ordering " & _
                        "FROM ProductComponent WHERE ProductID=" & CLng(Request.Form("ProductID")).ToString & " AND PGroupID=" & PComGroupTbl.Rows(d)("PGroupID").ToString
                    ' The INSERT ... SELECT copies the old group's component lines under the new
                    ' ProductID and PGroupID. It runs only on a group's first row, otherwise the
                    ' lines would be duplicated once per sale-mode row.
                    If firstOfGroup Then objDB.sqlExecute(strProductComponent, objCnn, Trans)
                    strNewSQL &= "<p>" & strProduct & "<br>" & strProductComponent
                Next
            End If
            Trans.Commit()
        Catch ex As Exception
            Trans.Rollback()
            ' After rollback, the exception text is returned together with the last component
            ' statement built, which helps locate the failing copy.
            Return ex.ToString & "<p>" & strInventoryCost & "<p>" & strProductComponent
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Soft-deletes one row by setting Deleted=1, then cascades by TableName inside one
    ''' serializable transaction. Products also get an UpdateDate stamp, their menu items removed
    ''' and shop overwrites flagged. The level, group and department branches flag everything
    ''' beneath them: ProductLevel to ProductGroup to ProductDept to Products, and MaterialGroup to
    ''' MaterialDept to Materials.
    ''' </summary>
    Public Function DelCategory(ByVal DelID As Integer, ByVal TableName As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
        Dim ListTable As New DataTable, strAction As String = ""
        Dim i As Integer, strSQL As String
        Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
        ' UpdateDate is concatenated without quotes, so the SQL relies on CurrentDateTime
        ' returning a complete SQL literal.
        Dim UpdateDate As String = DateTimeUtil.CurrentDateTime
        If IsNumeric(DelID) Then
            strSQL = "UPDATE " & TableName & " SET Deleted=1 WHERE " & TableKey & "=" & DelID.ToString
            Dim tr As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                objDB.sqlExecute(strSQL, objCnn, tr)
                If TableName = "Products" Then
                    objDB.sqlExecute("UPDATE " & TableName & " SET UpdateDate=" & UpdateDate & " WHERE " & TableKey & "=" & DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuItem WHERE ProductID=" & DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductShopOverwrite SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductID=" & DelID.ToString, objCnn, tr)
                ElseIf TableName = "MaterialGroup" Then
                    'set material group along with all material departments deleted
                    strSQL = "UPDATE MaterialDept SET Deleted=1 WHERE MaterialGroupID=" + DelID.ToString
                    objDB.sqlExecute(strSQL, objCnn, tr)
                    'set material group along with all materials deleted
                    ListTable = objDB.List("SELECT MaterialDeptID FROM MaterialDept WHERE MaterialGroupID=" + DelID.ToString, objCnn, tr)
                    strAction = ""
                    For i = 0 To ListTable.Rows.Count - 1
                        If IsNumeric(ListTable.Rows(i)("MaterialDeptID")) Then
                            strAction = strAction & "," & ListTable.Rows(i)("MaterialDeptID").ToString
                        End If
                    Next
                    ' Prefixing "0" keeps the IN list valid when nothing was found: no departments
                    ' gives IN (0), while departments 4 and 9 give IN (0,4,9).
                    strAction = "0" & strAction
                    If Trim(strAction) <> "" Then
                        strSQL = "UPDATE Materials SET Deleted=1 WHERE MaterialDeptID IN (" + strAction + ")"
                        objDB.sqlExecute(strSQL, objCnn, tr)
                    End If
                ElseIf TableName = "MaterialDept" Then
                    'set all materials of the department deleted
                    strSQL = "UPDATE Materials SET Deleted=1 WHERE MaterialDeptID=" + DelID.ToString
                    objDB.sqlExecute(strSQL, objCnn, tr)
                ElseIf TableName = "ProductLevel" Then
                    'set product group 
                    strSQL = "UPDATE ProductGroup SET Deleted=1 WHERE ProductLevelID=" + DelID.ToString
                    objDB.sqlExecute(strSQL, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductGroupOverwrite SET Deleted=1 WHERE ProductLevelID=" + DelID.ToString, objCnn, tr)

                    'set product departments
                    ListTable = objDB.List("SELECT ProductGroupID FROM ProductGroup WHERE ProductLevelID=" + DelID.ToString, objCnn, tr)
                    strAction = ""
                    For i = 0 To ListTable.Rows.Count - 1
                        If IsNumeric(ListTable.Rows(i)("ProductGroupID")) Then
                            strAction = strAction & "," & ListTable.Rows(i)("ProductGroupID").ToString
                        End If
                    Next
                    ' The same "0" prefix keeps both ProductDept and ProductDeptOverwrite updates
                    ' valid for a level with no groups.
                    strAction = "0" & strAction
                    If Trim(strAction) <> "" Then
                        strSQL = "UPDATE ProductDept SET Deleted=1 WHERE ProductGroupID IN (" + strAction + ")"
                        objDB.sqlExecute(strSQL, objCnn, tr)
                        objDB.sqlExecute("UPDATE ProductDeptOverwrite SET Deleted=1 WHERE ProductGroupID IN (" + strAction + ")", objCnn, tr)
                    End If

                    'Set products
                    ListTable = objDB.List("SELECT c.ProductDeptID FROM ProductLevel a, ProductGroup b, ProductDept c WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND a.ProductLevelID=" + DelID.ToString, objCnn, tr)
                    strAction = ""
                    For i = 0 To ListTable.Rows.Count - 1
                        If IsNumeric(ListTable.Rows(i)("ProductDeptID")) Then
                            strAction = strAction & "," & ListTable.Rows(i)("ProductDeptID").ToString
                        End If
                    Next
                    strAction = "0" & strAction
                    If Trim(strAction) <> "" Then
                        strSQL = "UPDATE Products SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID IN (" & strAction & ")"
                        objDB.sqlExecute(strSQL, objCnn, tr)
                        objDB.sqlExecute("UPDATE ProductShopOverwrite SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID IN (" & strAction & ")", objCnn, tr)
                    End If
                    ' Menu rows are removed outright, unlike catalogue rows, which stay in place
                    ' with Deleted=1.
                    objDB.sqlExecute("DELETE FROM MenuGroup WHERE ProductLevelID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuDept WHERE ProductLevelID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuItem WHERE ProductLevelID=" + DelID.ToString, objCnn, tr)
                ElseIf TableName = "ProductGroup" Then
                    'set product departments
                    strSQL = "UPDATE ProductDept SET Deleted=1 WHERE ProductGroupID=" + DelID.ToString
                    objDB.sqlExecute(strSQL, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductGroupOverwrite SET Deleted=1 WHERE ProductGroupID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductDeptOverwrite SET Deleted=1 WHERE ProductGroupID=" + DelID.ToString, objCnn, tr)
                    ListTable = objDB.List("SELECT ProductDeptID FROM ProductDept WHERE ProductGroupID=" + DelID.ToString, objCnn, tr)
                    strAction = ""
                    For i = 0 To ListTable.Rows.Count - 1
                        If IsNumeric(ListTable.Rows(i)("ProductDeptID")) Then
                            strAction = strAction & "," & ListTable.Rows(i)("ProductDeptID").ToString
                        End If
                    Next
                    strAction = "0" & strAction
                    If Trim(strAction) <> "" Then
                        strSQL = "UPDATE Products SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID IN (" + strAction + ")"
                        objDB.sqlExecute(strSQL, objCnn, tr)
                        objDB.sqlExecute("UPDATE ProductShopOverwrite SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID IN (" + strAction + ")", objCnn, tr)
                    End If
                    ' Menu rows are matched by MenuGroupID equal to the deleted ProductGroupID.
                    objDB.sqlExecute("DELETE FROM MenuGroup WHERE MenuGroupID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuDept WHERE MenuGroupID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuItem WHERE MenuGroupID=" + DelID.ToString, objCnn, tr)
                ElseIf TableName = "ProductDept" Then
                    'set products
                    strSQL = "UPDATE Products SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID=" + DelID.ToString
                    objDB.sqlExecute(strSQL, objCnn, tr)
                    ' Menu rows are matched by MenuDeptID equal to the deleted ProductDeptID.
                    objDB.sqlExecute("DELETE FROM MenuDept WHERE MenuDeptID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("DELETE FROM MenuItem WHERE MenuDeptID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductDeptOverwrite SET Deleted=1 WHERE ProductDeptID=" + DelID.ToString, objCnn, tr)
                    objDB.sqlExecute("UPDATE ProductShopOverwrite SET Deleted=1,UpdateDate=" & UpdateDate & " WHERE ProductDeptID=" + DelID.ToString, objCnn, tr)
                End If
                ' Any exception in a branch rolls back every step of the cascade. The returned
                ' text then shows the last value of strSQL, which is the most recent statement
                ' assigned to it rather than necessarily the one that failed.
                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                Return ex.ToString & "<P>" & strSQL
            End Try
            Return "Success"
        Else
            Return "Cannot delete"
        End If
    End Function
    ''' <summary>
    ''' Reads one program property value: 0 when no row exists, otherwise the stored PropertyValue
    ''' converted by CInt, which throws on a non-numeric or null value.
    ''' </summary>
    Public Function IsDisplayShopByMasterShop(ByVal objCnn As MySqlConnection) As Integer
        Dim strSQL As String = "Select PropertyValue From ProgramPropertyValue Where ProgramTypeid = 2 AND PropertyID = 20"
        Dim ListTable As DataTable
        ListTable = objDB.List(strSQL, objCnn)
        If (ListTable.Rows.Count = 0) Then
            Return 0
        Else
            Return CInt(ListTable.Rows(0)("PropertyValue"))
        End If
    End Function
End Class
