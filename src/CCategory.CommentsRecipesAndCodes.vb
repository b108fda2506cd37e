' Keeps product-to-comment links in ProductFixCommentData, saves edited recipe material amounts
' posted from a form, and builds shop, group and department lookup tables. Every method runs SQL
' through objDB on the connection the caller passes in, and builds each statement by concatenation
' with single quotes doubled in text values. Comment links are stored as one row per
' product/comment pair and read back as one comma-wrapped string. The group and department lookups
' widen a shop-ID list through GetSelectShopAndItsMasterShop. They then fill a table named from
' the current time, read it back ordered and drop it.
Option Strict Off
Option Explicit On

Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.GlobalFunctions.MyDateTime

Partial Public Class CCategory

    ''' <summary>
    ''' Returns False and changes nothing when ProductID matches no product, when TypeID is 2 and
    ''' SelComment is blank, or when TypeID is neither 1 nor 2. Otherwise it replaces the product's
    ''' whole comment list and returns True, even if no code passes the check. For example, TypeID 1
    ''' with a blank SelComment clears every link.
    ''' </summary>
    Public Function AddProductComment(ByVal TypeID As Integer, ByVal ProductID As Integer, ByVal SelComment As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        'Option ประเภท 1 จะลบ Comment
        'Option ประเภท 2 จะบวก Comment
        Dim dtb As DataTable = objDB.List("select * from Products where ProductID=" & ProductID.ToString, objCnn)
        Dim strProductCode As String = ""
        If dtb.Rows.Count > 0 Then strProductCode = dtb.Rows(0).Item("ProductCode")

        If dtb.Rows.Count > 0 And (TypeID = 1 Or (TypeID = 2 And Trim(SelComment) <> "")) Then
            ' The delete runs before any insert, so the new list replaces the stored one instead
            ' of merging with it.
            objDB.sqlExecute("DELETE FROM ProductFixCommentData WHERE ProductCode='" & Replace(strProductCode, "'", "''") & "'", objCnn)

            If Trim(SelComment) <> "" Then
                ' Each comma-separated piece is trimmed before use, so "A01, A02" is handled as
                ' A01 and A02. A code repeated in the list passes the check each time and is
                ' inserted once per occurrence.
                Dim tmpData() As String = SelComment.Split(",")
                Dim intx As Integer
                For intx = 0 To tmpData.Length - 1
                    'เพิ่มเฉพาะ Code ที่ใน Products จะต้องเป็น Product Set 14,15
                    Dim dtbx As DataTable = objDB.List("select count(*) As TotalRecord from Products where Deleted=0 AND ProductSet IN (14,15) AND ProductCode='" & Replace(Trim(tmpData(intx)), "'", "''") & "'", objCnn)
                    ' The count query always returns exactly one row, so Rows(0) exists. A code
                    ' with no live product of set 14 or 15 is skipped without any error.
                    If dtbx.Rows(0).Item("TotalRecord") > 0 Then
                        objDB.sqlExecute("INSERT INTO ProductFixCommentData (ProductCode,CommentCode) values ('" & Replace(strProductCode, "'", "''") & "','" & Replace(Trim(tmpData(intx)), "'", "''") & "')", objCnn)
                    End If
                Next
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Wraps whatever GetDBList builds from the product's CommentCode rows in commas. For example,
    ''' "C1,C2" becomes ",C1,C2,", so searching for ",C1," matches a whole code and not part of a
    ''' longer one. An unknown ProductID queries for an empty ProductCode.
    ''' </summary>
    Public Function ProductCommentCode(ByVal ProductID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtb As DataTable = objDB.List("select ProductCode from Products where ProductID=" & ProductID.ToString, objCnn)
        Dim strx As String
        Dim ProductCode As String = ""

        If dtb.Rows.Count > 0 Then ProductCode = dtb.Rows(0).Item("ProductCode")

        strx = "select * from ProductFixCommentData where ProductCode='" & Replace(ProductCode, "'", "''") & "'"
        strx = objDB.GetDBList(strx, "CommentCode", objCnn)
        Return "," & strx & ","
    End Function

    Public Function GetProductCommentCode(ByVal ShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Lists live comment products (sets 14 and 15) whose group belongs to shop ShopID, ordered
        ' by code. These are the codes AddProductComment accepts, although AddProductComment
        ' itself does not check the shop.
        Return objDB.List("select ProductCode,ProductName from Products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 AND ProductSet IN (14,15) AND pg.ProductLevelID=" & ShopID.ToString & " order by ProductCode", objCnn)
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    Public Function RecipeByMaterialUpdate(ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Request is an Object bound late under Option Strict Off, so its Form must act as a
        ' NameValueCollection at run time.
        Dim sKeys As Specialized.NameValueCollection = Request.Form
        Dim sArr() As String = sKeys.AllKeys
        Dim strSQL As String
        Dim strA(), strB() As String
        Dim strAmount As String
        Dim dtb As DataTable

        Dim intx As Integer
        ' Each PIDList entry has the form PGroupID:ProductID:SaleMode:MaterialID. Its new amount
        ' is read from the field "_ID" plus the whole entry, so the entry "3:120:1:45" reads the
        ' field "_ID3:120:1:45". Entries of "0" are skipped, and so are entries with fewer than
        ' four numeric parts.
        strB = Request.Form("PIDList").Split(","c)
        For intx = 0 To strB.Length - 1
            If strB(intx) <> "0" Then
                strA = strB(intx).Split(":")
                If strA.Length >= 4 AndAlso IsNumeric(strA(0)) AndAlso IsNumeric(strA(1)) AndAlso IsNumeric(strA(2)) AndAlso IsNumeric(strA(3)) Then
                    '============================================
                    strAmount = CStr(Request.Form("_ID" & strB(intx)))

                    ' A blank or non-numeric amount leaves that component unchanged.
                    If IsNumeric(strAmount) = True Then
                        dtb = objDB.List("select * from ProductComponent WHERE PGroupID=" & strA(0) & " AND ProductID=" & strA(1) & " AND SaleMode=" & strA(2) & " AND MaterialID=" & strA(3), objCnn)

                        If dtb.Rows.Count > 0 Then

                            ' Writes only when the amount differs as a Double. A change also
                            ' stamps UpdateDate on the product and its shop overwrites with the
                            ' current time.
                            If CDbl(strAmount) <> dtb.Rows(0).Item("MaterialAmount") Then
                                strSQL = "UPDATE ProductComponent SET MaterialAmount=" & strAmount & " WHERE  PGroupID=" & strA(0) & " AND ProductID=" & strA(1) & " AND SaleMode=" & strA(2) & " AND MaterialID=" & strA(3)
                                objDB.sqlExecute(strSQL, objCnn)
                                '--- Update Product for Prepare Comments ----------------------
                                objDB.sqlExecute("UPDATE Products SET UpdateDate=" & DateTimeUtil.CurrentDateTime & " WHERE ProductID=" & dtb.Rows(0).Item("ProductID").ToString, objCnn)
                                objDB.sqlExecute("UPDATE ProductShopOverwrite SET UpdateDate=" & DateTimeUtil.CurrentDateTime & " WHERE ProductID=" & dtb.Rows(0).Item("ProductID").ToString, objCnn)
                                '--------------------------------------------------------------
                            End If
                        End If

                    End If

                    '============================================
                End If
            End If
        Next

        ' Always returns an empty table; the work is done only through the updates.
        Return New DataTable
    End Function

    ''' <summary>
    ''' A ShopID or MaterialID of 0 or less drops that filter; the IsNumeric test on an Integer is
    ''' always true. Only products whose type has ComponentLevel 1 are returned. Each must also have
    ''' a sale-mode-1 component group that is active at the server's current time, meaning it has
    ''' started and either has no end date or has not yet ended.
    ''' </summary>
    Public Function GetRecipeByMaterial(ByVal ShopID As Integer, ByVal MaterialID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable '27/12/2010
        Dim strWhere As String = ""

        If ShopID > 0 Then : strWhere &= " AND pl.ProductLevelID=" & ShopID.ToString : End If
        If MaterialID > 0 And IsNumeric(MaterialID) = True Then : strWhere &= " AND m.MaterialID=" & MaterialID.ToString : End If
        Dim strx As String
        ' "Now" comes from the database server, not the local clock, so the start and end tests
        ' follow server time.
        Dim strNow As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn))

        strx = "select a.PGroupID,a.ProductID,a.SaleMode,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName," &
               "a.MaterialID,m.MaterialCode,m.MaterialName,  " &
               "a.MaterialAmount,a.UnitSmallID,u.UnitSmallName,p.ProductCode,p.ProductName,p.ProductName1,pt.ProductTypeID,pt.Description As ProductTypeName,  " &
               "s.PrefixText from productcomponent a INNER JOIN materials m ON a.materialid=m.MaterialID  " &
               "INNER JOIN PComponentGroup pcg ON pcg.PGroupID = a.PGroupID AND pcg.ProductID = a.ProductID AND pcg.SaleMode = 1  " &
               "INNER JOIN products p ON a.ProductID=p.ProductID  " &
               "INNER JOIN producttype pt ON p.ProductSet=pt.ProductTypeID  " &
               "INNER JOIN UnitSmall u ON m.UnitSmallID=u.UnitSmallID  " &
               "INNER JOIN productdept pd ON p.ProductDeptID=pd.ProductDeptID  " &
               "INNER JOIN productgroup pg ON pd.ProductGroupID=pg.ProductGroupID" &
               " INNER JOIN productlevel pl ON pg.ProductLevelID=pl.ProductLevelID " &
               " LEFT OUTER JOIN SaleMode s ON s.SaleModeID = a.SaleMode where pt.ComponentLevel=1 AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 AND pl.Deleted=0 " & strWhere &
               " AND pcg.StartDate <= " & strNow & " AND (EndDate IS NULL OR EndDate >= " & strNow & ") " &
               " order by pl.ProductLevelID,p.ProductCode, a.SaleMode "

        Return objDB.List(strx, objCnn)
    End Function

    'Code and Names
    Public Function GetAllShopData(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim StrShop As String = ""
        ' Adds a made-up row with ID 0 and order -1, so "-- All Shops --" sorts first. Real shops
        ' must be undeleted, flagged IsShop and have an ID above 1. ID 0 also means "no shop
        ' filter" in GetRecipeByMaterial.
        Dim StrSQL As String = "SELECT 0 As ProductLevelID,'00' As ProductLevelCode,'-- All Shops --' As ProductLevelName,-1 As ProductLevelOrder UNION SELECT ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1  ORDER BY ProductLevelOrder,ProductLevelName"
        Return objDB.List(StrSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns "-1" when the list is empty or any piece is not an integer, so callers put only
    ''' integers into their IN clause. Otherwise it adds every shop whose MasterShop equals a
    ''' nonzero MasterShopLink of a listed shop. Example: for "5,7", if shop 5 links to 2 and shops
    ''' 9 and 11 have MasterShop 2, the result is "9, 11, 5,7".
    ''' </summary>
    Private Function GetSelectShopAndItsMasterShop(ByVal groupOfProductLevelID As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        If groupOfProductLevelID = "" Then Return "-1"
        Dim intID As Integer
        For Each strID As String In groupOfProductLevelID.Split(","c)
            If Not Integer.TryParse(strID, intID) Then Return "-1"
        Next

        Dim SQL = "Select ProductLevelID From ProductLevel Where MasterShop IN (Select MasterShopLink From ProductLevel Where ProductLevelID IN (" & groupOfProductLevelID & ") AND MasterShopLink <> 0) "
        Dim dtb As DataTable = objDB.List(SQL, objCnn)
        Dim AllProductLevelWhere = ""
        Dim I As Integer
        For I = 0 To dtb.Rows.Count - 1
            AllProductLevelWhere = AllProductLevelWhere & (dtb.Rows(I).Item("ProductLevelID") & ", ")
        Next
        AllProductLevelWhere = AllProductLevelWhere & groupOfProductLevelID

        Return AllProductLevelWhere
    End Function

    Public Function GetProductGroupCodeNew(ByVal groupOfProductLevelID As String, ByVal ProductGroupCode As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim StrCondition As String = ""
        Dim dtbPGroupCode As DataTable
        Dim dtb As DataTable
        Dim dtbTMP As DataTable

        Dim AllProductLevelWhere = GetSelectShopAndItsMasterShop(groupOfProductLevelID, objCnn)
        StrCondition = " AND a.ProductLevelID IN (" & AllProductLevelWhere & ") "

        If ProductGroupCode <> "0" Then
            StrCondition &= " AND b.ProductGroupCode='" & Replace(ProductGroupCode, "'", "''") & "'"
        End If
        Dim StrSQL As String = "SELECT b.ProductGroupCode, Count(*) FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & StrCondition & " GROUP BY b.ProductGroupCode"

        '------------------------------------------------------------------
        'Step 1 Select All Product Group and Insert to Temp Table first before select the first Product
        '------------------------------------------------------------------
        dtbPGroupCode = objDB.List(StrSQL, objCnn)
        ' The suffix joins the date and time parts without padding. Dropping the table first
        ' clears any table left under the same name.
        Dim intCreateTimeTmp As String = NOW.Year.ToString & NOW.Month.ToString & NOW.Day.ToString & NOW.Hour.ToString & NOW.Minute.ToString & NOW.Second.ToString & NOW.Millisecond.ToString
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroup" & intCreateTimeTmp, objCnn)
        objDB.sqlExecute("create table DummyGroup" & intCreateTimeTmp & " (ProductGroupCode varchar(50), ProductGroupName varchar(100), Ordering int)", objCnn)

        Dim I As Integer
        For I = 0 To dtbPGroupCode.Rows.Count - 1
            StrSQL = "select * from ProductGroup Where ProductGroupCode='" & Replace(dtbPGroupCode.Rows(I).Item("ProductGroupCode"), "'", "''") & "' AND Deleted=0 Order by ProductGroupID,ProductGroupOrdering "
            dtb = objDB.List(StrSQL, objCnn)
            If dtb.Rows.Count > 0 Then
                StrSQL = "insert into DummyGroup" & intCreateTimeTmp & " (ProductGroupCode,ProductGroupName,Ordering) values ('" & Replace(dtb.Rows(0).Item("ProductGroupCode"), "'", "''") & "','" & Replace(dtb.Rows(0).Item("ProductGroupName"), "'", "''") & "'," & dtb.Rows(0).Item("ProductGroupOrdering").ToString & ")"
                objDB.sqlExecute(StrSQL, objCnn)
            End If
        Next

        ' Sorting on the staged Ordering column orders the groups by their configured ordering,
        ' not by code.
        StrSQL = "select * from DummyGroup" & intCreateTimeTmp & " order by Ordering"
        dtbTMP = objDB.List(StrSQL, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroup" & intCreateTimeTmp, objCnn)

        Return dtbTMP
    End Function

    ''' <summary>
    ''' Same staging steps as GetProductGroupCodeNew, but filtered to a single ProductLevelID, where
    ''' 0 means every level, and with no master-shop widening.
    ''' </summary>
    Public Function GetProductGroupCode(ByVal ProductLevelID As Integer, ByVal ProductGroupCode As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strx As String = ""
        Dim strSQL As String
        Dim dtb As DataTable

        If ProductLevelID <> 0 And IsNumeric(ProductLevelID) = True Then
            strx &= " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        If ProductGroupCode <> "0" Then
            strx &= " AND b.ProductGroupCode='" & Replace(ProductGroupCode, "'", "''") & "'"
        End If

        strSQL = "SELECT b.ProductGroupCode,count(*) FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0 AND b.Deleted=0 " & strx & " GROUP BY b.ProductGroupCode"

        'Step 1 Select All Product Group and Insert to Temp Table first before select the first Product
        Dim dtbx As DataTable = objDB.List(strSQL, objCnn)
        Dim fldCreateTimeTmp As String = NOW.Year.ToString & NOW.Month.ToString & NOW.Day.ToString & NOW.Hour.ToString & NOW.Minute.ToString & NOW.Second.ToString & NOW.Millisecond.ToString
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroup" & fldCreateTimeTmp, objCnn)
        objDB.sqlExecute("create table DummyGroup" & fldCreateTimeTmp & " (ProductGroupCode varchar(50), ProductGroupName varchar(100), Ordering int)", objCnn)

        Dim intx As Integer
        For intx = 0 To dtbx.Rows.Count - 1
            dtb = objDB.List("select * from ProductGroup where ProductGroupCode='" & Replace(dtbx.Rows(intx).Item("ProductGroupCode"), "'", "''") & "' AND Deleted=0 order by ProductGroupID,ProductGroupOrdering", objCnn)
            If dtb.Rows.Count > 0 Then
                objDB.sqlExecute("insert into DummyGroup" & fldCreateTimeTmp & " (ProductGroupCode,ProductGroupName,Ordering) values ('" & Replace(dtb.Rows(0).Item("ProductGroupCode"), "'", "''") & "','" & Replace(dtb.Rows(0).Item("ProductGroupName"), "'", "''") & "'," & dtb.Rows(0).Item("ProductGroupOrdering").ToString & ")", objCnn)
            End If
        Next

        Dim dsGroup As DataTable = objDB.List("select * from DummyGroup" & fldCreateTimeTmp & " order by Ordering", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroup" & fldCreateTimeTmp, objCnn)

        Return dsGroup
    End Function

    ''' <summary>
    ''' Department version of the group lookup; "0" for either code drops that filter. Rows are
    ''' grouped by code, name and ordering, so one department code with two different names gives
    ''' two rows.
    ''' </summary>
    Public Function GetProductDeptCode(ByVal groupOfProductLevelID As String, ByVal ProductGroupCode As String, ByVal ProductDeptCode As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strCondition As String
        Dim strSQLCreate As String

        Dim AllProductLevelWhere = GetSelectShopAndItsMasterShop(groupOfProductLevelID, objCnn)
        strCondition = " AND a.ProductLevelID IN (" & AllProductLevelWhere & ") "

        If ProductGroupCode <> "0" Then
            strCondition &= " AND b.ProductGroupCode='" & Replace(ProductGroupCode, "'", "''") & "'"
        End If

        If ProductDeptCode <> "0" Then
            strCondition &= " AND c.ProductDeptCode='" & Replace(ProductDeptCode, "'", "''") & "'"
        End If

        strSQLCreate = "SELECT c.ProductDeptCode,c.ProductDeptName,c.ProductDeptOrdering,count(*) FROM ProductLevel a LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 " & strCondition & " GROUP BY c.ProductDeptCode,c.ProductDeptName,c.ProductDeptOrdering"
        Dim dtbx As DataTable = objDB.List(strSQLCreate, objCnn)
        Dim dtb As DataTable

        Dim fldCreateTimeTmp As String = NOW.Year.ToString & NOW.Month.ToString & NOW.Day.ToString & NOW.Hour.ToString & NOW.Minute.ToString & NOW.Second.ToString & NOW.Millisecond.ToString
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDept" & fldCreateTimeTmp, objCnn)
        objDB.sqlExecute("create table DummyDept" & fldCreateTimeTmp & " (ProductDeptCode varchar(50), ProductDeptName varchar(100), Ordering int, Total int)", objCnn)
        ' INSERT ... SELECT fills the columns by position: code, name, ordering, then the count
        ' into Total.
        objDB.sqlExecute("insert into DummyDept" & fldCreateTimeTmp & " " & strSQLCreate, objCnn)

        dtb = objDB.List("select * from DummyDept" & fldCreateTimeTmp & " order by Ordering", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDept" & fldCreateTimeTmp, objCnn)

        Return dtb
    End Function


End Class
