' Loads and saves per-branch overrides of product department rows. ProductDeptByBranch gathers the
' departments, the shops tied to one master shop and their existing override rows, and hands back
' the shop and department id lists through ByRef parameters. ProductDeptByBranchUpdate takes a
' posted form carrying those lists and, in one serializable transaction, rebuilds override rows
' for each department and shop, applies posted activation flags, then drops overrides that match
' the master department.
#Region "Product Department Extension"
Imports System
Imports System.Math
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl
Imports pRoMiSeLanguage
Imports pRoMiSeUtil

Partial Public Class CCategory

    ''' <summary>
    ''' Parsing as Long throws on empty, non-numeric or oversized text, so only integer text is
    ''' returned; for example " 0042 " becomes "42".
    ''' </summary>
    Private Shared Function ToSqlId(ByVal value As String) As String
        Return Long.Parse(Trim(value)).ToString()
    End Function

    ''' <summary>
    ''' Each comma-separated piece goes through ToSqlId, so "3, 7" becomes "3,7", while an empty
    ''' piece such as a trailing comma throws.
    ''' </summary>
    Private Shared Function ToSqlIdList(ByVal value As String) As String
        Dim parts As String() = value.Split(","c)
        For x As Integer = 0 To parts.Length - 1
            parts(x) = ToSqlId(parts(x))
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Expects form fields PIDList and ShopIDList, keys shaped
    ''' "AV:&lt;ProductLevelID&gt;:&lt;ProductDeptID&gt;", and ProductLevelID in the query string.
    ''' Returns "Success", or the exception message after rollback; errors before the Try, such as a
    ''' bad PIDList, reach the caller.
    ''' </summary>
    Public Function ProductDeptByBranchUpdate(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim nvc As System.Collections.Specialized.NameValueCollection = Request.Form
        Dim arr As String() = nvc.AllKeys
        Dim sp As String
        Dim prd As String
        Dim dt As DataTable
        Dim dtList As DataTable
        Dim I, J, n As Integer
        Dim ary As String()
        Dim objTrans As MySqlTransaction
        Dim dtDept As DataTable
        Dim PIDList As String = "0"
        Dim PLID, PDID As String
        Dim arrPID() As String
        Dim arrSID() As String

        If Not Request.Form("PIDList") Is Nothing Then
            PIDList = Request.Form("PIDList")
            arrPID = Request.Form("PIDList").Split(","c)
        Else
            ' An empty array makes the copy and cleanup loops below do nothing.
            ReDim arrPID(-1)
        End If
        If Not Request.Form("ShopIDList") Is Nothing Then
            arrSID = Request.Form("ShopIDList").Split(","c)
        Else
            ReDim arrSID(-1)
        End If

        ' Builds the ProductDept column list with a leading comma, so columns A and B give ",A,B".
        ' This lets it follow ProductLevelID in both the INSERT column list and the SELECT list.
        dtDept = objDB.List("DESCRIBE ProductDept", objCnn)
        sp = ""
        For I = 0 To dtDept.Rows.Count - 1
            sp += "," + dtDept.Rows(I)("Field")
        Next
        ' Master rows are read before the transaction starts and are used later as the baseline
        ' for cleanup.
        prd = "select * from ProductDept WHERE ProductDeptID IN (" + ToSqlIdList(PIDList) + ") AND Deleted=0"
        dt = objDB.List(prd, objCnn)

        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Dim status As String

        Try

            For I = 0 To arrPID.Length - 1
                For J = 0 To arrSID.Length - 1
                    ' Deleting each pair first means a repeated save does not leave duplicate
                    ' override rows.
                    objDB.sqlExecute("DELETE FROM ProductDeptOverwrite WHERE ProductLevelID=" + ToSqlId(arrSID(J)) + " AND ProductDeptID=" + ToSqlId(arrPID(I)), objCnn, objTrans)
                    ' The query-string shop gets no override row. Every other shop gets a copy of
                    ' the master row with activation forced to 0. The comparison is on raw text.
                    If arrSID(J) <> Request.QueryString("ProductLevelID").ToString() Then
                        objDB.sqlExecute("INSERT INTO ProductDeptOverwrite (ProductLevelID" + sp + ") SELECT " + ToSqlId(arrSID(J)) + sp + " FROM ProductDept WHERE ProductDeptID=" + ToSqlId(arrPID(I)), objCnn, objTrans)
                        objDB.sqlExecute("UPDATE ProductDeptOverwrite SET ProductDeptActivate=0 WHERE ProductLevelID=" + ToSqlId(arrSID(J)) + " AND ProductDeptID=" + ToSqlId(arrPID(I)), objCnn, objTrans)
                    End If
                Next
            Next
            For n = 0 To arr.GetUpperBound(0)
                ary = arr(n).Split(":")
                ' Keys with fewer than two colons are skipped. "AV:" is matched anywhere in the
                ' key.
                If ary.Length >= 3 Then
                    PLID = ary(1)
                    PDID = ary(2)
                    If arr(n).IndexOf("AV:") <> -1 Then

                        ' Only numeric values are written. The UPDATE can only touch rows that the
                        ' copy loop just created.
                        If IsNumeric(Request.Form(arr(n))) Then

                            objDB.sqlExecute("UPDATE ProductDeptOverwrite SET ProductDeptActivate=" + Request.Form(arr(n)).ToString() + " WHERE ProductLevelID=" + ToSqlId(PLID) + " AND ProductDeptID=" + ToSqlId(PDID), objCnn, objTrans)
                        End If
                    End If
                End If
            Next
            ' An override whose ProductDeptActivate equals the master's is deleted, so only
            ' differing rows survive. For example, if the master is 1, a posted 1 removes the row
            ' and a posted 0 keeps it.
            For I = 0 To dt.Rows.Count - 1
                For J = 0 To arrSID.Length - 1
                    dtList = objDB.List("SELECT * FROM ProductDeptOverwrite WHERE ProductLevelID=" & ToSqlId(arrSID(J)) & " AND ProductDeptID=" & dt.Rows(I).Item("ProductDeptID").ToString() & " AND ProductDeptActivate=" & dt.Rows(I).Item("ProductDeptActivate").ToString(), objCnn, objTrans)
                    If dtList.Rows.Count > 0 Then
                        objDB.sqlExecute("delete from ProductDeptOverwrite WHERE ProductLevelID=" & ToSqlId(arrSID(J)) & " AND ProductDeptID=" & dt.Rows(I).Item("ProductDeptID").ToString(), objCnn, objTrans)
                    End If
                Next
            Next

            objTrans.Commit()
            status = "Success"
        Catch ex As Exception
            objTrans.Rollback()
            status = ex.Message
        End Try

        Return status

    End Function

    ''' <summary>
    ''' Fills ShopData with shops whose MasterShop or MasterShopLink matches the master of
    ''' ProductLevelID. Fills ProductData with all departments, or one if ProductDeptID is given.
    ''' ProductShopData receives the non-deleted overrides for those ids.
    ''' </summary>
    Public Function ProductDeptByBranch(ByRef ShopData As DataTable, ByRef ProductData As DataTable, ByRef ProductShopData As DataTable, ByRef ShopIDL As String, ByRef PIDList As String, ByVal ProductLevelID As String, ByVal ProductDeptID As String, ByVal objCnn As MySqlConnection) As String
        Dim I As Integer
        Dim PIDL, SIDL, SQL As String
        Dim MasterShopID As Integer = 0
        Dim MasterShop As DataTable
        Dim StrShopIDL As System.Text.StringBuilder
        Dim StrPIDL As System.Text.StringBuilder
        Dim ProdDeptSQL As String = ""

        If Trim(ProductDeptID) <> "" Then
            ProdDeptSQL += " AND pd.ProductDeptID=" + ToSqlId(ProductDeptID)
        End If

        MasterShop = objDB.List("select MasterShop from ProductLevel where ProductLevelID=" + ToSqlId(ProductLevelID), objCnn)

        ' With no matching ProductLevel row, MasterShopID stays 0.
        If (MasterShop.Rows.Count > 0) Then
            MasterShopID = MasterShop.Rows(0)("MasterShop")
        End If

        ProductData = objDB.List("select * from ProductDept pd where 0=0 " + ProdDeptSQL, objCnn)
        ' UNION merges shops found by both conditions into one row each.
        ShopData = objDB.List("select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShop=" + MasterShopID.ToString + " UNION select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShopLink=" + MasterShopID.ToString + " order by ProductLevelOrder, ProductLevelCode", objCnn)

        StrShopIDL = New System.Text.StringBuilder
        For I = 0 To ShopData.Rows.Count - 1
            ' A comma is written only between ids, so ids 4 and 9 give "4,9".
            If I = 0 Then
                StrShopIDL = StrShopIDL.Append(ShopData.Rows(I)("ProductLevelID").ToString())
            Else
                StrShopIDL = StrShopIDL.Append("," + ShopData.Rows(I)("ProductLevelID").ToString())
            End If
        Next
        SIDL = ""
        SIDL = StrShopIDL.ToString()

        StrPIDL = New System.Text.StringBuilder
        For I = 0 To ProductData.Rows.Count - 1
            If I = 0 Then
                StrPIDL = StrPIDL.Append(ProductData.Rows(I)("ProductDeptID").ToString())
            Else
                StrPIDL = StrPIDL.Append("," + ProductData.Rows(I)("ProductDeptID").ToString())
            End If
        Next
        PIDL = ""
        PIDL = StrPIDL.ToString()

        ' An empty department list becomes "0" so the IN clause keeps at least one value.
        SQL = "select * from ProductDeptOverwrite where Deleted=0 AND ProductLevelID IN (" & SIDL & ") AND ProductDeptID IN (" & If(PIDL = "", "0", PIDL) & ")"
        ProductShopData = objDB.List(SQL, objCnn)

        ShopIDL = SIDL
        PIDList = PIDL

        Return "Success"
    End Function

End Class
#End Region
