' Creates and maintains take-away copies of product groups and departments for one shop level,
' within the partial SynData class. SynTakeAwayProductGroup creates or refreshes a group coded
' "TW:" plus the source code for each group that holds an undeleted take-away product, then marks
' stale take-away groups as deleted. SynTakeAwayProductDept does the same for departments and
' attaches each copy to its "TW:" group by code, so a department is only written once that group
' exists. Both read the same name-affix setting and build SQL by concatenation, escaping text with
' SqlText.
Imports POSMySQL.POSControl
Imports POSGateWay.POSGWControl
Imports MySql.Data.MySqlClient
Imports System.Utility.CUtil
Imports pRoMiSeLanguage.CLanguage
Imports Cyvedex.PrintReceipt
Imports BackOfficeClass.SalesCalculation
Imports Microsoft.Win32

Partial Public Class SynData

    ''' <summary>
    ''' Returns "Success" once every statement has run; an exception from objDB ends the method
    ''' early, and changes already executed stay in place.
    ''' </summary>
    Public Function SynTakeAwayProductGroup(ByRef ExitLoop As Boolean, ByVal DestinationShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim ProductGroupCode As String
        Dim objPG As DataTable
        Dim i, ProductGroupID As Integer
        Dim sqlNewPG, sqlOutOfSyn As String
        Dim ProductGroupName As String
        Dim objPV, NewPG, objOutOfSyn As DataTable
        Dim DeptFrontEnd As Integer
        Dim GroupColl As String

        ' DISTINCT covers the whole row of pg columns, so a group that matches through many
        ' products is still returned once. Groups that are already take-away copies
        ' (ProductGroupTakeAway=1) are excluded, so copies are never copied again.
        objPG = objDB.List("select distinct(pg.ProductGroupCode),pg.* from ProductGroup pg, " _
                           & "ProductDept pd, Products p where pg.ProductGroupID=pd.ProductGroupID " _
                           & "AND pd.ProductDeptID=p.ProductDeptID AND p.Deleted=0 AND p.TakeAway=1 AND " _
                           & "pg.ProductGroupTakeAway=0 AND pg.IsComment=0 AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)

        ' By default " (TW)" is appended after the source name.
        DeptFrontEnd = 1
        ProductGroupName = " (TW)"
        ' When PropertyValue is 1, the setting's text replaces the suffix. When it is 2, the text
        ' becomes a prefix. With any other value, or with no row, the default suffix is kept.
        objPV = objDB.List("select * from ProgramPropertyValue where " _
            & "ProgramTypeID=1 AND PropertyID=16 AND KeyID=1", objCnn)
        If objPV.Rows.Count > 0 Then
            If objPV.Rows(0).Item("PropertyValue") = 1 Then
                ProductGroupName = objPV.Rows(0).Item("PropertyTextValue").ToString
            ElseIf objPV.Rows(0).Item("PropertyValue") = 2 Then
                ProductGroupName = objPV.Rows(0).Item("PropertyTextValue").ToString
                DeptFrontEnd = 2
            End If
        End If
        ' The affix is escaped here, once, because it is spliced into every name literal below.
        ProductGroupName = SqlText(ProductGroupName)
        sqlOutOfSyn = ""
        GroupColl = ""
        ' New IDs are assigned here, not by the database: the maximum ID plus one, or 1 if the
        ' table is empty. For example, with a maximum of 57 the first inserted group gets 58 and
        ' the next gets 59.
        NewPG = objDB.List("select IFNULL(MAX(ProductGroupID),0)+1 AS MaxID from ProductGroup", objCnn)
        ProductGroupID = NewPG.Rows(0).Item("MaxID")
        For i = 0 To objPG.Rows.Count - 1
            ' The code is escaped because it is spliced into an SQL string literal, e.g.
            ' O'Neil becomes O\'Neil.
            ProductGroupCode = "TW:" & SqlText(objPG.Rows(i).Item("ProductGroupCode"))
            ' Looks for an existing copy of the group at the same shop level, whether or not it is
            ' deleted.
            objOutOfSyn = objDB.List("select * from ProductGroup pg where pg.ProductGroupCode='" & ProductGroupCode & "' AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
            ' Gathers the quoted code of every current source group, such as ,'TW:A','TW:B', for
            ' the staleness query after the loop.
            GroupColl = GroupColl & ",'TW:" & SqlText(objPG.Rows(i).Item("ProductGroupCode")) & "'"
            Dim ProductName As String
            ' For example, "Drinks" with the default affix gives "Drinks (TW)". With setting 2 and
            ' the text "TW ", it gives "TW Drinks".
            If DeptFrontEnd = 1 Then
                ProductName = SqlText(objPG.Rows(i).Item("ProductGroupName")) & ProductGroupName
            Else
                ProductName = ProductGroupName & SqlText(objPG.Rows(i).Item("ProductGroupName"))
            End If
            ' A new copy is always flagged ProductGroupTakeAway=1. Its activation, ordering,
            ' deleted, print, pocket and comment flags are copied from the source row.
            If objOutOfSyn.Rows.Count = 0 Then
                sqlNewPG = "(" & ProductGroupID.ToString & "," & DestinationShopID.ToString & ",'TW:" & SqlText(objPG.Rows(i).Item("ProductGroupCode")) & "','" _
                    & ProductName & "'," & objPG.Rows(i).Item("ProductGroupActivate").ToString _
                    & ",1," & objPG.Rows(i).Item("ProductGroupOrdering").ToString _
                    & "," & objPG.Rows(i).Item("Deleted").ToString _
                    & "," & objPG.Rows(i).Item("PrintDeptForSession").ToString _
                    & "," & objPG.Rows(i).Item("PocketPCAvailable").ToString _
                    & "," & objPG.Rows(i).Item("IsComment").ToString & ")"
                objDB.sqlExecute("insert into ProductGroup (ProductGroupID,ProductLevelID,ProductGroupCode,ProductGroupName,ProductGroupActivate,ProductGroupTakeAway,ProductGroupOrdering,Deleted,PrintDeptForSession,PocketPCAvailable,IsComment) values " & sqlNewPG, objCnn)

                ' The ID only advances when a row is actually inserted.
                ProductGroupID = ProductGroupID + 1
            Else
                ' An existing copy is restored (Deleted=0) and its name, print flag, activation
                ' and ordering are refreshed. Its code and level stay unchanged.
                objDB.sqlExecute("update productgroup set Deleted=0,ProductGroupName='" & ProductName & _
                                 "',PrintDeptForSession=" & objPG.Rows(i).Item("PrintDeptForSession").ToString & _
                                 ",ProductGroupActivate=" & objPG.Rows(i).Item("ProductGroupActivate").ToString & _
                                 ",ProductGroupTakeAway=1,ProductGroupOrdering=" & objPG.Rows(i).Item("ProductGroupOrdering").ToString & _
                                 " where productgroupid=" & objOutOfSyn.Rows(0).Item("ProductGroupID").ToString, objCnn)
            End If

        Next

        'delete takeaway product
        GroupColl = "''" & GroupColl
        ' The leading '' keeps NOT IN valid when no source groups were found. In that case every
        ' live take-away group at this level becomes stale.
        objOutOfSyn = objDB.List("select pg.ProductGroupID from ProductGroup pg where pg.Deleted=0 AND " _
        & "pg.ProductGroupTakeAway=1 And pg.ProductLevelID=" & DestinationShopID.ToString _
        & " And pg.ProductGroupCode NOT IN (" & GroupColl & ")", objCnn)

        sqlOutOfSyn = ""
        For i = 0 To objOutOfSyn.Rows.Count - 1
            sqlOutOfSyn = sqlOutOfSyn & "," & objOutOfSyn.Rows(i).Item("ProductGroupID").ToString
        Next
        ' The leading 0 keeps the IN list valid when nothing is stale. For example, stale rows 12
        ' and 15 give IN (0,12,15).
        sqlOutOfSyn = "0" & sqlOutOfSyn
        objDB.sqlExecute("update productgroup set Deleted=1 where ProductGroupID IN (" & sqlOutOfSyn & ")", objCnn)
        Return "Success"
    End Function

    ''' <summary>
    ''' Expects SynTakeAwayProductGroup to have run for the same level first, because each
    ''' department is linked to the "TW:" group found by code.
    ''' </summary>
    Public Function SynTakeAwayProductDept(ByRef ExitLoop As Boolean, ByVal DestinationShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim ProductDeptCode As String
        Dim objNewPG As DataTable
        Dim i, ProductDeptID As Integer
        Dim sqlNewPD As String
        Dim ProductGroupName As String
        Dim objPV, NewPD As DataTable
        Dim objPD As DataTable
        Dim sqlOutOfSyn As String
        Dim objOutOfSyn As DataTable
        Dim ProductGroupID As Integer
        Dim DeptFrontEnd As Integer
        Dim RowColl As String

        ' Uses the same prefix or suffix rule as the group pass, so department and group names are
        ' decorated the same way.
        DeptFrontEnd = 1
        ProductGroupName = " (TW)"
        objPV = objDB.List("select * from ProgramPropertyValue where " _
            & "ProgramTypeID=1 AND PropertyID=16 AND KeyID=1", objCnn)
        If objPV.Rows.Count > 0 Then
            If objPV.Rows(0).Item("PropertyValue") = 1 Then
                ProductGroupName = objPV.Rows(0).Item("PropertyTextValue").ToString
            ElseIf objPV.Rows(0).Item("PropertyValue") = 2 Then
                ProductGroupName = objPV.Rows(0).Item("PropertyTextValue").ToString
                DeptFrontEnd = 2
            End If
        End If
        ProductGroupName = SqlText(ProductGroupName)

        ' pg.ProductGroupCode is selected with each department so the matching "TW:" group can be
        ' found below.
        objPD = objDB.List("select distinct(pd.ProductDeptCode),pg.ProductGroupCode,pd.* from ProductGroup pg, " _
            & "ProductDept pd, Products p where pg.ProductGroupID=pd.ProductGroupID " _
            & "AND pd.ProductDeptID=p.ProductDeptID AND p.Deleted=0 AND p.TakeAway=1 AND " _
            & "pd.ProductDeptTakeAway=0 AND pg.IsComment=0 AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)

        sqlOutOfSyn = ""
        RowColl = ""
        ' Department IDs follow the same max-plus-one scheme as groups.
        NewPD = objDB.List("select IFNULL(MAX(ProductDeptID),0)+1 AS MaxID from ProductDept", objCnn)
        ProductDeptID = NewPD.Rows(0).Item("MaxID")
        For i = 0 To objPD.Rows.Count - 1
            ProductDeptCode = "TW:" & SqlText(objPD.Rows(i).Item("ProductDeptCode"))
            ' Finds an existing department copy by code among the groups of this level. It may
            ' still sit under an older group.
            objOutOfSyn = objDB.List("select * from ProductGroup pg, ProductDept pd where pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptCode='" & ProductDeptCode & "' AND pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
            RowColl = RowColl & ",'TW:" & SqlText(objPD.Rows(i).Item("ProductDeptCode")) & "'"
            ' Looks up the take-away group created or refreshed by the group pass.
            objNewPG = objDB.List("select * from ProductGroup where " _
                & "ProductGroupCode='TW:" & SqlText(objPD.Rows(i).Item("ProductGroupCode")) & "' " _
                & "AND ProductLevelID=" & DestinationShopID.ToString, objCnn)
            Dim ProductName As String
            If DeptFrontEnd = 1 Then
                ProductName = SqlText(objPD.Rows(i).Item("ProductDeptName")) & ProductGroupName
            Else
                ProductName = ProductGroupName & SqlText(objPD.Rows(i).Item("ProductDeptName"))
            End If
            If objOutOfSyn.Rows.Count = 0 Then
                ' If no "TW:" group exists, the department is skipped: nothing is inserted and no
                ' ID is used.
                If objNewPG.Rows.Count > 0 Then
                    ProductGroupID = objNewPG.Rows(0).Item("ProductGroupID")
                    sqlNewPD = "insert into ProductDept (ProductDeptID,ProductGroupID,ProductDeptCode," _
                        & "ProductDeptName,ProductDeptActivate,ProductDeptTakeAway," _
                        & "ProductDeptOrdering,Deleted,PrintProductForSession,PrintReceiptGroupingDept) values (" _
                        & ProductDeptID.ToString & "," & ProductGroupID.ToString & ",'TW:" & SqlText(objPD.Rows(i).Item("ProductDeptCode")) & "','" _
                        & ProductName & "'," & objPD.Rows(i).Item("ProductDeptActivate").ToString _
                        & ",1," & objPD.Rows(i).Item("ProductDeptOrdering").ToString _
                        & ",0," & objPD.Rows(i).Item("PrintProductForSession").ToString _
                        & "," & objPD.Rows(i).Item("PrintReceiptGroupingDept").ToString & ")"
                    objDB.sqlExecute(sqlNewPD, objCnn)
                    ProductDeptID = ProductDeptID + 1
                End If
            Else
                If objNewPG.Rows.Count > 0 Then
                    ' Besides restoring and refreshing the fields, the update moves the department
                    ' under the current "TW:" group in case its source group changed.
                    objDB.sqlExecute("update ProductDept set Deleted=0,ProductDeptName='" & ProductName & "',ProductDeptActivate=" & objPD.Rows(i).Item("ProductDeptActivate").ToString & _
                                     ",ProductDeptTakeAway=1,ProductDeptOrdering=" & objPD.Rows(i).Item("ProductDeptOrdering").ToString & _
                                     ",PrintProductForSession=" & objPD.Rows(i).Item("PrintProductForSession").ToString & _
                                     ",PrintReceiptGroupingDept=" & objPD.Rows(i).Item("PrintReceiptGroupingDept").ToString & _
                                     ",ProductGroupID=" & objNewPG.Rows(0).Item("ProductGroupID").ToString & _
                                     " where ProductDeptID=" & objOutOfSyn.Rows(0).Item("ProductDeptID").ToString, objCnn)

                End If
            End If

        Next

        RowColl = "''" & RowColl
        ' Departments count as stale when they are live take-away rows at this level whose code is
        ' no longer among the current source codes. As with groups, the leading '' keeps the list
        ' valid when it is otherwise empty.
        objOutOfSyn = objDB.List("select pd.ProductDeptID from ProductGroup pg, ProductDept pd where pg.ProductGroupID=pd.ProductGroupID " & _
                                 "AND pd.Deleted=0 AND pd.ProductDeptTakeAway=1 And pg.ProductLevelID=" & DestinationShopID.ToString & " And pd.ProductDeptCode NOT IN (" & RowColl & ")", objCnn)

        sqlOutOfSyn = ""
        For i = 0 To objOutOfSyn.Rows.Count - 1
            sqlOutOfSyn = sqlOutOfSyn & "," & objOutOfSyn.Rows(i).Item("ProductDeptID").ToString
        Next
        sqlOutOfSyn = "0" & sqlOutOfSyn
        ' The "0" prefix at the previous step guarantees a non-empty IN list.
        objDB.sqlExecute("update productdept set Deleted=1 where ProductDeptID IN (" & sqlOutOfSyn & ")", objCnn)

        Return "Success"
    End Function

End Class
