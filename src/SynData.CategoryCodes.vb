Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports pRoMiSe.px.Util.Portable
Imports POSMySQL.POSControl


Partial Public Class SynData


    ''' <summary>
    ''' Renames department or group codes across shops. Each of three slots pairs
    ''' SelColList.Items(0..2) with NewProductCode1..3, and a slot is used only while its code
    ''' control is Enabled. The record that slot selects is found again by its current code in every
    ''' selected destination shop and then in ShopID, and the first match is given the trimmed new
    ''' Text. SelColList, the code controls and DestinationShop are late bound: they need Items with
    ''' Value and Selected, and Enabled and Text.
    ''' </summary>
    Public Function SynCategoryCode(ByVal ShopID As Integer, ByVal SelColList As Object, _
                                    ByVal NewProductCode1 As Object, _
                             ByVal NewProductCode2 As Object, _
                             ByVal NewProductCode3 As Object, ByVal DestinationShop As Object, _
                             ByVal objCnn As MySqlConnection) As Boolean

        Dim mysql As String
        ' Holds the record that has the source record's code inside the shop being processed. It
        ' is the one row that gets updated.
        Dim voDs As DataTable
        ' Holds the source record read by its id. Its code is the key used to find the matching
        ' record in each shop.
        Dim voDs2 As DataTable
        Dim p_strCurrentTime As String = DateTimeUtil.CurrentDateTime

        ' Destination shops are handled before ShopID. Only entries marked Selected are touched,
        ' and each Value is used as a ProductLevelID.
        For C1 As Integer = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(C1).Selected = True Then
                ' A disabled slot is skipped entirely, so its SelColList item is never read.
                If NewProductCode1.Enabled = True Then
                    ' Values above 9000000 carry a department id offset by 9000000, and smaller
                    ' values are group ids. For example, 9000015 selects ProductDeptID 15 and 42
                    ' selects ProductGroupID 42. A value of exactly 9000000 takes the group path.
                    If SelColList.Items(0).Value > 9000000 Then
                        ' The selected id must exist, because Rows(0) is read below without a row
                        ' check.
                        voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(0).Value - 9000000).ToString, objCnn)
                        ' A department has no shop of its own. The ProductLevelID filter applies
                        ' through its joined group, so the match is any department in that shop
                        ' with the same code.
                        voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        ' If the code is missing in this shop, the shop is skipped without error.
                        If voDs.Rows.Count > 0 Then
                            ' Only the first matching row is renamed, even when several
                            ' departments in the shop share the code.
                            objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode1.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                        End If
                    Else
                        ' The group path reads the group's current code by its id before looking
                        ' in the target shop.
                        voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(0).Value.ToString, objCnn)
                        ' Groups carry ProductLevelID directly, so no join is needed to restrict
                        ' the match to this shop.
                        voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        If voDs.Rows.Count > 0 Then
                            ' The new code is trimmed before it is escaped. A blank box therefore
                            ' writes an empty code.
                            objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode1.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                        End If
                    End If
                End If
                ' This is the same lookup and rename as slot one, driven by SelColList.Items(1)
                ' and NewProductCode2.
                If NewProductCode2.Enabled = True Then
                    If SelColList.Items(1).Value > 9000000 Then
                        voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(1).Value - 9000000).ToString, objCnn)
                        voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        If voDs.Rows.Count > 0 Then
                            objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode2.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                        End If
                    Else
                        voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(1).Value.ToString, objCnn)
                        voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        If voDs.Rows.Count > 0 Then
                            objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode2.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                        End If
                    End If

                End If
                ' This is the same lookup and rename as slot one, driven by SelColList.Items(2)
                ' and NewProductCode3.
                If NewProductCode3.Enabled = True Then
                    If SelColList.Items(2).Value > 9000000 Then
                        voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(2).Value - 9000000).ToString, objCnn)
                        voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        If voDs.Rows.Count > 0 Then
                            objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode3.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                        End If
                    Else
                        voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(2).Value.ToString, objCnn)
                        voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & DestinationShop.Items(C1).Value.ToString, objCnn)
                        If voDs.Rows.Count > 0 Then
                            objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode3.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                        End If
                    End If
                End If
            End If
        Next

        ' ShopID is processed only after every destination. The source lookups above read the
        ' source record's code by id, and that code must still be the old one for destinations to
        ' match. Renaming the source first would make those lookups return the new code.
        If NewProductCode1.Enabled = True Then
            If SelColList.Items(0).Value > 9000000 Then

                voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(0).Value - 9000000).ToString, objCnn)
                ' Here the source shop's own record is matched. When ShopID holds the selected
                ' record itself, that record is what gets renamed.
                voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode1.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                End If
            Else
                voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(0).Value.ToString, objCnn)
                voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode1.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                End If
            End If
        End If
        ' Slot two for the source shop, with the same department or group split as above.
        If NewProductCode2.Enabled = True Then
            If SelColList.Items(1).Value > 9000000 Then
                voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(1).Value - 9000000).ToString, objCnn)
                voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode2.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                End If
            Else
                voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(1).Value.ToString, objCnn)
                voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode2.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                End If
            End If

        End If
        ' Slot three for the source shop.
        If NewProductCode3.Enabled = True Then
            If SelColList.Items(2).Value > 9000000 Then
                voDs2 = objDB.List("select * from ProductDept pd, ProductGroup pg WHERE pd.ProductGroupID=pg.ProductGroupID AND ProductDeptID=" & (SelColList.Items(2).Value - 9000000).ToString, objCnn)
                voDs = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.productgroupid=pg.productgroupid AND ProductDeptCode='" & SqlText(voDs2.Rows(0)("ProductDeptCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductDept set ProductDeptCode='" & MySqlHelper.EscapeString(Trim(NewProductCode3.Text)) & "' where ProductDeptID=" & voDs.Rows(0)("ProductDeptID").ToString, objCnn)
                End If
            Else
                voDs2 = objDB.List("select * from ProductGroup pg WHERE ProductGroupID=" & SelColList.Items(2).Value.ToString, objCnn)
                voDs = objDB.List("select * from ProductGroup pg where ProductGroupCode='" & SqlText(voDs2.Rows(0)("ProductGroupCode")) & "' AND ProductLevelID=" & ShopID.ToString, objCnn)
                If voDs.Rows.Count > 0 Then
                    objDB.sqlExecute("update ProductGroup set ProductGroupCode='" & MySqlHelper.EscapeString(Trim(NewProductCode3.Text)) & "' where ProductGroupID=" & voDs.Rows(0)("ProductGroupID").ToString, objCnn)
                End If
            End If
        End If

        ' True is returned on every path that finishes. Failures from the queries or from Rows(0)
        ' surface as exceptions instead of a False result.
        Return True
    End Function

End Class
