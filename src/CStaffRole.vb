' Manages staff roles and their permission links in a MySQL database, building each SQL statement
' as text and sending it through the shared objDB helper. Many write operations come in pairs: one
' overload runs inside a caller's transaction and leaves the commit to the caller, while the other
' runs without a transaction or opens and commits its own. The public Add and Update methods drive
' the protected helpers inside one transaction. Several helpers store their arguments in the
' StaffRoleID and StaffRoleName properties, so later calls on the same instance read values left
' by earlier ones. Role ID 1 gets special treatment in many queries: it sees every role and
' permission, while other roles are limited or exclude it.
Imports MySql.Data.MySqlClient
Imports System
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Public Class CStaffRole
    ''' <summary>
    ''' Holds the role ID last set by any helper; the transaction overload of AddStaffRole inserts
    ''' whatever value is here, so Add must set it first.
    ''' </summary>
    Private m_StaffRoleID As Integer
    Private m_StaffRoleName As String
    ''' <summary>
    ''' Supplies the timestamp that DelStaffRole writes into Staffs.UpdateDate.
    ''' </summary>
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    ''' <summary>
    ''' Every query and statement goes through this helper, and callers' connections and
    ''' transactions are passed to it unchanged.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Public Property StaffRoleID() As Integer
        Get
            Return m_StaffRoleID
        End Get
        Set(ByVal Value As Integer)
            m_StaffRoleID = Value
        End Set
    End Property

    Public Property StaffRoleName() As String
        Get
            Return m_StaffRoleName
        End Get
        Set(ByVal Value As String)
            m_StaffRoleName = Value
        End Set
    End Property

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal by doubling backslashes and single quotes, so
    ''' Chef's becomes Chef''s. Nothing becomes an empty literal.
    ''' </summary>
    Private Function EscapeText(ByVal Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        Return Value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Accepts only a comma-separated list of column names, which may be dotted, each optionally
    ''' followed by ASC or DESC, in any letter case. "a.StaffCode DESC, StaffRoleName" passes, while
    ''' "Name DESC LIMIT 1" or anything with quotes, parentheses or semicolons fails, and callers
    ''' then use their default sort.
    ''' </summary>
    Private Function IsOrderByList(ByVal Value As String) As Boolean
        If Value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(Value, "^\s*[A-Za-z_][\w.]*(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][\w.]*(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Scans the first column of every row for the largest value. Result starts at 0, so an empty
    ''' table gives 0 and values below 1 never win; rows holding 3, 7 and 5 give 7. The comparison
    ''' converts each cell late-bound, so the first column must hold numbers.
    ''' </summary>
    Private Function FindMaxID(ByVal dtTable As DataTable) As Integer
        Dim i, Result As Integer
        For i = 0 To dtTable.Rows.Count - 1
            If Result < dtTable.Rows(i).Item(0) Then
                Result = dtTable.Rows(i).Item(0)
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Next ID is the largest first-column value plus 1, e.g. 8 after 7, or 1 for an empty table,
    ''' so the ID must be the first column returned by select *. Opens its own connection and closes
    ''' it afterwards, so the read is outside any caller transaction.
    ''' </summary>
    Private Function GetInitialID(ByVal TableName As String) As Integer
        Dim cnn As New MySqlConnection
        Dim MyID As Integer
        cnn = objDB.EstablishConnection
        MyID = FindMaxID(objDB.List("select * from " & TableName, cnn)) + 1
        objDB.CloseConnection(cnn)
        Return MyID
    End Function

    ''' <summary>
    ''' Same calculation on the caller's open connection, which stays open; Add calls it before
    ''' starting its transaction.
    ''' </summary>
    Private Function GetInitialID(ByVal TableName As String, ByVal cnn As MySqlConnection) As Integer
        Dim MyID As Integer
        MyID = FindMaxID(objDB.List("select * from " & TableName, cnn)) + 1
        Return MyID
    End Function

    ''' <summary>
    ''' Inserts one role-permission link outside any transaction. The item ID arrives as text, and
    ''' Integer.Parse throws on anything non-numeric such as "12a" before any SQL is sent.
    ''' </summary>
    Protected Function AddStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal mn_PermissionItemID As String, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "INSERT INTO StaffPermission(StaffRoleID,PermissionItemID) VALUES(" & StaffRoleID.ToString & "," & Integer.Parse(mn_PermissionItemID).ToString & ")"
        Return objDB.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Same insert inside the caller's transaction, which the caller must commit or roll back.
    ''' </summary>
    Protected Function AddStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal mn_PermissionItemID As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "INSERT INTO StaffPermission(StaffRoleID,PermissionItemID) VALUES(" & StaffRoleID.ToString & "," & Integer.Parse(mn_PermissionItemID).ToString & ")"
        Return objDB.sqlExecute(sSQL, objCnn, objTrx)
    End Function

    ''' <summary>
    ''' Replaces all of a role's permissions with the comma-separated IDs in ls_PermissionItemID,
    ''' inside a transaction it opens and commits itself, so objCnn must not already have one open.
    ''' Tokens that are not integers are skipped: "4,,x,9" inserts 4 and 9, and an empty string only
    ''' clears the role's permissions.
    ''' </summary>
    Protected Function UpdateStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal ls_PermissionItemID As String, ByVal objCnn As MySqlConnection) As String
        Dim arr_PermissionItemID As String()
        Dim sSQL As String
        Dim trsPermission As MySqlTransaction
        arr_PermissionItemID = ls_PermissionItemID.Split(",")
        ' Begun before the delete so that the delete and the inserts commit together.
        trsPermission = objCnn.BeginTransaction
        StaffRoleID = mn_StaffRoleID
        DeleteStaffPermission(StaffRoleID, objCnn, trsPermission)
        StaffRoleID = mn_StaffRoleID
        Dim i, n_PermissionItemID As Integer
        For i = 0 To arr_PermissionItemID.Length - 1
            If Integer.TryParse(arr_PermissionItemID(i), n_PermissionItemID) Then
                sSQL = "INSERT INTO StaffPermission(StaffRoleID,PermissionItemID) VALUES(" & StaffRoleID.ToString & "," & n_PermissionItemID.ToString & ")"
                objDB.sqlExecute(sSQL, objCnn, trsPermission)
            End If
        Next

        ' There is no Try here: if a statement throws, control leaves before Commit, and this
        ' method neither commits nor rolls back the transaction.
        trsPermission.Commit()

        Return "Success"

    End Function

    ''' <summary>
    ''' Same replace-all logic inside the caller's transaction, used by Update and Add, which commit
    ''' or roll back the whole set. A Nothing list throws at Split.
    ''' </summary>
    Protected Function UpdateStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal ls_PermissionItemID As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim arr_PermissionItemID As String()
        Dim sSQL As String

        StaffRoleID = mn_StaffRoleID
        arr_PermissionItemID = ls_PermissionItemID.Split(",")

        StaffRoleID = mn_StaffRoleID
        ' Deleting first means that calling this twice with "2,5" still leaves exactly the links 2
        ' and 5.
        DeleteStaffPermission(StaffRoleID, objCnn, objTrx)

        Dim i, n_PermissionItemID As Integer
        For i = 0 To arr_PermissionItemID.Length - 1
            If Integer.TryParse(arr_PermissionItemID(i), n_PermissionItemID) Then
                sSQL = "INSERT INTO StaffPermission(StaffRoleID,PermissionItemID) VALUES(" & StaffRoleID.ToString & "," & n_PermissionItemID.ToString & ")"
                objDB.sqlExecute(sSQL, objCnn, objTrx)
            End If
        Next

        Return "Success"

    End Function

    ''' <summary>
    ''' Removes every permission link of the role without a transaction and returns "Success"
    ''' whatever the statement did.
    ''' </summary>
    Protected Function DeleteStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "DELETE FROM StaffPermission WHERE StaffRoleID = " & StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn)
        Return "Success"
    End Function

    ''' <summary>
    ''' Transactional variant, called by UpdateStaffPermission and DeleteStaffRole so the link
    ''' removal shares their commit.
    ''' </summary>
    Protected Function DeleteStaffPermission(ByVal mn_StaffRoleID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "DELETE FROM StaffPermission WHERE StaffRoleID = " & StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn, objTrx)
        Return "Success"
    End Function

    ''' <summary>
    ''' Creates a role with a fresh ID read over a separate connection, then inserts on objCnn
    ''' outside any transaction. The new ID stays in StaffRoleID for the caller to read.
    ''' </summary>
    Protected Function AddStaffRole(ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection) As String
        StaffRoleID = GetInitialID("StaffRole")
        StaffRoleName = mn_StaffRoleName
        Dim sSQL As String

        sSQL = "INSERT INTO StaffRole(StaffRoleID,StaffRoleName) VALUES(" & StaffRoleID.ToString & ",'" & EscapeText(StaffRoleName) & "')"
        objDB.sqlExecute(sSQL, objCnn)

        Return "Success"

    End Function

    ''' <summary>
    ''' Computes no ID: it inserts whatever StaffRoleID currently holds, so the caller must set it
    ''' first, as Add does through GetInitialID.
    ''' </summary>
    Protected Function AddStaffRole(ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        StaffRoleName = mn_StaffRoleName
        Dim sSQL As String
        sSQL = "INSERT INTO StaffRole(StaffRoleID,StaffRoleName) VALUES(" & StaffRoleID.ToString & ",'" & EscapeText(StaffRoleName) & "')"
        objDB.sqlExecute(sSQL, objCnn, objTrx)
        Return "Success"
    End Function


    ''' <summary>
    ''' Renames a role outside any transaction and returns the executed UPDATE text instead of a
    ''' status word.
    ''' </summary>
    Protected Function UpdateStaffRole(ByVal mn_StaffRoleID As Integer, ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "UPDATE StaffRole SET StaffRole.StaffRoleName = '" & EscapeText(mn_StaffRoleName) & "' WHERE StaffRoleID = " & mn_StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn)
        Return sSQL
    End Function

    ''' <summary>
    ''' Soft-deletes a role by marking the role and all its staff Deleted=1 and stamping the staff
    ''' rows' UpdateDate; permission links stay in place. The two statements run separately without
    ''' a transaction, and "Success" is returned regardless.
    ''' </summary>
    Public Function DelStaffRole(ByVal mn_StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim ssql_Role As String
        Dim ssql_Staff As String
        Dim ls_CurrentDatetime As String = DateTimeUtil.CurrentDateTime

        ssql_Role = "UPDATE StaffRole SET StaffRole.Deleted = 1 WHERE StaffRoleID = " & mn_StaffRoleID.ToString
        ' The timestamp is concatenated without quotes, so its text must already be a valid SQL
        ' expression.
        ssql_Staff = "UPDATE Staffs SET Staffs.Deleted = 1, UpdateDate = " & ls_CurrentDatetime & " WHERE StaffRoleID = " & mn_StaffRoleID.ToString

        objDB.sqlExecute(ssql_Role, objCnn)
        objDB.sqlExecute(ssql_Staff, objCnn)
        Return "Success"
    End Function

    ''' <summary>
    ''' Transaction variant used by Update, whose result on success is the SQL text returned here.
    ''' </summary>
    Protected Function UpdateStaffRole(ByVal mn_StaffRoleID As Integer, ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID
        sSQL = "UPDATE StaffRole SET StaffRole.StaffRoleName = '" & EscapeText(mn_StaffRoleName) & "' WHERE StaffRoleID = " & mn_StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn, objTrx)
        Return sSQL
    End Function

    ''' <summary>
    ''' Hard-deletes the role row and its permission links in one transaction opened and committed
    ''' here; unlike DelStaffRole, it leaves Staffs rows untouched.
    ''' </summary>
    Protected Function DeleteStaffRole(ByVal mn_StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID

        Dim trsRole As MySqlTransaction
        trsRole = objCnn.BeginTransaction

        sSQL = "DELETE FROM StaffRole WHERE StaffRoleID = " & StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn, trsRole)

        DeleteStaffPermission(StaffRoleID, objCnn, trsRole)

        trsRole.Commit()
        Return "Success"

    End Function

    ''' <summary>
    ''' Same hard delete inside the caller's transaction.
    ''' </summary>
    Protected Function DeleteStaffRole(ByVal mn_StaffRoleID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim sSQL As String
        StaffRoleID = mn_StaffRoleID

        sSQL = "DELETE FROM StaffRole WHERE StaffRoleID = " & StaffRoleID.ToString
        objDB.sqlExecute(sSQL, objCnn, objTrx)
        DeleteStaffPermission(StaffRoleID, objCnn, objTrx)

        Return "Success"
    End Function

    ''' <summary>
    ''' Deletes by name, looking up the ID first because StaffPermission is keyed by ID. The lookup
    ''' throws when no role has this name. When several roles share the name, all of them are
    ''' deleted, but only the first one's permissions are removed.
    ''' </summary>
    Protected Function DeleteStaffRole(ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        Dim dtbTemp As New DataTable

        StaffRoleName = mn_StaffRoleName
        dtbTemp = objDB.List("SELECT StaffRoleID FROM StaffRole WHERE StaffRoleName = '" & EscapeText(StaffRoleName) & "'", objCnn)
        ' Read before the delete so the ID is known while the row still exists.
        StaffRoleID = dtbTemp.Rows(0).Item(0)

        Dim trsRole As MySqlTransaction
        trsRole = objCnn.BeginTransaction

        sSQL = "DELETE FROM StaffRole WHERE StaffRoleName = '" & EscapeText(StaffRoleName) & "'"
        objDB.sqlExecute(sSQL, objCnn, trsRole)
        DeleteStaffPermission(StaffRoleID, objCnn, trsRole)

        trsRole.Commit()
        Return "Success"

    End Function

    ''' <summary>
    ''' Same name-based delete inside the caller's transaction; returns DeleteStaffPermission's
    ''' status.
    ''' </summary>
    Protected Function DeleteStaffRole(ByVal mn_StaffRoleName As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim sSQL As String
        Dim dtbTemp As New DataTable

        StaffRoleName = mn_StaffRoleName
        dtbTemp = objDB.List("SELECT StaffRoleID FROM StaffRole WHERE StaffRoleName = '" & EscapeText(StaffRoleName) & "'", objCnn)
        StaffRoleID = dtbTemp.Rows(0).Item(0)

        sSQL = "DELETE FROM StaffRole WHERE StaffRoleName = '" & EscapeText(StaffRoleName) & "'"
        objDB.sqlExecute(sSQL, objCnn, objTrx)

        Return DeleteStaffPermission(StaffRoleID, objCnn, objTrx)

    End Function

    ''' <summary>
    ''' Lists non-deleted roles sorted by name. A caller whose role is 1 sees every role; any other
    ''' caller sees only roles above 1.
    ''' </summary>
    Public Function GetStaffRole(ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        If StaffRoleID = 1 Then 'Admin
            sSQL = "SELECT * FROM StaffRole WHERE Deleted=0 ORDER BY StaffRoleName"
        Else
            sSQL = "SELECT * FROM StaffRole Where Deleted=0 AND StaffRoleID > 1 ORDER BY StaffRoleName"
        End If


        Return objDB.List(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' Counts non-deleted staff per non-deleted role, and the inner join to Staffs drops roles with
    ''' no such staff. StaffRoleID 0 hides roles up to 1, and any other value shows them all.
    ''' Activated 0 or 1 filters staff by that flag, while any other value, e.g. -1, counts all
    ''' staff.
    ''' </summary>
    Public Function GetStaffRole(ByVal StaffRoleID As Integer, ByVal Activated As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String
        Dim sSQls As String = ""

        If StaffRoleID = 0 Then
            sSQls = sSQls & " AND a.StaffRoleID > 1"
        End If
        If Activated = 0 Or Activated = 1 Then
            sSQls = sSQls & " AND b.Activated=" & Activated.ToString
        End If

        sSQL = "SELECT count(*),a.StaffRoleID,a.StaffRoleName FROM StaffRole a, Staffs b Where a.StaffRoleID=b.StaffRoleID AND a.Deleted=0 AND b.Deleted=0 " & sSQls & " GROUP BY a.StaffRoleID,a.StaffRoleName ORDER BY StaffRoleName"

        Return objDB.List(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' Returns the roles a given role may manage: role 1 sees all of them, and other roles see only
    ''' the IDs listed for them in StaffRoleAccessUser.
    ''' </summary>
    Public Function GetAccessStaffRole(ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        If StaffRoleID = 1 Then 'Admin
            sSQL = "SELECT * FROM StaffRole WHERE Deleted=0 ORDER BY StaffRoleName"
        Else
            Dim strStaffRoleID As String = ""
            ' The text returned here goes straight inside IN (...), so it serves as a
            ' comma-separated ID list.
            strStaffRoleID = objDB.GetDBList("SELECT StaffRoleIDAccess FROM StaffRoleAccessUser WHERE StaffRoleID=" & StaffRoleID.ToString, "StaffRoleIDAccess", objCnn)
            ' An empty list becomes "0" because IN () is not valid MySQL syntax, and IN (0) keeps
            ' the query valid.
            If strStaffRoleID = "" Then strStaffRoleID = "0"
            sSQL = "SELECT * FROM StaffRole WHERE Deleted=0 AND StaffRoleID IN (" & strStaffRoleID & ") ORDER BY StaffRoleName"
        End If


        Return objDB.List(sSQL, objCnn)
    End Function


    ''' <summary>
    ''' True when the role has a StaffPermission link to an item whose PermissionItemParam equals
    ''' PermissionName; the whole rows are fetched only to count them.
    ''' </summary>
    Public Function GetStaffPermission(ByVal StaffRoleID As Integer, ByVal PermissionName As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim dtbTemp As DataTable
        dtbTemp = objDB.List("SELECT * FROM StaffPermission,PermissionItem Where StaffPermission.PermissionItemID=PermissionItem.PermissionItemID AND StaffPermission.StaffRoleID=" & StaffRoleID.ToString & " AND PermissionItemParam='" & EscapeText(PermissionName) & "'", objCnn)
        If dtbTemp.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Joins the role with its StaffRoleAccessUser rows, one row per accessible role ID; a role
    ''' with no access rows returns an empty table.
    ''' </summary>
    Public Function GetStaffAccessUser(ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Return objDB.List("SELECT * FROM StaffRole,StaffRoleAccessUser Where StaffRole.StaffRoleID=StaffRoleAccessUser.StaffRoleID AND StaffRole.StaffRoleID=" & StaffRoleID.ToString, objCnn)
    End Function

    ''' <summary>
    ''' Rewrites the list of roles that StaffRoleID may manage, then adds to role 1's list every
    ''' role it lacks. Only roles above 1 are changed; for 1 or below nothing runs and an empty
    ''' string is returned. On success it returns the last SQL text, and on failure it rolls back
    ''' and returns the exception text.
    ''' </summary>
    Public Function UpdateAccessUser(ByVal StaffRoleID As Integer, ByVal StaffRoleList As String, ByVal objCnn As MySqlConnection) As String


        Dim listStaffRole() As String
        Dim strStaffRoleAdmin As String

        ' Role 1's current list is read before the transaction and feeds the NOT IN filter later,
        ' so rows added for role 1 skip the IDs it already has.
        strStaffRoleAdmin = objDB.GetDBList("SELECT StaffRoleIDAccess FROM StaffRoleAccessUser WHERE StaffRoleID=1", "StaffRoleIDAccess", objCnn)

        Dim sSQL As String = ""
        Dim trs As MySqlTransaction
        Dim i As Integer

        ' A blank or Nothing list (Trim turns Nothing into "") takes the ElseIf branch, which only
        ' clears this role's access rows.
        If Trim(StaffRoleList) <> "" And StaffRoleID > 1 Then

            listStaffRole = StaffRoleList.Split(",")
            If IsNumeric(StaffRoleID) Then
                trs = objCnn.BeginTransaction
                Try
                    sSQL = "DELETE FROM StaffRoleAccessUser WHERE StaffRoleID = " & StaffRoleID.ToString

                    objDB.sqlExecute(sSQL, objCnn, trs)

                    If listStaffRole.Length > 0 Then
                        Dim n_StaffRoleIDAccess As Integer
                        For i = 0 To listStaffRole.Length - 1
                            ' Non-integer tokens are skipped; "2, 4" still yields 2 and 4 because
                            ' Integer.TryParse allows leading and trailing spaces.
                            If Integer.TryParse(listStaffRole(i), n_StaffRoleIDAccess) Then
                                sSQL = "INSERT INTO StaffRoleAccessUser(StaffRoleID,StaffRoleIDAccess) VALUES(" & StaffRoleID.ToString & "," & n_StaffRoleIDAccess.ToString & ")"
                                objDB.sqlExecute(sSQL, objCnn, trs)
                            End If
                        Next
                    End If

                    ' Adds role 1 access to every role missing from its list: with the list 2,3
                    ' and roles 1 to 5, it inserts 1, 4 and 5.
                    sSQL = "INSERT INTO StaffRoleAccessUser (StaffRoleID,StaffRoleIDAccess) " & _
                                                    "SELECT 1,StaffRoleID FROM StaffRole WHERE StaffRoleID NOT IN (" & strStaffRoleAdmin & ")"
                    objDB.sqlExecute(sSQL, objCnn, trs)
                    trs.Commit()

                Catch ex As Exception
                    trs.Rollback()
                    Return ex.ToString
                End Try
            Else
                Return "False"
            End If

        ElseIf StaffRoleID > 1 Then
            trs = objCnn.BeginTransaction
            Try
                sSQL = "DELETE FROM StaffRoleAccessUser WHERE StaffRoleID = " & StaffRoleID.ToString
                objDB.sqlExecute(sSQL, objCnn, trs)

                ' Same addition to role 1's list after this role's list is cleared.
                sSQL = "INSERT INTO StaffRoleAccessUser (StaffRoleID,StaffRoleIDAccess) " & _
                                                    "SELECT 1,StaffRoleID FROM StaffRole WHERE StaffRoleID NOT IN (" & strStaffRoleAdmin & ")"
                objDB.sqlExecute(sSQL, objCnn, trs)
                trs.Commit()

            Catch ex As Exception
                trs.Rollback()
                Return ex.ToString
            End Try
        End If

        Return sSQL
    End Function

    ''' <summary>
    ''' Lists every live permission item with its group and its names in one language, ordered by
    ''' group order and then item order.
    ''' </summary>
    Public Function GetAllPermissionItem(ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return objDB.List("SELECT * FROM PermissionItem a,PermissionGroup b, PermissionItemName c, PermissionGroupName d where a.Deleted=0 AND b.Deleted=0 AND a.PermissionGroupID = b.PermissionGroupID AND a.PermissionItemID=c.PermissionItemID AND b.PermissionGroupID=d.PermissionGroupID AND c.LangID=d.LangID AND c.LangID=" & LangID.ToString & " Order by b.PermissionGroupOrder, a.PermissionItemOrder", objCnn)
    End Function

    ''' <summary>
    ''' Roles 1 and below get the full list; other roles get only the items they hold in
    ''' StaffPermission.
    ''' </summary>
    Public Function GetAllPermissionItem(ByVal StaffRoleID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strPermissionItemID As String
        If StaffRoleID > 1 Then
            Dim sSQL As String
            Dim dtbTemp As New DataTable
            Dim i As Integer

            strPermissionItemID = ""
            dtbTemp = objDB.List("SELECT PermissionItemID FROM StaffPermission WHERE StaffRoleID=" & StaffRoleID.ToString, objCnn)
            For i = 0 To dtbTemp.Rows.Count - 1
                ' Builds text like ",3,5". The leading comma is dropped below to give "3,5", and
                ' no rows gives "0" so that IN stays valid.
                strPermissionItemID = strPermissionItemID & "," & dtbTemp.Rows(i).Item("PermissionItemID").ToString
            Next
            If Trim(strPermissionItemID) = "," Or Trim(strPermissionItemID) = "" Then
                strPermissionItemID = "0"
            Else
                strPermissionItemID = Right(strPermissionItemID, Len(strPermissionItemID) - 1)
            End If
            sSQL = "SELECT * FROM PermissionItem a,PermissionGroup b, PermissionItemName c, PermissionGroupName d where a.Deleted=0 AND b.Deleted=0 AND a.PermissionGroupID = b.PermissionGroupID AND a.PermissionItemID=c.PermissionItemID AND b.PermissionGroupID=d.PermissionGroupID AND c.LangID=d.LangID AND a.PermissionItemID IN (" & strPermissionItemID & ") AND c.LangID=" & LangID.ToString & " Order by b.PermissionGroupOrder, a.PermissionItemOrder"
            Return objDB.List(sSQL, objCnn)
        Else
            Return objDB.List("SELECT * FROM PermissionItem a,PermissionGroup b, PermissionItemName c, PermissionGroupName d where a.Deleted=0 AND b.Deleted=0 AND a.PermissionGroupID = b.PermissionGroupID AND a.PermissionItemID=c.PermissionItemID AND b.PermissionGroupID=d.PermissionGroupID AND c.LangID=d.LangID AND c.LangID=" & LangID.ToString & " Order by b.PermissionGroupOrder, a.PermissionItemOrder", objCnn)
        End If

    End Function

    ''' <summary>
    ''' Returns one row per permission link of the role. Because of the left join, a role with no
    ''' links still comes back once with empty permission columns, and a deleted or unknown role
    ''' returns no rows.
    ''' </summary>
    Public Function GetStaffRoleInfo(ByVal m_StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM StaffRole left outer join StaffPermission ON (StaffRole.StaffRoleID = StaffPermission.StaffRoleID) WHERE StaffRole.Deleted=0 AND (StaffRole.StaffRoleID = " & m_StaffRoleID.ToString & ")"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns role-related rows in one of several shapes chosen by Type, all excluding deleted
    ''' roles. A filter ID below 0 is left out, so -1 means all, while 0 filters on ID 0.
    ''' OrderByParam must pass IsOrderByList, or the rows are sorted by StaffRoleName.
    ''' </summary>
    Public Function GetRoleInfo(ByVal Type As Integer, ByVal StaffRoleID As Integer, ByVal StaffID As Integer, ByVal StaffShopID As Integer, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim sSQL As String
        Dim sSQLs As String = ""
        ' Casts StaffCode to a number so codes sort numerically, 2 before 10. Only Type 1 selects
        ' it, as CodeOrder, which callers can then name in OrderByParam.
        Dim strSort As String = "CAST(StaffCode AS UNSIGNED INTEGER) AS CodeOrder"
        If Trim(OrderByParam) = "" OrElse Not IsOrderByList(OrderByParam) Then
            OrderByParam = "StaffRoleName"
        End If
        If IsNumeric(StaffRoleID) And StaffRoleID >= 0 Then
            sSQLs = sSQLs & " AND b.StaffRoleID=" & StaffRoleID.ToString
        End If
        If IsNumeric(StaffID) And StaffID >= 0 Then
            sSQLs = sSQLs & " AND a.StaffID=" & StaffID.ToString
        End If
        If IsNumeric(StaffShopID) And StaffShopID >= 0 Then
            sSQLs = sSQLs & " AND c.StaffShopID=" & StaffShopID.ToString
        End If

        ' Type 1 returns staff joined to their role, excluding roles 1 and below.
        If Type = 1 Then
            sSQL = "SELECT " & strSort & ",a.*,b.* FROM Staffs a LEFT OUTER JOIN StaffRole b ON a.StaffRoleID=b.StaffRoleID WHERE a.Deleted=0 AND b.Deleted=0 AND b.StaffRoleID>1" & sSQLs & " ORDER BY " & OrderByParam
        ElseIf Type = 2 Then        'list all staff
            ' Each role appears with its shop properties and product level, or with empty columns
            ' when it has none.
            sSQL = "SELECT * FROM StaffRole b LEFT OUTER JOIN StaffRoleProp c ON b.StaffRoleID=c.StaffRoleID LEFT OUTER JOIN ProductLevel d ON c.StaffShopID=d.ProductLevelID WHERE b.Deleted=0" & sSQLs & " ORDER BY " & OrderByParam
        ElseIf Type = 3 Then        'list all staffroleprop with inner join --> for export
            sSQL = "SELECT * FROM StaffRole b, StaffRoleProp c, ProductLevel d WHERE b.StaffRoleID=c.StaffRoleID AND c.StaffShopID=d.ProductLevelID AND b.Deleted=0" & sSQLs & " ORDER BY " & OrderByParam
        ElseIf Type = 4 Then
            ' Type 4 returns only roles above 1.
            sSQL = "SELECT * FROM StaffRole b WHERE b.Deleted=0 AND StaffRoleID > 1" & sSQLs & " ORDER BY " & OrderByParam
        Else
            ' Used for any Type other than 1 to 4.
            sSQL = "SELECT * FROM StaffRole b WHERE b.Deleted=0" & sSQLs & " ORDER BY " & OrderByParam
        End If

        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists live product levels that StaffRoleProp does not yet link as shops, for picking new
    ''' ones. With both IDs below 0 it excludes levels linked to any role; with a role ID it
    ''' excludes only that role's.
    ''' </summary>
    Public Function GetShopInfo(ByVal StaffRoleID As Integer, ByVal StaffShopID As Integer, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQLs As String = ""

        If Trim(OrderByParam) = "" OrElse Not IsOrderByList(OrderByParam) Then
            OrderByParam = "ProductLevelOrder"
        End If

        If IsNumeric(StaffRoleID) And StaffRoleID >= 0 Then
            sSQLs = sSQLs & " AND StaffRoleID=" & StaffRoleID.ToString
        End If
        If IsNumeric(StaffShopID) And StaffShopID >= 0 Then
            sSQLs = sSQLs & " AND StaffShopID=" & StaffShopID.ToString
        End If

        Dim strStaffShopID As String = ""
        Dim sSQL As String
        Dim dtbTemp As New DataTable
        Dim i As Integer

        ' WHERE 0=0 lets every optional filter start with AND.
        dtbTemp = objDB.List("SELECT StaffShopID FROM StaffRoleProp WHERE 0=0" & sSQLs, objCnn)
        For i = 0 To dtbTemp.Rows.Count - 1
            strStaffShopID = strStaffShopID & "," & dtbTemp.Rows(i).Item("StaffShopID").ToString
        Next
        If Trim(strStaffShopID) = "," Or Trim(strStaffShopID) = "" Then
            strStaffShopID = "0"
        Else
            ' Drops the leading comma, so ",4,7" becomes "4,7".
            strStaffShopID = Right(strStaffShopID, Len(strStaffShopID) - 1)
        End If

        sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID NOT IN (" & strStaffShopID & ") ORDER BY " & OrderByParam

        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Replaces the permissions and renames the role in one transaction. It returns the UPDATE text
    ''' on success or the exception text after rollback, so callers must inspect the string instead
    ''' of catching an exception.
    ''' </summary>
    Public Function Update(ByVal mn_StaffRoleID As Integer, ByVal mn_StaffRoleName As String, ByVal ls_PermissionItemID As String, ByVal objCnn As MySqlConnection) As String
        Dim objTrx As MySqlTransaction = objCnn.BeginTransaction
        Dim sSQL As String

        Try
            ' Permissions are written first, and a failed rename rolls them back too.
            UpdateStaffPermission(mn_StaffRoleID, ls_PermissionItemID, objCnn, objTrx)
            sSQL = UpdateStaffRole(mn_StaffRoleID, mn_StaffRoleName, objCnn, objTrx)
            objTrx.Commit()
            Return sSQL
        Catch ex As Exception
            objTrx.Rollback()
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Creates a role and its permissions. Unlike Update, errors are rethrown as a new Exception
    ''' carrying the original's text, and success returns an empty string.
    ''' </summary>
    Public Function Add(ByVal mn_StaffRoleName As String, ByVal ls_PermissionItemID As String, ByVal objCnn As MySqlConnection) As String
        Dim objTrx As MySqlTransaction
        ' The ID is taken before the transaction begins and stored in StaffRoleID, which
        ' AddStaffRole then inserts; reversing these steps would insert the previous value.
        StaffRoleID = GetInitialID("StaffRole", objCnn)
        ' Serializable isolation covers the inserts; the ID read above runs before it, outside
        ' this transaction.
        objTrx = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            AddStaffRole(mn_StaffRoleName, objCnn, objTrx)
            UpdateStaffPermission(StaffRoleID, ls_PermissionItemID, objCnn, objTrx)
            objTrx.Commit()
        Catch ex As Exception
            objTrx.Rollback()
            Throw New Exception(ex.ToString)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Fetches menu or label data in one language, and LangID 0 is replaced by 2. Types 1 and 4
    ''' return permission items with their names, limited to the role's StaffPermission links unless
    ''' StaffID is 1; the check is on StaffID, not on the role. Type 1 keeps only top-level items
    ''' (parent 0) and Type 4 includes child items. Type 2 lists all live item params, and Type 3
    ''' lists the text parameters of category 1.
    ''' </summary>
    Public Function FrameMenu(ByVal Type As Integer, ByVal StaffRoleID As Integer, ByVal LangID As Integer, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String = ""

        If LangID = 0 Then
            LangID = 2
        End If

        If Type = 1 Then
            If IsNumeric(StaffID) And StaffID = 1 Then
                sSQL = "select * from PermissionItem b, PermissionGroup c, PermissionGroupName d, PermissionItemName e where b.Deleted=0 AND c.Deleted=0 AND b.PermissionGroupID=c.PermissionGroupID AND c.PermissionGroupID=d.PermissionGroupID AND  e.PermissionItemID=b.PermissionItemID AND b.PermissionItemIDParent=0 AND e.LangID=d.LangID AND e.LangID=" & LangID.ToString & " order by c.PermissionGroupOrder, c.PermissionGroupID, b.PermissionItemOrder, e.PermissionItemName "
            Else

                sSQL = "select * from StaffPermission a, PermissionItem b, PermissionGroup c, PermissionGroupName d, PermissionItemName e where b.Deleted=0 AND c.Deleted=0 AND b.PermissionGroupID=c.PermissionGroupID AND a.PermissionItemID=b.PermissionItemID AND  c.PermissionGroupID=d.PermissionGroupID AND e.PermissionItemID=b.PermissionItemID AND b.PermissionItemIDParent=0 AND  a.StaffRoleID=" & StaffRoleID.ToString & " AND e.LangID=d.LangID AND e.LangID=" & LangID.ToString & " order by c.PermissionGroupOrder, c.PermissionGroupID, b.PermissionItemOrder, e.PermissionItemName "
            End If
        ElseIf Type = 2 Then        'StaffPermission
            sSQL = "select PermissionItemParam from PermissionItem where Deleted=0"
        ElseIf Type = 3 Then
            sSQL = "select TextParamName,TextParamValue from TextParamCategory a, TextParam b, TextParamValue c where a.TextParamCatID=b.TextParamCatID AND b.TextParamID=c.TextParamID AND a.TextParamCatID=1 AND  LangID=" & LangID.ToString & " order by TextParamOrder"
        ElseIf Type = 4 Then
            If IsNumeric(StaffID) And StaffID = 1 Then
                sSQL = "select * from PermissionItem b, PermissionGroup c, PermissionGroupName d, PermissionItemName e where b.Deleted=0 AND c.Deleted=0 AND b.PermissionGroupID=c.PermissionGroupID AND c.PermissionGroupID=d.PermissionGroupID AND  e.PermissionItemID=b.PermissionItemID AND e.LangID=d.LangID AND e.LangID=" & LangID.ToString & " order by PermissionGroupOrder,PermissionItemOrder"
            Else
                sSQL = "select * from StaffPermission a, PermissionItem b, PermissionGroup c, PermissionGroupName d, PermissionItemName e where b.Deleted=0 AND c.Deleted=0 AND b.PermissionGroupID=c.PermissionGroupID AND a.PermissionItemID=b.PermissionItemID AND  c.PermissionGroupID=d.PermissionGroupID AND e.PermissionItemID=b.PermissionItemID AND a.StaffRoleID=" & StaffRoleID.ToString & " AND  e.LangID=d.LangID AND e.LangID=" & LangID.ToString & " order by PermissionGroupOrder,PermissionItemOrder"
            End If
        End If

        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Copies every non-deleted vendor into StaffRoleAccessVendor for the role, one row per vendor.
    ''' With no column list, the table's columns must be in the order role ID, VendorID,
    ''' VendorGroupID, ShopID. Existing rows are not removed first.
    ''' </summary>
    Public Function UpdateStaffAccessVendor(ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Return objDB.sqlExecute("INSERT INTO StaffRoleAccessVendor " & _
                                    "SELECT " & StaffRoleID.ToString & ",VendorID,VendorGroupID,ShopID " & _
                                    "FROM Vendors WHERE Deleted=0", objCnn)
    End Function
End Class
