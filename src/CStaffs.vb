Imports Microsoft.VisualBasic
Imports System.Web
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Text.RegularExpressions
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

Public Class CStaffs
    ''' <summary>
    ''' Executes all SQL built in this class against the connection each caller passes in.
    ''' </summary>
    Private objDB As New CDBUtil
    ''' <summary>
    ''' Builds the insert or update statement for AddUpdateStaff from the posted form; the password
    ''' and delete methods shadow this name with a local MyDateTime.
    ''' </summary>
    Private getDB As New DBInfo

    ''' <summary>
    ''' Accepts OrderBy only if each comma-separated term is a column name, optionally
    ''' table-qualified and backticked, followed by an optional ASC or DESC.
    ''' "StaffRole.StaffRoleName DESC,StaffFirstName" passes, while an empty term or any term with
    ''' parentheses or quotes fails.
    ''' </summary>
    Private Function IsOrderByList(ByVal OrderBy As String) As Boolean
        For Each term As String In OrderBy.Split(","c)
            If Not Regex.IsMatch(term, "^\s*`?\w+`?(\.`?\w+`?)?(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lists non-deleted staff together with their role. RoleProp 1 sees all such staff. Any other
    ''' value hides StaffIDs 0 and 1 and limits results to the roles that StaffRoleAccessUser grants
    ''' to role RoleProp. A positive StaffRoleID narrows the result to that one role.
    ''' </summary>
    Public Function GetStaffs(ByVal RoleProp As Integer, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet, tmpWhere As String

        tmpWhere = ""

        sqlGet = "select * from Staffs LEFT OUTER JOIN StaffRole ON Staffs.StaffRoleID=StaffRole.StaffRoleID"

        If RoleProp = 1 Then
            ' StaffRole.Deleted is tested in WHERE, so staff whose role row is missing are dropped
            ' despite the outer join.
            tmpWhere = tmpWhere & " WHERE 0=0 AND StaffRole.Deleted=0 AND Staffs.Deleted=0"
        Else
            tmpWhere = tmpWhere & "  WHERE StaffID > 1 AND StaffRole.Deleted=0 AND Staffs.Deleted=0"
            If IsNumeric(RoleProp) Then
                Dim SQL As String = ""
                ' The second lookup keeps only role IDs that still exist in StaffRole; an empty
                ' result becomes "0" so the IN clause stays valid.
                SQL = objDB.GetDBList("SELECT StaffRoleIDAccess FROM StaffRoleAccessUser WHERE StaffRoleID=" & RoleProp.ToString, "StaffRoleIDAccess", objCnn)
                If SQL = "" Then SQL = "0"
                Dim sID As String = ""
                sID = objDB.GetDBList("SELECT StaffRoleID FROM StaffRole WHERE StaffRoleID IN (" & SQL & ")", "StaffRoleID", objCnn)
                If sID = "" Then sID = "0"
                tmpWhere = tmpWhere & " AND Staffs.StaffRoleID IN (" & sID & ")"
            End If
        End If

        If IsNumeric(StaffRoleID) And StaffRoleID > 0 Then
            ' This filter is ANDed with the access list, so asking for a role outside RoleProp's
            ' access returns no rows.
            tmpWhere = tmpWhere & " AND Staffs.StaffRoleID=" & StaffRoleID.ToString
        End If

        sqlGet = sqlGet & tmpWhere & " ORDER BY StaffRole.StaffRoleName,Staffs.StaffFirstName,Staffs.StaffLastName"

        Return objDB.List(sqlGet, objCnn)
    End Function
    ''' <summary>
    ''' Extends GetStaffs with shop and name filters and a caller-chosen order. A numeric ShopID
    ''' above 0 joins StaffShopData and keeps only staff assigned to that shop. Otherwise the
    ''' head-office or branch setting decides which staff are listed.
    ''' </summary>
    Public Function GetStaffs(ByVal RoleProp As Integer, ByVal StaffRoleID As Integer, ByVal ShopID As String, ByVal StaffFirstName As String, ByVal StaffLastName As String, ByVal OrderBy As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet, TmpWhere, strOrderBy As String
        Dim objDT As DataTable

        sqlGet = ""
        TmpWhere = ""
        strOrderBy = "StaffFirstName,StaffLastName"

        ' An OrderBy that fails IsOrderByList silently falls back to ordering by first name, then
        ' last name.
        If Trim(OrderBy) <> "" AndAlso IsOrderByList(OrderBy) Then
            strOrderBy = OrderBy
        End If

        If RoleProp = 1 Then
            TmpWhere = TmpWhere & " WHERE 0=0 AND StaffRole.Deleted=0 AND Staffs.Deleted=0"
        Else
            TmpWhere = TmpWhere & "  WHERE Staffs.StaffID > 1 AND StaffRole.Deleted=0 AND Staffs.Deleted=0"
            If IsNumeric(RoleProp) Then
                Dim SQL As String = ""
                SQL = objDB.GetDBList("SELECT StaffRoleIDAccess FROM StaffRoleAccessUser WHERE StaffRoleID=" & RoleProp.ToString, "StaffRoleIDAccess", objCnn)
                If SQL = "" Then SQL = "0"
                Dim sID As String = ""
                sID = objDB.GetDBList("SELECT StaffRoleID FROM StaffRole WHERE StaffRoleID IN (" & SQL & ")", "StaffRoleID", objCnn)
                If sID = "" Then sID = "0"
                TmpWhere = TmpWhere & " AND Staffs.StaffRoleID IN (" & sID & ")"
            End If
        End If

        If IsNumeric(StaffRoleID) And StaffRoleID > 0 Then
            TmpWhere = TmpWhere & " AND Staffs.StaffRoleID=" & StaffRoleID.ToString
        End If

        If IsNumeric(ShopID) AndAlso ShopID > 0 Then
            TmpWhere = TmpWhere & " AND c.ProductLevelID=" & ShopID.ToString
        End If

        If Trim(StaffFirstName) <> "" Then
            ' Names match anywhere in the field; quotes and backslashes are doubled, as in the
            ' other literals.
            TmpWhere = TmpWhere & " AND Staffs.StaffFirstName LIKE '%" & Replace(Replace(StaffFirstName, "\", "\\"), "'", "''") & "%'"
        End If

        If Trim(StaffLastName) <> "" Then
            TmpWhere = TmpWhere & " AND Staffs.StaffLastName LIKE '%" & Replace(Replace(StaffLastName, "\", "\\"), "'", "''") & "%'"
        End If

        If IsNumeric(ShopID) AndAlso ShopID > 0 Then
            sqlGet = "select * from Staffs LEFT OUTER JOIN StaffRole ON Staffs.StaffRoleID=StaffRole.StaffRoleID LEFT OUTER JOIN StaffShopData c ON Staffs.StaffID=c.StaffID " & TmpWhere & " Order By " & strOrderBy
        Else
            Dim strSQLCheck As String = "Select HeadOrBranch From Property"
            Dim dt As DataTable = objDB.List(strSQLCheck, objCnn)
            Dim IsBranch As Boolean
            ' A missing Property row counts as a branch; only HeadOrBranch = 1 marks head office.
            If dt.Rows.Count = 0 Then
                IsBranch = True
            ElseIf dt.Rows(0)!HeadOrBranch = 1 Then
                IsBranch = False
            Else
                IsBranch = True
            End If

            If IsBranch Then
                sqlGet = "select * from Staffs LEFT OUTER JOIN StaffRole ON Staffs.StaffRoleID=StaffRole.StaffRoleID " & TmpWhere & " Order By " & strOrderBy
            Else
                ' At head office, staff assigned to any shop are left out, except StaffIDs 1 and
                ' 2, which stay listed even when assigned. For example, staff 5 linked to shop 3
                ' is hidden.
                sqlGet = "Select * From Staffs LEFT OUTER JOIN StaffRole ON Staffs.StaffRoleID = StaffRole.StaffRoleID " & TmpWhere & " AND Staffs.StaffID NOT IN (" & _
                             "Select Distinct StaffID From StaffShopData Where StaffID NOT IN (1,2)) Order By " & strOrderBy
            End If
        End If
        objDT = objDB.List(sqlGet, objCnn)

        Return objDT

    End Function

    ''' <summary>
    ''' Returns the activated, non-deleted row whose StaffCode and StaffPassword equal the given
    ''' values exactly. An empty table means no match. The password is compared as passed, so it
    ''' must be in the same form that ChangeStaffPassword writes.
    ''' </summary>
    Public Function CheckStaff(ByVal Username As String, ByVal Password As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet As String = ""
        sqlGet = "SELECT * FROM Staffs WHERE Activated=1 AND Deleted=0 AND StaffCode='" & Replace(Replace(Username, "\", "\\"), "'", "''") & "' AND StaffPassword='" & Replace(Replace(Password, "\", "\\"), "'", "''") & "'"

        Return objDB.List(sqlGet, objCnn)
    End Function

    Public Function GetStaffInfo(ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet As String

        sqlGet = ""

        sqlGet = "select * from Staffs where StaffID=" & StaffID.ToString

        Return objDB.List(sqlGet, objCnn)
    End Function

    ''' <summary>
    ''' Type is not used; this overload returns only the first and last name.
    ''' </summary>
    Public Function GetStaffInfo(ByVal Type As Integer, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet As String

        sqlGet = ""

        sqlGet = "select StaffFirstName,StaffLastName from Staffs where StaffID=" & StaffID.ToString

        Return objDB.List(sqlGet, objCnn)
    End Function

    ''' <summary>
    ''' Adds or updates a staff member without assigning a shop.
    ''' </summary>
    Public Function AddUpdateStaff(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal objCnn As MySqlConnection) As String
        Return AddUpdateStaff(Request, ExtraSQL, 0, objCnn)
    End Function
    ''' <summary>
    ''' A posted StaffID of 0 means insert; any other value updates that StaffID. On failure the
    ''' method returns the SQL text followed by the exception instead of throwing, so callers test
    ''' for "Success".
    ''' </summary>
    Public Function AddUpdateStaff(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal addAtShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim tmpExtraSQL(1) As String
        Dim strMode As String = "Update"

        If Request.Form("StaffID") = 0 Then
            strMode = "Add"
        End If

        ' ExtraSQL(0) holds extra column names and ExtraSQL(1) their matching values. The ENCODE
        ' expression is appended to the caller's own array elements, so the array needs at least
        ' two entries.
        If Request.Form("StaffSetPassword") <> "" Then
            ExtraSQL(0) &= ",StaffPasswordPocket"
            ExtraSQL(1) &= ",encode('" + Replace(Replace(Request.Form("StaffSetPassword"), "\", "\\"), "'", "''") + "','Callenor') "
        End If

        Dim sqlExec As String = getDB.AddUpdateQuery("Staffs", "StaffID", Request, ExtraSQL, strMode, objCnn)

        Try
            objDB.sqlExecute(sqlExec, objCnn)
            If strMode = "Add" AndAlso addAtShopID > 0 Then
                ' Passing 0 makes StaffShopUpdate use the highest StaffID, which relies on the row
                ' just inserted holding it.
                StaffShopUpdate(0, addAtShopID, objCnn)
            End If
        Catch ex As Exception
            Return sqlExec & vbLf & ": " & ex.ToString
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Sets StaffPassword exactly as given and stamps UpdateDate. StrDate is concatenated unquoted,
    ''' so CurrentDateTime must return a value that is ready for SQL. Errors come back as the
    ''' exception text.
    ''' </summary>
    Public Function ChangeStaffPassword(ByVal StaffID As Integer, ByVal StaffPassword As String, ByVal objCnn As MySqlConnection) As String
        Dim sqlExec As String
        Dim getDB As New MyDateTime
        Dim StrDate As String = getDB.CurrentDateTime

        If IsNumeric(StaffID) Then
            sqlExec = "UPDATE Staffs SET StaffPassword = '" & Replace(Replace(StaffPassword, "\", "\\"), "'", "''") & "',UpdateDate=" & StrDate & " WHERE StaffID = " & StaffID.ToString
            Try
                objDB.sqlExecute(sqlExec, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
        Else
            Return "Cannot update password"
        End If

        Return "Success"
    End Function
    ''' <summary>
    ''' Works like the other overload, but also stores StaffPasswordText through MySQL ENCODE in
    ''' StaffPasswordPocket, as AddUpdateStaff does when a password is set.
    ''' </summary>
    Public Function ChangeStaffPassword(ByVal StaffID As Integer, ByVal StaffPassword As String, ByVal StaffPasswordText As String, ByVal objCnn As MySqlConnection) As String
        Dim sqlExec As String
        Dim getDB As New MyDateTime
        Dim StrDate As String = getDB.CurrentDateTime

        If IsNumeric(StaffID) Then
            sqlExec = "UPDATE Staffs SET StaffPassword = '" & Replace(Replace(StaffPassword, "\", "\\"), "'", "''") & "',StaffPasswordPocket=encode('" & Replace(Replace(StaffPasswordText, "\", "\\"), "'", "''") & "','Callenor'),UpdateDate=" & StrDate & " WHERE StaffID = " & StaffID.ToString
            Try
                objDB.sqlExecute(sqlExec, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
        Else
            Return "Cannot update password"
        End If

        Return "Success"
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table, but Deleted=1 hides it from GetStaffs and
    ''' CheckStaff.
    ''' </summary>
    Public Function DeleteStaffData(ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim sqlExec As String
        Dim getDB As New MyDateTime
        Dim StrDate As String = getDB.CurrentDateTime

        If IsNumeric(StaffID) Then
            sqlExec = "UPDATE Staffs SET Deleted=1,UpdateDate=" & StrDate & " WHERE StaffID=" & StaffID.ToString
            Try
                objDB.sqlExecute(sqlExec, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
        Else
            Return "Cannot delete"
        End If

        Return "Success"
    End Function

    ''' <summary>
    ''' Lists shop assignments. A StaffID or ShopID of 0 or less skips that filter, so passing two
    ''' zeros returns every row.
    ''' </summary>
    Public Function StaffShopData(ByVal StaffID As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim tmpWhere, sqlGet As String

        tmpWhere = ""

        If StaffID > 0 And IsNumeric(StaffID) Then
            tmpWhere = tmpWhere & " AND StaffID=" & StaffID.ToString
        End If

        If ShopID > 0 And IsNumeric(ShopID) Then
            tmpWhere = tmpWhere & " AND ProductLevelID=" & ShopID.ToString
        End If

        ' "0=0" lets each optional filter start with AND.
        sqlGet = "SELECT * FROM StaffShopData WHERE 0=0" & tmpWhere

        Return objDB.List(sqlGet, objCnn)

    End Function

    Public Function StaffShopUpdate(ByVal StaffID As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim ReturnID As Integer = StaffID
        Dim objDT As DataTable
        ' StaffID 0 targets the newest staff member by MAX(StaffID); if Staffs is empty, MaxID is
        ' DBNull and the conversion to Integer throws.
        If StaffID = 0 Then
            objDT = objDB.List("select MAX(StaffID) as MaxID from staffs", objCnn)

            ReturnID = objDT.Rows(0).Item("MaxID")
        End If

        ' Deleting first means that after the insert the staff member is linked to this shop
        ' alone.
        objDB.sqlExecute("DELETE FROM StaffShopData WHERE StaffID=" & ReturnID.ToString, objCnn)

        objDB.sqlExecute("INSERT INTO StaffShopData (StaffID,ProductLevelID) values (" & ReturnID.ToString & "," & ShopID.ToString & ")", objCnn)
        Return True
    End Function
End Class
