' Renames product codes for up to three selected products, first in each chosen destination shop
' and then in the source shop, and lists the shops a source shop can push such changes to. A
' product's current code is read by its ID, then the live product carrying that code in a target
' shop, reached through its department and group whose productlevelid is the shop, gets the new
' code. The rename happens only when exactly one live product has the old code there and none
' already has the new one. All SQL is built as text and run through objDB on the caller's
' connection, with code strings passed through EscapeSQLText.
Imports POSMySQL

Partial Public Class SynData

    ''' <summary>Synchronize ProductCode</summary>
    ''' <param name="ShopID">Shop ID</param>
    ''' <param name="SelColList">List whose items hold the IDs of the selected products</param>
    ''' <param name="NewProductCode1">New Product Code 1</param>
    ''' <param name="NewProductCode2">New Product Code 2</param>
    ''' <param name="NewProductCode3">New Product Code 3</param>
    ''' <remarks>Method used to sync ProductCode</remarks>
    Public Function SynProductCode(ByVal ShopID As Integer, ByVal SelColList As Object, _
                                    ByVal NewProductCode1 As Object, ByVal NewProductCode2 As Object, ByVal NewProductCode3 As Object, _
                                        ByVal DestinationShop As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        ' The controls are late bound, so DestinationShop needs Items with Selected and Value, and
        ' each code box needs Enabled and Text. Each enabled code box N must have a matching
        ' SelColList item at index N-1 holding a product ID, or the Items lookup throws. The
        ' function returns True whenever no exception is raised, including when nothing was
        ' updated.
        Dim sSQL As String
        Dim dtResult As DataTable
        Dim dtResult1 As DataTable
        Dim dtCheckResult As DataTable
        Dim result As Boolean

        ' Read once, so every UPDATE in this call gets the same UpdateDate value.
        Dim strDate As String = DateTimeUtil.CurrentDateTime

        ' Destination shops are handled before the source shop on purpose. The old code is read
        ' from the selected product by ID each time, so renaming the source first would make every
        ' destination search look for the new code and skip the rename.
        For GetIndex As Integer = 0 To CInt(DestinationShop.Items.Count - 1)
            If DestinationShop.Items(GetIndex).Selected = True Then
                Dim DestinationShopID As Integer = CInt(DestinationShop.Items(GetIndex).Value)
                ' The three blocks per shop are identical except for the box and the SelColList
                ' index they use, and a disabled box is skipped entirely.
                If NewProductCode1.Enabled = True Then
                    ' The selected product's current ProductCode is the key used to find its
                    ' counterpart in the destination shop. If the ID no longer exists, nothing is
                    ' done for this box.
                    dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(0).Value).ToString, objCnn)
                    If dtCheckResult.Rows.Count > 0 Then
                        ' Finds live products in the destination shop that still carry the old
                        ' code. The shop link runs products to productdept to
                        ' productgroup.productlevelid.
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" & DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                        dtResult = objDB.List(sSQL, objCnn)
                        ' Checks whether the trimmed new code is already taken by a live product
                        ' in the same shop, which would create a duplicate.
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" + DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode1.Text)) + "'"
                        dtResult1 = objDB.List(sSQL, objCnn)

                        ' Renames only on exactly one old-code match and no new-code match. For
                        ' example, two products with the old code, or one product already using
                        ' the new code, leaves the shop unchanged. The update targets the matched
                        ' product's own ProductID, which may differ from the source product's ID.
                        If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                            sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode1.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                            objDB.sqlExecute(sSQL, objCnn)
                        End If
                    End If
                End If
                If NewProductCode2.Enabled = True Then
                    dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(1).Value).ToString, objCnn)
                    If dtCheckResult.Rows.Count > 0 Then
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" + DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                        dtResult = objDB.List(sSQL, objCnn)
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" + DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode2.Text)) + "'"
                        dtResult1 = objDB.List(sSQL, objCnn)

                        If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                            sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode2.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                            objDB.sqlExecute(sSQL, objCnn)
                        End If
                    End If
                End If

                If NewProductCode3.Enabled = True Then
                    dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(2).Value).ToString, objCnn)
                    If dtCheckResult.Rows.Count > 0 Then
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" & DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                        dtResult = objDB.List(sSQL, objCnn)
                        sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                               "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                               "and pg.productlevelid=" + DestinationShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode3.Text)) + "'"
                        dtResult1 = objDB.List(sSQL, objCnn)

                        If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                            sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode3.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                            objDB.sqlExecute(sSQL, objCnn)
                        End If
                    End If
                End If
            End If
        Next

        ' The same three checks, now against the source ShopID. They run after every destination
        ' is done, because these updates change the ProductCode that the lookups above read.
        If NewProductCode1.Enabled = True Then
            dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(0).Value).ToString, objCnn)
            If dtCheckResult.Rows.Count > 0 Then
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" & ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                dtResult = objDB.List(sSQL, objCnn)
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" + ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode1.Text)) + "'"
                dtResult1 = objDB.List(sSQL, objCnn)

                If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                    sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode1.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                    objDB.sqlExecute(sSQL, objCnn)
                End If
            End If
        End If

        If NewProductCode2.Enabled = True Then
            dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(1).Value).ToString, objCnn)
            If dtCheckResult.Rows.Count > 0 Then
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" + ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                dtResult = objDB.List(sSQL, objCnn)
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" + ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode2.Text)) + "'"
                dtResult1 = objDB.List(sSQL, objCnn)

                If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                    sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode2.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                    objDB.sqlExecute(sSQL, objCnn)
                End If
            End If
        End If

        If NewProductCode3.Enabled = True Then
            dtCheckResult = objDB.List("select * from Products WHERE ProductID=" & CInt(SelColList.Items(2).Value).ToString, objCnn)
            If dtCheckResult.Rows.Count > 0 Then
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" & ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + EscapeSQLText(dtCheckResult.Rows(0).Item("ProductCode").ToString) + "'"

                dtResult = objDB.List(sSQL, objCnn)
                sSQL = "select p.* from products p, productdept pd, productgroup pg " & _
                       "where p.productdeptid=pd.productdeptid and pd.productgroupid=pg.productgroupid " & _
                       "and pg.productlevelid=" + ShopID.ToString + " AND p.Deleted=0 AND p.ProductCode='" + Trim(EscapeSQLText(NewProductCode3.Text)) + "'"
                dtResult1 = objDB.List(sSQL, objCnn)

                If dtResult.Rows.Count = 1 And dtResult1.Rows.Count = 0 Then
                    sSQL = "UPDATE Products SET ProductCode='" + Trim(EscapeSQLText(NewProductCode3.Text)) + "',UpdateDate=" & strDate & " WHERE ProductID=" + dtResult.Rows(0).Item("ProductID").ToString
                    objDB.sqlExecute(sSQL, objCnn)
                End If
            End If
        End If

        ' Skipped renames are not reported, so the caller cannot tell from the result which codes
        ' changed.
        Return True
    End Function

    ''' <summary>
    ''' Prepares text for a quoted SQL literal by doubling backslashes and then single quotes. For
    ''' example, O'K\1 becomes O''K\\1.
    ''' </summary>
    Private Function EscapeSQLText(ByVal Value As String) As String
        Return Replace(Replace(Value, "\", "\\"), "'", "''")
    End Function

    Public Function GetDestinationShop(ByVal SourceShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Holds the extra multi-branch filter, and stays empty when that filter does not apply.
        Dim sPOSSQL As String = ""
        Dim sSQL As String
        ' Returns a row only when the source is a live level with an ID above 1. Its ShopType and
        ' MasterShop drive the filtering below.
        Dim ShopTypeDT As DataTable = objDB.List("select * from productlevel where Deleted=0 AND ProductLevelID > 1 AND productlevelid=" & SourceShopID.ToString, objCnn)
        ' Assumes the property row with ID 1 exists, since Rows(0) is read without a count check.
        Dim PropertyDT As DataTable = objDB.List("select * from property where ID=1", objCnn)

        ' MultiBranch is compared to both 1 and True so either storage form turns the filter on.
        ' Both comparisons are always evaluated, because Or does not short-circuit. When the
        ' filter is on, only non-master shops linked to the source's master are offered.
        If (PropertyDT.Rows(0).Item("MultiBranch") = 1 Or PropertyDT.Rows(0).Item("MultiBranch") = True) And ShopTypeDT.Rows.Count > 0 Then
            sPOSSQL += " AND MasterShop=0 AND MasterShopLink=" + ShopTypeDT.Rows(0).Item("MasterShop").ToString
        End If

        ' Example: source 5 with ShopType 2 and MasterShop 3, with MultiBranch on, lists live
        ' shops above ID 1 other than 5, with ShopType 2, MasterShop 0 and MasterShopLink 3,
        ' ordered by ProductLevelOrder and then name.
        If ShopTypeDT.Rows.Count > 0 Then
            sSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND ProductLevelID NOT IN (" & SourceShopID.ToString + ") AND ShopType=" & ShopTypeDT.Rows(0).Item("ShopType").ToString + sPOSSQL & " ORDER BY ProductLevelOrder,ProductLevelName"
            Return objDB.List(sSQL, objCnn)
        Else
            ' An unknown, deleted or ID-1 source falls back to every live shop above ID 1, with no
            ' type filter and no exclusion of the source.
            Return objDB.List("select * from productlevel where IsShop=1 AND Deleted=0 AND ProductLevelID > 1 Order By ProductLevelOrder,ProductLevelName", objCnn)
        End If
    End Function

End Class
