#Region "Imports"

Imports System
Imports system.Data
Imports system.Web
Imports System.Web.Mail
Imports System.Web.HttpServerUtility
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSe.Util
Imports CostingClass
Imports CostingClass.CCostTransaction
Imports BackOfficeClass
Imports System.Collections.Specialized

#End Region

Partial Public Class CPreferences

#Region "Deposit Bank"

    ''' <summary>
    ''' A form BankID of 0 creates a new bank with ID MAX(BankID)+1. When the table is empty, MAX is
    ''' NULL, fails IsNumeric, and the ID becomes 1. Any other BankID updates that bank's name,
    ''' description and account number. The method always returns "Success".
    ''' </summary>
    Public Function AddUpdateDepositBank(ByVal Request As Object, ByVal objCnn As MySQLConnection) As String
        Dim rsTemp As DataTable
        Dim BankID As Integer
        Dim strSQL As String

        ' The form value is compared with 0 through late binding, so a non-numeric BankID throws
        ' here.
        If Request.Form("BankID") = 0 Then
            rsTemp = objDB.List("SELECT MAX(BankID) AS MAXID FROM DepositBank", objCnn)
            If IsNumeric(rsTemp.Rows(0)("MAXID")) Then
                BankID = rsTemp.Rows(0)("MAXID") + 1
            Else
                BankID = 1
            End If

            ' Text values have backslashes doubled first and then single quotes doubled. MySQL
            ' reads a backslash as an escape inside string literals by default. Example: A'B\C is
            ' written as 'A''B\\C'.
            strSQL = "insert into DepositBank (BankID,BankName,BankDesp,BankAccountNo,Deleted) values (" & _
                      BankID.ToString & _
                      ",'" & Replace(Replace(Request.Form("BankName"), "\", "\\"), "'", "''") & _
                      "','" & Replace(Replace(Request.Form("BankDesp"), "\", "\\"), "'", "''") & _
                      "','" & Replace(Replace(Request.Form("BankAccountNo"), "\", "\\"), "'", "''") & _
                      "',0)"
        Else
            BankID = CInt(Request.Form("BankID"))
            strSQL = "update DepositBank SET " & _
                      "BankName='" & Replace(Replace(Request.Form("BankName"), "\", "\\"), "'", "''") & _
                      "',BankDesp='" & Replace(Replace(Request.Form("BankDesp"), "\", "\\"), "'", "''") & _
                      "',BankAccountNo='" & Replace(Replace(Request.Form("BankAccountNo"), "\", "\\"), "'", "''") & _
                      "' where BankID=" & BankID.ToString
        End If

        ' One of the two branches above always sets strSQL, so the statement always runs.
        If strSQL <> "" Then objDB.sqlExecute(strSQL, objCnn)

        Return "Success"

    End Function

    ''' <summary>
    ''' Returns non-deleted banks, or one bank when BankID &gt; 0. A non-blank OrderString is placed
    ''' after ORDER BY as given; otherwise rows are sorted by BankName.
    ''' </summary>
    Public Function DepositBankData(ByVal BankID As Integer, ByVal OrderString As String, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strOrderBy As String = "BankName"
        Dim strSQL As String
        Dim rsTemp As DataTable


        If Trim(OrderString) <> "" Then
            strOrderBy = OrderString
        End If

        If BankID > 0 Then
            strSQLC = strSQLC & " AND BankID=" & BankID.ToString
        End If

        strSQL = "select * from DepositBank " & _
                  " where Deleted=0 " & strSQLC & _
                  " order by " & strOrderBy
        rsTemp = objDB.List(strSQL, objCnn)

        DepositBankData = rsTemp

    End Function

    ''' <summary>
    ''' A soft delete: the row and any DepositShopBank links to it remain, but queries that filter
    ''' on Deleted=0 no longer show the bank. The method always returns True.
    ''' </summary>
    Public Function DepositBankDel(ByVal BankID As Integer, ByVal objCnn As MySQLConnection) As Boolean
        Dim strSQLC As String = ""
        Dim strSQL As String

        strSQL = "update DepositBank set Deleted=1 where BankID= " & BankID.ToString
        objDB.sqlExecute(strSQL, objCnn)

        Return True

    End Function

    ''' <summary>
    ''' Returns bank-to-shop links where neither the bank nor the shop is deleted. It can filter by
    ''' bank and by shop, and by default sorts by bank name, then shop.
    ''' </summary>
    Public Function DepositBankShopData(ByVal BankID As Integer, ByVal ShopID As Integer, ByVal OrderString As String, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strOrderBy As String = "a.BankName,c.ProductLevelID"
        Dim strSQL As String
        Dim rsTemp As DataTable


        If Trim(OrderString) <> "" Then
            strOrderBy = OrderString
        End If

        If BankID > 0 Then
            strSQLC = strSQLC & " AND a.BankID=" & BankID.ToString
        End If

        If ShopID > 0 Then
            strSQLC = strSQLC & " AND b.ShopID=" & ShopID.ToString
        End If

        strSQL = "select * from DepositBank a, DepositShopBank b, ProductLevel c " & _
                  " where a.BankID=b.BankID AND b.ShopID=c.ProductLevelID AND c.Deleted=0 AND a.Deleted=0 " & strSQLC & _
                  " order by " & strOrderBy
        rsTemp = objDB.List(strSQL, objCnn)

        DepositBankShopData = rsTemp

    End Function


    ''' <summary>
    ''' Returns one row per live shop, with the bank linked as DefaultBank 1 in slot 1 and
    ''' DefaultBank 2 in slot 2. Outer joins keep shops with no link; their bank columns come back
    ''' NULL. OrderParam passes through CCategory.OrderColumnsOrDefault, with " a.ProductLevelName"
    ''' as the fallback.
    ''' </summary>
    Public Function DepositBankShopLink(ByVal ShopTypeID As Integer, ByVal ShopID As Integer, ByVal OrderParam As String, ByVal objCnn As MySQLConnection) As DataTable
        Dim rsTemp As DataTable
        Dim strSQL As String
        Dim strSQLC As String

        OrderParam = CCategory.OrderColumnsOrDefault(OrderParam, " a.ProductLevelName")

        strSQLC = ""
        If ShopID > 0 And IsNumeric(ShopID) Then
            strSQLC = strSQLC & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        If ShopTypeID >= 0 Then
        End If

        ' Each slot's _A and _B account aliases carry that slot's BankAccountNo.
        strSQL = "select a.ProductLevelID AS ShopID," & _
                            "a.ProductLevelName as ShopName," & _
                            "a.ProductLevelCode AS ShopCode," & _
                            "b.ShopID AS ShopID1," & _
                            "b.BankID AS BankID1," & _
                            "b1.BankName AS BankName1," & _
                            "b1.BankDesp As BankDesp1," & _
                            "c.ShopID AS ShopID2," & _
                            "c.BankID AS BankID2," & _
                            "b2.BankName AS BankName2, " & _
                            "b1.BankAccountNo AS BankAccountNo_A1, " & _
                            "b1.BankAccountNo As BankAccountNo_B1, " & _
                            "b2.BankAccountNo As BankAccountNo_B2, " & _
                            "b2.BankAccountNo AS BankAccountNo_A2," & _
                            "b2.BankDesp As BankDesp2" & _
                 " from ProductLevel a left outer join DepositShopBank b" & _
                             " ON a.ProductLevelID=b.ShopID AND b.DefaultBank=1" & _
                      " left outer join DepositBank b1" & _
                            " ON b.BankID=b1.BankID" & _
                      " left outer join DepositShopBank c" & _
                             " ON a.ProductLevelID=c.ShopID AND c.DefaultBank=2" & _
                      " left outer join DepositBank b2" & _
                            " ON c.BankID=b2.BankID" & _
                " where a.deleted=0 AND a.IsShop=1 " & strSQLC & _
                " order by " & OrderParam

        rsTemp = objDB.List(strSQL, objCnn)

        DepositBankShopLink = rsTemp

    End Function

    ''' <summary>
    ''' A generalised form of the overload above for NoBank slots. Slot i joins DepositShopBank as
    ''' "bi" on DefaultBank=i and DepositBank as "bii", adding ShopIDi, BankIDi, BankNamei,
    ''' BankDespi and BankAccountNo_Ai. Example: NoBank=2 adds b1/b11 and b2/b22. With NoBank 0,
    ''' only the three shop columns are returned.
    ''' </summary>
    Public Function DepositBankShopLink(ByVal NoBank As Integer, ByVal ShopTypeID As Integer, ByVal ShopID As Integer, ByVal OrderParam As String, ByVal objCnn As MySQLConnection) As DataTable
        Dim rsTemp As DataTable
        Dim strSQL As String
        Dim strSQLC As String

        OrderParam = CCategory.OrderColumnsOrDefault(OrderParam, " a.ProductLevelName")

        strSQLC = ""
        If ShopID > 0 And IsNumeric(ShopID) Then
            strSQLC = strSQLC & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        If ShopTypeID >= 0 Then
        End If

        Dim i As Integer
        Dim SQLA, SQLB As String

        SQLA = ""
        SQLB = ""
        ' SQLA and SQLB each start with their separator, so both can be appended directly after
        ' the fixed select and from parts.
        For i = 1 To NoBank
            SQLA = SQLA & ",b" & i.ToString & ".ShopID As ShopID" & i.ToString & _
                          ",b" & i.ToString & ".BankID As BankID" & i.ToString & _
                          ",b" & i.ToString & i.ToString & ".BankName As BankName" & i.ToString & _
                          ",b" & i.ToString & i.ToString & ".BankDesp As BankDesp" & i.ToString & _
                          ",b" & i.ToString & i.ToString & ".BankAccountNo As BankAccountNo_A" & i.ToString

            SQLB = SQLB & " left outer join DepositShopBank b" & i.ToString & _
                             " ON a.ProductLevelID=b" & i.ToString & ".ShopID AND b" & i.ToString & ".DefaultBank=" & i.ToString & _
                          " left outer join DepositBank b" & i.ToString & i.ToString & _
                             " ON b" & i.ToString & ".BankID=b" & i.ToString & i.ToString & ".BankID"

        Next i

        strSQL = "select a.ProductLevelID AS ShopID," & _
                            "a.ProductLevelName as ShopName," & _
                            "a.ProductLevelCode AS ShopCode" & _
                             SQLA & _
                " from ProductLevel a " & _
                        SQLB & _
                " where a.Deleted=0 AND a.IsShop=1" & strSQLC & _
                " order by " & OrderParam

        rsTemp = objDB.List(strSQL, objCnn)

        DepositBankShopLink = rsTemp

    End Function

    ''' <summary>
    ''' Scans the form for keys shaped "ShopIDn:shop", with n from 1 to 6. It reads the bank chosen
    ''' in that field and calls UpdateDepositBankShopLink for slot n; a non-numeric value becomes 0,
    ''' meaning no bank. Example: key "ShopID2:15" with value "4" puts bank 4 in shop 15's slot 2.
    ''' Keys are handled in form order, which matters because the update checks lower slots.
    ''' </summary>
    Public Function DepositBankShopLinkUpdate(ByVal Request As Object, ByVal objCnn As MySQLConnection) As String

        Dim ShopID As Integer
        Dim BankID As Integer


        Dim res() As String
        Dim fForm As NameValueCollection
        Dim fForm_keys(), tmpStr As String
        Dim i As Integer


        fForm = Request.Form
        fForm_keys = fForm.AllKeys
        For i = 0 To fForm_keys.GetUpperBound(0)

            tmpStr = fForm_keys(i)
            ' Keys without exactly one colon give a length other than 2 and are ignored.
            res = tmpStr.Split(":")
            If res.Length = 2 Then
                If res(0) = "ShopID1" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    ' The rebuilt key equals the current key, so the lookup reads this key's own
                    ' value.
                    tmpStr = "ShopID1" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 1)

                ElseIf res(0) = "ShopID2" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    tmpStr = "ShopID2" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 2)

                ElseIf res(0) = "ShopID3" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    tmpStr = "ShopID3" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 3)

                ElseIf res(0) = "ShopID4" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    tmpStr = "ShopID4" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 4)

                ElseIf res(0) = "ShopID5" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    tmpStr = "ShopID5" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 5)

                ElseIf res(0) = "ShopID6" And IsNumeric(res(1)) Then
                    ShopID = res(1).ToString
                    tmpStr = "ShopID6" & ":" & res(1)

                    If IsNumeric(Request.Form(tmpStr)) Then
                        BankID = Request.Form(tmpStr)
                    Else
                        BankID = 0
                    End If

                    Me.UpdateDepositBankShopLink(objCnn, ShopID, BankID, 6)

                End If

            End If
        Next

        DepositBankShopLinkUpdate = "Success"

    End Function

    ''' <summary>
    ''' If this bank already sits in a lower slot for the shop, only the requested slot is cleared,
    ''' so one shop never lists a bank twice. Otherwise, rows of this shop that hold this bank in
    ''' any slot or occupy this slot are deleted, then the new link is inserted when bankID &gt; 0.
    ''' Example: bank 4 in slot 3, set slot 1 to 4: slot 3's row is removed and slot 1 written.
    ''' </summary>
    Private Function UpdateDepositBankShopLink(ByVal objCnn As MySQLConnection, ByVal shopID As Integer, ByVal bankID As Integer, ByVal defaultBank As Integer) As Integer
        Dim strSql As String
        Dim rsTemp As DataTable

        strSql = "Select * From DepositShopBank " &
                    "Where ShopID = " & shopID & " AND BankID = " & bankID & " AND DefaultBank < " & defaultBank & " "
        rsTemp = objDB.List(strSql, objCnn)

        If rsTemp.Rows.Count > 0 Then
            strSql = "Delete From DepositShopBank Where ShopID = " & shopID & " AND DefaultBank = " & defaultBank & " "
            Return objDB.sqlExecute(strSql, objCnn)
        Else
            ' default bank
            strSql = "Delete From DepositShopBank Where ShopID = " & shopID & " AND (BankID = " & bankID & " OR DefaultBank = " & defaultBank & ") "
            objDB.sqlExecute(strSql, objCnn)

            ' A bankID of 0 leaves the slot empty after the delete. The method then returns 0
            ' instead of the sqlExecute result.
            If bankID > 0 Then
                strSql = "Insert INTO DepositShopBank(ShopID, BankID, DefaultBank) " &
                    "VALUES(" & shopID & ", " & bankID & ", " & defaultBank & ")"

                Return objDB.sqlExecute(strSql, objCnn)
            End If
        End If


        Return 0
    End Function

    ''' <summary>
    ''' Builds a dropdown source: a placeholder row (DummyOrdering 0, BankID 0, "--Select Bank--")
    ''' UNIONed with live banks (DummyOrdering 1). Bank rows add display strings "Desp:Name:Account"
    ''' and "Desp:Name:(Account)". The BankID filter applies only to the bank part, so the
    ''' placeholder always appears. The default ordering puts it first; a custom OrderString
    ''' replaces that ordering.
    ''' </summary>
    Public Function DepositBankData2(ByVal BankID As Integer, ByVal OrderString As String, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strOrderBy As String = "DummyOrdering,BankDesp,BankName"
        Dim strSQL As String
        Dim rsTemp As DataTable


        If Trim(OrderString) <> "" Then
            strOrderBy = OrderString
        End If

        If BankID > 0 Then
            strSQLC = strSQLC & " AND BankID=" & BankID.ToString
        End If

        ' In MySQL, CONCAT returns NULL when any part is NULL, so a bank with a NULL field gets
        ' NULL display strings.
        strSQL = "select 0 As DummyOrdering, 0 As BankID,'--Select Bank--' As BankName,'' As BankDesp,'' As BankDespB,'' As BankAccountNo_A,'' As BankAccountNo_B,'--Select Bank--' AS DisplayBankA,'--Select Bank--' AS DisplayBankB " & _
                          " UNION select 1 As DummyOrdering,BankID,BankName,BankDesp,BankDesp As BankDespB,BankAccountNo As BankAccountNo_A,'' As BankAccountNo_B,CONCAT(BankDesp,':',BankName,':',BankAccountNo) As DisplayBankA,CONCAT(BankDesp,':',BankName,':(',BankAccountNo,')') As DisplayBankB from DepositBank " & _
                  " where Deleted=0 " & strSQLC & _
                  " order by " & strOrderBy
        rsTemp = objDB.List(strSQL, objCnn)

        DepositBankData2 = rsTemp

    End Function

#End Region

#Region "Product Group Type"

    ''' <summary>
    ''' Returns all group types, or one type when the argument is positive. The "0=0" base lets
    ''' optional criteria be appended with AND.
    ''' </summary>
    Public Function ProductNewGroupTypeInfo(ByVal ProductNewGroupType As Integer, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strOrderBy As String = "ProductNewGroupType"
        Dim strSQL As String
        Dim rsTemp As DataTable


        If ProductNewGroupType > 0 Then
            strSQLC = strSQLC & " AND ProductNewGroupType=" & ProductNewGroupType.ToString
        End If

        strSQL = "select * from ProductNewGroupType" & _
                  " where 0=0 " & strSQLC & _
                  " order by " & strOrderBy
        rsTemp = objDB.List(strSQL, objCnn)

        ProductNewGroupTypeInfo = rsTemp

    End Function

    ''' <summary>
    ''' Returns the groups of one type, or of all types when the argument is not positive, sorted by
    ''' their ordering column.
    ''' </summary>
    Public Function ProductNewGroup(ByVal ProductNewGroupType As Integer, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strOrderBy As String = "ProductNewGroupOrdering"
        Dim strSQL As String
        Dim rsTemp As DataTable


        If ProductNewGroupType > 0 Then
            strSQLC = strSQLC & " AND ProductNewGroupType=" & ProductNewGroupType.ToString
        End If

        strSQL = "select * from ProductNewGroup" & _
                  " where 0=0 " & strSQLC & _
                  " order by " & strOrderBy
        rsTemp = objDB.List(strSQL, objCnn)

        ProductNewGroup = rsTemp

    End Function
    ''' <summary>
    ''' Lists every distinct product department code, with its mapping to a group of the given type
    ''' where one exists, plus that group's and type's rows. Type 0 means every type. Two scratch
    ''' tables are dropped, created and filled in order, then dropped again after the final query.
    ''' </summary>
    Public Function ProductNewGroupData(ByVal ProductNewGroupType As Integer, ByVal objCnn As MySQLConnection) As DataTable
        Dim strSQLC As String = ""
        Dim strSQL As String
        Dim rsTemp, rsTemp2 As DataTable
        Dim strIDList As String
        Dim cnt As Integer

        strSQL = "select * from ProductNewGroup "
        If ProductNewGroupType > 0 Then
            strSQL = strSQL + "where ProductNewGroupType = " & ProductNewGroupType.ToString
        End If
        rsTemp = objDB.List(strSQL, objCnn)

        strIDList = ""
        For cnt = 0 To rsTemp.Rows.Count - 1
            strIDList = strIDList & "," & rsTemp.Rows(cnt)("ProductNewGroupID").ToString
        Next
        ' The "0" prefix keeps the IN list valid. When the type has no groups, no mappings are
        ' copied and every department appears with NULL group columns.
        strIDList = "0" & strIDList
        'tempTable
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductDept", objCnn)
        objDB.sqlExecute("create table DummyProductDept (TotalRecord int, ProductDeptCode varchar(50))", objCnn)

        ' count(*) per code gives one row for each distinct department code. TotalRecord holds how
        ' many ProductDept rows share that code.
        strSQL = "select count(*),ProductDeptCode from ProductDept group by ProductDeptCode"
        objDB.sqlExecute("insert into DummyProductDept " & strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductMapping", objCnn)
        objDB.sqlExecute("create table DummyProductMapping (ProductNewGroupID int, ProductDeptCode varchar(50))", objCnn)
        ' Mappings are narrowed to this type's groups before the outer join. Departments mapped
        ' only to other types therefore still appear, with NULL mapping columns, rather than being
        ' dropped.
        strSQL = "select ProductNewGroupID,ProductDeptCode from ProductNewGroupMapping where ProductNewGroupID IN (" & strIDList & ")"
        objDB.sqlExecute("insert into DummyProductMapping " & strSQL, objCnn)

        ' A department mapped to several groups of the type yields one row per mapping, ordered by
        ' department code.
        strSQL = "select * from DummyProductDept a" & _
                    " left outer join DummyProductMapping b" & _
                    " ON a.ProductDeptCode=b.ProductDeptCode " & _
                    " left outer join ProductNewGroup c" & _
                    " ON b.ProductNewGroupID=c.ProductNewGroupID " & _
                    " left outer join ProductNewGroupType d" & _
                    " ON c.ProductNewGroupType=d.ProductNewGroupType " & _
                  " Where 0=0 " & strSQLC & _
                  " order by a.ProductDeptCode"
        rsTemp2 = objDB.List(strSQL, objCnn)

        ' The scratch tables are removed once the result is in memory. The returned DataTable does
        ' not depend on them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductDept", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductMapping", objCnn)

        ProductNewGroupData = rsTemp2

    End Function


#End Region

End Class
