Imports POSMySQL.POSControl
Imports System.Web
Imports MySql.Data.MySqlClient

Partial Public Class CPromotions

#Region "Commission"

    Public Function AddUpdateCommission(ByVal CommissionID As Integer, ByVal CommissionName As String, _
                                ByVal FromDate As String, ByVal ToDate As String, ByVal FromTime As String, _
                                ByVal ToTime As String, ByVal WeeklyString As String, ByVal MonthlyString As String, _
                                ByVal Activated As Integer, ByVal InputBy As Integer, ByVal UpdateBy As Integer, _
                                ByVal InsertDate As String, ByVal UpdateDate As String, ByVal BasedSalary As Integer, _
                                ByVal TypeID As Integer, ByVal BasedOn As Integer, _
                                ByVal ShopPercent As Integer, ByVal StaffPercent As Integer, _
                                ByVal CommStaffType As Integer, ByVal objCnn As MySqlConnection) As String

        Dim strSQL As String
        ' WeekS and MonthS start as the bare SQL keyword NULL, not a quoted string. A blank
        ' schedule string is therefore stored as a database NULL rather than an empty string. A
        ' non-blank value is escaped and wrapped in single quotes.
        Dim WeekS As String = "NULL"
        Dim MonthS As String = "NULL"
        ' A Nothing name becomes an empty string before escaping, so the insert or update still
        ' gets a valid quoted literal.
        Dim sName As String = MySqlHelper.EscapeString(If(CommissionName, ""))

        ' VB's Trim returns an empty string for Nothing, so a Nothing schedule string also leaves
        ' the column as NULL.
        If Trim(WeeklyString) <> "" Then
            WeekS = "'" & MySqlHelper.EscapeString(WeeklyString) & "'"
        End If

        If Trim(MonthlyString) <> "" Then
            MonthS = "'" & MySqlHelper.EscapeString(MonthlyString) & "'"
        End If
        ' CommissionID 0 means a new row, and any other value updates that row. FromDate, ToDate,
        ' FromTime, ToTime, InsertDate and UpdateDate are spliced in unquoted. Callers must pass
        ' them already formed as SQL literals, such as a quoted date or NULL.
        If CommissionID = 0 Then
            strSQL = "INSERT INTO Commission (CommissionName,FromDate,ToDate,FromTime,ToTime,WeeklyString,MonthlyString,Activated,InputBy,UpdateBy,InsertDate,UpdateDate," & _
                        "BasedSalary,TypeID,BasedOn,ShopPercent,StaffPercent,CommStaffType) " & _
                    "values ('" & sName & "'," & FromDate & "," & ToDate & "," & FromTime & "," & ToTime & "," & WeekS & "," & MonthS & "," & Activated.ToString & "," & InputBy.ToString & "," & _
                    UpdateBy.ToString & "," & InsertDate & "," & UpdateDate & "," & BasedSalary.ToString & "," & TypeID.ToString & "," & BasedOn.ToString & "," & ShopPercent.ToString & "," & StaffPercent.ToString & "," & CommStaffType.ToString & ")"
        Else
            ' The update sets every column except InputBy and InsertDate, so the original creator
            ' and creation date are kept.
            strSQL = "UPDATE Commission SET CommissionName='" & sName & "',FromDate=" & FromDate & ",ToDate=" & ToDate & ",FromTime=" & FromTime & ",ToTime=" & ToTime & ",WeeklyString=" & WeekS & ",MonthlyString=" & MonthS & ",Activated=" & Activated.ToString & ",UpdateBy=" & UpdateBy.ToString & _
                        ",UpdateDate=" & UpdateDate & ",BasedSalary=" & BasedSalary.ToString & ",TypeID=" & TypeID.ToString & ",BasedOn=" & BasedOn.ToString & ",ShopPercent=" & ShopPercent.ToString & ",StaffPercent=" & StaffPercent.ToString & ",CommStaffType=" & CommStaffType.ToString & " WHERE CommissionID=" & CommissionID.ToString
        End If
        ' Callers must compare the result with "Success". On any exception the generated SQL text
        ' is returned instead, and the exception itself is not reported.
        Try
            objDB.sqlExecute(strSQL, objCnn)
        Catch ex As Exception
            Return strSQL
        End Try
        Return "Success"
    End Function

    Public Function GetCommType(ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim sOrderBy As String
        Dim strFilter As String
        ' "WHERE 0=0" is always true, so each optional condition can be appended as " AND ..."
        ' without checking whether it is the first one.
        strSQL = "" : strFilter = "" : sOrderBy = " TypeID"
        ' IsNumeric always passes for an Integer, so only TypeID > 0 decides. Zero or a negative
        ' TypeID returns every commission type ordered by TypeID.
        If IsNumeric(TypeID) And TypeID > 0 Then
            strFilter = strFilter & " AND TypeID=" & TypeID.ToString
        End If
        strSQL = "SELECT * FROM CommissionType WHERE 0=0" & strFilter & " ORDER BY " & sOrderBy
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Joins active staff to their role and to their CommissionStaff rows. Only staff assigned to
    ''' at least one commission appear. A staff member in several commissions yields one row per
    ''' assignment unless CommissionID narrows it. Each positive argument adds one more AND filter.
    ''' </summary>
    Public Function GetCommissionStaff(ByVal StaffRoleID As Integer, ByVal StaffID As String, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strFilter As String
        strSQL = "" : strFilter = ""
        If StaffRoleID > 0 Then
            strFilter = strFilter & " AND Staffs.StaffRoleID=" & StaffRoleID.ToString
        End If

        ' StaffID is a String here, so VB converts it to a number for this comparison. Text that
        ' is not numeric makes the comparison throw.
        If StaffID > 0 Then
            strFilter = strFilter & " AND Staffs.StaffID=" & StaffID.ToString
        End If

        If CommissionID > 0 Then
            strFilter = strFilter & " AND CommissionStaff.CommissionID=" & CommissionID.ToString
        End If

        strSQL = "SELECT * FROM Staffs,StaffRole,CommissionStaff WHERE Staffs.Activated=1 AND Staffs.StaffRoleID=StaffRole.StaffRoleID AND Staffs.StaffID=CommissionStaff.StaffID" & strFilter
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns active, non-deleted staff. Here the "no filter" values lie below the accepted range,
    ''' unlike the other lookups in this class. A StaffRoleID of -1 is a real filter for staff with
    ''' no role, so -2 or lower skips the role filter. A StaffID of 0 is also filtered on, so a
    ''' negative value is needed to get all staff.
    ''' </summary>
    Public Function GetStaffData(ByVal StaffRoleID As Integer, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strFilter As String
        strSQL = "" : strFilter = ""

        If StaffRoleID >= -1 Then 'Accept -1 for unassigned staff role
            strFilter = strFilter & " AND StaffRoleID=" & StaffRoleID.ToString
        End If

        If StaffID >= 0 Then
            strFilter = strFilter & " AND StaffID=" & StaffID.ToString
        End If

        strSQL = "select * from Staffs where Deleted=0 AND Activated=1 " & strFilter
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Rewrites which staff belong to commission LinkID. It first deletes the rows chosen by
    ''' strFilter, then inserts the staff chosen by sRoleFilter, both in one transaction. With
    ''' Category 1, CategoryIDList holds role IDs. With Category 2, it holds staff IDs of role
    ''' SelectID. Returns "Success", or on failure both statements and the exception text joined by
    ''' "&lt;p&gt;".
    ''' </summary>
    Public Function AddUpdateStaffComm(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, _
                                       ByVal Category As Integer, ByVal CategoryIDList As String, _
                                       ByVal objCnn As MySqlConnection) As String
        'category =1 all staff and not linkid there searching staff roleid, =2 specific role staff,roleid=selectid
        Dim strFilter, f As String
        Dim dt, dt1 As DataTable
        Dim n As Integer
        Dim sStaffIDList, sStaffRoleIDList, sNotStaffRoleIDList, sRoleFilter, sStaffRoleFilter, strRetMsg As String
        strFilter = ""
        sStaffRoleIDList = ""
        sNotStaffRoleIDList = ""
        sRoleFilter = ""
        sStaffRoleFilter = ""
        strRetMsg = ""
        dt = New DataTable
        dt1 = New DataTable

        sStaffIDList = ""
        Dim dtStaffRole, dtNotStaffRole As DataTable
        dtStaffRole = New DataTable

        Dim strSQL1, strSQL2, strSQL3, strSQL4 As String
        Dim trnComm As MySqlTransaction

        strSQL1 = "SELECT a.StaffID FROM Staffs a,StaffRole b,CommissionStaff c WHERE a.StaffRoleID=b.StaffRoleID AND a.StaffID=c.StaffID"
        strSQL2 = "a.StaffID FROM Staffs a,StaffRole b WHERE a.StaffRoleID=b.StaffRoleID AND a.Deleted=0 AND a.Activated=1"
        ' Wrapping the list in commas lets IndexOf match whole IDs only. For example, ",12,3,"
        ' does not contain ",2,". A list with spaces after its commas will not match.
        strSQL4 = "," & CategoryIDList & ","
        ' Category 1 compares the roles of LinkID's current staff with the selected roles.
        ' Example: current staff are in roles 1 and 2, and CategoryIDList is "2,3". Role 1 becomes
        ' sNotStaffRoleIDList "0,1", whose staff are deleted. Role 3 becomes sStaffRoleFilter
        ' "0,3", whose active staff are inserted. Role 2 is left untouched.
        If Category = 1 Then
            Dim objds As DataTable

            sStaffIDList = ""

            objds = objDB.List("SELECT StaffID FROM CommissionStaff WHERE CommissionID=" & LinkID.ToString, objCnn)

            For n = 0 To (objds.Rows.Count - 1)
                sStaffIDList = sStaffIDList & "," & objds.Rows(n).Item("StaffID").ToString

            Next n

            ' With no rows the list becomes "0", so the later IN (0) matches no staff instead of
            ' producing an invalid "IN ()".
            If Trim(sStaffIDList) = "," Or Trim(sStaffIDList) = "" Then
                sStaffIDList = "0"
            Else
                ' Right drops the leading comma, so ",5,9" becomes "5,9".
                sStaffIDList = Right(sStaffIDList, Len(sStaffIDList) - 1)
            End If

            ' Collects the distinct, non-deleted roles of the staff currently assigned to LinkID.
            dtStaffRole = objDB.List("SELECT distinct(b.StaffRoleID) FROM  Staffs a, StaffRole b WHERE a.StaffRoleID=b.StaffRoleID AND a.StaffID IN (" & sStaffIDList & ") AND a.Deleted=0 AND b.Deleted=0", objCnn)

            If dtStaffRole.Rows.Count > 0 Then
                For n = 0 To (dtStaffRole.Rows.Count - 1)

                    sStaffRoleIDList = sStaffRoleIDList & "," & dtStaffRole.Rows(n).Item("StaffRoleID").ToString
                    f = "," & CStr(dtStaffRole.Rows(n).Item("StaffRoleID")) & ","
                    ' A current role missing from the selected list is recorded as one whose staff
                    ' must be removed.
                    If strSQL4.IndexOf(f) = -1 Then
                        sNotStaffRoleIDList = sNotStaffRoleIDList & "," & dtStaffRole.Rows(n).Item("StaffRoleID").ToString
                    End If
                Next n
                sStaffRoleIDList = sStaffRoleIDList & ","
            Else
                sStaffRoleIDList = "0"
            End If

            If sStaffRoleIDList <> "" Then
                ' Padding both ends with 0 keeps the IN list valid, so ",1,2," becomes "0,1,2,0".
                sStaffRoleIDList = "0" & sStaffRoleIDList & "0"
            Else
                sStaffRoleIDList = "0"
            End If

            If Trim(sNotStaffRoleIDList) <> "" Then
                sNotStaffRoleIDList = "0" & sNotStaffRoleIDList
            End If

            ' Roles that have no staff in LinkID yet. Only those also present in CategoryIDList
            ' become roles to add.
            dtNotStaffRole = objDB.List("SELECT StaffRoleID FROM StaffRole WHERE Deleted=0 AND StaffRoleID NOT IN (" & sStaffRoleIDList & ")", objCnn)
            For n = 0 To (dtNotStaffRole.Rows.Count - 1)

                f = "," & CStr(dtNotStaffRole.Rows(n).Item("StaffRoleID")) & ","
                If strSQL4.IndexOf(f) <> -1 Then
                    sStaffRoleFilter = sStaffRoleFilter & "," & dtNotStaffRole.Rows(n).Item("StaffRoleID").ToString
                End If
            Next n

            ' strFilter selects the assignments to delete: staff whose role is no longer selected.
            ' "AND 0=1" deletes nothing when no role was dropped.
            If Trim(sNotStaffRoleIDList) <> "" Then
                strFilter = " AND b.StaffRoleID IN (" & sNotStaffRoleIDList & ")"
            Else
                strFilter = " AND 0=1"
            End If

            ' sRoleFilter limits the insert to staff of the newly selected roles. "AND 0=1"
            ' inserts nothing when no role was added.
            If Trim(sStaffRoleFilter) <> "" Then
                sStaffRoleFilter = "0" & sStaffRoleFilter
                sRoleFilter = " AND b.StaffRoleID IN (" & sStaffRoleFilter & ")"
                strSQL3 = " AND b.StaffRoleID IN (" & sStaffRoleFilter & ")"
            Else
                sRoleFilter = " AND 0=1"
                strSQL3 = " AND 0=1"
            End If
        ElseIf Category = 2 Then
            ' Category 2 first removes every staff member of role SelectID from LinkID. It then
            ' re-inserts only those listed in CategoryIDList who hold that role. An empty or
            ' non-numeric list gives IN (0), so the role ends with no assigned staff.
            strFilter = " AND b.StaffRoleID=" & SelectID.ToString
            sRoleFilter = strFilter
            Dim sCategoryIDs As String = ToIDList(CategoryIDList)
            If sCategoryIDs <> "" Then
                sRoleFilter = sRoleFilter & " AND a.StaffID IN (" & sCategoryIDs & ")"
            Else
                sRoleFilter = sRoleFilter & " AND a.StaffID IN (0)"
            End If
        End If
        sStaffIDList = ""

        ' This lookup is not limited to LinkID, because it joins CommissionStaff rows of any
        ' commission. The DELETE below applies the LinkID restriction.
        dt = objDB.List(strSQL1 & strFilter, objCnn)

        For n = 0 To (dt.Rows.Count - 1)

            sStaffIDList = sStaffIDList & "," & dt.Rows(n).Item("StaffID").ToString

        Next n

        ' Same empty-list guard as above: no staff to remove yields IN (0).
        If Trim(sStaffIDList) = "," Or Trim(sStaffIDList) = "" Then
            sStaffIDList = "0"
        Else
            sStaffIDList = Right(sStaffIDList, Len(sStaffIDList) - 1)
        End If

        strSQL1 = "DELETE FROM CommissionStaff WHERE CommissionID=" & LinkID.ToString & " AND StaffID IN (" & sStaffIDList & ")"
        ' strSQL2 was built without its SELECT keyword. Here it is completed, with LinkID selected
        ' as a constant beside each matching StaffID.
        strSQL2 = "INSERT INTO CommissionStaff (CommissionID,StaffID) SELECT " & LinkID.ToString & "," & strSQL2 & sRoleFilter

        ' The serializable transaction makes the delete and insert commit together or roll back
        ' together. Both statements must be passed trnComm because the transaction is bound to
        ' objCnn.
        trnComm = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try
            objDB.sqlExecute(strSQL1, objCnn, trnComm)
            If Trim(strSQL2) <> "" Then
                objDB.sqlExecute(strSQL2, objCnn, trnComm)
            End If
            trnComm.Commit()
            strRetMsg = "Success"

        Catch ex As Exception
            trnComm.Rollback()
            strRetMsg = strSQL1 & "<p>" & strSQL2 & "<p>" & ex.ToString
        End Try
        Return strRetMsg

    End Function

    ''' <summary>
    ''' Keeps only the entries that parse as a Long after trimming, then rejoins them with commas.
    ''' For example, " 4, x,+12,," gives "4,12". Nothing or all-invalid input gives an empty string,
    ''' which callers turn into IN (0).
    ''' </summary>
    Friend Shared Function ToIDList(ByVal IDList As String) As String
        Dim ids As New System.Collections.Generic.List(Of String)
        Dim id As Long
        For Each s As String In If(IDList, "").Split(","c)
            If Long.TryParse(Trim(s), id) Then ids.Add(id.ToString)
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Copies commission CommissionID's product settings into a temporary table, then lists
    ''' products with their level, group and department. A product without a commission setting
    ''' still appears, with NULL commission columns. A zero or negative CommissionID loads the rows
    ''' stored under CommissionID 0.
    ''' </summary>
    Public Function CommProduct(ByVal ProductLevelID As Integer, ByVal ProductGroupID As Integer, _
                               ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strFilter As String
        Dim sCommFilter As String

        strSQL = "" : strFilter = ""

        If CommissionID > 0 And IsNumeric(CommissionID) Then
            sCommFilter = " CommissionID=" & CommissionID.ToString
        Else
            sCommFilter = " CommissionID=0"
        End If
        ' A temporary table is private to the MySQL session of objCnn, so other connections never
        ' see this copy. It is emptied before each refill because it survives between calls on the
        ' same connection.
        objDB.sqlExecute("CREATE TEMPORARY TABLE IF NOT EXISTS commissionproducts_temp (" & _
        "CommissionID int(11) NOT NULL default '0'," & _
        "ProductID int(11) NOT NULL default '0'," & _
        "CommAmount decimal(18,2) NOT NULL default '0.00'," & _
        "CommPercent decimal(18,2) NOT NULL default '0.00'," & _
        "AmountOrPercent tinyint(1) NOT NULL default '0'," & _
        "PRIMARY KEY  (CommissionID,ProductID)" & _
        ")", objCnn)
        objDB.sqlExecute("delete from commissionproducts_temp", objCnn)
        objDB.sqlExecute("insert into commissionproducts_temp (commissionid,productid,commamount,commpercent,amountorpercent) select commissionid,productid,commamount,commpercent,amountorpercent from commissionproducts where " & sCommFilter, objCnn)

        ' The level filter applies to any non-zero value, including negatives. Group and
        ' department accept only positive values or -1.
        If Not ProductLevelID = 0 And IsNumeric(ProductLevelID) Then
            strFilter = strFilter & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        ' -1 is passed through as a real filter value that matches IDs equal to -1. Zero or any
        ' other negative value means no group filter.
        If (ProductGroupID > 0 And IsNumeric(ProductGroupID)) Or ProductGroupID = -1 Then
            strFilter = strFilter & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If

        If (ProductDeptID > 0 And IsNumeric(ProductDeptID)) Or ProductDeptID = -1 Then
            strFilter = strFilter & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If

        If ProductID > 0 And IsNumeric(ProductID) Then
            strFilter = strFilter & " AND d.ProductID=" & ProductID.ToString
        End If

        ' Codes are cast to unsigned integers so they sort numerically. For example, product code
        ' "10" comes after "9" instead of before it as text.
        strSQL = "SELECT CAST(ProductGroupCode AS UNSIGNED INTEGER) AS GroupCodeOrder,CAST(ProductDeptCode AS UNSIGNED INTEGER) AS DeptCodeOrder,CAST(ProductCode AS UNSIGNED INTEGER) AS ProductCodeOrder,a.*,b.*,c.*,d.*,e.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID" & _
        " LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID" & _
        " LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID" & _
        " LEFT OUTER JOIN CommissionProducts_Temp e ON d.ProductID=e.ProductID" & _
        " WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 AND d.ProductSet<>2 " & strFilter & " ORDER BY GroupCodeOrder,DeptCodeOrder,ProductCodeOrder"
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Same listing as CommProduct but keyed by price group and showing discount settings. TypeID 6
    ''' reads promotionbonusproduct, and any other TypeID reads promotionproducts.
    ''' </summary>
    Public Function PromoProduct(ByVal ProductLevelID As Integer, ByVal ProductGroupID As Integer, _
                                 ByVal ProductDeptID As Integer, ByVal ProductID As Integer, _
                                 ByVal PriceGroupID As Integer, ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strFilter As String
        Dim sPriceGroupFilter As String

        strSQL = "" : strFilter = ""

        If PriceGroupID > 0 And IsNumeric(PriceGroupID) Then
            sPriceGroupFilter = " PriceGroupID=" & PriceGroupID.ToString
        Else
            sPriceGroupFilter = " PriceGroupID=0"
        End If
        objDB.sqlExecute("CREATE TEMPORARY TABLE IF NOT EXISTS promoproducts_temp (" & _
        "PriceGroupID int(11) NOT NULL default '0'," & _
        "ProductID int(11) NOT NULL default '0'," & _
        "DiscountAmount decimal(18,2) NOT NULL default '0.00'," & _
        "DiscountPercent decimal(18,2) NOT NULL default '0.00'," & _
        "AmountOrPercent tinyint(1) NOT NULL default '0'," & _
        "PRIMARY KEY  (PriceGroupID,ProductID)" & _
        ")", objCnn)
        objDB.sqlExecute("delete from promoproducts_temp", objCnn)
        If TypeID = 6 Then
            objDB.sqlExecute("insert into promoproducts_temp (PriceGroupID,productid,discountamount,discountpercent,amountorpercent) select pricegroupid,productid,discountamount,discountpercent,amountorpercent from promotionbonusproduct where " & sPriceGroupFilter, objCnn)
        Else
            objDB.sqlExecute("insert into promoproducts_temp (PriceGroupID,productid,discountamount,discountpercent,amountorpercent) select pricegroupid,productid,discountamount,discountpercent,amountorpercent from promotionproducts where " & sPriceGroupFilter, objCnn)
        End If

        If Not ProductLevelID = 0 And IsNumeric(ProductLevelID) Then
            strFilter = strFilter & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        If (ProductGroupID > 0 And IsNumeric(ProductGroupID)) Or ProductGroupID = -1 Then
            strFilter = strFilter & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If

        If (ProductDeptID > 0 And IsNumeric(ProductDeptID)) Or ProductDeptID = -1 Then
            strFilter = strFilter & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If

        If ProductID > 0 And IsNumeric(ProductID) Then
            strFilter = strFilter & " AND d.ProductID=" & ProductID.ToString
        End If

        strSQL = "SELECT CAST(ProductGroupCode AS UNSIGNED INTEGER) AS GroupCodeOrder,CAST(ProductDeptCode AS UNSIGNED INTEGER) AS DeptCodeOrder," & _
        " CAST(ProductCode AS UNSIGNED INTEGER) AS ProductCodeOrder,a.*,b.*,c.*,d.*,e.* FROM ProductLevel a" & _
        " LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID " & _
        " LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID" & _
        " LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID " & _
        " LEFT OUTER JOIN PromoProducts_Temp e ON d.ProductID=e.ProductID" & _
        " WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 AND " & _
        " d.ProductSet<>2 " & strFilter & " ORDER BY GroupCodeOrder,DeptCodeOrder,ProductCodeOrder"

        Return objDB.List(strSQL, objCnn)
    End Function
#End Region

End Class
