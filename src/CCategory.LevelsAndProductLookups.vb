' Builds and runs SQL lookups over the ProductLevel → ProductGroup → ProductDept → Products
' hierarchy and over MaterialLevel → MaterialGroup, passing each query to objDB.List on the
' caller's MySqlConnection and returning its DataTable. Most lookups follow one pattern: an empty
' Filter string gains an " AND ..." clause for each argument that is set, then is appended after a
' fixed WHERE of Deleted=0 checks. GetProductLevel maps negative sentinel IDs to preset row sets,
' some of which depend on the MultiBranch flag in Property row 1. RoomCapacity is the only writer
' and rebuilds SubRoom rows inside a serializable transaction it opens on the given connection.
' Text arguments go through MySqlHelper.EscapeString before being quoted into SQL.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Partial Public Class CCategory

    ''' <summary>
    ''' Returns non-deleted shop levels whose MasterShop is among the MasterShopLink values of
    ''' levels the staff role can reach through StaffAccess. It then collapses every MasterShop = 0
    ''' row into a single "No Master" entry with ID 0.
    ''' </summary>
    Public Function ListMasterShop(ByVal staffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' staffRoleID is an Integer, so only its digits are concatenated. Ordering by MasterShop
        ' first puts all MasterShop = 0 rows at the top, and the loop below relies on that.
        Dim sSQL As String = "Select ProductLevelID, ProductLevelName, MasterShop From ProductLevel Where MasterShop IN (SELECT Distinct pl.MasterShopLink " & _
                                          "          FROM ProductLevel pl, StaffAccess a " & _
                                          "            WHERE a.StaffRoleID = " & staffRoleID & " AND a.ProductLevelID = pl.ProductLevelID AND pl.Deleted = 0)" & _
                                          " AND  Deleted = 0 AND IsShop = 1 Order By MasterShop, ProductLevelID, ProductLevelName "
        Dim dtb As DataTable
        Dim shopZero As Boolean = False
        Dim i As Integer

        ' Example: the query returns rows with MasterShop 0, 0, 5. The first 0 row is relabelled
        ' as ID 0 "No Master", the second is removed, and the MasterShop 5 row is kept, giving two
        ' rows.
        dtb = objDB.List(sSQL, objCnn)
        shopZero = False
        For i = 0 To dtb.Rows.Count - 1
            ' In VB the For upper bound is evaluated only once, so after rows are removed i can
            ' reach the shrunken Count. This exit stops the loop before Rows(i) would be out of
            ' range.
            If i = dtb.Rows.Count Then Exit For
            If dtb.Rows(i).Item("MasterShop") = 0 Then
                If shopZero = False Then
                    shopZero = True
                    dtb.Rows(i).Item("ProductLevelID") = "0"
                    dtb.Rows(i).Item("ProductLevelName") = "No Master"
                Else
                    ' Removing a row shifts the next row into slot i. Stepping i back by one makes
                    ' the following Next revisit that slot instead of skipping it.
                    dtb.Rows.RemoveAt(i)
                    i = i - 1
                End If
            End If
        Next
        ListMasterShop = dtb
    End Function
    ''' <summary>
    ''' Selects ProductLevel rows by ID, or by a preset row set when given 0 or one of the negative
    ''' sentinels (-1, -2, -9, -99, -999, -9999, -9988, -88, -888). Every branch excludes deleted
    ''' rows except where noted. Most branches also exclude ProductLevelID 1.
    ''' </summary>
    Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String
        ' Reads Property row 1 for the MultiBranch flag. If that row is missing, the method keeps
        ' the single-branch queries.
        Dim dtCheck As DataTable = objDB.List("select * from Property where ID=1", objCnn)
        ' Counts active shops other than ID 1. Only the -999 branch uses this count.
        Dim dtTbl As DataTable = objDB.List("select count(*) As TotalShop from ProductLevel where IsShop=1 AND Deleted=0 AND ProductLevelID>1", objCnn)
        Dim totalshop As Integer = 0
        If IsDBNull(dtTbl.Rows(0).Item("TotalShop")) = False Then
            totalshop = dtTbl.Rows(0).Item("TotalShop")
        End If
        Dim bIsMultiBranch As Boolean = False
        If dtCheck.Rows.Count > 0 Then
            If dtCheck.Rows(0).Item("MultiBranch") = 1 Then bIsMultiBranch = True
        End If

        ' 0 returns all non-deleted levels except ID 1, ordered by level order and then code.
        If ProductLevelID = 0 Or IsNumeric(ProductLevelID) = False Then
            sSQL = "SELECT a.* FROM ProductLevel a WHERE a.Deleted=0 AND a.ProductLevelID > 1 ORDER BY a.ProductLevelOrder,a.ProductLevelCode"
        ElseIf ProductLevelID = -1 Then
            If bIsMultiBranch Then
                ' Multi-branch -1 combines three sets: level 1 (taken without a Deleted check),
                ' levels under a master, and levels with MasterShop = 0. The ORDER BY inside each
                ' derived table does not fix the final order; the outer CASE does. Example: level
                ' 1 gets key 0, a MasterShop 3 level gets key 1, and a MasterShop 0 level gets key
                ' 2, with ties broken by MasterShop, order and code. UNION also drops duplicate
                ' rows.
                sSQL = "select * from (select * from (select * from ProductLevel where ProductLevelID=1) cc" _
                & " UNION select * from (SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 AND MasterShop>0 Order By MasterShop,ProductLevelOrder,ProductLevelCode) aa" _
                & " UNION select * from (SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 AND MasterShop=0 ORDER BY ProductLevelOrder,ProductLevelCode) bb) uu" _
                & " ORDER BY (CASE WHEN ProductLevelID=1 THEN 0 WHEN MasterShop>0 THEN 1 ELSE 2 END),MasterShop,ProductLevelOrder,ProductLevelCode"
            Else
                ' Single-branch -1 returns every non-deleted level, including ID 1.
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 ORDER BY ProductLevelOrder,ProductLevelCode"
            End If
        ElseIf ProductLevelID = -2 Then
            ' -2 returns levels that have a master (MasterShop > 0), whether or not they are
            ' shops.
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 AND MasterShop>0 ORDER BY ProductLevelOrder,ProductLevelCode"
        ElseIf ProductLevelID = -9 Then
            ' -9 returns shops that have a master, excluding ID 1.
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND MasterShop>0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
        ElseIf ProductLevelID = -99 Then
            ' -99 filters only on IsInv = 1 and has no ProductLevelID > 1 check, so level 1 can
            ' appear.
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 ORDER BY ProductLevelOrder,ProductLevelCode"
        ElseIf ProductLevelID = -999 Then
            If bIsMultiBranch Then
                ' Multi-branch -999 with exactly one active shop returns that shop whatever its
                ' MasterShop value. With zero or several shops, it returns only shops whose
                ' MasterShop is 0.
                If totalshop = 1 Then
                    sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
                Else
                    sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND MasterShop=0 ORDER BY ProductLevelOrder,ProductLevelCode"
                End If
            Else
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
            End If

        ElseIf ProductLevelID = -9999 Then
            If bIsMultiBranch Then
                ' Multi-branch -9999 unions shops with a master and shops without one. There is no
                ' outer ORDER BY, so the query does not fix the order of the combined rows.
                sSQL = "select * from (SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND MasterShop>0 Order By MasterShop,ProductLevelOrder,ProductLevelCode) aa" _
                & " UNION select * from (SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND MasterShop=0 ORDER BY ProductLevelOrder,ProductLevelCode) bb"
            Else
                ' Single-branch -9999 and -9988 return all non-deleted shops with no
                ' ProductLevelID > 1 check.
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 ORDER BY ProductLevelOrder,ProductLevelCode"
            End If
        ElseIf ProductLevelID = -9988 Then
            If bIsMultiBranch Then
                ' Multi-branch -9988 returns only shops with a master, grouped by MasterShop.
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND MasterShop>0 Order By MasterShop,ProductLevelOrder,ProductLevelCode"
            Else
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 ORDER BY ProductLevelOrder,ProductLevelCode"
            End If

        ElseIf ProductLevelID = -88 Then
            If bIsMultiBranch Then
                ' -88 returns levels with a master in multi-branch mode, or all levels except ID 1
                ' otherwise.
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND MasterShop>0 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
            Else
                sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
            End If

        ElseIf ProductLevelID = -888 Then
            ' -888 returns the union of levels with a master and shops. UNION removes duplicate
            ' rows, so a shop that has a master appears once. The trailing ORDER BY sorts the
            ' whole union.
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND MasterShop>0 AND ProductLevelID > 1 UNION SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"

        Else
            ' Any other value is treated as a literal ID. An unmatched negative number therefore
            ' returns an empty table.
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID=" & ProductLevelID.ToString & " ORDER BY ProductLevelOrder,ProductLevelCode"
        End If

        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists non-deleted levels, optionally narrowed by ID and by a comma-separated ShopType list,
    ''' ordered by level order and then name.
    ''' </summary>
    Public Function GetPLevel(ByVal ProductLevelID As Integer, ByVal ShopType As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        ' Positive IDs filter on that single level and -999 selects shops other than ID 1. Zero or
        ' any other negative value adds no level filter.
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) = True Then
            Filter += " AND ProductLevelID=" & ProductLevelID.ToString
        ElseIf ProductLevelID = -999 Then
            Filter += " AND IsShop=1 AND ProductLevelID > 1"
        End If

        If Trim(ShopType) <> "" Then
            ' BuildInList turns the raw ShopType text into SQL IN-list items.
            Filter += " AND ShopType IN (" & BuildInList(ShopType) & ")"

        End If

        Dim sSQL As String = "SELECT * FROM ProductLevel WHERE Deleted=0 " & Filter & " ORDER BY ProductLevelOrder,ProductLevelName"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Turns comma-separated text into an SQL IN list. Whole integers are emitted bare; every other
    ''' item is trimmed, loses one enclosing pair of single quotes if present, then is escaped and
    ''' re-quoted. Example: " 1, 'A' ,B" becomes "1,'A','B'". An empty item between commas becomes
    ''' ''.
    ''' </summary>
    Private Function BuildInList(ByVal values As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        For Each part As String In values.Split(","c)
            Dim item As String = Trim(part)
            Dim number As Integer
            If Integer.TryParse(item, number) Then
                items.Add(number.ToString())
            Else
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = item.Substring(1, item.Length - 2)
                End If
                items.Add("'" & MySqlHelper.EscapeString(item) & "'")
            End If
        Next
        Return String.Join(",", items)
    End Function
    ''' <summary>
    ''' Rebuilds a table's SubRoom rows numbered 1 to Capacity. It returns "Success", or the
    ''' exception text after rolling back. TableID 0 targets the highest existing TableID in
    ''' TableNo, and no old rows are deleted in that case.
    ''' </summary>
    Public Function RoomCapacity(ByVal Capacity As Integer, ByVal TableID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim MTable As New DataTable
        ' MAX(TableID) is read before the transaction begins, using the same connection.
        MTable = objDB.List("SELECT MAX(TableID) AS MAXID FROM TableNo", objCnn)
        Dim ConfigTrans As MySqlTransaction
        Dim sSQL As String
        ' Serializable isolation makes the delete and all inserts commit together or not at all.
        ' BeginTransaction requires objCnn to be open.
        ConfigTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim Table As Integer
            If TableID = 0 Then
                ' If TableNo is empty, MAXID is DBNull and this conversion throws inside the Try,
                ' so nothing is written and the error text is returned.
                Table = MTable.Rows(0).Item("MAXID")
            Else
                Table = TableID
                ' An existing table's subrooms are cleared first so renumbering starts at 1 again.
                ' With Capacity 0 or less the loop does not run, and the table is left with no
                ' SubRoom rows.
                objDB.sqlExecute("DELETE FROM SubRoom WHERE RoomID=" & Table.ToString, objCnn, ConfigTrans)
            End If
            For i As Integer = 1 To Capacity
                ' Example: TableID 12 with Capacity 3 inserts (12,1), (12,2) and (12,3).
                sSQL = "INSERT INTO SubRoom (RoomID,SubRoomNumber) VALUES (" & Table.ToString & "," & i.ToString & ")"
                objDB.sqlExecute(sSQL, objCnn, ConfigTrans)
            Next
            ConfigTrans.Commit()

        Catch ex As Exception
            ConfigTrans.Rollback()
            Return ex.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Lists product groups for a level. If the level has no master of its own but links to one,
    ''' groups come from every level whose MasterShop equals that link. If that shared lookup
    ''' returns nothing, the method falls back to the level's own groups.
    ''' </summary>
    Public Function GetProductGroupNew(ByVal ProductLevelID As Integer, ByVal ProductGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""
        Dim dtlevel As DataTable = objDB.List("select * from ProductLevel WHERE ProductLevelID=" & ProductLevelID.ToString, objCnn)
        Dim masterShopLink As Integer = 0
        Dim shopIsMaster As Boolean = False
        If dtlevel.Rows.Count > 0 Then
            ' Example: level 7 has MasterShop 0 and MasterShopLink 3, so the filter becomes
            ' a.MasterShop=3. A level with MasterShop > 0, or one that is not found, keeps
            ' masterShopLink at 0.
            If dtlevel.Rows(0).Item("MasterShop") = 0 Then
                masterShopLink = dtlevel.Rows(0).Item("MasterShopLink")
                If dtlevel.Rows(0).Item("MasterShopLink") <> 0 Then
                    shopIsMaster = True
                End If
            End If
        End If
        If masterShopLink <> 0 And IsNumeric(masterShopLink) = True Then
            Filter = Filter & " AND a.MasterShop=" & masterShopLink.ToString
        Else
            ' When there is no link, a positive ID filters on that level. Zero or a negative ID
            ' lists groups for all levels.
            If ProductLevelID > 0 Then
                Filter = Filter & " AND a.ProductlevelID=" & ProductLevelID.ToString
            End If
        End If

        If ProductGroupID > 0 And IsNumeric(ProductGroupID) = True Then
            Filter = Filter & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If
        ' b.Deleted=0 in WHERE drops levels that have no group rows, despite the LEFT JOIN.
        ' CodeOrder casts the code to a number, so "10" sorts after "9"; the raw code breaks ties.
        Dim sSQL As String = "SELECT CAST(ProductGroupCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & Filter & " ORDER BY ProductLevelName,ProductGroupOrdering,CodeOrder,ProductGroupCode"
        Dim dt As DataTable = objDB.List(sSQL, objCnn)
        ' The retry only happens when the master-link filter was used (shopIsMaster) and returned
        ' no rows.
        If dt.Rows.Count = 0 And shopIsMaster = True And ProductLevelID > 0 Then
            Filter = " AND a.ProductlevelID=" & ProductLevelID.ToString
            If ProductGroupID > 0 And IsNumeric(ProductGroupID) = True Then
                Filter = Filter & " AND b.ProductGroupID=" & ProductGroupID.ToString
            End If
            sSQL = "SELECT CAST(ProductGroupCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & Filter & " ORDER BY ProductLevelName,ProductGroupOrdering,CodeOrder,ProductGroupCode"
            dt = objDB.List(sSQL, objCnn)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Lists non-deleted groups joined to their level. Any nonzero level ID filters, so a negative
    ''' ID matches only a level stored with that ID, while the group ID filters only when positive.
    ''' </summary>
    Public Function GetProductGroup(ByVal ProductLevelID As Integer, ByVal ProductGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If ProductLevelID <> 0 And IsNumeric(ProductLevelID) = True Then
            Filter = Filter & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        If ProductGroupID > 0 And IsNumeric(ProductGroupID) = True Then
            Filter = Filter & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If

        Dim sSQL As String = "SELECT CAST(ProductGroupCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & Filter & " ORDER BY ProductLevelName,ProductGroupOrdering,CodeOrder,ProductGroupCode"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Same pattern one level down: departments joined through group and level, filtered by any
    ''' nonzero group ID and positive department ID, ordered by level, group and department
    ''' ordering, then by numeric and raw code.
    ''' </summary>
    Public Function GetProductDept(ByVal ProductGroupID As Integer, ByVal ProductDeptID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If ProductGroupID <> 0 And IsNumeric(ProductGroupID) = True Then
            Filter = Filter & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If

        If ProductDeptID > 0 And IsNumeric(ProductDeptID) = True Then
            Filter = Filter & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If

        Dim sSQL As String = "SELECT CAST(ProductDeptCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 " & Filter & " ORDER BY ProductLevelName,ProductGroupOrdering,ProductDeptOrdering,CodeOrder,ProductDeptCode"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists products with no keyword and no level restriction.
    ''' </summary>
    Public Function GetProductInfo(ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return ListOrSearchProductInfo(ProductDeptID, ProductID, "", 0, objCnn)
    End Function

    Public Function GetProductInfo(ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keyword As String, ByVal objCnn As MySqlConnection) As DataTable
        Return ListOrSearchProductInfo(ProductDeptID, ProductID, Keyword, 0, objCnn)
    End Function

    ''' <summary>
    ''' Joins level, group, department and product rows, plus today's sale-mode-1 price and the
    ''' ProductType component level. A non-blank Keyword switches to search mode: it matches code or
    ''' name substrings, can be narrowed to one level, and ignores ProductDeptID and ProductID.
    ''' </summary>
    Public Function ListOrSearchProductInfo(ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keyword As String, ByVal keyWordForProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If Trim(Keyword) <> "" Then
            Filter += " AND (ProductCode LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%' OR ProductName LIKE '%" & MySqlHelper.EscapeString(Keyword) & "%' )"
            ' The level restriction applies only in keyword mode and only for a positive ID.
            If keyWordForProductLevelID > 0 Then
                Filter += " AND a.ProductLevelID = " & keyWordForProductLevelID & " "
            End If
        Else
            If ProductDeptID <> 0 And IsNumeric(ProductDeptID) = True Then
                Filter = Filter & " AND c.ProductDeptID=" & ProductDeptID.ToString
            End If
            If ProductID > 0 And IsNumeric(ProductID) = True Then
                Filter = Filter & " AND d.ProductID=" & ProductID.ToString
            ElseIf ProductID = -99 Then
                Filter = Filter & " AND d.ProductSet<>2"
            End If
        End If

        ' dbdate is concatenated unquoted into the price join, so its text is compared directly
        ' against FromDate and ToDate.
        Dim dbdate As String = DateTimeUtil.CurrentDate()
        ' A product with several price rows covering today appears once per price row. A product
        ' with none still appears, with null price columns.
        Dim sSQL As String = "SELECT CAST(ProductCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.*, pt.ComponentLevel FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID " & _
                            " LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID " & _
                            " LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID " & _
                            " LEFT OUTER JOIN ProductPrice e ON d.ProductID=e.ProductID AND FromDate <= " & dbdate & " AND ToDate >= " & dbdate & _
                            "  AND e.SaleMode=1 " & _
                            " LEFT OUTER JOIN ProductType pt ON pt.ProductTypeID = d.ProductSet " & _
                            "WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & Filter & _
                            " ORDER BY ProductOrdering,CodeOrder,ProductLevelName,ProductGroupCode,ProductDeptCode,ProductCode"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Looks up products by exact trimmed ProductCode, optionally narrowed by department, product
    ''' and level. No price join is made.
    ''' </summary>
    Public Function GetProductInfo(ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal ProductCode As String, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If ProductDeptID <> 0 And IsNumeric(ProductDeptID) = True Then
            Filter = Filter & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If
        If ProductID > 0 And IsNumeric(ProductID) = True Then
            Filter = Filter & " AND d.ProductID=" & ProductID.ToString
        End If
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) = True Then
            Filter = Filter & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If
        If Trim(ProductCode) <> "" Then
            Filter = Filter & " AND d.ProductCode='" & MySqlHelper.EscapeString(Trim(ProductCode)) & "'"
        End If

        Dim sSQL As String = "SELECT CAST(ProductCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & Filter & " ORDER BY ProductOrdering,CodeOrder,ProductLevelName,ProductGroupCode,ProductDeptCode,ProductCode"
        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' WHERE 0=0 leaves out every Deleted check, so deleted levels, groups, departments and
    ''' products are all returned. The price join here does not restrict SaleMode.
    ''' </summary>
    Public Function GetProductInfoDel(ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If ProductDeptID <> 0 And IsNumeric(ProductDeptID) = True Then
            Filter = Filter & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If
        If ProductID > 0 And IsNumeric(ProductID) = True Then
            Filter = Filter & " AND d.ProductID=" & ProductID.ToString
        ElseIf ProductID = -99 Then
            Filter = Filter & " AND d.ProductSet<>2"
        End If

        Dim dbdate As String = DateTimeUtil.CurrentDate()
        Dim sSQL As String = "SELECT CAST(ProductCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.*,e.* FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID " & _
                            "LEFT OUTER JOIN ProductPrice e ON d.ProductID=e.ProductID AND FromDate <= " & dbdate & " AND ToDate >= " & dbdate & " WHERE 0=0 " & Filter & " ORDER BY ProductOrdering,CodeOrder,ProductLevelName,ProductGroupCode,ProductDeptCode,ProductCode"

        Return objDB.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Passes saleMode 0, which adds no sale-mode filter.
    ''' </summary>
    Public Function GetProductInfo1(ByVal ProductID As Integer, ByVal ProductCode As String, ByVal ComponentProductID As Integer, ByVal ProductLevelID As Integer, ByVal PGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return GetProductInfo1(ProductID, ProductCode, ComponentProductID, ProductLevelID, PGroupID, 0, objCnn)
    End Function

    ''' <summary>
    ''' Lists component rows in which product a is the material (a.ProductID = b.MaterialID).
    ''' ProductID and ProductCode therefore select the material, while ComponentProductID selects
    ''' the product that owns the component row. ProductLevelID filters on the material's group
    ''' level. The query has no ORDER BY.
    ''' </summary>
    Public Function GetProductInfo1(ByVal ProductID As Integer, ByVal ProductCode As String, ByVal ComponentProductID As Integer, ByVal ProductLevelID As Integer, ByVal PGroupID As Integer, ByVal saleMode As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If ProductID > 0 Then
            Filter = Filter & " AND a.ProductID=" & ProductID.ToString
        End If
        If Trim(ProductCode) <> "" Then
            Filter = Filter & " AND a.ProductCode='" & MySqlHelper.EscapeString(ProductCode) & "'"
        End If
        If ProductLevelID > 0 Then
            Filter = Filter & " AND d.ProductLevelID=" & ProductLevelID.ToString
        End If
        If ComponentProductID > 0 Then
            Filter = Filter & " AND b.ProductID=" & ComponentProductID.ToString
        End If
        If PGroupID > 0 Then
            Filter = Filter & " AND b.PGroupID=" & PGroupID.ToString
        End If
        If saleMode > 0 Then
            Filter = Filter & " AND b.SaleMode = " & saleMode
        End If
        ' PComponentID builds a composite key from PGroupID, ProductID, SaleMode and MaterialID,
        ' for example "2:15:1:40".
        Dim sSQL As String = "SELECT CAST(CONCAT(b.PGroupID,':',b.ProductID,':',b.SaleMode,':',b.MaterialID) AS CHAR) AS PComponentID,a.ProductID,a.ProductCode, a.ProductName,b.MaterialAmount,b.MaterialID " & _
                             " FROM Products a, ProductComponent b, ProductDept c, ProductGroup d " & _
                             " WHERE a.ProductID=b.MaterialID AND a.ProductDeptID=c.ProductDeptID" & _
                             " AND c.ProductGroupID=d.ProductGroupID AND a.Deleted=0 " & Filter

        Return objDB.List(sSQL, objCnn)
    End Function

    Public Function GetMaterialLevel(ByVal MaterialLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        If MaterialLevelID > 0 And IsNumeric(MaterialLevelID) = True Then
            ' There is no leading space before AND, but the base query ends with "Deleted=0 ", so
            ' the SQL still parses.
            Filter = Filter & "AND MaterialLevelID=" & MaterialLevelID.ToString
        End If

        ' Rows are ordered by numeric code and then raw code, so non-numeric codes group together
        ' at the lowest numeric value.
        Dim sSQL As String = "SELECT CAST(MaterialLevelCode AS UNSIGNED INTEGER) AS CodeOrder,MaterialLevel.* FROM MaterialLevel WHERE Deleted=0 " & Filter & " ORDER BY CodeOrder,MaterialLevelCode"
        Return objDB.List(sSQL, objCnn)
    End Function

    Public Function GetMaterialGroup(ByVal MaterialLevelID As Integer, ByVal MaterialGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Filter As String = ""

        ' Any nonzero level ID filters, while the group ID filters only when positive. Levels
        ' without non-deleted groups drop out because b.Deleted=0 is in WHERE.
        If MaterialLevelID <> 0 And IsNumeric(MaterialLevelID) = True Then
            Filter = Filter & " AND a.MaterialLevelID=" & MaterialLevelID.ToString
        End If

        If MaterialGroupID > 0 And IsNumeric(MaterialGroupID) = True Then
            Filter = Filter & " AND b.MaterialGroupID=" & MaterialGroupID.ToString
        End If

        Dim sSQL As String = "SELECT CAST(MaterialGroupCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.* FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & Filter & " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode"
        Return objDB.List(sSQL, objCnn)
    End Function


End Class
