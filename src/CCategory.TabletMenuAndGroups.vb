' Keeps catalogue data in step with menu, sale-mode, component, cost-group, shop-access and price
' tables, all through the shared objDB helper on a MySqlConnection that the caller supplies. Most
' writers use the same replace pattern: delete the rows that belong to one key, then insert fresh
' rows from the source tables or from a comma-separated ID list. Readers build a SQL string from
' optional filters, appending an AND clause only when the argument is positive, and return the
' DataTable or a comma-wrapped ID list. PriceRegionUpdate is the one method that groups its writes
' in a transaction. It rolls them all back together when any statement throws.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports System.Text.RegularExpressions
Imports DynamicProperty.DynamicProperty
Imports pRoMiSeLicenseLib.pRoMiSeLicenseLib
Imports System.Collections.Specialized
Imports POSMySQL.POSControl
Partial Public Class CCategory


#Region "iPad Manager"

    ''' <summary>
    ''' Mirrors one catalogue row (a group, a department or a product) into its menu table. It
    ''' deletes the menu row with the same ID, then runs an INSERT...SELECT against the source
    ''' tables, so repeated calls leave a single row. If the source row is gone, the delete still
    ''' runs and nothing is inserted, which removes the menu row. The return value is the table
    ''' check for the chosen branch. For any other TableName it stays at the Boolean default, False.
    ''' </summary>
    Public Function iPadManager(ByVal TableName As String, ByVal IDValue As Integer, ByVal Activate As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim CheckTableComponentExist As Boolean
        Dim UpdateDateTime As String
        Dim SQLExec As String()

        ' The timestamp is concatenated unquoted into the SELECT list, so the string must already
        ' be a valid MySQL value expression.
        UpdateDateTime = DateTimeUtil.CurrentDateTime()

        If TableName = "ProductGroup" Then
            CheckTableComponentExist = getProp.CheckTableExist("menugroup", objCnn)
            If CheckTableComponentExist = True Then

                objDB.sqlExecute("delete from menugroup where MenuGroupID=" & IDValue.ToString, objCnn)

                ' Both language name columns get the same ProductGroupName, and Activate is stored
                ' as the integer passed in.
                objDB.sqlExecute("insert into menugroup (MenuGroupID,ProductLevelID,MenuGroupName_0,MenuGroupName_1,MenuGroupOrdering,UpdateDate,Activate) " &
                                "select ProductGroupID,ProductLevelID,ProductGroupName,ProductGroupName,ProductGroupOrdering," & UpdateDateTime & "," & Activate.ToString() &
                                 " from ProductGroup WHERE ProductGroupID=" & IDValue.ToString(), objCnn)
            End If
        ElseIf TableName = "ProductDept" Then
            CheckTableComponentExist = getProp.CheckTableExist("menudept", objCnn)
            If CheckTableComponentExist = True Then

                objDB.sqlExecute("delete from menudept where MenuDeptID=" & IDValue.ToString, objCnn)

                ' The join to ProductGroup supplies MenuGroupID and ProductLevelID. A department
                ' whose group row is missing is deleted from menudept and not reinserted.
                objDB.sqlExecute("insert into menudept (MenuDeptID,MenuGroupID,ProductLevelID,MenuDeptName_0,MenuDeptName_1,MenuDeptOrdering,UpdateDate,Activate) " &
                                "select pd.ProductDeptID,pg.ProductGroupID,pg.ProductLevelID,pd.ProductDeptName,pd.ProductDeptName,pd.ProductDeptOrdering," & UpdateDateTime & "," & Activate.ToString() &
                                 " from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND pd.ProductDeptID=" & IDValue.ToString(), objCnn)
            End If
        ElseIf TableName = "Products" Then
            CheckTableComponentExist = getProp.CheckTableExist("menuitem", objCnn)
            If CheckTableComponentExist = True Then

                objDB.sqlExecute("delete from menuitem where MenuItemID=" & IDValue.ToString, objCnn)

                ' MenuItemID and ProductID both take p.ProductID. The description is cast to
                ' CHAR(100), which keeps at most 100 characters. The insert needs the full chain
                ' product to department to group, or nothing is added.
                objDB.sqlExecute("insert into menuitem (MenuItemID,ProductID,MenuDeptID,MenuGroupID,ProductLevelID,MenuName_0,MenuName_1,MenuDesc_0,MenuDesc_1,MenuImageLink,MenuItemOrdering,UpdateDate,Activate) " &
                "select p.ProductID,p.ProductID,pd.ProductDeptID,pg.ProductGroupID,pg.ProductLevelID,p.ProductName,p.ProductName,CAST(p.ProductDesp AS CHAR(100)),CAST(p.ProductDesp AS CHAR(100)),p.ProductPictureServer,p.ProductOrdering," & UpdateDateTime & "," & Activate.ToString() &
                 " from Products p, ProductDept pd, ProductGroup pg WHERE p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=" & IDValue.ToString(), objCnn)

            End If
        End If

        Return CheckTableComponentExist
    End Function


#End Region

#Region "Special Price"
    ''' <summary>
    ''' Saves the per-shop properties of every active sale mode from posted form fields. Each field
    ''' is named "SM_&lt;ColumnName&gt;|&lt;SaleModeID&gt;:&lt;ShopID&gt;". For example, column Abc,
    ''' sale mode 3 and shop 7 read the field "SM_Abc|3:7". ColData supplies ColumnName and
    ''' ColumnDataType for each editable column.
    ''' </summary>
    Public Function UpdateSaleModeProp(ByVal ShopID As Integer, ByVal Request As Object, ByVal ColData As DataTable, ByVal objCnn As MySqlConnection) As String
        Dim i, j As Integer
        Dim SQL, ColVal As String
        Dim UpdateField As String = ""
        Dim UpdateFieldText As String = ""
        Dim UpdateHistory As Boolean = False
        Dim tblSaleMode As DataTable
        Dim tblExists As DataTable

        ' Sale mode 1 and deleted sale modes are left out, so their property rows are never
        ' created or changed here.
        tblSaleMode = objDB.List("select * from SaleMode where SaleModeID>1 AND Deleted=0 order by SaleModeID", objCnn)

        For i = 0 To tblSaleMode.Rows.Count - 1
            tblExists = objDB.List("select * from salemodeproductlevelproperty where SaleMode=" & tblSaleMode.Rows(i).Item("SaleModeID").ToString & " AND ProductLevelID=" & ShopID.ToString, objCnn)
            ' A row holding only the two key columns is inserted first, so the per-column UPDATEs
            ' below always have a row to change. All other columns start at their table defaults.
            If tblExists.Rows.Count = 0 Then
                objDB.sqlExecute("insert into salemodeproductlevelproperty (SaleMode,ProductLevelID) values (" & tblSaleMode.Rows(i).Item("SaleModeID").ToString & "," & ShopID.ToString & ")", objCnn)
            End If

            For j = 0 To ColData.Rows.Count - 1
                ColVal = "SM_" + ColData.Rows(j).Item("ColumnName") + "|" + tblSaleMode.Rows(i).Item("SaleModeID").ToString() + ":" + ShopID.ToString()
                ' A column with no posted field keeps its stored value.
                If Not Request.Form(ColVal) Is Nothing Then
                    ' Numeric columns are written unquoted, and only when IsNumeric accepts the
                    ' input; anything else is skipped without notice. All other column types are
                    ' escaped with MySqlHelper.EscapeString and quoted.
                    If ColData.Rows(j).Item("ColumnDataType") = "numeric" Then

                        If IsNumeric(Request.Form(ColVal)) Then
                            objDB.sqlExecute("UPDATE salemodeproductlevelproperty set " + ColData.Rows(j).Item("ColumnName") + "=" + Request.Form(ColVal).ToString() + " where SaleMode=" + tblSaleMode.Rows(i).Item("SaleModeID").ToString + " AND ProductLevelID=" + ShopID.ToString, objCnn)
                        End If
                    Else
                        objDB.sqlExecute("UPDATE salemodeproductlevelproperty set " + ColData.Rows(j).Item("ColumnName") + "='" + MySqlHelper.EscapeString(Request.Form(ColVal)) + "' where SaleMode=" + tblSaleMode.Rows(i).Item("SaleModeID").ToString + " AND ProductLevelID=" + ShopID.ToString, objCnn)
                    End If

                End If
            Next
        Next

        ' The constant "Success" is returned whenever the loops finish.
        Return "Success"
    End Function
#End Region

#Region "Flexible Product"
    ''' <summary>
    ''' Guid.ToString with no format gives the 36-character hyphenated form.
    ''' </summary>
    Public Function GenerateGUID() As String
        Return System.Guid.NewGuid.ToString
    End Function
    ''' <summary>
    ''' Lists component rows for products that have an open component group, narrowed to one product
    ''' and one sale mode when those arguments are positive.
    ''' </summary>
    Public Function ProductComponent(ByVal SaleMode As Integer, ByVal ShopID As Integer, ByVal ProductID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim CategorySQL As String
        Dim SQLStatement As String
        Dim NextMonth, NextYear As Integer
        Dim CurMonth, CurYear As Integer
        Dim tblList As DataTable

        CategorySQL = ""
        ' A ProductID of zero or below adds no filter, so every matching product is returned.
        If ProductID > 0 And IsNumeric(ProductID) Then
            CategorySQL &= " AND a.ProductID=" & ProductID.ToString
        End If

        If SaleMode > 0 Then
            CategorySQL &= " AND c.SaleMode=" & SaleMode.ToString
        End If

        Dim StartDate, EndDate As String
        ' December rolls over to the next year. Month 12 of year Y gives day 1 of month 12 of Y
        ' and day 1 of month 1 of Y+1. Month 5 gives day 1 of months 5 and 6 of the same year.
        If SelMonth = 12 Then

            CurMonth = SelMonth
            NextMonth = 1
            CurYear = SelYear
            NextYear = SelYear + 1
        Else
            CurMonth = SelMonth
            NextMonth = SelMonth + 1
            CurYear = SelYear
            NextYear = SelYear
        End If
        StartDate = DateTimeUtil.FormatDate(1, CurMonth, CurYear)
        EndDate = DateTimeUtil.FormatDate(1, NextMonth, NextYear)


        ' PComponentID joins the four key parts with colons: group 4, product 12, sale mode 2 and
        ' material 30 become "4:12:2:30". When the product's type has ComponentLevel 1, the code,
        ' name and unit come from Materials and UnitSmall. Otherwise MaterialID is looked up as a
        ' product and the unit shows '-'. The left joins keep products that have no group at all,
        ' because their NULL EndDate also passes the WHERE. A positive SaleMode filter drops them
        ' again, since their c.SaleMode is NULL.
        SQLStatement = "select CONCAT(CAST(c.PGroupID AS CHAR),':',CAST(c.ProductID AS CHAR),':',CAST(c.SaleMode AS CHAR),':',CAST(c.MaterialID AS CHAR)) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder," &
        "a.ProductID,a.ProductCode,a.ProductName,a.ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, c.FlexibleProductIncludePrice, c.FlexibleProductPrice," &
        "IF(pt.ComponentLevel = 1,m.MaterialCode,p.ProductCode) As MaterialCode,IF(pt.ComponentLevel = 1,m.MaterialName,p.ProductName) As MaterialName,IF(pt.ComponentLevel = 1,u.UnitSmallName,'-') As UnitSmallName from Products a " &
        "left outer join pcomponentgroup b on a.productid=b.productid " &
        " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" &
        " left outer join Materials m ON c.MaterialID=m.MaterialID " &
        " left outer join Products p ON c.MaterialID=p.ProductID" &
        " left outer join ProductType pt ON a.ProductSet=pt.ProductTypeID " &
        " left outer join UnitSmall u ON c.UnitSmallID=u.UnitSmallID " &
        " where b.EndDate is NULL " & " " & CategorySQL & " order by c.SaleMode,c.Ordering,m.MaterialCode"
        tblList = objDB.List(SQLStatement, objCnn)
        Return tblList
    End Function

    ''' <summary>
    ''' Same column layout as ProductComponent, limited to groups with SetGroupNo -1 and, when
    ''' positive, one PGroupID. Material code and name always come from Materials, so a component
    ''' that points at a product gets NULL names. Products with no group are excluded, because a
    ''' NULL SetGroupNo fails the -1 test.
    ''' </summary>
    Public Function ProductComponentForAutoMaterialInFlexibleProduct(ByVal SaleMode As Integer, ByVal ShopID As Integer, ByVal ProductID As Integer, ByVal PGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim CategorySQL As String
        Dim SQLStatement As String
        Dim NextMonth, NextYear As Integer
        Dim tblList As DataTable

        CategorySQL = ""
        If ProductID > 0 And IsNumeric(ProductID) Then
            CategorySQL &= " AND a.ProductID=" & ProductID.ToString
        End If

        If SaleMode > 0 Then
            CategorySQL &= " AND c.SaleMode=" & SaleMode.ToString
        End If

        If PGroupID > 0 Then
            CategorySQL &= " AND b.PGroupID = " & PGroupID.ToString
        End If

        SQLStatement = "select CONCAT(CAST(c.PGroupID AS CHAR),':',CAST(c.ProductID AS CHAR),':',CAST(c.SaleMode AS CHAR),':',CAST(c.MaterialID AS CHAR)) As PComponentID,c.PGroupID,c.SaleMode,c.ShowOnOrder," &
        "a.ProductID,a.ProductCode,a.ProductName,a.ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted, c.Ordering, " &
        " c.FlexibleProductIncludePrice, c.FlexibleProductPrice," &
        "m.MaterialCode,m.MaterialName,u.UnitSmallName from Products a " &
        "left outer join pcomponentgroup b on a.productid=b.productid " &
        " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid " &
        " left outer join Materials m ON c.MaterialID=m.MaterialID " &
        " left outer join UnitSmall u ON c.UnitSmallID=u.UnitSmallID " &
        " where b.EndDate is NULL AND b.SetGroupNo = -1 " & CategorySQL & " order by c.SaleMode,c.Ordering,m.MaterialCode"
        tblList = objDB.List(SQLStatement, objCnn)
        Return tblList
    End Function

#End Region

#Region "Access"

    ''' <summary>
    ''' Replaces every shop link of product group ParamID with the IDs in the comma-separated list.
    ''' Only entries that are numeric and above zero are inserted: "3,,x,5,-1" links shops 3 and 5.
    ''' An empty list clears every link and still returns True. A ParamID of zero or below changes
    ''' nothing and returns False. A duplicate entry is inserted once per occurrence.
    ''' </summary>
    Public Function AddAccessShopData(ByVal TypeID As Integer, ByVal ParamID As Integer, ByVal ProductLevelIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim i As Integer
        If ParamID > 0 Then
            objDB.sqlExecute("DELETE FROM ProductLevelLinkProductGroup WHERE ProductGroupID=" & ParamID.ToString, objCnn)
            If Trim(ProductLevelIDList) <> "" Then
                Dim FormName() As String = ProductLevelIDList.Split(",")
                For i = 0 To FormName.Length - 1
                    If IsNumeric(FormName(i)) Then
                        If CDbl(FormName(i)) > 0 Then
                            objDB.sqlExecute("INSERT INTO ProductLevelLinkProductGroup (ProductGroupID,ProductLevelID) VALUES (" & ParamID.ToString & "," & FormName(i) & ")", objCnn)
                        End If
                    End If
                Next
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gives the linked shop IDs wrapped in a leading and a trailing comma, so that a search for
    ''' ",&lt;id&gt;," also matches the first and last entries. With ParamID and ProductLevelID both
    ''' 0, it covers every non-deleted shop that is linked to any group.
    ''' </summary>
    Public Function AccessShopData(ByVal TypeID As Integer, ByVal ParamID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim Str As String
        Dim ShopListIDList As String
        Str = "select a.* from ProductLevel a, ProductLevelLinkProductGroup b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 "
        If ParamID > 0 Then
            Str &= " AND b.ProductGroupID=" & ParamID.ToString
        End If
        If ProductLevelID > 0 Then
            Str &= " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        ShopListIDList = objDB.GetDBList(Str, "ProductLevelID", objCnn)

        Return "," & ShopListIDList & ","
    End Function

#End Region

#Region "CostGroup"
    ''' <summary>
    ''' TypeID selects the link table. 1 is material cost, 2 is product cost by shop, 10 is minimum
    ''' stock, and any other value is transfer price. AddCostGroupLink uses the same mapping, so a
    ''' list read here can be written back with the same TypeID.
    ''' </summary>
    Public Function CostGroupData(ByVal TypeID As Integer, ByVal GroupID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim Str As String
        Dim InventoryIDList As String
        Select Case TypeID
            Case 1
                Str = "select * from MaterialCostGroupLinkInventory where MaterialCostGroupID=" & GroupID.ToString
            Case 2
                ' ProductLevelID is aliased to InventoryID because the GetDBList call below reads
                ' that column name for every type.
                Str = "select s.*, s.ProductLevelID as InventoryID from ProductCostGroupLinkShop s Where ProductCostGroupID=" & GroupID.ToString
            Case 10
                Str = "select * from MaterialMinimumStockGroupLinkInventory where MinimumStockGroupID=" & GroupID.ToString
            Case Else
                Str = "select * from MaterialTransferPriceGroupLinkInventory where MaterialCostGroupID=" & GroupID.ToString
        End Select
        InventoryIDList = objDB.GetDBList(Str, "InventoryID", objCnn)
        Return "," & InventoryIDList & ","
    End Function

    ''' <summary>
    ''' Replaces the links of one cost, stock or transfer group: it deletes them all, then inserts
    ''' each positive numeric ID from the list, as AddAccessShopData does. A GroupID of zero or
    ''' below makes no change and returns False.
    ''' </summary>
    Public Function AddCostGroupLink(ByVal TypeID As Integer, ByVal GroupID As Integer, ByVal ProductLevelIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim i As Integer
        Dim SQL As String
        Dim CurrentUpdateTime As String

        If GroupID > 0 Then
            Select Case TypeID
                Case 1
                    objDB.sqlExecute("DELETE FROM MaterialCostGroupLinkInventory WHERE MaterialCostGroupID = " & GroupID, objCnn)
                Case 2
                    objDB.sqlExecute("DELETE FROM ProductCostGroupLinkShop WHERE ProductCostGroupID = " & GroupID, objCnn)
                Case 10
                    objDB.sqlExecute("DELETE FROM MaterialMinimumStockGroupLinkInventory WHERE MinimumStockGroupID=" & GroupID.ToString, objCnn)
                Case Else
                    objDB.sqlExecute("DELETE FROM MaterialTransferPriceGroupLinkInventory WHERE MaterialCostGroupID=" & GroupID.ToString, objCnn)
            End Select

            If Trim(ProductLevelIDList) <> "" Then
                Dim FormName() As String = ProductLevelIDList.Split(",")
                For i = 0 To FormName.Length - 1
                    If IsNumeric(FormName(i)) Then
                        If CDbl(FormName(i)) > 0 Then
                            Select Case TypeID
                                Case 1
                                    SQL = "INSERT INTO MaterialCostGroupLinkInventory (MaterialCostGroupID,InventoryID) " &
                                        "Values (" & GroupID.ToString() & "," & FormName(i).ToString() & ")"
                                Case 2
                                    SQL = "INSERT INTO ProductCostGroupLinkShop (ProductCostGroupID,ProductLevelID) " &
                                        "Values (" & GroupID.ToString() & "," & FormName(i).ToString() & ")"
                                Case 10
                                    SQL = "INSERT INTO MaterialMinimumStockGroupLinkInventory (MinimumStockGroupID,InventoryID) " &
                                        "Values (" & GroupID.ToString() & "," & FormName(i).ToString() & ")"
                                Case Else
                                    SQL = "INSERT INTO MaterialTransferPriceGroupLinkInventory (MaterialCostGroupID,InventoryID) " &
                                        "Values (" & GroupID.ToString() & "," & FormName(i).ToString() & ") "
                            End Select
                            objDB.sqlExecute(SQL, objCnn)
                        End If
                    End If
                Next
            End If

            ' This stamp comes from the database server's clock, not from
            ' DateTimeUtil.CurrentDateTime as in the other methods. It is then formatted and
            ' concatenated unquoted.
            CurrentUpdateTime = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn))

            ' The parent group's UpdateDate is refreshed even when the list was empty and only the
            ' delete ran.
            Select Case TypeID
                Case 1
                    SQL = "Update MaterialCostGroup Set UpdateDate = " & CurrentUpdateTime & " Where MaterialCostGroupID = " & GroupID.ToString
                Case 2
                    SQL = "Update ProductCostGroup Set UpdateDate = " & CurrentUpdateTime & " Where ProductCostGroupID = " & GroupID.ToString
                Case 10
                    SQL = "Update MaterialMinimumStockGroup Set UpdateDate = " & CurrentUpdateTime & " Where MinimumStockGroupID = " & GroupID.ToString
                Case Else
                    SQL = "Update MaterialTransferPriceGroup Set UpdateDate = " & CurrentUpdateTime & " Where MaterialCostGroupID = " & GroupID.ToString
            End Select
            objDB.sqlExecute(SQL, objCnn)
            Return True
        End If

        Return False
    End Function
#End Region

#Region "PriceGroup"
    ''' <summary>
    ''' Fills the ByRef tables with all non-deleted price groups, the distinct date ranges and the
    ''' product's price rows. The third table is also the return value. Each date-range row carries
    ''' a count(*) of its source rows, plus the from and to dates as dd/mm/yyyy text.
    ''' </summary>
    Public Function PriceGroupProduct(ByRef PriceGroup As DataTable, ByRef PriceGroupDate As DataTable, ByRef PriceData As DataTable, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQLStatement As String
        Dim Str As String
        SQLStatement = ""
        Str = ""

        PriceGroup = objDB.List("select * from ProductPriceGroup where Deleted=0 order by PriceGroupID", objCnn)
        ' Grouping by pricegroupdateid, fromdate and todate gives one row per range, ordered by
        ' start date.
        PriceGroupDate = objDB.List("select count(*),pricegroupdateid,fromdate,todate,DATE_FORMAT(fromdate,'%d/%m/%Y') As FromDateText,DATE_FORMAT(todate,'%d/%m/%Y') As ToDateText from productpricegroupdate where deleted=0 group by pricegroupdateid,fromdate,todate order by fromdate", objCnn)

        PriceData = objDB.List("select * from productpricegroupdata where ProductID=" & ProductID.ToString, objCnn)
        Return PriceData
    End Function

    ''' <summary>
    ''' Saves price cells from every form key that contains "Price:". The colon-separated parts
    ''' after index 0 are the date ID, group ID, price ID, product ID and sale mode ID. For example,
    ''' "Price:2:5:0:12:1" stores the posted value for date 2, group 5, a new price ID, product 12
    ''' and sale mode 1. Keys with fewer than six parts are ignored.
    ''' </summary>
    Public Function PriceRegionUpdate(ByVal Request As Object, ByVal SaleMode As Integer, ByVal objCnn As MySqlConnection) As String
        Dim MyFormField As NameValueCollection
        MyFormField = Request.Form
        Dim AllKeys() As String
        AllKeys = MyFormField.AllKeys
        Dim i As Integer
        Dim CurData() As String
        Dim PriceDate As String = "0"
        Dim Str As String
        Dim SubStr As String
        Dim PriceGroupDateID, PriceGroupID, ProductPriceID, ProductID, MainPrice, SaleModeID As String
        Dim UpdateDateTime As String
        Dim mySqlTransaction As MySqlTransaction
        Dim mytbl As DataTable
        Dim exp As Exception
        UpdateDateTime = DateTimeUtil.CurrentDateTime()

        ' One serializable transaction covers every key. If any statement throws, all changes are
        ' rolled back and the exception message is returned instead of "Success".
        mySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For i = 0 To AllKeys.GetUpperBound(0)
                If AllKeys(i).IndexOf("Price:") <> -1 Then
                    CurData = AllKeys(i).Split(":")
                    If CurData.Length >= 6 Then
                        PriceGroupDateID = CurData(1)
                        PriceGroupID = CurData(2)

                        ' A price ID of "0" asks for a new ID: MAX(ProductPriceID)+1 read inside
                        ' the transaction, or 1 when the table is empty and MAX is NULL. A second
                        ' "0" key later in the loop sees the row just inserted, so it gets the
                        ' next number.
                        If CurData(3) = "0" Then
                            mytbl = objDB.List("select MAX(ProductPriceID) As MaxID from ProductPriceGroupData", objCnn, mySqlTransaction)
                            If IsNumeric(mytbl.Rows(0).Item("MaxID")) Then
                                ProductPriceID = mytbl.Rows(0).Item("MaxID") + 1
                            Else
                                ProductPriceID = 1
                            End If
                        Else
                            ProductPriceID = CurData(3)
                        End If

                        ProductID = CurData(4)
                        SaleModeID = CurData(5)

                        ' All six values must pass IsNumeric. Otherwise the key is skipped without
                        ' notice and the loop carries on.
                        If IsNumeric(Request.Form(AllKeys(i))) And IsNumeric(PriceGroupDateID) And IsNumeric(PriceGroupID) And IsNumeric(ProductPriceID) And IsNumeric(ProductID) And IsNumeric(SaleModeID) Then

                            ' Deleting the exact key first makes the insert a replacement, so
                            ' re-posting the same cell never duplicates it. New rows always get
                            ' MainPrice 1, an empty PriceRemark and PrepaidPrice 0.
                            objDB.sqlExecute("DELETE FROM ProductPriceGroupData WHERE PriceGroupDateID=" & PriceGroupDateID & " AND ProductPriceID=" & ProductPriceID & " AND ProductID=" & ProductID & " AND SaleMode=" & SaleModeID & " AND PriceGroupID=" & PriceGroupID, objCnn, mySqlTransaction)

                            objDB.sqlExecute("insert into ProductPriceGroupData (PriceGroupDateID,PriceGroupID,ProductPriceID,ProductID,ProductPrice,MainPrice,SaleMode,PriceRemark,PrepaidPrice) " &
                            "values (" & PriceGroupDateID & "," & PriceGroupID & "," & ProductPriceID & "," & ProductID & "," & Request.Form(AllKeys(i)).ToString() & ",1," & SaleModeID & ",'',0)", objCnn, mySqlTransaction)

                            ' The product's UpdateDate is set once per saved cell, each time to
                            ' the same timestamp taken before the loop.
                            objDB.sqlExecute("UPDATE Products SET UpdateDate=" & UpdateDateTime & " WHERE ProductID=" & ProductID, objCnn, mySqlTransaction)

                        End If
                    End If
                End If
            Next
            mySqlTransaction.Commit()
            SubStr = "Success"
        Catch exp
            mySqlTransaction.Rollback()
            SubStr = exp.Message()
        End Try

        Return SubStr
    End Function
#End Region

    ''' <summary>
    ''' Reads price rows for one product, one price ID, both or neither. "WHERE 0=0" lets each
    ''' optional filter be appended with AND. With both arguments at zero, every row is returned.
    ''' YearToDate exposes the year part of ToDate.
    ''' </summary>
    Public Function GetProductPriceInfo(ByVal ProductID As Integer, ByVal ProductPriceID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Str As String
        Dim tblList As DataTable
        Str = ""

        If ProductID > 0 And IsNumeric(ProductID) Then
            Str &= " AND ProductID=" & ProductID.ToString
        End If

        If ProductPriceID > 0 And IsNumeric(ProductPriceID) Then
            Str &= " AND ProductPriceID=" & ProductPriceID.ToString
        End If


        Dim SQLStatement As String = "SELECT *,YEAR(ToDate) As YearToDate FROM ProductPrice WHERE 0=0 " & Str & " ORDER BY FromDate,ToDate,ProductPrice"
        tblList = objDB.List(SQLStatement, objCnn)
        Return tblList
    End Function

    ''' <summary>
    ''' Calls a five-argument overload with 0 in the second position, followed by ProductPriceID and
    ''' MainPrice.
    ''' </summary>
    Public Function GetProductPriceInfo(ByVal ProductID As Integer, ByVal ProductPriceID As Integer, ByVal MainPrice As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return GetProductPriceInfo(ProductID, 0, ProductPriceID, MainPrice, objCnn)
    End Function

End Class
