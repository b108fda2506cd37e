Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports pRoMiSeLicenseLib


Partial Public Class CCategory
    ''' <summary>
    ''' Form keys shaped like "Price:shop:priceId:productId" carry a numeric posted price. For
    ''' example, "Price:12:40:305" with "25" targets shop 12, price 40 and product 305. A key is
    ''' used only when its price and product pair is among the master main prices loaded for PIDList
    ''' and this sale mode. All writes share one serializable transaction, and the caller gets
    ''' "Success" or the exception message, never an exception.
    ''' </summary>
    Public Function PriceBranchUpdate(ByVal Request As Object, ByVal SaleMode As Integer, ByVal objCnn As MySqlConnection) As String
        Dim Params As Collections.Specialized.NameValueCollection = Request.Form()
        Dim VarList() As String = Params.AllKeys()
        ' This stays "0" when PIDList is missing or fails IsIdList, so the IN list below is never
        ' empty.
        Dim Result As String = "0"
        Dim query, query1, query2, query3, query4, query_O As String
        Dim FromDate, ToDate As Date
        Dim PriceDataV As DataTable
        Dim PriceDataRow As DataRow()
        Dim UpdateDate As String = DateTimeUtil.CurrentDateTime()
        Dim myCultureInfo As System.Globalization.CultureInfo
        myCultureInfo = System.Globalization.CultureInfo.InvariantCulture

        Dim i As Integer
        Dim VarData() As String
        Dim trans As MySqlTransaction
        Dim YearID As String
        Dim ProductLevelID As String
        Dim ProductID As String
        Dim PriceID As String
        Dim strBuilderID3 As System.Text.StringBuilder

        If Request.Form("PIDList") Is Nothing = False AndAlso IsIdList(Request.Form("PIDList").ToString) Then
            Result = Request.Form("PIDList")
        End If

        'Price Data
        PriceDataV = objDB.List("select * from ProductPrice WHERE ProductID IN (" & Result & ") AND SaleMode=" & SaleMode.ToString & " AND MainPrice=1", objCnn)

        trans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For i = 0 To VarList.GetUpperBound(0)
                ' IndexOf matches "Price:" anywhere in the key, not only at its start, and
                ' segments past the fourth are ignored.
                If VarList(i).IndexOf("Price:") <> -1 Then
                    VarData = VarList(i).Split(":")
                    If VarData.Length >= 4 AndAlso IsIdList(VarData(1)) AndAlso IsIdList(VarData(2)) AndAlso IsIdList(VarData(3)) Then
                        ProductLevelID = VarData(1)
                        PriceID = VarData(2)
                        ProductID = VarData(3)
                        If IsNumeric(Request.Form(VarList(i))) Then
                            query = "ProductPriceID=" & PriceID & " AND ProductID=" & ProductID
                            ' A key whose pair has no master row is skipped entirely: no delete,
                            ' no insert and no UpdateDate change.
                            PriceDataRow = PriceDataV.Select(query)
                            If PriceDataRow.GetUpperBound(0) >= 0 Then
                                'Delete ProductPriceOverwrite first
                                objDB.sqlExecute("DELETE FROM ProductPriceOverwrite WHERE ProductLevelID=" & ProductLevelID & " AND ProductPriceID=" & PriceID & " AND ProductID=" & ProductID & " AND SaleMode=" & SaleMode.ToString, objCnn, trans)

                                If PriceDataRow(0)("ProductPrice") <> Request.Form(VarList(i)) Then
                                    If IsNumeric(Request.Form(VarList(i))) Then
                                        ' The override copies every other column from the master
                                        ' price row. Only the shop ID and the posted price come
                                        ' from the form.
                                        objDB.sqlExecute("insert into productpriceoverwrite (ProductLevelID,ProductPriceID,ProductID,ProductPrice,MainPrice,SaleMode,PriceRemark,PrepaidPrice,FromDate,ToDate) select " & ProductLevelID & ",ProductPriceID,ProductID," & Request.Form(VarList(i)).ToString & ",MainPrice,SaleMode,PriceRemark,PrepaidPrice,FromDate,ToDate from ProductPrice WHERE ProductPriceID=" & PriceID & " AND ProductID=" & ProductID & " AND SaleMode=" & SaleMode.ToString, objCnn, trans)
                                        FromDate = CDate(PriceDataRow(0)("FromDate"))
                                        ' The date is one day before the master price's FromDate.
                                        ' It is written as an ODBC date literal with the invariant
                                        ' culture, so the text does not depend on regional
                                        ' settings.
                                        ToDate = FromDate.AddDays(-1)
                                        query3 = "{ d '" & ToDate.ToString("yyyy-MM-dd", myCultureInfo) & "' }"
                                        'Set OldProduct ToDate
                                        query4 = "Update ProductPriceOverWrite Set ToDate = " & query3 & " Where ProductID = " & ProductID & " AND SaleMode = " & SaleMode & " AND ProductPriceID <> " & PriceID & " AND  ToDate = {d '9999-01-01'} AND ProductLevelID = " & ProductLevelID
                                        objDB.sqlExecute(query4, objCnn, trans)

                                    End If
                                End If
                                ' This runs for every matched key, including ones where the posted
                                ' price equals the master price. UpdateDate is inserted exactly as
                                ' DateTimeUtil.CurrentDateTime returned it, with no quotes added.
                                objDB.sqlExecute("UPDATE Products SET UpdateDate=" & UpdateDate & " WHERE ProductID=" & ProductID, objCnn, trans)
                            End If
                        End If
                    End If
                End If
            Next
            ' Any failure in the loop rolls back every delete, insert and update made for this
            ' request.
            trans.Commit()
            PriceBranchUpdate = "Success"
        Catch ex As Exception
            trans.Rollback()
            PriceBranchUpdate = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads the products matching the optional filters, the shops under the level's master shop,
    ''' and the open prices for both: master prices and per-shop overrides. The ID lists handed back
    ''' start with "0", for example "0,305,306", unlike the lists from ProductGroupByBranch.
    ''' </summary>
    Public Function PriceSetUp(ByRef ShopData As DataTable, ByRef ProductData As DataTable, ByRef PriceData As DataTable, ByRef ShopIDL As String, ByRef PIDList As String, ByVal ProductLevelID As String, ByVal ProductGroupID As String, ByVal ProductDeptID As String, ByVal ProductID As String, ByVal SaleMode As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strBuilderID As System.Text.StringBuilder
        Dim strBuilderID3 As System.Text.StringBuilder
        Dim i, MasterShopID As Integer
        Dim query As String = ""
        Dim query2 As String
        Dim query_OW, query_ShopData As String
        Dim Shop_OWID, PID As String
        Dim DateStr As String

        ' Each non-empty filter adds one AND condition against the pg and pd aliases of the
        ' product query below.
        If Trim(ProductLevelID) <> "" Then
            query = query & " AND pg.ProductLevelID=" & ProductLevelID
        End If
        If Trim(ProductGroupID) <> "" Then
            query = query & " AND pg.ProductGroupID=" & ProductGroupID
        End If
        If Trim(ProductDeptID) <> "" Then
            query = query & " AND pd.ProductDeptID=" & ProductDeptID
        End If

        Dim RowData() As DataRow
        ' MasterShopID stays 0 when no level row is found.
        Dim ds As DataTable = objDB.List("select MasterShop from ProductLevel where ProductLevelID=" & ProductLevelID, objCnn)
        MasterShopID = 0
        If ds.Rows.Count > 0 Then
            MasterShopID = ds.Rows(0)("MasterShop")
        End If

        'Setup Product Data
        ProductData = objDB.List("select * from Products p, ProductDept pd, ProductGroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 " & query & " order by ProductOrdering,p.ProductCode", objCnn)

        'Setup Shop Data 
        ShopData = objDB.List("select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShop=" & MasterShopID.ToString & " UNION select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShopLink=" & MasterShopID.ToString & " order by ProductLevelOrder, ProductLevelCode", objCnn)
        strBuilderID = New System.Text.StringBuilder
        For i = 0 To ShopData.Rows.Count - 1
            ' Every ID is prefixed with a comma, and a leading "0" is added afterwards, so shops 3
            ' and 5 give "0,3,5". With no shop rows the list stays empty.
            strBuilderID = strBuilderID.Append("," & ShopData.Rows.Item(i).Item("ProductLevelID").ToString)
        Next
        query2 = ""
        query2 = strBuilderID.ToString
        If Trim(query2) <> "" Then
            query2 = "0" & query2
        End If

        strBuilderID3 = New System.Text.StringBuilder
        For i = 0 To ProductData.Rows.Count - 1
            strBuilderID3 = strBuilderID3.Append("," & ProductData.Rows.Item(i).Item("ProductID").ToString)
        Next
        PID = ""
        PID = strBuilderID3.ToString
        If Trim(PID) <> "" Then
            ' With no products, PID becomes "0", so the product IN lists below are never empty.
            PID = "0" & PID
        Else
            PID = "0"
        End If

        ' The first half reads open master prices and labels each one with the requested level ID
        ' as a constant column. The second half adds open overrides for every listed shop. A row
        ' counts as open when its ToDate is the far-future marker, and UNION drops rows that are
        ' identical in every column.
        query_OW = "select " & ProductLevelID & " As ProductLevelID,ProductPriceID,ProductID,ProductPrice,MainPrice,SaleMode,PriceRemark,PrepaidPrice,FromDate,ToDate from ProductPrice where ProductID IN (" & PID & ") AND ToDate = { d '9999-01-01' } AND SaleMode=" & SaleMode.ToString & " UNION select ProductLevelID,ProductPriceID,ProductID,ProductPrice,MainPrice,SaleMode,PriceRemark,PrepaidPrice,FromDate,ToDate from productpriceoverwrite where ToDate = { d '9999-01-01' } AND SaleMode=" & SaleMode.ToString & " AND ProductLevelID IN (" & query2 & ") AND ProductID IN (" & PID & ")"

        PriceData = objDB.List(query_OW, objCnn)

        ' These lists are handed back only after every query has run.
        ShopIDL = query2
        PIDList = PID

        PriceSetUp = "Success"
    End Function
    ''' <summary>
    ''' For each posted group and shop, this clears the pair's override. For shops other than the
    ''' query string's ProductLevelID, it then copies the master group as a switched-off override.
    ''' AV keys then set the active flag, and overrides whose flag equals the master's are removed.
    ''' All steps share one serializable transaction, and the result is "Success" or the exception
    ''' message.
    ''' </summary>
    Public Function ProductGroupByBranchUpdate(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim Params As Collections.Specialized.NameValueCollection = Request.Form()
        Dim VarList() As String = Params.AllKeys()

        Dim UpdateDate As String = DateTimeUtil.CurrentDateTime()

        Dim i, j, k As Integer
        Dim VarData() As String
        Dim trans As MySqlTransaction
        Dim YearID As String
        Dim ProductLevelID As String
        Dim ProductID As String
        Dim PreCode As String
        Dim ProductGroupData As DataTable
        Dim ProductGroupShopData As DataTable
        Dim ProductGroupFiedl As String
        ' The default "0" keeps the IN list for the master rows from being empty, and the AV loop
        ' later reuses this variable.
        Dim ProductGroupID As String = "0"
        Dim ShopID As String = "0"
        Dim ProListD(), ShopIDD() As String
        Dim ds As DataTable
        Dim VarDataY() As String
        Dim VarDataYID() As String

        ' A list that fails IsIdList, such as "3,,7", is treated as missing. The resulting empty
        ' array makes the copy and clean-up loops run no times.
        If Request.Form("PIDList") Is Nothing = False AndAlso IsIdList(Request.Form("PIDList").ToString) Then
            ProductGroupID = Request.Form("PIDList")
            ProListD = Request.Form("PIDList").Split(","c)
        Else
            ProListD = New String() {}
        End If

        If Request.Form("ShopIDList") Is Nothing = False AndAlso IsIdList(Request.Form("ShopIDList").ToString) Then
            ShopIDD = Request.Form("ShopIDList").Split(","c)
        Else
            ShopIDD = New String() {}
        End If

        ' This collects every ProductGroup column except ProductLevelID, each prefixed by a comma.
        ' Leaving ProductLevelID out lets the INSERT below put the shop ID in its place.
        ' ProductGroupOverwrite must hold these same columns.
        ds = objDB.List("DESCRIBE ProductGroup", objCnn)
        ProductGroupFiedl = ""
        For i = 0 To ds.Rows.Count - 1
            If ds.Rows(i)("Field") <> "ProductLevelID" Then
                ProductGroupFiedl = ProductGroupFiedl + ("," + ds.Rows(i)("Field"))
            End If

        Next
        ' Master rows are read before the transaction, and the clean-up loop compares overrides
        ' against their ProductGroupActivate values.
        ProductGroupData = objDB.List("select * from ProductGroup WHERE ProductGroupID IN (" & ProductGroupID & ") AND Deleted=0", objCnn)

        trans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            'Setup ProductGroupOverwrite
            For i = 0 To ProListD.Length - 1
                For j = 0 To ShopIDD.Length - 1
                    'Delete ProductGroupOverwrite first
                    objDB.sqlExecute("DELETE FROM ProductGroupOverwrite WHERE ProductLevelID=" & ShopIDD(j) & " AND ProductGroupID=" & ProListD(i), objCnn, trans)
                    ' The comparison is on raw strings, so " 5" and "5" differ. The matching shop
                    ' gets no override row.
                    If Not ShopIDD(j) = Request.QueryString("ProductLevelID").ToString Then
                        objDB.sqlExecute("INSERT INTO ProductGroupOverwrite (ProductLevelID" & ProductGroupFiedl & ") SELECT " & ShopIDD(j) & ProductGroupFiedl & " FROM ProductGroup WHERE ProductGroupID=" & ProListD(i), objCnn, trans)
                        'Set ProductGroupActivate of ProductGroupOverwrite = 0
                        objDB.sqlExecute("UPDATE ProductGroupOverwrite SET ProductGroupActivate=0 WHERE ProductLevelID=" & ShopIDD(j) & " AND ProductGroupID=" & ProListD(i), objCnn, trans)
                    End If
                Next
            Next

            ' A key like "AV:12:7" with value "1" sets ProductGroupActivate to 1 for shop 12 and
            ' group 7. The update touches only existing override rows, so a pair without one is
            ' left unchanged.
            For k = 0 To VarList.GetUpperBound(0)
                VarData = VarList(k).Split(":")
                If VarData.Length >= 3 AndAlso IsIdList(VarData(1)) AndAlso IsIdList(VarData(2)) Then
                    ProductLevelID = VarData(1)
                    ProductGroupID = VarData(2)
                    ' IndexOf finds "AV:" anywhere in the key, and non-numeric posted values are
                    ' ignored.
                    If VarList(k).IndexOf("AV:") <> -1 Then
                        If IsNumeric(Request.Form(VarList(k))) Then
                            objDB.sqlExecute("UPDATE ProductGroupOverwrite SET ProductGroupActivate=" & Request.Form(VarList(k)).ToString & " WHERE ProductLevelID=" & ProductLevelID.ToString & " AND ProductGroupID=" & ProductGroupID.ToString, objCnn, trans)
                        End If
                    End If
                End If
            Next

            ' The select runs inside the transaction, so it sees the copies and flags written
            ' above. A matching row means the shop does not differ from the master, so the
            ' override is removed.
            For i = 0 To ProductGroupData.Rows.Count - 1
                For j = 0 To ShopIDD.Length - 1
                    ProductGroupShopData = objDB.List("SELECT * FROM ProductGroupOverwrite WHERE ProductLevelID=" & ShopIDD(j).ToString & " AND ProductGroupID=" & ProductGroupData.Rows(i)("ProductGroupID").ToString & " AND ProductGroupActivate=" & ProductGroupData.Rows(i)("ProductGroupActivate").ToString, objCnn, trans)
                    'Check ProductGroupOverwrite and Delete if non change
                    If ProductGroupShopData.Rows.Count > 0 Then
                        objDB.sqlExecute("delete from ProductGroupOverwrite WHERE ProductLevelID=" & ShopIDD(j).ToString & " AND ProductGroupID=" & ProductGroupData.Rows(i)("ProductGroupID").ToString, objCnn, trans)
                    End If
                Next
            Next
            trans.Commit()
            ProductGroupByBranchUpdate = "Success"
        Catch ex As Exception
            trans.Rollback()
            ProductGroupByBranchUpdate = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads the master shop of the given level, the groups matching the optional filter, the shops
    ''' under that master, and the stored group overrides for those shops and groups. The lists
    ''' handed back are comma-separated without a leading "0", the shape ProductGroupByBranchUpdate
    ''' splits. It returns "Success" unless a query throws.
    ''' </summary>
    Public Function ProductGroupByBranch(ByRef ShopData As DataTable, ByRef ProductData As DataTable, ByRef ProductShopData As DataTable, ByRef ShopIDL As String, ByRef PIDList As String, ByVal ProductLevelID As String, ByVal ProductGroupID As String, ByVal objCnn As MySqlConnection) As String
        Dim strBuilderID As System.Text.StringBuilder
        Dim strBuilderID3 As System.Text.StringBuilder
        Dim i, MasterShopID As Integer
        Dim query As String = ""
        Dim query2 As String
        Dim query_PS, query_ShopData As String
        Dim Shop_PSID, PID As String
        Dim DateStr As String

        ' The "0=0" in the query below lets this optional filter start with AND.
        If Trim(ProductGroupID) <> "" Then
            query = query & " AND ProductGroupID=" & ProductGroupID
        End If

        Dim RowData() As DataRow
        ' MasterShopID stays 0 when the level has no row.
        Dim ds As DataTable = objDB.List("select MasterShop from ProductLevel where ProductLevelID=" & ProductLevelID, objCnn)
        MasterShopID = 0
        If ds.Rows.Count > 0 Then
            MasterShopID = ds.Rows(0)("MasterShop")
        End If

        ProductData = objDB.List("select * from ProductGroup where 0=0 " & query, objCnn)
        'Setup Shop Data 
        ShopData = objDB.List("select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShop=" & MasterShopID.ToString & " UNION select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShopLink=" & MasterShopID.ToString & " order by ProductLevelOrder, ProductLevelCode", objCnn)
        strBuilderID = New System.Text.StringBuilder
        For i = 0 To ShopData.Rows.Count - 1
            ' The first ID is written without a comma, giving a list like "3,5,8".
            If (i) = 0 Then
                strBuilderID = strBuilderID.Append(ShopData.Rows.Item(i).Item("ProductLevelID").ToString)
            Else
                strBuilderID = strBuilderID.Append("," & ShopData.Rows.Item(i).Item("ProductLevelID").ToString)
            End If

        Next
        query2 = ""
        query2 = strBuilderID.ToString

        strBuilderID3 = New System.Text.StringBuilder
        For i = 0 To ProductData.Rows.Count - 1
            If (i) = 0 Then
                strBuilderID3 = strBuilderID3.Append(ProductData.Rows.Item(i).Item("ProductGroupID").ToString)
            Else
                strBuilderID3 = strBuilderID3.Append("," & ProductData.Rows.Item(i).Item("ProductGroupID").ToString)
            End If

        Next
        PID = ""
        PID = strBuilderID3.ToString

        ' An empty group list is replaced by "0" so the IN list stays valid.
        query_PS = "select * from ProductGroupOverwrite where Deleted=0 AND ProductLevelID IN (" & query2 & ") AND ProductGroupID IN (" & If(PID = "", "0", PID) & ")"

        ProductShopData = objDB.List(query_PS, objCnn)

        ShopIDL = query2
        PIDList = PID

        ProductGroupByBranch = "Success"
    End Function
    ''' <summary>
    ''' Accepts only text in which every comma part parses as a Long with NumberStyles.Integer,
    ''' which allows a sign and surrounding spaces. For example, " 5,-2" passes, while Nothing, "",
    ''' "3,,7" and "3x" fail. The value is not rewritten, so callers use it exactly as given.
    ''' </summary>
    Private Shared Function IsIdList(ByVal value As String) As Boolean
        Dim id As Long
        If value Is Nothing Then
            Return False
        End If
        For Each part As String In value.Split(","c)
            If Not Long.TryParse(part, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
