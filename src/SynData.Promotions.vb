' Copies promotion price-group product assignments from the source shop's product level to each
' selected destination shop, matching products by ProductCode. For every selected destination and
' every selected price group, it handles three tables in turn: PromotionProducts (with discount
' values, staged through the scratch table DummyPromotionProducts), then PromotionDiscount and
' PromotionBonusProduct (group and product IDs only). Each table follows the same two steps. First
' it deletes the group's rows for products at the destination level. Then it inserts rows for
' destination products whose code matches a source row. The scratch table is recreated at the
' start and dropped at the end, and every statement runs on the one connection passed in.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Partial Public Class SynData

#Region "Promotion"

#Region "Promotion Price Group"

    ''' <summary>
    ''' PromotionList and DestinationShop are late-bound Objects, read only through Items, Selected
    ''' and Value. ShopID is compared with ProductGroup.ProductLevelID to pick the source shop's
    ''' products, and each selected destination's Value is compared with the same column.
    ''' </summary>
    Public Function SynPromotion(ByVal ShopID As Integer, ByVal PromotionList As Object, ByVal DestinationShop As Object, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer, j As Integer, k As Integer
        Dim sProductList As String
        Dim dt As DataTable
        Dim strSql As String
        Dim ProductList As DataTable
        Dim strDate As String
        Dim DestShopID As Integer, PriceGroupID As Integer
        strDate = DateTimeUtil.CurrentDateTime()

        ' Dropping before creating lets a table left over from an earlier run be replaced with
        ' this exact schema.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionProducts", objCnn)
        ' Column order must match the select at 33 (PriceGroupID, ProductID, DiscountAmount,
        ' DiscountPercent, AmountOrPercent, ProductCode), because the insert at 35 lists no
        ' columns and fills them by position.
        objDB.sqlExecute("create table DummyPromotionProducts (`PriceGroupID` int(11) NOT NULL default '0', `ProductID` int(11) NOT NULL default '0', `DiscountAmount` decimal(18,2) NOT NULL default '0.00', `DiscountPercent` decimal(18,2) NOT NULL default '0.00',`AmountOrPercent` tinyint(1) NOT NULL default '0', ProductCode varchar(50),KEY `DummyProductIDIndex` (`ProductID`),KEY `DummyProductCodeIndex` (`ProductCode`))", objCnn)

        For i = 0 To DestinationShop.Items.Count - 1

            If DestinationShop.Items(i).Selected = True Then
                ' Value must parse as an Integer; otherwise Integer.Parse throws and the rest of
                ' the run is skipped.
                DestShopID = Integer.Parse(DestinationShop.Items(i).Value.ToString())
                For j = 0 To PromotionList.Items.Count - 1
                    sProductList = ""
                    If PromotionList.Items(j).Selected = True Then
                        PriceGroupID = Integer.Parse(PromotionList.Items(j).Value.ToString())
                        ProductList = objDB.List("select p.ProductCode,pp.* from Products p, ProductDept pd, ProductGroup pg, PromotionProducts pp where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=pp.ProductID AND p.Deleted=0 AND pp.PriceGroupID=" & PriceGroupID & " AND pg.ProductLevelID=" & ShopID, objCnn)
                        ' Source rows are limited to non-deleted products whose group sits at the
                        ' source level.
                        strSql = "select pp.PriceGroupID,pp.ProductID,pp.DiscountAmount,pp.DiscountPercent,pp.AmountOrPercent,p.ProductCode from Products p, ProductDept pd, ProductGroup pg, PromotionProducts pp where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=pp.ProductID AND p.Deleted=0 AND pp.PriceGroupID=" & PriceGroupID & " AND pg.ProductLevelID=" & ShopID
                        ' Emptying the scratch table for each price group leaves only the current
                        ' group's source rows for the join at 54.
                        objDB.sqlExecute("delete from DummyPromotionProducts", objCnn)
                        objDB.sqlExecute("insert into DummyPromotionProducts " & strSql, objCnn)

                        strDate = DateTimeUtil.CurrentDateTime()
                        ' Finds the group's existing rows for destination-level products, with no
                        ' Deleted filter, so deleted products' rows are removed too.
                        dt = objDB.List("select pp.PriceGroupID,pp.ProductID from PromotionProducts pp, Products p, ProductDept pd, ProductGroup pg where pp.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID & " AND pp.PriceGroupID=" & PriceGroupID, objCnn)
                        strDate = DateTimeUtil.CurrentDateTime()
                        sProductList = ""
                        Dim ProductIDList As New Text.StringBuilder
                        For k = 0 To dt.Rows.Count - 1
                            ' Each ID is prefixed with a comma, e.g. IDs 12 and 15 give ",12,15".
                            ProductIDList = ProductIDList.Append("," & dt.Rows(k)("ProductID").ToString())
                        Next
                        sProductList = ProductIDList.ToString()
                        strDate = DateTimeUtil.CurrentDateTime()
                        If sProductList <> "" Then
                            ' The leading "0" turns ",12,15" into the valid list "0,12,15" for the
                            ' IN clause.
                            sProductList = "0" & sProductList
                            ' Only rows of this price group whose product belongs to the
                            ' destination level are removed; rows of other levels stay.
                            objDB.sqlExecute("delete from PromotionProducts where PriceGroupID=" & PriceGroupID & " AND ProductID IN (" & sProductList & ")", objCnn)
                        End If
                        strDate = DateTimeUtil.CurrentDateTime()

                        'delete and insert
                        objDB.sqlExecute("insert into PromotionProducts select a.PriceGroupID,p.ProductID,a.DiscountAmount,a.DiscountPercent,a.AmountOrPercent from DummyPromotionProducts a, Products p, ProductDept pd, ProductGroup pg where a.ProductCode=p.ProductCode AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID, objCnn)
                        strDate = DateTimeUtil.CurrentDateTime()
                        ' Source PromotionDiscount rows for this group at the source level; unlike
                        ' the query at 33, no Deleted filter is applied here.
                        ProductList = objDB.List("select p.ProductCode,pp.* from Products p, ProductDept pd, ProductGroup pg, PromotionDiscount pp where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=pp.ProductID AND pp.PriceGroupID=" & PriceGroupID & " AND pg.ProductLevelID=" & ShopID, objCnn)

                        ' Same delete-then-insert pattern as above, now for PromotionDiscount.
                        dt = objDB.List("select pp.PriceGroupID,pp.ProductID from PromotionDiscount pp, Products p, ProductDept pd, ProductGroup pg where pp.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID & " AND pp.PriceGroupID=" & PriceGroupID, objCnn)

                        sProductList = ""
                        Dim ProductIDList2 As New Text.StringBuilder
                        For k = 0 To dt.Rows.Count - 1
                            ProductIDList2 = ProductIDList2.Append("," & dt.Rows(k)("ProductID").ToString())
                        Next
                        sProductList = ProductIDList2.ToString()
                        If sProductList <> "" Then
                            sProductList = "0" & sProductList
                            objDB.sqlExecute("delete from PromotionDiscount where PriceGroupID=" & PriceGroupID & " AND ProductID IN (" & sProductList & ")", objCnn)
                        End If

                        sProductList = ""
                        Dim ProductCodeList As New Text.StringBuilder
                        For k = 0 To ProductList.Rows.Count - 1

                            ' Codes are quoted and any single quote is doubled, so O'Neil becomes
                            ' 'O''Neil'.
                            ProductCodeList = ProductCodeList.Append(",'" & Replace(CStr(ProductList.Rows(k)("ProductCode")), "'", "''") & "'")
                        Next
                        sProductList = ProductCodeList.ToString()
                        If sProductList <> "" Then
                            ' The "'0'" prefix turns ",'A1','B2'" into "'0','A1','B2'" so the IN
                            ' list starts with a value.
                            sProductList = "'0'" & sProductList
                            ' Only PriceGroupID and ProductID are written, so any other
                            ' PromotionDiscount columns take their defaults. Only non-deleted
                            ' destination products match.
                            objDB.sqlExecute("insert into PromotionDiscount (PriceGroupID,ProductID) select " & PriceGroupID & ",p.ProductID from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID & " AND p.ProductCode IN (" & sProductList & ")", objCnn)
                        End If

                        ' Same pattern once more, for PromotionBonusProduct.
                        ProductList = objDB.List("select p.ProductCode,pp.* from Products p, ProductDept pd, ProductGroup pg, PromotionBonusProduct pp where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=pp.ProductID AND pp.PriceGroupID=" & PriceGroupID & " AND pg.ProductLevelID=" & ShopID, objCnn)
                        dt = objDB.List("select pp.PriceGroupID,pp.ProductID from PromotionBonusProduct pp, Products p, ProductDept pd, ProductGroup pg where pp.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID & " AND pp.PriceGroupID=" & PriceGroupID, objCnn)

                        sProductList = ""
                        Dim ProductIDList3 As New Text.StringBuilder
                        For k = 0 To dt.Rows.Count - 1
                            ProductIDList3 = ProductIDList3.Append("," & dt.Rows(k)("ProductID").ToString())
                        Next
                        sProductList = ProductIDList3.ToString()
                        If sProductList <> "" Then
                            sProductList = "0" & sProductList
                            objDB.sqlExecute("delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID & " AND ProductID IN (" & sProductList & ")", objCnn)
                        End If

                        sProductList = ""
                        Dim ProductCodeList2 As New Text.StringBuilder
                        For k = 0 To ProductList.Rows.Count - 1

                            ProductCodeList2 = ProductCodeList2.Append(",'" & Replace(CStr(ProductList.Rows(k)("ProductCode")), "'", "''") & "'")
                        Next
                        sProductList = ProductCodeList2.ToString()
                        If sProductList <> "" Then
                            sProductList = "'0'" & sProductList
                            objDB.sqlExecute("insert into PromotionBonusProduct (PriceGroupID,ProductID) select " & PriceGroupID & ",p.ProductID from Products p, ProductDept pd, ProductGroup pg where p.Deleted=0 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND pg.ProductLevelID=" & DestShopID & " AND p.ProductCode IN (" & sProductList & ")", objCnn)
                        End If

                        strDate = DateTimeUtil.CurrentDateTime()
                        ' Stamps the group's UpdateDate after its three tables are copied. strDate
                        ' is concatenated as is, so its text must already be a valid SQL value.
                        objDB.sqlExecute("UPDATE PromotionPriceGroup SET UpdateDate=" & strDate & " WHERE PriceGroupID=" & PriceGroupID, objCnn)
                        strDate = DateTimeUtil.CurrentDateTime()
                    End If
                Next j

            End If
        Next i
        ' Removes the scratch table. If an earlier statement throws, this line is not reached and
        ' the next call's drop at 21 clears it instead.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionProducts", objCnn)
        ' "Success" is the method's only return value; it is returned whatever the number of
        ' groups or shops copied, including none.
        Return "Success"
    End Function

#End Region

#End Region

End Class
