' Mirrors one shop level's product groups and departments onto another shop level over a shared
' MySQL connection, matching rows by their code rather than by their ID. Each function runs the
' same steps in order: revive every destination row, flag destination rows whose code the source
' lacks as deleted, insert source rows whose code the destination lacks with IDs counted up from
' the table's current maximum, and then copy names and flags onto the matching rows. Departments
' are attached to destination groups by group code, so running SynProductGroup first for the same
' pair of shops lets the departments of newly copied groups be inserted.
Imports POSMySQL.POSControl

Partial Public Class SynData

    ''' <summary>
    ''' The result is the literal "Success" once every step has run; no step checks how many rows it
    ''' changed.
    ''' </summary>
    Public Function SynProductGroup(ByVal ShopID As Integer, ByVal DestinationShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim tmpDatatable, tmpDatatable2, DTMaxID, SourceDatatable As DataTable
        Dim i, j As Integer
        Dim tmpSQL As String
        Dim DeletedProductGroupIDList, ActiveProductGroupCode As String
        Dim LastProductGroupCode As String

        '*********************************
        'Active Shop
        tmpDatatable2 = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.ProductLevelID=" & DestinationShopID.ToString(), objCnn)
        DeletedProductGroupIDList = ""
        For i = 0 To tmpDatatable2.Rows.Count - 1
            DeletedProductGroupIDList &= "," & tmpDatatable2.Rows(i)("ProductGroupID").ToString
        Next
        ' The leading 0 keeps the IN list valid when the destination has no groups: no rows give
        ' IN (0), and rows 5 and 7 give IN (0,5,7).
        DeletedProductGroupIDList = "0" & DeletedProductGroupIDList

        ' Every destination group is revived first, so a group deleted in an earlier run comes
        ' back if its code has reappeared in the source. The delete step below then flags again
        ' only the groups that are still missing.
        objDB.sqlExecute("update productgroup set Deleted=0 where ProductGroupID IN (" & DeletedProductGroupIDList & ")", objCnn)

        ' Only live source groups count, and SourceDatatable keeps this full set for the update
        ' loop at the end.
        tmpDatatable = objDB.List("select * from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & ShopID.ToString(), objCnn)
        SourceDatatable = tmpDatatable
        ActiveProductGroupCode = ""
        For i = 0 To tmpDatatable.Rows.Count - 1
            ' The code is escaped so it stays inside its SQL literal.
            ActiveProductGroupCode &= ",'" & SqlText(tmpDatatable.Rows(i)("ProductGroupCode")) & "'"
        Next
        ' The empty literal in front keeps NOT IN valid with no source groups, giving NOT IN (''),
        ' so in that case every destination group with a non-empty code is flagged deleted.
        ActiveProductGroupCode = "''" & ActiveProductGroupCode
        LastProductGroupCode = ActiveProductGroupCode

        'Delete
        tmpDatatable2 = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString() & " And pg.ProductGroupCode NOT IN (" & ActiveProductGroupCode & ")", objCnn)
        DeletedProductGroupIDList = ""
        For i = 0 To tmpDatatable2.Rows.Count - 1
            DeletedProductGroupIDList &= "," & tmpDatatable2.Rows(i)("ProductGroupID").ToString
        Next
        DeletedProductGroupIDList = "0" & DeletedProductGroupIDList

        ' Destination groups whose code is absent from the source are soft-deleted through the
        ' flag and are not removed.
        objDB.sqlExecute("update productgroup set Deleted=1 where ProductGroupID IN (" & DeletedProductGroupIDList & ")", objCnn)

        '================================================================================
        Dim SQLCommand As String


        ' The codes are read again after the delete step, so this list holds only destination
        ' groups that match a source code.
        tmpDatatable = objDB.List("select pg.ProductGroupCode from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString(), objCnn)
        ActiveProductGroupCode = ""
        For i = 0 To tmpDatatable.Rows.Count - 1
            ActiveProductGroupCode &= ",'" & SqlText(tmpDatatable.Rows(i)("ProductGroupCode")) & "'"
        Next
        ActiveProductGroupCode = "''" & ActiveProductGroupCode


        DTMaxID = objDB.List("select MAX(ProductGroupID)+1 AS MaxID from ProductGroup", objCnn)
        ' The next ID is one above the highest ProductGroupID in the whole table, not only among
        ' the destination's rows; for example, a maximum of 41 gives j = 42.
        j = DTMaxID.Rows(0)("MaxID")
        tmpDatatable2 = objDB.List("select * from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & ShopID.ToString() & " And pg.ProductGroupCode NOT IN (" & ActiveProductGroupCode & ")", objCnn)


        SQLCommand = ""

        For i = 0 To tmpDatatable2.Rows.Count - 1
            ' Each row becomes one VALUES tuple with ID j and the destination as ProductLevelID.
            ' Code and name are quoted, and the flag columns go in as their raw text.
            tmpSQL = SQLCommand & "(" & j.ToString() & "," & DestinationShopID.ToString & ",'" & SqlText(tmpDatatable2.Rows(i)("ProductGroupCode")) & "'" & _
                            ",'" & SqlText(tmpDatatable2.Rows(i)("ProductGroupName")) & "'" & _
                            "," & tmpDatatable2.Rows(i)("ProductGroupActivate").ToString & _
                            "," & tmpDatatable2.Rows(i)("ProductGroupTakeAway").ToString & _
                            "," & tmpDatatable2.Rows(i)("ProductGroupOrdering").ToString() & _
                            "," & tmpDatatable2.Rows(i)("Deleted").ToString() & _
                            "," & tmpDatatable2.Rows(i)("PrintDeptForSession").ToString() & _
                            "," & tmpDatatable2.Rows(i)("PocketPCAvailable").ToString() & "," & tmpDatatable2.Rows(i)("IsComment").ToString() & ")"

            SQLCommand = tmpSQL

            ' The last tuple ends with a semicolon and the others with commas, so three new groups
            ' give (42,...),(43,...),(44,...);
            If i = tmpDatatable2.Rows.Count - 1 Then
                SQLCommand &= ";"
            Else
                SQLCommand &= ","
            End If
            j = j + 1
        Next
        ' All new groups go into one multi-row INSERT, which is skipped when nothing is missing
        ' because an empty VALUES list would be invalid SQL.
        If (tmpDatatable2.Rows.Count > 0) Then
            objDB.sqlExecute("insert into ProductGroup (ProductGroupID,ProductLevelID,ProductGroupCode,ProductGroupName,ProductGroupActivate,ProductGroupTakeAway,ProductGroupOrdering,Deleted,PrintDeptForSession,PocketPCAvailable,IsComment) values " & SQLCommand, objCnn)
        End If

        'Update 
        For i = 0 To SourceDatatable.Rows.Count - 1
            ' Matches by code among live destination groups and updates only the first hit.
            ' Deleted and IsComment are not copied here, so they keep their values from the insert
            ' or the revival.
            tmpDatatable2 = objDB.List("select ProductGroupID from productgroup where Deleted=0 And ProductLevelID=" & DestinationShopID.ToString & " And ProductGroupCode='" & SqlText(SourceDatatable.Rows(i)("ProductGroupCode")) & "'", objCnn)
            If tmpDatatable2.Rows.Count > 0 Then
                objDB.sqlExecute("update productgroup set ProductGroupName='" & SqlText(SourceDatatable.Rows(i)("ProductGroupName")) & "',PrintDeptForSession=" & SourceDatatable.Rows(i)("PrintDeptForSession").ToString & ",ProductGroupActivate=" & SourceDatatable.Rows(i)("ProductGroupActivate").ToString & _
                                 ",ProductGroupTakeAway=" & SourceDatatable.Rows(i)("ProductGroupTakeAway").ToString & _
                                 ",ProductGroupOrdering=" & SourceDatatable.Rows(i)("ProductGroupOrdering").ToString & _
                                ",PocketPCAvailable=" & SourceDatatable.Rows(i)("PocketPCAvailable").ToString & " where productgroupid=" & tmpDatatable2.Rows(0)("ProductGroupID").ToString(), objCnn)
            End If
        Next
        Return "Success"
    End Function

    ''' <summary>
    ''' Works like SynProductGroup, but a department belongs to a shop only through its group's
    ''' ProductLevelID. So every query joins ProductDept to ProductGroup, and new or updated
    ''' departments are pointed at the destination group that has the same group code.
    ''' </summary>
    Public Function SynProductDept(ByVal ShopID As Integer, ByVal DestinationShopID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim tmpDatatable, tmpDatatable2, DTMaxID, SourceDatatable As DataTable
        Dim i, j As Integer
        Dim tmpSQL As String
        Dim DeletedProductDeptIDList, ActiveProductDeptCode As String
        Dim LastProductDeptCode As String

        '*********************************
        'Active Shop
        tmpDatatable2 = objDB.List("select pd.ProductDeptID from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID And pg.ProductLevelID=" & DestinationShopID.ToString(), objCnn)
        DeletedProductDeptIDList = ""
        For i = 0 To tmpDatatable2.Rows.Count - 1
            DeletedProductDeptIDList &= "," & tmpDatatable2.Rows(i)("ProductDeptID").ToString
        Next
        DeletedProductDeptIDList = "0" & DeletedProductDeptIDList

        ' Revives all departments under any destination-level group, whether or not that group is
        ' itself deleted.
        objDB.sqlExecute("update ProductDept set Deleted=0 where ProductDeptID IN (" & DeletedProductDeptIDList & ")", objCnn)

        ' Source departments must be live, but the source group's own Deleted flag is not checked
        ' here, unlike in the insert query below.
        tmpDatatable = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.Deleted=0 And pg.ProductLevelID=" & ShopID.ToString(), objCnn)
        SourceDatatable = tmpDatatable
        ActiveProductDeptCode = ""
        For i = 0 To tmpDatatable.Rows.Count - 1
            ActiveProductDeptCode &= ",'" & SqlText(tmpDatatable.Rows(i)("ProductDeptCode")) & "'"
        Next
        ActiveProductDeptCode = "''" & ActiveProductDeptCode
        LastProductDeptCode = ActiveProductDeptCode

        'Delete
        tmpDatatable2 = objDB.List("select pd.ProductDeptID from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString() & " And pd.ProductDeptCode NOT IN (" & ActiveProductDeptCode & ")", objCnn)
        DeletedProductDeptIDList = ""
        For i = 0 To tmpDatatable2.Rows.Count - 1
            DeletedProductDeptIDList &= "," & tmpDatatable2.Rows(i)("ProductDeptID").ToString
        Next
        DeletedProductDeptIDList = "0" & DeletedProductDeptIDList
        ' Only departments under live destination groups are candidates, filtered by the group's
        ' Deleted flag rather than the department's.
        objDB.sqlExecute("update ProductDept set Deleted=1 where ProductDeptID IN (" & DeletedProductDeptIDList & ")", objCnn)

        '================================================================================
        Dim SQLCommand As String


        ' Destination codes under live groups, read again after the delete step, decide which
        ' source departments are new.
        tmpDatatable = objDB.List("select pd.ProductDeptCode from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString(), objCnn)
        ActiveProductDeptCode = ""
        For i = 0 To tmpDatatable.Rows.Count - 1
            ActiveProductDeptCode &= ",'" & SqlText(tmpDatatable.Rows(i)("ProductDeptCode")) & "'"
        Next
        ActiveProductDeptCode = "''" & ActiveProductDeptCode


        ' The next ID is counted from the highest ProductDeptID in the whole table, not only the
        ' destination's departments.
        DTMaxID = objDB.List("select MAX(ProductDeptID)+1 AS MaxID from ProductDept", objCnn)
        j = DTMaxID.Rows(0)("MaxID")
        tmpDatatable2 = objDB.List("select * from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 And pg.ProductLevelID=" & ShopID.ToString() & " And pd.ProductDeptCode NOT IN (" & ActiveProductDeptCode & ")", objCnn)


        Dim DTProductGroup As DataTable
        SQLCommand = ""
        For i = 0 To tmpDatatable2.Rows.Count - 1
            ' The parent is the live group with the same code in the destination, with or
            ' without departments.
            DTProductGroup = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString() & " AND pg.ProductGroupCode='" & SqlText(tmpDatatable2.Rows(i)("ProductGroupCode")) & "'", objCnn)
            ' A department whose group code has no live destination group is skipped and does not
            ' use up an ID, so the IDs stay consecutive. For example, with j = 10 and the second
            ' of three rows skipped, the other two get 10 and 11.
            If DTProductGroup.Rows.Count > 0 Then
                tmpSQL = SQLCommand & "(" & j.ToString() & "," & DTProductGroup.Rows(0)("ProductGroupID").ToString & ",'" & SqlText(tmpDatatable2.Rows(i)("ProductDeptCode")) & "'" & _
                                         ",'" & SqlText(tmpDatatable2.Rows(i)("ProductDeptName")) & "'" & _
                                        "," & tmpDatatable2.Rows(i)("ProductDeptActivate").ToString & _
                                       "," & tmpDatatable2.Rows(i)("ProductDeptTakeAway").ToString & _
                                       "," & tmpDatatable2.Rows(i)("ProductDeptOrdering").ToString & _
                                        "," & tmpDatatable2.Rows(i)("Deleted").ToString & _
                                              "," & tmpDatatable2.Rows(i)("PocketPCDeptAvailable").ToString() & ")"

                SQLCommand = tmpSQL

                ' Every tuple gets a trailing comma; after the loop, Left cuts the last one and a
                ' semicolon replaces it, so "(10,...),(11,...)," becomes "(10,...),(11,...);".
                SQLCommand = SQLCommand & ","
                j = j + 1
            End If
        Next
        ' SQLCommand stays empty when every row was already present or was skipped, and then no
        ' INSERT is sent.
        If SQLCommand <> "" Then
            SQLCommand = Left(SQLCommand, Len(SQLCommand) - 1) & ";"
            objDB.sqlExecute("insert into ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode,ProductDeptName,ProductDeptActivate,ProductDeptTakeAway,ProductDeptOrdering,Deleted,PocketPCDeptAvailable) values " & SQLCommand, objCnn)
        End If

        'Update 
        For i = 0 To SourceDatatable.Rows.Count - 1
            ' Reset for each department, so a group change found for one row never carries into
            ' the next.
            Dim SQLCmd As String = ""
            ' Finds the live destination department with this code; only the first match is
            ' updated.
            tmpDatatable2 = objDB.List("select pd.ProductDeptID from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString() & " And ProductDeptCode='" & SqlText(SourceDatatable.Rows(i)("ProductDeptCode")) & "'", objCnn)
            'Update ProductGroupID
            Dim tmpDTProductGroupCode As DataTable
            Dim tmpProductGroupID As DataTable
            'Find ProductGroupCode by ProductDeptCode
            tmpDTProductGroupCode = objDB.List("select pg.ProductGroupCode from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pg.Deleted=0 And pg.ProductLevelID=" & ShopID.ToString() & " And ProductDeptCode='" & SqlText(SourceDatatable.Rows(i)("ProductDeptCode")) & "'", objCnn)
            'Find ProductGroupID where ProductGroupCode=ProductGroupCode(Sourceshop) and LevelID=DestinationShopID
            If tmpDTProductGroupCode.Rows.Count > 0 Then
                ' The live same-code group of the destination, with or without departments.
                tmpProductGroupID = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 And pg.ProductLevelID=" & DestinationShopID.ToString() & " AND pg.ProductGroupCode='" & SqlText(tmpDTProductGroupCode.Rows(0)("ProductGroupCode")) & "'", objCnn)
                ' When no live destination group has the source group's code, SQLCmd stays empty
                ' and the department keeps its current parent.
                If tmpProductGroupID.Rows.Count > 0 Then
                    'Update ProductGroupID From Destinationshop
                    SQLCmd = ",ProductGroupID=" & tmpProductGroupID.Rows(0)("ProductGroupID").ToString()
                End If
            End If
            ' Departments missing from the destination are not created here, because the insert
            ' step above handles them, and Deleted is not copied.
            If tmpDatatable2.Rows.Count > 0 Then


                objDB.sqlExecute("update ProductDept set ProductDeptName='" & SqlText(SourceDatatable.Rows(i)("ProductDeptName")) & "'" & _
                                 ",ProductDeptActivate=" & SourceDatatable.Rows(i)("ProductDeptActivate").ToString & _
                                 ",ProductDeptTakeAway=" & SourceDatatable.Rows(i)("ProductDeptTakeAway").ToString & _
                                 ",ProductDeptOrdering=" & SourceDatatable.Rows(i)("ProductDeptOrdering").ToString & _
                                 ",PocketPCDeptAvailable=" & SourceDatatable.Rows(i)("PocketPCDeptAvailable").ToString & _
                                  SQLCmd & _
                                 " where ProductDeptid=" & tmpDatatable2.Rows(0)("ProductDeptID").ToString(), objCnn)
            End If

        Next

        Return "Success"
    End Function

End Class
