' Copies product settings from chosen source products to the products with the same ProductCode in
' each chosen destination shop, which is matched by product level. SqlText and SqlDate turn values
' into SQL literal text. SynProductInfo loops over destination shops, then over source products.
' For each pair it collects column assignments into one UPDATE, and it can replace prices and
' components by deleting the destination rows and inserting copies under new IDs. Each write goes
' through objDB on the connection passed in, and every product this changes is stamped with the
' UpdateDate captured at the start.
Imports POSMySQL
Partial Public Class SynData

    ''' <summary>
    ''' Escapes the value's text for use inside a MySQL string literal; callers add the surrounding
    ''' single quotes themselves.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(value))
    End Function
    ' A datetime value as a quoted SQL literal, or NULL.
    Private Shared Function SqlDate(ByVal value As Object) As String
        ' The invariant culture and the 24-hour HH pattern keep the literal in MySQL's datetime
        ' layout whatever the thread's culture is, with no AM/PM marker.
        Return If(IsDBNull(value), "NULL", "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'")
    End Function
#Region "Synchronize ProductInfo"

    ''' <summary>
    ''' The list arguments are late-bound objects read through Items(n).Selected and Items(n).Value.
    ''' A destination item's Value is a product level ID, a SelColList item's Value is a source
    ''' ProductID, and UpdateProductOption items 0 to 4 select names, prices, components, category
    ''' and other attributes. Only selected destination items are processed.
    ''' </summary>
    Public Function SynProductInfo(ByVal ShopID As Integer, ByVal SelColList As Object, ByVal UpdateProductOption As Object, ByVal DestinationShop As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim dtCategory, dtCategoryLevel, dtCategoryAbb, dtProductType, dtProducts As DataTable
        Dim dtCompNewGrp, dtCompNewGrp1 As DataTable
        Dim sqlProduct, sqlInsert, sqlUpdate As String
        Dim i, j, k, iLevelID, iProductTypeID, iPriceID, iMaxComponentID, iComponentGroupID As Integer
        Dim dtProductPrice, dtComponent As DataTable
        Dim dtComponentGroup As DataTable
        Dim sprice, spricename As String
        Dim dtPriceID, dtMaxComponentID As DataTable
        Dim sRemark As String
        Dim sUpdate As String
        Dim bSynProductInfo As Boolean
        Dim dtSelectedProduct As DataTable
        Dim sPicureClient, sPictureServer, sDesp, sEnDate, sExDate As String
        ' Captured once, so every UPDATE in this run writes the same stamp; it is concatenated
        ' into the SQL as is, without quotes.
        Dim sUpdateDate As String = DateTimeUtil.CurrentDateTime

        For i = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(i).Selected = True Then
                For j = 0 To SelColList.Items.Count - 1
                    ' Reset for each product and shop pair; each piece appended below begins with
                    ' a comma, so the string stays empty when no update option applies.
                    sUpdate = ""
                    ' ComponentLevel comes from the product's ProductType, and the enable and
                    ' expire dates are also split into day, month and year parts for FormatDate
                    ' below.
                    dtSelectedProduct = objDB.List("select a.*,b.ComponentLevel,DAYOFMONTH(ProductEnableDateTime) as DayEnable,MONTH(ProductEnableDateTime) as MonthEnable,YEAR(ProductEnableDateTime) as YearEnable,DAYOFMONTH(ProductExpireDateTime) as DayExpire,MONTH(ProductExpireDateTime) as MonthExpire,YEAR(ProductExpireDateTime) as YearExpire from products a left outer join ProductType b on a.ProductSet=b.ProductTypeID where a.productid=" & CInt(SelColList.Items(j).Value).ToString, objCnn)
                    ' A source product ID with no row is skipped for this shop without notice.
                    If dtSelectedProduct.Rows.Count > 0 Then
                        If UpdateProductOption.Items(0).Selected = True Then

                            ' Option 0 copies both name columns.
                            sUpdate = sUpdate & ",ProductName='" & SqlText(dtSelectedProduct.Rows(0)("ProductName")) & "'"
                            sUpdate = sUpdate & ",ProductName1='" & SqlText(dtSelectedProduct.Rows(0)("ProductName1")) & "'"
                        End If
                        If UpdateProductOption.Items(3).Selected = True Then
                            ' Categories are matched by department code, not ID. The source
                            ' department's code is looked up, then a department with that code is
                            ' found in a non-deleted group of the destination level.
                            dtCategory = objDB.List("select * from ProductDept where productdeptid=" & dtSelectedProduct.Rows(0)("ProductDeptID").ToString, objCnn)
                            dtCategory = objDB.List("select pd.*,pg.* from ProductDept pd, ProductGroup pg where pd.Deleted=0 And pg.Deleted=0 And pd.ProductGroupID=pg.ProductGroupID AND pd.ProductDeptCode='" & SqlText(dtCategory.Rows(0)("ProductDeptCode")) & "' AND pg.ProductLevelID=" & CInt(DestinationShop.Items(i).Value).ToString, objCnn)
                            ' With no matching department, ProductDeptID is left as it is in the
                            ' destination.
                            If dtCategory.Rows.Count > 0 Then
                                sUpdate = sUpdate & ",ProductDeptID=" & dtCategory.Rows(0)("ProductDeptID").ToString
                            End If
                        End If
                        If UpdateProductOption.Items(4).Selected = True Then
                            'update
                            sPictureServer = "NULL"
                            sPicureClient = "NULL"
                            sDesp = "NULL"
                            sEnDate = "NULL"
                            sExDate = "NULL"

                            If Not IsDBNull(dtSelectedProduct.Rows(0)("ProductPictureServer")) Then
                                sPictureServer = "'" & SqlText(dtSelectedProduct.Rows(0)("ProductPictureServer")) & "'"
                            End If

                            If Not IsDBNull(dtSelectedProduct.Rows(0)("ProductPictureClient")) Then
                                sPicureClient = "'" & SqlText(dtSelectedProduct.Rows(0)("ProductPictureClient")) & "'"
                            End If

                            If Not IsDBNull(dtSelectedProduct.Rows(0)("ProductDesp")) Then
                                sDesp = "'" & SqlText(dtSelectedProduct.Rows(0)("ProductDesp")) & "'"
                            End If

                            If Not IsDBNull(dtSelectedProduct.Rows(0)("ProductEnableDateTime")) Then
                                ' Only the day, month and year are passed, so the time of day of
                                ' the source value is not handed on.
                                sEnDate = DateTimeUtil.FormatDate(dtSelectedProduct.Rows(0)("DayEnable"), dtSelectedProduct.Rows(0)("MonthEnable"), dtSelectedProduct.Rows(0)("YearEnable"))
                            End If

                            If Not IsDBNull(dtSelectedProduct.Rows(0)("ProductExpireDateTime")) Then
                                sExDate = DateTimeUtil.FormatDate(dtSelectedProduct.Rows(0)("DayExpire"), dtSelectedProduct.Rows(0)("MonthExpire"), dtSelectedProduct.Rows(0)("YearExpire"))
                            End If
                            ' The number columns are written unquoted, as ToString renders them;
                            ' PrinterID is text, so it is quoted.
                            sUpdate = sUpdate & ",ProductExpireDateTime=" & sExDate & ",ProductEnableDateTime=" & sEnDate & ",ProductPictureServer=" & sPictureServer & ",ProductPictureClient=" & sPicureClient & ",DiscountAllow=" & dtSelectedProduct.Rows(0)("DiscountAllow").ToString & ",ZeroPriceAllow=" & dtSelectedProduct.Rows(0)("ZeroPriceAllow").ToString & ",ProductActivate=" & dtSelectedProduct.Rows(0)("ProductActivate").ToString & ",PrinterID='" & SqlText(dtSelectedProduct.Rows(0)("PrinterID")) & "',PrintGroup=" & dtSelectedProduct.Rows(0)("PrintGroup").ToString & ",ProductSet=" & dtSelectedProduct.Rows(0)("ProductSet").ToString & ",VATType=" & dtSelectedProduct.Rows(0)("VATType").ToString & ",DurationTime=" & dtSelectedProduct.Rows(0)("DurationTime").ToString & ",ProductDesp=" & sDesp & ",HasServiceCharge=" & dtSelectedProduct.Rows(0)("HasServiceCharge").ToString & ",RequireAddAmountForProduct=" & dtSelectedProduct.Rows(0)("RequireAddAmountForProduct").ToString & ",PrintFlexibleProductFromItsOwnPrinter=" & dtSelectedProduct.Rows(0)("PrintFlexibleProductFromItsOwnPrinter").ToString & ",TakeAway=" & dtSelectedProduct.Rows(0)("TakeAway").ToString & ",ProductOrdering=" & dtSelectedProduct.Rows(0)("ProductOrdering").ToString & ",FlexibleProductIncludePrice=" & dtSelectedProduct.Rows(0)("FlexibleProductIncludePrice").ToString & ",CanReturnProduct=" & dtSelectedProduct.Rows(0)("CanReturnProduct").ToString & ",DisplayAtCheckerSystem=" & dtSelectedProduct.Rows(0)("DisplayAtCheckerSystem").ToString

                        End If
                        ' The destination product is the one with the same ProductCode in a
                        ' non-deleted department chain of this level; only its first row is used
                        ' below.
                        sqlProduct = "select p.* from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid and pg.productlevelid=" & CInt(DestinationShop.Items(i).Value).ToString & " AND p.Deleted=0 AND p.ProductCode='" & SqlText(dtSelectedProduct.Rows(0)("ProductCode").ToString) & "'"
                        dtProducts = objDB.List(sqlProduct, objCnn)
                        ' When the destination level has no such product, nothing is created and
                        ' every option is skipped for this shop.
                        If dtProducts.Rows.Count > 0 Then
                            If sUpdate <> "" Then
                                ' UpdateDate goes first without a comma because each collected
                                ' piece already starts with one, e.g. "UpdateDate=X" &
                                ' ",ProductName='A'" gives "UpdateDate=X,ProductName='A'".
                                sUpdate = "UpdateDate=" & sUpdateDate & sUpdate
                                sqlUpdate = "update Products SET " & sUpdate & " WHERE ProductID=" & dtProducts.Rows(0)("ProductID").ToString
                                objDB.sqlExecute(sqlUpdate, objCnn)
                            End If
                            If UpdateProductOption.Items(1).Selected = True Then
                                ' The source prices are read by the source ProductID before the
                                ' destination's prices are deleted. This keeps the copy correct
                                ' even when both IDs are the same.
                                dtProductPrice = objDB.List("select * from ProductPrice where ProductID=" & dtSelectedProduct.Rows(0)("ProductID").ToString, objCnn)
                                'Delete price
                                objDB.sqlExecute("delete from ProductPrice where ProductID=" & dtProducts.Rows(0)("ProductID").ToString, objCnn)
                                ' New price IDs continue from the table-wide maximum. For example,
                                ' with MaxID 120 and two source price rows, the copies get 121 and
                                ' 122.
                                dtPriceID = objDB.List("select MAX(ProductPriceID) AS MaxID From ProductPrice", objCnn)
                                iPriceID = dtPriceID.Rows(0)("MaxID")
                                For k = 0 To dtProductPrice.Rows.Count - 1
                                    iPriceID = iPriceID + 1
                                    sRemark = "NULL"
                                    If Not IsDBNull(dtProductPrice.Rows(k)("PriceRemark")) Then
                                        sRemark = "'" & SqlText(dtProductPrice.Rows(k)("PriceRemark")) & "'"
                                    End If
                                    ' PrepaidPrice keeps NULL as the NULL keyword, and FromDate
                                    ' and ToDate go through SqlDate, so open-ended periods stay
                                    ' open.
                                    objDB.sqlExecute("insert into ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,PriceRemark,SaleMode,PrepaidPrice,FromDate,ToDate) values (" & iPriceID.ToString & "," & dtProducts.Rows(0)("ProductID").ToString & "," & dtProductPrice.Rows(k)("ProductPrice").ToString & "," & dtProductPrice.Rows(k)("MainPrice").ToString & "," & sRemark & "," & dtProductPrice.Rows(k)("SaleMode").ToString & "," & If(IsDBNull(dtProductPrice.Rows(k)("PrepaidPrice")), "NULL", dtProductPrice.Rows(k)("PrepaidPrice").ToString) & "," & SqlDate(dtProductPrice.Rows(k)("FromDate")) & "," & SqlDate(dtProductPrice.Rows(k)("ToDate")) & ")", objCnn)

                                Next
                                ' The stamp is written even when the source has no prices, since
                                ' the destination's prices were still removed.
                                objDB.sqlExecute("update Products SET UpdateDate=" & sUpdateDate & " WHERE ProductID=" & dtProducts.Rows(0)("ProductID").ToString, objCnn)

                            End If
                            If UpdateProductOption.Items(2).Selected = True Then

                                ' Only components in the source's open group (EndDate NULL) are
                                ' read, and they are joined on SaleMode as well as PGroupID.
                                dtComponent = objDB.List("select * from PComponentGroup a, ProductComponent b WHERE a.PGroupID=b.PGroupID AND a.SaleMode=b.SaleMode AND a.EndDate is NULL AND a.ProductID=b.ProductID AND a.ProductID=" & dtSelectedProduct.Rows(0)("ProductID").ToString, objCnn)

                                ' Every destination component row is deleted, whatever its group,
                                ' before the copies are inserted.
                                objDB.sqlExecute("delete from ProductComponent where ProductID=" & dtProducts.Rows(0)("ProductID").ToString, objCnn)
                                dtMaxComponentID = objDB.List("select MAX(PComponentID) AS MaxID From ProductComponent", objCnn)
                                iMaxComponentID = dtMaxComponentID.Rows(0)("MaxID")
                                ' The destination's open group is reused when it exists. Otherwise
                                ' a new group is made with ID MAX(PGroupID)+1, a fixed start date
                                ' and a NULL end date.
                                dtCompNewGrp = objDB.List("select * from PComponentGroup where ProductID=" & dtProducts.Rows(0)("ProductID").ToString & " AND EndDate is NULL", objCnn)
                                If dtCompNewGrp.Rows.Count > 0 Then
                                    iComponentGroupID = dtCompNewGrp.Rows(0)("PGroupID")
                                Else
                                    dtCompNewGrp1 = objDB.List("select MAX(PGroupID) AS MaxID From PComponentGroup", objCnn)
                                    iComponentGroupID = dtCompNewGrp1.Rows(0)("MaxID") + 1
                                    objDB.sqlExecute("insert into PComponentGroup (PGroupID,ProductID,StartDate,EndDate) values (" & iComponentGroupID.ToString & "," & dtProducts.Rows(0)("ProductID").ToString & ",{ d '2004-01-01' },NULL)", objCnn)

                                End If

                                For k = 0 To dtComponent.Rows.Count - 1
                                    iMaxComponentID = iMaxComponentID + 1
                                    ' INSERT ... SELECT copies the source row's columns but sets a
                                    ' new ID, the destination group and the destination ProductID.
                                    ' MaterialID still holds the source's IDs at this point.
                                    objDB.sqlExecute("insert into ProductComponent (pcomponentid,PGroupID,ProductID,MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,DataType,SaleMode,Ordering,FlexibleProductIncludePrice,FlexibleProductPrice) select " & iMaxComponentID.ToString & "," & iComponentGroupID.ToString & "," & dtProducts.Rows(0)("ProductID").ToString & ",MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,DataType,SaleMode,Ordering,FlexibleProductIncludePrice,FlexibleProductPrice from ProductComponent where PComponentID=" & dtComponent.Rows(k)("PcomponentID").ToString, objCnn)
                                Next
                                ' At component level 2 the materials are products themselves, so
                                ' each MaterialID is remapped by ProductCode to the product at the
                                ' destination level.
                                If Not IsDBNull(dtSelectedProduct.Rows(0)("ComponentLevel")) AndAlso dtSelectedProduct.Rows(0)("ComponentLevel") = 2 Then
                                    Dim ProductGroup As DataTable
                                    ' Reads back the rows just inserted for the destination
                                    ' product, joining each MaterialID to the product it names in
                                    ' order to get its code.
                                    ProductGroup = objDB.List("select a.*,b.ProductCode from productcomponent a left outer join Products b on a.MaterialID=b.ProductID where a.productid=" & dtProducts.Rows(0)("ProductID").ToString, objCnn)
                                    For k = 0 To ProductGroup.Rows.Count - 1
                                        Dim dtProduct As DataTable
                                        dtProduct = objDB.List("select p.* from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid and pg.productlevelid=" & CInt(DestinationShop.Items(i).Value).ToString & " AND p.Deleted=0 AND p.ProductCode='" & SqlText(ProductGroup.Rows(k)("ProductCode").ToString) & "'", objCnn)
                                        ' A material with no same-code product at this level keeps
                                        ' the source's MaterialID.
                                        If dtProduct.Rows.Count > 0 Then

                                            objDB.sqlExecute("update ProductComponent set MaterialID=" & dtProduct.Rows(0)("ProductID").ToString & " where PComponentID=" & ProductGroup.Rows(k)("PComponentID").ToString, objCnn)
                                        End If
                                    Next
                                End If
                                ' Stamps the destination product after its components are
                                ' replaced.
                                objDB.sqlExecute("update Products SET UpdateDate=" & sUpdateDate & " WHERE ProductID=" & dtProducts.Rows(0)("ProductID").ToString, objCnn)

                            End If

                        End If

                    End If
                Next
            End If

        Next

        ' This is the only return, so the result does not say how many products matched or were
        ' updated.
        Return True
    End Function

#End Region



End Class
