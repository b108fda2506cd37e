' Copies, updates or deletes product groups and departments chosen from one shop's catalogue
' across the selected destination shops, matching rows between shops by code rather than by ID.
' SynCategory first splits the selected items into group IDs and department IDs. It then loads the
' matching live source rows and builds quoted code lists for the delete path. TypeID 1 inserts the
' groups and departments a destination lacks, TypeID 2 updates those it already has, and any other
' TypeID deletes the matched rows in every selected destination and in the source shop. Groups are
' handled before departments in both paths.
Imports POSMySQL.POSControl

Partial Public Class SynData

    ''' <summary>
    ''' ShopID is compared with ProductLevelID to pick the source rows. SelColList and
    ''' DestinationShop are late-bound through Object, so each needs an Items collection whose
    ''' entries expose Value, and DestinationShop's entries also need Selected. The function has a
    ''' single return path, which returns "Success".
    ''' </summary>
    Public Function SynCategory(ByVal TypeID As Integer, _
                                ByVal ShopID As Integer, _
                                ByVal SelColList As Object, _
                                ByVal DestinationShop As Object, _
                                ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim CheckGroup, CheckDept, Checker As DataTable
        Dim PDG, PDD As DataTable
        Dim DestGroup As String
        Dim i, j, k, Code As Integer
        Dim DestShopID As Integer
        Dim TotalGroup As Integer
        Dim MaxSys As DataTable
        Dim ShopName As String
        Dim CatList, MinCatList As String
        CatList = ""
        MinCatList = ""

        ' Values above 9000000 have 9000000 subtracted and go to the department list, and all
        ' other values go to the group list. For example, 9000012 and 5 give CatList ",12" and
        ' MinCatList ",5". A value of exactly 9000000 counts as a group.
        For TotalGroup = 0 To SelColList.Items.Count - 1

            If SelColList.Items(TotalGroup).Value > 9000000 Then
                Code = SelColList.Items(TotalGroup).Value - 9000000
                CatList = CatList & "," & Code.ToString
            Else
                MinCatList = MinCatList & "," & CInt(SelColList.Items(TotalGroup).Value).ToString
            End If
        Next
        ' The leading "0" keeps each IN list syntactically valid when nothing was selected on that
        ' side. For example, CatList becomes "0,12", or just "0".
        CatList = "0" & CatList
        MinCatList = "0" & MinCatList

        ' These are the live source groups among the selected group IDs, limited to the source
        ' shop's level.
        PDG = objDB.List("select * from ProductGroup " _
                         & "WHERE Deleted = 0 AND ProductLevelID=" & ShopID.ToString _
                         & " AND ProductGroupID IN (" & MinCatList & ")", objCnn)

        ' Each joined row carries both the department columns and its parent group's columns. The
        ' insert path reads the group columns from this row to recreate a missing parent group.
        PDD = objDB.List("select * from ProductGroup pg, ProductDept pd " _
                         & "WHERE pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 AND pd.Deleted = 0 " _
                         & "AND pg.ProductLevelID=" & ShopID.ToString _
                         & " AND pd.ProductDeptID IN (" & CatList & ")", objCnn)

        ' DestGroup collects quoted group codes and ShopName collects quoted department codes,
        ' escaped for SQL. The delete branch uses them because IDs differ between stores.
        DestGroup = ""
        ShopName = ""
        For k = 0 To PDG.Rows.Count - 1
            DestGroup = DestGroup & ",'" & SqlText(PDG.Rows(k)("ProductGroupCode")) & "'"
        Next
        For k = 0 To PDD.Rows.Count - 1
            ShopName = ShopName & ",'" & SqlText(PDD.Rows(k)("ProductDeptCode")) & "'"
        Next
        ' The "''" prefix keeps the IN lists valid when PDG or PDD has no rows, in the same way as
        ' the "0" prefix above.
        DestGroup = "''" & DestGroup
        ShopName = "''" & ShopName

        ' TypeID 1 only inserts and TypeID 2 only updates, so under 1 an existing row is left
        ' untouched and under 2 a missing row is skipped.
        If TypeID = 1 Or TypeID = 2 Then
            For j = 0 To DestinationShop.Items.Count - 1

                If DestinationShop.Items(j).Selected = True Then
                    DestShopID = CInt(DestinationShop.Items(j).Value)

                    For k = 0 To PDG.Rows.Count - 1
                        ' A destination group matches a source group when it is live, has the same
                        ' code and has the destination shop as its ProductLevelID.
                        CheckGroup = objDB.List("select * from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestShopID.ToString & " And pg.ProductGroupCode='" & SqlText(PDG.Rows(k)("ProductGroupCode")) & "'", objCnn)

                        If CheckGroup.Rows.Count = 0 Then
                            If TypeID = 1 Then
                                ' The new ID is one more than the largest ProductGroupID in the
                                ' whole table, across all shops. It is read immediately before the
                                ' insert that uses it.
                                MaxSys = objDB.List("select MAX(ProductGroupID)+1 AS MaxID from ProductGroup", objCnn)
                                i = MaxSys.Rows(0)("MaxID")

                                objDB.sqlExecute("insert into ProductGroup (ProductGroupID,ProductLevelID,ProductGroupCode,ProductGroupName,ProductGroupActivate,ProductGroupTakeAway,ProductGroupOrdering,Deleted) " _
                                               & "values (" _
                                               & i.ToString & "," _
                                               & DestShopID.ToString & ",'" _
                                               & SqlText(PDG.Rows(k)("ProductGroupCode")) & "','" _
                                               & SqlText(PDG.Rows(k)("ProductGroupName")) & "'," _
                                               & PDG.Rows(k)("ProductGroupActivate").ToString & "," _
                                               & PDG.Rows(k)("ProductGroupTakeAway").ToString & "," _
                                               & PDG.Rows(k)("ProductGroupOrdering").ToString & "," _
                                               & "0)", objCnn)
                            End If
                        Else
                            If TypeID = 2 Then

                                ' Only the name and the three flag columns are copied. The code
                                ' and level stay as they are, and only the first matching row is
                                ' updated.
                                objDB.sqlExecute("update ProductGroup set " _
                                               & "ProductGroupName='" & SqlText(PDG.Rows(k)("ProductGroupName")) & "'," _
                                               & "ProductGroupActivate=" & PDG.Rows(k)("ProductGroupActivate").ToString & "," _
                                               & "ProductGroupTakeAway=" & PDG.Rows(k)("ProductGroupTakeAway").ToString & "," _
                                               & "ProductGroupOrdering=" & PDG.Rows(k)("ProductGroupOrdering").ToString _
                                               & " where ProductGroupID=" & CheckGroup.Rows(0)("ProductGroupID").ToString, objCnn)

                            End If
                        End If
                    Next

                    ' Departments run after the group loop, so a parent group that was also
                    ' selected has already been inserted or updated here.
                    For k = 0 To PDD.Rows.Count - 1
                        ' Departments match on code alone within the destination shop, whatever
                        ' group they belong to. Only the first matching row is used later.
                        CheckDept = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 AND pd.Deleted=0 And pg.ProductLevelID=" & DestShopID.ToString & " And pd.ProductDeptCode='" & SqlText(PDD.Rows(k)("ProductDeptCode")) & "'", objCnn)

                        If CheckDept.Rows.Count = 0 Then
                            If TypeID = 1 Then
                                Dim GroupID As Integer

                                ' This looks up the destination's live group with the department's
                                ' parent group code. If it is absent, the group is created from
                                ' the PDD row's group columns.
                                Checker = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestShopID.ToString & " AND pg.ProductGroupCode='" & SqlText(PDD.Rows(k)("ProductGroupCode")) & "'", objCnn)
                                If Checker.Rows.Count = 0 Then
                                    MaxSys = objDB.List("select MAX(ProductGroupID)+1 AS MaxID from ProductGroup", objCnn)
                                    i = MaxSys.Rows(0)("MaxID")

                                    objDB.sqlExecute("insert into ProductGroup (ProductGroupID,ProductLevelID,ProductGroupCode,ProductGroupName,ProductGroupActivate,ProductGroupTakeAway,ProductGroupOrdering,Deleted) " _
                                                   & "values (" _
                                                   & i.ToString & "," _
                                                   & DestShopID.ToString & ",'" _
                                                   & SqlText(PDD.Rows(k)("ProductGroupCode")) & "','" _
                                                   & SqlText(PDD.Rows(k)("ProductGroupName")) & "'," _
                                                   & PDD.Rows(k)("ProductGroupActivate").ToString & "," _
                                                   & PDD.Rows(k)("ProductGroupTakeAway").ToString & "," _
                                                   & PDD.Rows(k)("ProductGroupOrdering").ToString & "," _
                                                   & "0)", objCnn)
                                    ' This captures the new group's ID before MaxSys is reused for
                                    ' the department ID below. It equals the i value just
                                    ' inserted.
                                    GroupID = MaxSys.Rows(0)("MaxID")
                                Else
                                    GroupID = Checker.Rows(0)("ProductGroupID")
                                End If

                                ' Department IDs come from the same table-wide MAX+1 pattern, this
                                ' time over ProductDept.
                                MaxSys = objDB.List("select MAX(ProductDeptID)+1 AS MaxID from ProductDept", objCnn)
                                i = MaxSys.Rows(0)("MaxID")
                                objDB.sqlExecute("insert into ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,ProductDeptActivate,ProductDeptTakeAway,ProductDeptOrdering,Deleted) " _
                                               & "values (" _
                                               & i.ToString & "," _
                                               & GroupID.ToString & ",'" _
                                               & SqlText(PDD.Rows(k)("ProductDeptCode")) & "','" _
                                               & SqlText(PDD.Rows(k)("ProductDeptName")) & "'," _
                                               & PDD.Rows(k)("ProductDeptActivate").ToString & "," _
                                               & PDD.Rows(k)("ProductDeptTakeAway").ToString & "," _
                                               & PDD.Rows(k)("ProductDeptOrdering").ToString & "," _
                                               & "0)", objCnn)
                            End If
                        Else
                            If TypeID = 2 Then
                                Dim UGroup As String
                                UGroup = ""

                                ' The live same-code group of the destination, with or without
                                ' departments. With no match, UGroup stays empty and the
                                ' department keeps its current group.
                                Checker = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestShopID.ToString & " AND pg.ProductGroupCode='" & SqlText(PDD.Rows(k)("ProductGroupCode")) & "'", objCnn)
                                If Checker.Rows.Count > 0 Then
                                    UGroup = ",ProductGroupID=" & Checker.Rows(0)("ProductGroupID").ToString
                                End If

                                ' Name and flags are copied onto the first matched department.
                                ' When UGroup is filled, the department is also moved to the
                                ' matched group.
                                objDB.sqlExecute("update ProductDept set " _
                                               & "ProductDeptName='" & SqlText(PDD.Rows(k)("ProductDeptName")) & "'," _
                                               & "ProductDeptActivate=" & PDD.Rows(k)("ProductDeptActivate").ToString & "," _
                                               & "ProductDeptTakeAway=" & PDD.Rows(k)("ProductDeptTakeAway").ToString & "," _
                                               & "ProductDeptOrdering=" & PDD.Rows(k)("ProductDeptOrdering").ToString _
                                               & UGroup _
                                               & " where ProductDeptID=" & CheckDept.Rows(0)("ProductDeptID").ToString, objCnn)
                            End If
                        End If
                    Next
                End If

            Next
        Else
            ' The delete path first removes, in each selected destination, the live groups whose
            ' codes appear in DestGroup.
            For j = 0 To DestinationShop.Items.Count - 1
                If DestinationShop.Items(j).Selected = True Then
                    CheckGroup = objDB.List("select ProductGroupID from ProductGroup where Deleted=0 AND ProductLevelID=" _
                                            & CInt(DestinationShop.Items(j).Value).ToString _
                                            & " AND ProductGroupCode IN (" & DestGroup & ")", objCnn)

                    For k = 0 To CheckGroup.Rows.Count - 1
                        getInfo.DelCategory(CheckGroup.Rows(k)("ProductGroupID"), "ProductGroup", "ProductGroupID", objCnn)
                    Next

                End If
            Next
            ' After the destinations are handled, the selected source groups themselves are passed
            ' to DelCategory.
            For k = 0 To PDG.Rows.Count - 1
                getInfo.DelCategory(PDG.Rows(k)("ProductGroupID"), "ProductGroup", "ProductGroupID", objCnn)
            Next k


            For j = 0 To DestinationShop.Items.Count - 1
                If DestinationShop.Items(j).Selected = True Then
                    ' This query filters only on pd.Deleted, so a department still matches after
                    ' its group has been processed above.
                    CheckDept = objDB.List("select pd.ProductDeptID from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.Deleted=0 AND pg.ProductLevelID=" _
                                            & CInt(DestinationShop.Items(j).Value).ToString _
                                            & " AND pd.ProductDeptCode IN (" & ShopName & ")", objCnn)

                    For k = 0 To CheckDept.Rows.Count - 1
                        getInfo.DelCategory(CheckDept.Rows(k)("ProductDeptID"), "ProductDept", "ProductDeptID", objCnn)
                    Next
                End If
            Next
            ' The source departments are removed last, after their copies in every selected
            ' destination.
            For k = 0 To PDD.Rows.Count - 1
                getInfo.DelCategory(PDD.Rows(k)("ProductDeptID"), "ProductDept", "ProductDeptID", objCnn)
            Next k
        End If

        ' This is reached only when every statement above completes.
        Return "Success"
    End Function

End Class
