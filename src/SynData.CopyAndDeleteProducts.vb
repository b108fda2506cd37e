' Copies selected products from one shop level into other shops and soft-deletes products by code
' across shops. SynCopyProduct walks every selected destination shop and every selected product,
' loads the product joined to its department, group and type, and passes that row to CopyProducts.
' CopyProducts matches the destination by product, department and group codes, creates any missing
' group and department, and clones the product, its prices, component groups and components under
' new IDs. SynDelProduct builds a list of the source shop plus the selected shops and marks every
' product sharing each selected product's code there as deleted. The list controls arrive as
' Object and are used late-bound, which relies on Option Strict Off.
Option Strict Off
Option Explicit On

Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl

Partial Public Class SynData

#Region "Copy / Delete Shop Product"
    ''' <summary>
    ''' Both list arguments need Items entries exposing Selected and Value. The function returns
    ''' "Success" whatever CopyProducts does.
    ''' </summary>
    Public Function SynCopyProduct(ByVal ShopID As Integer, ByVal SelColList As Object, ByVal DestinationShop As Object, ByVal objCnn As MySqlConnection) As String
        Dim rs As DataTable
        Dim sSQL As String
        Dim I As Integer, j As Integer
        Dim DateActive As String = DateTimeUtil.CurrentDateTime

        ' Shops form the outer loop and products the inner one, so each selected product is
        ' fetched once per selected shop: two shops and three products give six queries and six
        ' CopyProducts calls.
        For I = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(I).Selected = True Then
                For j = 0 To SelColList.Items.Count - 1
                    ' The inner joins drop a product whose department, group or ProductSet type
                    ' row is missing; CopyProducts then receives an empty table and does nothing.
                    sSQL = "select * from products p, productdept pd, productgroup pg, ProductType pt where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductSet=pt.ProductTypeID AND  productid=" & CInt(SelColList.Items(j).Value).ToString
                    rs = objDB.List(sSQL, objCnn)
                    Call CopyProducts(rs, DestinationShop.Items(I).Value, objCnn)
                Next
            End If
        Next
        Return "Success"
    End Function

    ''' <summary>
    ''' Only the first row of ProductInfo is read, and the caller's joined row must carry the group
    ''' and department columns as well as the product's own.
    ''' </summary>
    Public Function CopyProducts(ByVal ProductInfo As DataTable, ByVal DestShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim rs As DataTable
        Dim rs1 As DataTable, rs2 As DataTable, rs3 As DataTable, rs4 As DataTable
        Dim rs5 As DataTable, rs6 As DataTable
        Dim ProductDeptID As Integer
        Dim ProductGroupID As Integer
        Dim TmpID As Integer, I As Integer, j As Integer, k As Integer
        Dim ProductID As Integer
        Dim fieldList, ComponentFieldList As String
        Dim SQL_Str As String
        Dim DateActive, sSQL, ExSQL As String
        Dim FieldRst As DataTable

        DateActive = DateTimeUtil.CurrentDateTime
        If ProductInfo.Rows.Count > 0 Then
            ' Matching in the destination is by code, not ID: rs5 looks for a live product with
            ' the same code, rs6 for a live department with the same code, and rs for a live group
            ' with the same code, all restricted to ProductLevelID = DestShopID.
            rs5 = objDB.List("select * from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid AND p.Deleted=0 And productcode='" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductCode")) & "' AND pg.ProductLevelID=" & DestShopID.ToString, objCnn)
            rs6 = objDB.List("select * from ProductDept pd, ProductGroup pg where pg.Deleted=0 And pd.Deleted=0 AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID.ToString & " AND ProductDeptCode='" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductDeptCode")) & "'", objCnn)
            rs = objDB.List("select * from ProductGroup pg where pg.Deleted=0 AND pg.ProductLevelID=" & DestShopID.ToString & " AND ProductGroupCode='" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductGroupCode")) & "'", objCnn)
            ' A product already present in the destination is left untouched and the call still
            ' returns "Success".
            If rs5.Rows.Count = 0 Then
                'Check & Copy Product if Product dose not exists
                If rs.Rows.Count = 0 Then
                    ' New IDs are the table-wide maximum plus one, not a per-shop maximum; if the
                    ' highest ProductGroupID is 41 the new group gets 42.
                    rs1 = objDB.List("select MAX(ProductGroupID)+1 AS MaxID From ProductGroup", objCnn)
                    ProductGroupID = rs1.Rows(0).Item("MaxID")
                    objDB.sqlExecute("insert into ProductGroup (ProductGroupID,ProductLevelID,ProductGroupCode,ProductGroupName,ProductGroupActivate,ProductGroupTakeAway,ProductGroupOrdering) values (" & ProductGroupID.ToString & "," & DestShopID.ToString & ",'" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductGroupCode")) & "','" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductGroupName")) & "'," & ProductInfo.Rows(0).Item("ProductGroupActivate").ToString & "," & ProductInfo.Rows(0).Item("ProductGroupTakeAway").ToString & "," & ProductInfo.Rows(0).Item("ProductGroupOrdering").ToString & ")", objCnn)
                Else
                    ProductGroupID = rs.Rows(0).Item("ProductGroupID")
                End If
                ' A newly created department is attached to ProductGroupID, which is either the
                ' group just inserted or the existing matching group.
                If rs6.Rows.Count = 0 Then
                    rs1 = objDB.List("select MAX(ProductDeptID)+1 AS MaxID From ProductDept", objCnn)
                    ProductDeptID = rs1.Rows(0).Item("MaxID")
                    objDB.sqlExecute("insert into ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,ProductDeptActivate,ProductDeptTakeAway,ProductDeptOrdering) values (" & ProductDeptID.ToString & "," & ProductGroupID.ToString & ",'" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductDeptCode")) & "','" & MySqlHelper.EscapeString(ProductInfo.Rows(0).Item("ProductDeptName")) & "'," & ProductInfo.Rows(0).Item("ProductDeptActivate").ToString & "," & ProductInfo.Rows(0).Item("ProductDeptTakeAway").ToString & "," & ProductInfo.Rows(0).Item("ProductDeptOrdering").ToString & ")", objCnn)
                Else
                    ProductDeptID = rs6.Rows(0).Item("ProductDeptID")
                End If
                rs1 = objDB.List("select MAX(ProductID)+1 AS MaxID From Products", objCnn)
                ProductID = rs1.Rows(0).Item("MaxID")
                'Copy Product
                FieldRst = objDB.List("describe Products", objCnn)
                fieldList = ""
                For I = 0 To FieldRst.Rows.Count - 1
                    If (FieldRst.Rows(I).Item("Field") <> "ProductID") And (FieldRst.Rows(I).Item("Field") <> "ProductDeptID") Then
                        fieldList = fieldList + ("," + FieldRst.Rows(I).Item("Field"))
                    End If
                Next
                SQL_Str = "insert into Products select " + ProductID.ToString + "," + ProductDeptID.ToString + fieldList + " from Products where ProductID=" + ProductInfo.Rows(0).Item("ProductID").ToString
                objDB.sqlExecute(SQL_Str, objCnn)
                ' Both timestamps of the clone are overwritten with the same moment taken at the
                ' start of the call, replacing the values copied from the source row.
                objDB.sqlExecute("update Products set UpdateDate=" + DateActive + ",InsertDate=" + DateActive + " WHERE ProductID=" + ProductID.ToString, objCnn)
                ' Process ProductPrice table
                rs5 = objDB.List("select * from ProductPrice where ProductID=" & ProductInfo.Rows(0).Item("ProductID").ToString, objCnn)
                If rs5.Rows.Count > 0 Then
                    ' Here the maximum is taken without +1 and incremented before each insert:
                    ' with a maximum of 100 and three price rows the copies get 101, 102 and 103.
                    ' The positional insert again assumes ProductPriceID and ProductID lead the
                    ' column order.
                    rs1 = objDB.List("select MAX(ProductPriceID) AS MaxID From ProductPrice", objCnn)
                    TmpID = rs1.Rows(0).Item("MaxID")
                    FieldRst = objDB.List("describe ProductPrice", objCnn)
                    fieldList = ""
                    For I = 0 To FieldRst.Rows.Count - 1
                        If (FieldRst.Rows(I).Item("Field") <> "ProductPriceID") And (FieldRst.Rows(I).Item("Field") <> "ProductID") Then
                            fieldList = fieldList + ("," + FieldRst.Rows(I).Item("Field"))
                        End If
                    Next
                    For I = 0 To rs5.Rows.Count - 1
                        TmpID += 1
                        SQL_Str = "insert into ProductPrice select " + TmpID.ToString + "," + ProductID.ToString + fieldList + " from ProductPrice where ProductPriceID=" + rs5.Rows(I).Item("ProductPriceID").ToString
                        objDB.sqlExecute(SQL_Str, objCnn)
                    Next
                End If

                ' Process PcomponentGroup table
                rs3 = objDB.List("select * from PComponentGroup where ProductID=" & ProductInfo.Rows(0).Item("ProductID").ToString, objCnn)
                If rs3.Rows.Count > 0 Then
                    ' Process PComponentGroup table
                    rs1 = objDB.List("select MAX(PGroupID) AS MaxID From PComponentGroup", objCnn)
                    ' Same numbering scheme as for prices, and the positional insert assumes
                    ' PGroupID and ProductID are the first columns of PComponentGroup.
                    TmpID = rs1.Rows(0).Item("MaxID")
                    FieldRst = objDB.List("describe PComponentGroup", objCnn)
                    fieldList = ""
                    For I = 0 To FieldRst.Rows.Count - 1
                        If (FieldRst.Rows(I).Item("Field") <> "PGroupID") And (FieldRst.Rows(I).Item("Field") <> "ProductID") Then
                            fieldList = fieldList + ("," + FieldRst.Rows(I).Item("Field"))
                        End If
                    Next
                    ' Each group's new ID in TmpID is reused as the PGroupID of its components, so
                    ' the component copy must run inside this loop, right after its group is
                    ' inserted.
                    For I = 0 To rs3.Rows.Count - 1
                        TmpID += 1
                        SQL_Str = "insert into PComponentGroup select " + TmpID.ToString + "," + ProductID.ToString + fieldList + " from PComponentGroup where PGroupID=" + rs3.Rows(I).Item("PGroupID").ToString
                        objDB.sqlExecute(SQL_Str, objCnn)
                        ' Process ProductComponent table
                        rs4 = objDB.List("select * from ProductComponent where ProductID=" & ProductInfo.Rows(0).Item("ProductID").ToString & " AND PGroupID=" & rs3.Rows(I).Item("PGroupID").ToString, objCnn)
                        If rs4.Rows.Count > 0 Then
                            FieldRst = objDB.List("describe ProductComponent", objCnn)
                            ComponentFieldList = ""
                            For j = 0 To FieldRst.Rows.Count - 1
                                ' PComponentID is compared case-insensitively while the other two
                                ' names must match exactly. Because this insert names its columns,
                                ' order does not matter, and PComponentID is not supplied by the
                                ' copy.
                                If (LCase(FieldRst.Rows(j).Item("Field")) <> "pcomponentid") And (FieldRst.Rows(j).Item("Field") <> "ProductID") And (FieldRst.Rows(j).Item("Field") <> "PGroupID") Then
                                    ComponentFieldList = ComponentFieldList + ("," + FieldRst.Rows(j).Item("Field"))
                                End If
                            Next
                            SQL_Str = "insert into ProductComponent (PGroupID,ProductID" + ComponentFieldList + ") select " + TmpID.ToString + "," + ProductID.ToString + ComponentFieldList + " from ProductComponent where ProductID=" + ProductInfo.Rows(0).Item("ProductID").ToString + " AND PGroupID=" + rs3.Rows(I).Item("PGroupID").ToString
                            objDB.sqlExecute(SQL_Str, objCnn)
                            ' At component level 2 the copied MaterialID values still point at
                            ' products from the source shop, so each material is remapped to the
                            ' destination's live product with the same code.
                            If ProductInfo.Rows(0).Item("ComponentLevel") = 2 Then
                                ' This selects all components of the new product, so it runs once
                                ' per component group and re-checks components copied in earlier
                                ' iterations.
                                rs = objDB.List("select a.*,b.ProductCode from productcomponent a left outer join Products b on a.MaterialID=b.ProductID where a.productid=" & ProductID.ToString, objCnn)
                                For j = 0 To rs.Rows.Count - 1
                                    rs2 = objDB.List("select p.* from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid and pg.productlevelid=" + DestShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + MySqlHelper.EscapeString(rs.Rows(j).Item("ProductCode")) + "'", objCnn)
                                    ' When no destination product has the material's code, the
                                    ' component keeps its source MaterialID.
                                    If rs2.Rows.Count > 0 Then
                                        objDB.sqlExecute("update ProductComponent set MaterialID=" & rs2.Rows(0).Item("ProductID").ToString & " where PComponentID=" & rs.Rows(j).Item("PComponentID").ToString, objCnn)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' The result is always True. ShopID itself is always added to the set of shops whose matching
    ''' products get deleted.
    ''' </summary>
    Public Function SynDelProduct(ByVal ShopID As Integer, ByVal SelColList As Object, ByVal DestinationShop As Object, ByVal objCnn As MySqlConnection) As Boolean
        Dim rs As DataTable
        Dim rs1 As DataTable
        Dim IDList As String
        Dim DateActive, sSQL As String
        Dim I As Integer, j As Integer
        Dim ShopIDList As String

        DateActive = DateTimeUtil.CurrentDateTime
        ShopIDList = ""
        For I = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(I).Selected = True Then
                ' CInt forces the late-bound value to a number before it is placed in the IN list.
                ShopIDList = ShopIDList + ("," + CInt(DestinationShop.Items(I).Value).ToString)
            End If
        Next
        ' The source shop is prepended: ShopID 1 with shops 3 and 5 selected gives "1,3,5"; with
        ' nothing selected the list is just "1".
        ShopIDList = ShopID.ToString + ShopIDList
        For j = 0 To SelColList.Items.Count - 1
            ' The selected ID is only used to obtain the product code; an ID with no row is
            ' skipped.
            rs = objDB.List("select * from products p where productid=" & CInt(SelColList.Items(j).Value).ToString, objCnn)
            If rs.Rows.Count > 0 Then
                ' There is no Deleted filter, so rows already deleted are matched again and get a
                ' fresh UpdateDate.
                rs1 = objDB.List("select p.ProductID from products p, productdept pd, productgroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID IN (" + ShopIDList + ") AND productcode='" + MySqlHelper.EscapeString(rs.Rows(0).Item("ProductCode")) + "'", objCnn)
                IDList = ""
                For I = 0 To rs1.Rows.Count - 1
                    IDList = IDList + "," + rs1.Rows(I).Item("ProductID").ToString
                Next
                If IDList <> "" Then
                    ' The leading 0 absorbs the first comma built above: ",7,9" becomes "0,7,9",
                    ' giving a valid IN list.
                    IDList = "0" + IDList
                    objDB.sqlExecute("UPDATE Products SET Deleted=1,UpdateDate=" + DateActive + " WHERE ProductID IN (" + IDList + ")", objCnn)
                End If
            End If
        Next
        Return True
    End Function
#End Region
End Class
