' Mirrors one shop's product catalogue into each destination shop picked in a list control, then
' tidies up the destination. For each destination, SynProductAll syncs groups and departments,
' soft-deletes products whose codes the source no longer has, and binds the source products to the
' passed list controls before handing them to SynProductInfo. It then copies across source
' products the destination lacks and runs SynProductInfo again for component-level-2 products.
' SynProductAllVerify runs last and cascades deletions, refreshes timestamps and links "TW:"
' products to their base items. Lists of codes and IDs are built into SQL strings with a
' placeholder first element, so they are never empty.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

Partial Public Class SynData

    ''' <summary>
    ''' Takes ShopID as the source ProductLevelID and the destination IDs from the Value of each
    ''' selected item of DestinationShop. SelProductList and SynDestShop are overwritten by data
    ''' binding on every pass, so they end up holding the last destination's data.
    ''' </summary>
    Function SynProductAll(ByRef SelProductList As Object, ByRef SynDestShop As Object, ByRef SynProductOption As Object, ByVal ShopID As Integer, ByVal DestinationShop As Object, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer
        Dim j As Integer
        Dim CurrentDateTime As String = DateTimeUtil.CurrentDateTime
        Dim SelectCol As String = ""
        Dim dtExist As DataTable
        Dim SelectedArray As String = ""
        Dim dtAll As DataTable
        Dim AllArray As String = ""
        Dim DestShopID As Integer

        For i = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(i).Selected = True Then
                DestShopID = Integer.Parse(DestinationShop.Items(i).Value.ToString)
                ' Groups and departments are synced before any product query for this destination
                ' runs.
                SynProductGroup(ShopID, DestShopID, objCnn)
                SynProductDept(ShopID, DestShopID, objCnn)
                dtAll = objDB.List("select p.ProductID,p.ProductCode from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & ShopID.ToString, objCnn)
                AllArray = ""
                'Loop through all products from the main branch
                For j = 0 To dtAll.Rows.Count - 1
                    ' Backslashes are doubled and single quotes doubled so each code stays one
                    ' MySQL string literal; a code A'B\1 becomes 'A''B\\1'.
                    AllArray = AllArray + ",'" + Replace(Replace(dtAll.Rows(j)("ProductCode"), "\", "\\"), "'", "''") + "'"
                Next
                ' The leading '' keeps the IN list valid SQL when the main shop has no live
                ' products.
                AllArray = "''" + AllArray

                SelectCol = AllArray

                ' Finds live destination products whose code matches no live source code; these
                ' are the ones to retire.
                dtExist = objDB.List("select p.ProductID,p.ProductCode,p.ProductName from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID.ToString & " AND p.ProductCode NOT IN (" & AllArray & ")", objCnn)
                SelectedArray = ""
                For j = 0 To dtExist.Rows.Count - 1
                    SelectedArray = SelectedArray & "," & dtExist.Rows(j)("ProductID").ToString
                Next
                If SelectedArray <> "" Then
                    ' The leading "0" absorbs the leading comma, so IDs 5 and 7 give ",5,7" and
                    ' then "0,5,7". ProductID 0 only fills the slot.
                    SelectedArray = "0" + SelectedArray

                    ' This is a soft delete. Rows stay in the table, flagged Deleted=1 with a new
                    ' UpdateDate.
                    objDB.sqlExecute("update Products SET UpdateDate=" & CurrentDateTime & ",Deleted=1  WHERE ProductID IN (" & SelectedArray & ")", objCnn)
                End If

                ' Binds every live source product as value ProductID and text ProductName, which
                ' SynProductInfo receives through SelProductList.
                dtExist = objDB.List("select p.ProductID,p.ProductCode,p.ProductName from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & ShopID.ToString, objCnn)
                SelProductList.DataSource = dtExist
                SelProductList.DataValueField = "ProductID"
                SelProductList.DataTextField = "ProductName"
                SelProductList.DataBind()

                SynDestShop.DataSource = objDB.List("select * from ProductLevel where ProductLevelID=" & DestShopID.ToString, objCnn)
                SynDestShop.DataValueField = "ProductLevelID"
                SynDestShop.DataTextField = "ProductLevelName"
                SynDestShop.DataBind()
                ' Every item is marked selected so that each bound destination row counts as
                ' chosen. The query returns at most the one ProductLevel row.
                For j = 0 To SynDestShop.Items.Count - 1
                    SynDestShop.Items(j).Selected = True
                Next
                SynProductInfo(ShopID, SelProductList, SynProductOption, SynDestShop, objCnn)

                ' The destination code list is rebuilt here, after the deletions and the
                ' SynProductInfo pass. This lets the next query find only source products that are
                ' still missing.
                dtAll = objDB.List("select p.ProductID,p.ProductCode from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID.ToString, objCnn)
                AllArray = ""
                For j = 0 To dtAll.Rows.Count - 1
                    AllArray = AllArray + ",'" + Replace(Replace(dtAll.Rows(j)("ProductCode"), "\", "\\"), "'", "''") + "'"
                Next
                AllArray = "''" + AllArray

                dtExist = objDB.List("select p.ProductID,p.ProductCode,p.ProductName from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & ShopID.ToString & " AND p.ProductCode NOT IN (" & AllArray & ")", objCnn)
                For j = 0 To dtExist.Rows.Count - 1
                    ' Fetches the full joined row (product, department, group, type) for one
                    ' missing product. A product with no matching ProductType row yields an empty
                    ' table here.
                    dtAll = objDB.List("select * from products p, productdept pd, productgroup pg, ProductType pt where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductSet=pt.ProductTypeID AND productid=" & dtExist.Rows(j)("ProductID").ToString, objCnn)
                    CopyProducts(dtAll, DestShopID, objCnn)
                Next

                'Bring level 2 too
                dtExist = objDB.List("select p.ProductID,p.ProductCode,p.ProductName from Products p, ProductDept pd, ProductGroup pg, ProductType pt where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductSet=pt.ProductTypeID AND pt.ComponentLevel=2 AND pg.ProductLevelID=" & ShopID.ToString, objCnn)
                ' The list is rebound to the level-2 components alone, so the second
                ' SynProductInfo call handles only those products.
                SelProductList.DataSource = dtExist
                SelProductList.DataValueField = "ProductID"
                SelProductList.DataTextField = "ProductName"
                SelProductList.DataBind()

                SynDestShop.DataSource = objDB.List("select * from ProductLevel where ProductLevelID=" & DestShopID.ToString, objCnn)
                SynDestShop.DataValueField = "ProductLevelID"
                SynDestShop.DataTextField = "ProductLevelName"
                SynDestShop.DataBind()
                For j = 0 To SynDestShop.Items.Count - 1
                    SynDestShop.Items(j).Selected = True
                Next
                SynProductInfo(ShopID, SelProductList, SynProductOption, SynDestShop, objCnn)

                ' Verification runs once per destination, after both SynProductInfo passes.
                SynProductAllVerify(DestShopID, objCnn)
            End If
        Next

        ' Returns "Success" once the loop ends, including when no destination is selected. Any
        ' exception thrown by a query propagates instead.
        Return "Success"

    End Function

    ''' <summary>
    ''' Works only on the rows of one ProductLevelID. The order matters: departments are flagged
    ''' first, then the products under flagged departments, then timestamps are refreshed, then
    ''' take-away links are set.
    ''' </summary>
    Function SynProductAllVerify(ByVal DestinationShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer
        Dim ProductDeptID As String
        Dim BarCode As String
        Dim dtExist As DataTable
        Dim CurrentDateTime As String = DateTimeUtil.CurrentDateTime

        Dim SelectCol As String
        Dim SelectedArray As String = ""
        Dim dtAll As DataTable
        Dim AllArray As String = ""

        Dim sb As System.Text.StringBuilder
        Dim sb1 As System.Text.StringBuilder
        Dim j As Integer
        Dim dtItems As DataTable
        Dim sql As String

        'Delete ProductDept
        ProductDeptID = ""
        ' Departments whose group is soft-deleted inherit the deletion.
        sql = "select distinct(pd.productdeptid) from productdept pd, productgroup pg where pg.productgroupid=pd.productgroupid and pg.deleted=1 and pg.ProductLevelID=" & DestinationShopID.ToString
        dtExist = objDB.List(sql, objCnn)
        For i = 0 To dtExist.Rows.Count - 1
            ProductDeptID = ProductDeptID & "," & dtExist.Rows(i)("ProductDeptID").ToString
        Next i
        If ProductDeptID <> "" Then
            ProductDeptID = "0" & ProductDeptID
            objDB.sqlExecute("update ProductDept set Deleted=1 where ProductDeptID IN (" & ProductDeptID & ")", objCnn)
        End If

        'Delete Product
        dtExist = objDB.List("select p.ProductID from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pg.productgroupid=pd.productgroupid and pd.deleted=1 and p.deleted=0 and pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
        ' Collects live products under departments that are now deleted, including those flagged
        ' just above.
        sb = New System.Text.StringBuilder

        For j = 0 To dtExist.Rows.Count - 1
            sb = sb.Append("," + dtExist.Rows(j)("ProductID").ToString)
        Next

        Dim strList = sb.ToString()

        If strList <> "" Then
            strList = "0" & strList
            objDB.sqlExecute("update Products SET Deleted=1, UpdateDate=" & CurrentDateTime & " where ProductID IN (" & strList & ")", objCnn)
        End If

        ' There is no Deleted filter, so this matches every product of the destination shop, live
        ' or deleted.
        dtExist = objDB.List("select p.ProductID from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pg.productgroupid=pd.productgroupid and pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
        sb1 = New System.Text.StringBuilder
        For j = 0 To dtExist.Rows.Count - 1
            sb1 = sb.Append("," + dtExist.Rows(j)("ProductID").ToString)
        Next
        Dim strList1 = sb1.ToString()

        If strList1 <> "" Then
            strList1 = "0" & strList1
            ' Touches only UpdateDate, so the listed products carry the time of this sync.
            objDB.sqlExecute("update Products SET UpdateDate=" & CurrentDateTime & " where ProductID IN (" & strList1 & ")", objCnn)
        End If

        BarCode = ""
        ' Selects live, non-comment products of the shop whose code starts with "TW:".
        dtExist = objDB.List("select * from ProductGroup pg, ProductDept pd, Products p, ProductType pt where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND p.ProductSet=pt.ProductTypeID AND p.Deleted=0 AND pg.IsComment=0 AND p.ProductCode LIKE 'TW:%' AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
        For i = 0 To dtExist.Rows.Count - 1
            ' Replace strips every "TW:" in the code, not only the prefix; "TW:A12" gives "A12".
            BarCode = Replace(dtExist.Rows(i)("ProductCode"), "TW:", "")
            ' The stripped code gets the same escaping as the code lists above before it goes into
            ' the literal.
            dtAll = objDB.List("select p.ProductCode,p.ProductID from ProductGroup pg, ProductDept pd, Products p where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND p.Deleted=0 AND pg.IsComment=0 AND p.ProductCode = '" & Replace(Replace(BarCode, "\", "\\"), "'", "''") & "' AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)

            ' If several live products share the base code, the first row returned supplies the
            ' ID. If none does, TakeAway is left unchanged.
            If dtAll.Rows.Count > 0 Then
                objDB.sqlExecute("update Products set TakeAway=" & dtAll.Rows(0)("ProductID").ToString & " where ProductID=" & dtExist.Rows(i)("ProductID").ToString, objCnn)
            End If
        Next

        ' Returns "Success" unconditionally; failures surface only as exceptions.
        Return "Success"
    End Function
End Class
