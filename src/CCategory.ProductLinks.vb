' Partial CCategory methods that read and maintain links between products and other records in the
' MySQL database: promotion, commission, reward and spa staff or room product lists, favourite
' product buttons and package product codes, plus lookups of bill, payment and document rows. Each
' method builds SQL text from its arguments and runs it on the caller's open connection, through
' objDB or a MySqlCommand, then returns a DataTable, a flag or a status string. ID lists are built
' by putting a comma before every value and then dropping the first character. When nothing is
' found, 0 is used so an IN (...) clause is never empty. The two AddUpdate methods share one
' pattern: work out which existing links to delete and which rows to insert, then run both
' statements in one serializable transaction.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports CostingClass
Imports DynamicProperty.Config
Imports DynamicProperty.Common

Partial Public Class CCategory

    ''' <summary>
    ''' Returns the products already linked to LinkID in the link table chosen by TypeID, keeping
    ''' only products that are not deleted and whose ProductSet is not 2. SelectID can narrow the
    ''' result to one level (Category 1), one group (2) or one department (3). Any other Category
    ''' applies no category filter. The linked IDs are read first and then placed in the IN clause
    ''' of the four-table join.
    ''' </summary>
    Public Function GetPromoProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, ByVal Category As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim i As Integer
        Dim ListingSql, strSql, ProductID, CatSt As String
        Dim ProductIDBuilder As StringBuilder = New StringBuilder()
        ' An empty CatSt means no category filter is appended.
        CatSt = ""
        strSql = "SELECT a.ProductLevelID,b.ProductGroupID,c.ProductDeptID,d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 AND ProductSet<>2"
        If Category = 1 Then
            CatSt = " AND b.ProductLevelID=" + SelectID.ToString
        ElseIf Category = 2 Then
            CatSt = " AND b.ProductGroupID=" + SelectID.ToString
        ElseIf Category = 3 Then
            CatSt = " AND c.ProductDeptID=" + SelectID.ToString
        End If
        ProductID = ""
        Dim SelectedProduct As DataTable = New DataTable()
        ' Any TypeID not listed in the branches below falls through to the last branch, so an
        ' unknown type reads PromotionDiscount.
        If TypeID = 6 Then      'Item Discount
            ListingSql = "SELECT ProductID FROM PromotionBonusProduct WHERE PriceGroupID=" + LinkID.ToString
        ElseIf TypeID = 7 Then  'Commission
            ListingSql = "SELECT ProductID FROM CommissionProducts WHERE CommissionID=" + LinkID.ToString
        ElseIf TypeID = 100 Then 'Promotion Price
            ListingSql = "SELECT ProductID FROM PromotionProducts WHERE PriceGroupID=" + LinkID.ToString
        ElseIf TypeID = 99 Then   'Staff
            ListingSql = "SELECT ProductID FROM SpaProductStaff WHERE StaffID=" + LinkID.ToString
        ElseIf TypeID = 999 Then   'Room
            ListingSql = "SELECT ProductID FROM SpaProductRoom WHERE RoomID=" + LinkID.ToString
        ElseIf TypeID = 10 Then 'Reward Product
            ListingSql = "SELECT ProductID FROM RewardProducts WHERE RewardPointID=" + LinkID.ToString
        Else     'Bill Discount
            ListingSql = "SELECT ProductID FROM PromotionDiscount WHERE PriceGroupID=" + LinkID.ToString
        End If
        SelectedProduct = objDB.List(ListingSql, objCnn)
        ' For linked rows 12, 15 and 20 this builds ",12,15,20". The step below drops the leading
        ' comma to give "12,15,20".
        For i = 0 To SelectedProduct.Rows.Count - 1
            ProductIDBuilder = ProductIDBuilder.Append("," + SelectedProduct.Rows(i)("ProductID").ToString)
        Next
        ProductID = ProductIDBuilder.ToString
        ' With no linked rows the list becomes "0", so the IN clause is still valid SQL and
        ' matches only a ProductID of 0.
        If Trim(ProductID) = "," Or Trim(ProductID) = "" Then
            ProductID = "0"
        Else
            ProductID = Microsoft.VisualBasic.Right(ProductID, Len(ProductID) - 1)
        End If
        ' The category filter comes before the IN clause, and both are joined to the base query
        ' with AND.
        strSql = strSql + CatSt + " AND d.ProductID IN (" + ProductID + ")"
        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Returns True only when MaterialID appears in no DocDetail row and is not a component of any
    ''' product whose ProductSet is 0, 3 or 5. Any use in either table gives False.
    ''' </summary>
    Public Function CheckUnit(ByVal MaterialID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim objDT As DataTable = objDB.List("SELECT count(*) AS TotalRecord FROM DocDetail WHERE ProductID=" + MaterialID.ToString, objCnn)
        Dim objCom As DataTable = objDB.List("SELECT count(*) AS TotalRecord FROM Products a, ProductComponent b WHERE a.ProductID=b.ProductID And a.ProductSet IN (0,3,5) AND MaterialID=" + MaterialID.ToString, objCnn)
        ' A count(*) without GROUP BY always returns exactly one row, so Rows(0) exists even when
        ' nothing matches.
        If objDT.Rows(0)("TotalRecord") = 0 And objCom.Rows(0)("TotalRecord") = 0 Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Type 1 deletes the favourite entry for ProductID at ProductLevelID, but only when ProductID
    ''' is positive. Type 2 inserts an entry with the given ButtonOrder, with no existence check
    ''' first, so calling it twice adds two rows unless the table forbids that. Any other case
    ''' returns False and sends nothing. True means a statement was sent, not that a row changed.
    ''' </summary>
    Function FavoriteProductAction(ByVal Type As Integer, ByVal ProductID As Integer, ByVal ProductLevelID As Integer, ByVal ButtonOrder As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strsql As String
        If ProductID > 0 And Type = 1 Then
            strsql = "delete from favoriteproducts where productid= " & ProductID.ToString & " and productlevelid=" & ProductLevelID.ToString
            objDB.sqlExecute(strsql, objCnn)
            Return True
        ElseIf Type = 2 Then
            strsql = " insert into favoriteproducts (productid,buttonorder,productlevelid) values ( " & ProductID.ToString & "," & ButtonOrder.ToString & "," & ProductLevelID.ToString & ")"
            objDB.sqlExecute(strsql, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Type picks one of four reads for the favourites of SelectedLevelID. Type 1 gives the highest
    ''' button order: one row, NULL when the level has none. Type 2 gives one product's entry. Type
    ''' 3 gives the non-deleted products of ProductDeptID that are not yet favourites at that level.
    ''' Type 4 gives the favourites joined to their products, in button order. Any other Type runs
    ''' SELECT 1, so the caller still gets a one-row table.
    ''' </summary>
    Function FavoriteProduct(ByVal Type As Integer, ByVal SelectedLevelID As Integer, ByVal ProductID As Integer, ByVal ProductDeptID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strsql As String
        If Type = 1 Then
            strsql = "SELECT max(buttonorder) as maxsortorder FROM favoriteproducts where productlevelid =" & SelectedLevelID.ToString
        ElseIf Type = 2 Then
            strsql = "SELECT * FROM favoriteProducts where   productlevelid=" & SelectedLevelID.ToString & " and productID=" & ProductID.ToString
        ElseIf Type = 3 Then
            ' The value returned here is placed inside NOT IN (...). An empty result is replaced
            ' with 0 so the clause still parses.
            Dim strIds As String = objDB.GetDBList("SELECT productid FROM favoriteProducts where   productlevelid=" & SelectedLevelID.ToString, "ProductID", objCnn)
            If strIds = "" Then strIds = "0"
            strsql = "SELECT * FROM products where deleted=0 and productdeptid =" & ProductDeptID.ToString & " and productid not in (" & strIds & ")"
        ElseIf Type = 4 Then
            strsql = "SELECT * FROM favoriteproducts,products where products.deleted=0 and favoriteproducts.productid=products.productid and productlevelid=" & SelectedLevelID.ToString & " order by buttonorder"
        Else
            strsql = "SELECT 1"
        End If
        Return objDB.List(strsql, objCnn)
    End Function

    ''' <summary>
    ''' Counts documents of type 7 for ProductLevelID whose DocumentDate falls in SelMonth and
    ''' SelYear. SelMonth is matched against MySQL MONTH(), which returns 1 to 12. The caller reads
    ''' totalRecord from the single row.
    ''' </summary>
    Function CheckTRStock(ByVal ProductLevelID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strsql As String = "SELECT count(*) As totalRecord FROM Document WHERE DocumentTypeID=7 AND ProductLevelID=" + ProductLevelID.ToString + " AND Month(DocumentDate)=" + SelMonth.ToString + " AND Year(DocumentDate)=" + SelYear.ToString
        Return objDB.List(strsql, objCnn)
    End Function

    ''' <summary>
    ''' Rewrites the SpaProductStaff links of product LinkID. With Category 1, CategoryIDList holds
    ''' the staff role IDs now chosen. Roles that have linked staff but are no longer in the list
    ''' lose those links. Roles with no linked staff that are in the list get all their non-deleted
    ''' staff linked. Roles that are both linked and listed are left unchanged. Category 2 is
    ''' explained at its branch. Returns "Success", or the two statements and the error text joined
    ''' by "&lt;p&gt;".
    ''' </summary>
    Public Function AddUpdateStaffProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, _
                ByVal Category As Integer, ByVal CategoryIDList As String, ByVal objCnn As MySqlConnection) As String
        Dim CatSt, WhereSt, FirstSelectSt, SecondSelectSt As String
        Dim ResultCategory, DeleteSt, InsertSt As String
        Dim ResultSt As String = ""
        Dim ResultWhereSt As String = ""
        Dim ResultFirstWhereSt As String = ""
        Dim CategoryString, SecondCategoryString As String
        Dim SelectIDSt, ResultIDSt, FirstSelectIDSt As String
        SelectIDSt = ""
        ResultIDSt = ""
        FirstSelectIDSt = ""
        Dim SelectID1, SelectID2 As Integer
        Dim SelectDT, ResultDT, FirstCategoryDT As New DataTable
        Dim CategorySt As String = ""
        Dim resultTrans As MySqlTransaction
        Dim ErrorMsg As Exception
        Dim ErrorMsgInput As String = ""
        Dim ResultDeleteSt, ResultInsertSt As String
        Dim ResultIDStSeparateByComma As String = ""
        Dim IDStSeparateByComma As String = ""
        Dim FirstCategoryStSeparateByComma As String = ""
        WhereSt = ""
        CategorySt = ""
        ResultIDStSeparateByComma = ""
        IDStSeparateByComma = ""
        FirstCategoryStSeparateByComma = ""
        ResultDT = New DataTable
        FirstCategoryDT = New DataTable
        SelectIDSt = ""
        SelectDT = New DataTable
        ' This is the delete-side query. It finds staff that have a link to any product. The
        ' product filter comes later, in the DELETE itself.
        FirstSelectSt = "SELECT a.StaffID FROM Staffs a,StaffRole b,SpaProductStaff c WHERE a.StaffRoleID=b.StaffRoleID AND a.StaffID=c.StaffID"
        ' This is the insert-side query. It has no SELECT keyword here because the INSERT below
        ' puts LinkID in front of it.
        SecondSelectSt = "a.StaffID FROM Staffs a,StaffRole b WHERE a.StaffRoleID=b.StaffRoleID AND a.Deleted=0"
        ' Wrapping the list in commas lets a role be found as ",id,". For "3,15" the string is
        ' ",3,15,", so role 5 looks for ",5," and is not matched by 15. Entries must not contain
        ' spaces, because " 5" would not match.
        CategoryString = "," + CategoryIDList + ","
        If Category = 1 Then
            SelectIDSt = ""
            ' This reads the staff currently linked to the product. The next steps turn those
            ' staff into the set of roles that are currently linked.
            SelectDT = objDB.List("SELECT StaffID FROM SpaProductStaff WHERE ProductID=" & LinkID.ToString, objCnn)
            For SelectID1 = 0 To SelectDT.Rows.Count - 1
                SelectIDSt = SelectIDSt + "," + SelectDT.Rows(SelectID1)("StaffID").ToString
            Next SelectID1
            If Trim(SelectIDSt) = "," Or Trim(SelectIDSt) = "" Then
                SelectIDSt = "0"
            Else
                SelectIDSt = Microsoft.VisualBasic.Right(SelectIDSt, Len(SelectIDSt) - 1)
            End If
            ' Gets the distinct non-deleted roles of the linked staff. With no linked staff the IN
            ' (0) gives no rows.
            ResultDT = objDB.List("SELECT distinct(b.StaffRoleID) FROM  Staffs a, StaffRole b WHERE a.StaffRoleID=b.StaffRoleID AND a.StaffID IN (" + SelectIDSt + ") AND a.Deleted=0 AND b.Deleted=0", objCnn)
            If ResultDT.Rows.Count > 0 Then
                For SelectID1 = 0 To ResultDT.Rows.Count - 1
                    ResultIDSt = ResultIDSt + "," + ResultDT.Rows(SelectID1)("StaffRoleID").ToString
                    CategorySt = "," & ResultDT.Rows(SelectID1)("StaffRoleID") & ","
                    ' A role that is linked but missing from CategoryIDList is collected for
                    ' removal.
                    If CategoryString.IndexOf(CategorySt) = -1 Then
                        ResultIDStSeparateByComma = ResultIDStSeparateByComma + "," + ResultDT.Rows(SelectID1)("StaffRoleID").ToString
                    End If
                Next SelectID1
                ResultIDSt = ResultIDSt + ","
            Else
                ResultIDSt = "0"
            End If
            ' A non-empty role set becomes "0,r1,r2,0". No rows give "000", which still reads as
            ' the number 0 in NOT IN.
            If ResultIDSt <> "" Then
                ResultIDSt = "0" + ResultIDSt + "0"
            Else
                ResultIDSt = "0"
            End If
            If Trim(ResultIDStSeparateByComma) <> "" Then
                ResultIDStSeparateByComma = "0" + ResultIDStSeparateByComma
            End If
            ' Considers only roles that have no current link. Those present in CategoryIDList are
            ' collected as newly chosen roles.
            FirstCategoryDT = objDB.List("SELECT StaffRoleID FROM StaffRole WHERE Deleted=0 AND StaffRoleID NOT IN (" + ResultIDSt + ")", objCnn)
            For SelectID1 = 0 To FirstCategoryDT.Rows.Count - 1
                CategorySt = "," & FirstCategoryDT.Rows(SelectID1)("StaffRoleID") & ","
                If CategoryString.IndexOf(CategorySt) <> -1 Then
                    FirstCategoryStSeparateByComma = FirstCategoryStSeparateByComma + "," + FirstCategoryDT.Rows(SelectID1)("StaffRoleID").ToString
                End If
            Next SelectID1
            ' "AND 0=1" makes the delete-side query return nothing, which then turns the DELETE
            ' list into 0.
            If Trim(ResultIDStSeparateByComma) <> "" Then
                WhereSt = " AND b.StaffRoleID IN (" + ResultIDStSeparateByComma + ")"
            Else
                WhereSt = " AND 0=1"
            End If
            ' Newly chosen roles select every non-deleted staff member of those roles for
            ' insertion. With none, the INSERT selects no rows.
            If Trim(FirstCategoryStSeparateByComma) <> "" Then
                FirstCategoryStSeparateByComma = "0" + FirstCategoryStSeparateByComma
                ResultWhereSt = " AND b.StaffRoleID IN (" + FirstCategoryStSeparateByComma + ")"
                ResultFirstWhereSt = " AND b.StaffRoleID IN (" + FirstCategoryStSeparateByComma + ")"
            Else
                ResultWhereSt = " AND 0=1"
                ResultFirstWhereSt = " AND 0=1"
            End If
        ElseIf Category = 2 Then 'Category = 2 : Staff Role => Assign Staff Base On Staff Role
            ' Category 2: SelectID is one staff role. This product's links to staff of that role
            ' are deleted. Then only the staff IDs listed in CategoryIDList are inserted, limited
            ' to that role.
            WhereSt = " AND b.StaffRoleID=" + SelectID.ToString
            ResultWhereSt = WhereSt
            ' Keeps only the trimmed entries made entirely of digits. For " 4, x,7," this gives
            ' "4,7". An empty result becomes IN (0), so nothing is inserted.
            Dim SafeIDList As String = String.Join(",", If(CategoryIDList, "").Split(","c).Select(Function(x) Trim(x)).Where(Function(x) x <> "" AndAlso x.All(Function(ch) ch >= "0"c AndAlso ch <= "9"c)))
            If SafeIDList <> "" Then
                ResultWhereSt = ResultWhereSt + " AND a.StaffID IN (" + SafeIDList + ")"
            Else
                ResultWhereSt = ResultWhereSt + " AND a.StaffID IN (0)"
            End If
        End If
        ' With any other Category, both filters stay empty. The product then loses its links to
        ' every staff member with a role, and every non-deleted staff member with a role is
        ' linked.
        SelectIDSt = ""
        SelectDT = objDB.List(FirstSelectSt + WhereSt, objCnn)
        For SelectID1 = 0 To SelectDT.Rows.Count - 1
            SelectIDSt = SelectIDSt + "," + SelectDT.Rows(SelectID1)("StaffID").ToString
        Next SelectID1
        If Trim(SelectIDSt) = "," Or Trim(SelectIDSt) = "" Then
            SelectIDSt = "0"
        Else
            SelectIDSt = Microsoft.VisualBasic.Right(SelectIDSt, Len(SelectIDSt) - 1)
        End If
        ' The delete is limited to this product. Staff of the same roles who are linked to other
        ' products are left alone.
        DeleteSt = "DELETE FROM SpaProductStaff WHERE ProductID=" + LinkID.ToString + " AND StaffID IN (" + SelectIDSt + ")"
        ' For example, "INSERT INTO SpaProductStaff (ProductID,StaffID) SELECT 8,a.StaffID FROM
        ' ..." inserts one row per matching staff member. Each row carries the constant LinkID.
        InsertSt = "INSERT INTO SpaProductStaff (ProductID,StaffID) SELECT " + LinkID.ToString + "," + SecondSelectSt + ResultWhereSt
        ' Delete and insert commit together, so a failed insert rolls back the delete as well.
        ' objCnn must already be open.
        resultTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(DeleteSt, objCnn, resultTrans)
            If Trim(InsertSt) <> "" Then
                objDB.sqlExecute(InsertSt, objCnn, resultTrans)
            End If
            resultTrans.Commit()
            ResultCategory = "Success"
        Catch ex As Exception
            ' Only the statements run inside the transaction are rolled back. The lookups above
            ' ran outside it.
            ErrorMsg = ex
            resultTrans.Rollback()
            ResultCategory = DeleteSt + "<p>" + InsertSt + "<p>" + ErrorMsg.ToString
        End Try
        Return ResultCategory
    End Function

    ''' <summary>
    ''' Lists active, non-deleted staff with a non-deleted role, together with their product links.
    ''' Any argument of 0 or less drops that filter, so all zeros return every such link.
    ''' </summary>
    Public Function GetSpaProductStaff(ByVal StaffRoleID As Integer, ByVal StaffID As String, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        WhereSt = ""
        If StaffRoleID > 0 Then WhereSt = WhereSt + " AND Staffs.StaffRoleID=" + StaffRoleID.ToString
        ' StaffID arrives as text and is compared as a number, so it must hold a numeric value.
        If StaffID > 0 Then WhereSt = WhereSt + " AND Staffs.StaffID=" + StaffID.ToString
        If ProductID > 0 Then WhereSt = WhereSt + " AND SpaProductStaff.ProductID=" + ProductID.ToString
        strSt = "SELECT * FROM Staffs,StaffRole,SpaProductStaff WHERE Staffs.Deleted=0 AND StaffRole.Deleted=0 AND Staffs.Activated=1 AND Staffs.StaffRoleID=StaffRole.StaffRoleID AND Staffs.StaffID=SpaProductStaff.StaffID" + WhereSt
        ResultTable = objDB.List(strSt, objCnn)
        Return ResultTable
    End Function

    ''' <summary>
    ''' Rewrites the SpaProductRoom links of product LinkID using the same steps as
    ''' AddUpdateStaffProduct. Zones take the place of staff roles, and tables (stored as RoomID)
    ''' take the place of staff. Category 1 takes the chosen zone IDs in CategoryIDList. Category 2
    ''' takes one zone in SelectID and table IDs in CategoryIDList. The result string follows the
    ''' same format.
    ''' </summary>
    Public Function AddUpdateRoomProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, _
                ByVal Category As Integer, ByVal CategoryIDList As String, ByVal objCnn As MySqlConnection) As String
        Dim CatSt, WhereSt, FirstSelectSt, SecondSelectSt As String
        Dim ResultCategory, DeleteSt, InsertSt As String
        Dim ResultSt As String = ""
        Dim ResultWhereSt As String = ""
        Dim ResultFirstWhereSt As String = ""
        Dim CategoryString, SecondCategoryString As String
        Dim SelectIDSt, ResultIDSt, FirstSelectIDSt As String
        SelectIDSt = ""
        ResultIDSt = ""
        FirstSelectIDSt = ""
        Dim SelectID1, SelectID2 As Integer
        Dim SelectDT, ResultDT, FirstCategoryDT As New DataTable
        Dim CategorySt As String = ""
        Dim resultTrans As MySqlTransaction
        Dim ErrorMsg As Exception
        Dim ErrorMsgInput As String = ""
        Dim ResultDeleteSt, ResultInsertSt As String
        Dim ResultIDStSeparateByComma As String = ""
        Dim IDStSeparateByComma As String = ""
        Dim FirstCategoryStSeparateByComma As String = ""
        WhereSt = ""
        CategorySt = ""
        ResultIDStSeparateByComma = ""
        IDStSeparateByComma = ""
        FirstCategoryStSeparateByComma = ""
        ResultDT = New DataTable
        FirstCategoryDT = New DataTable
        SelectIDSt = ""
        SelectDT = New DataTable
        ' Finds tables linked to any product. The DELETE then limits the removal to LinkID.
        FirstSelectSt = "SELECT a.TableID FROM TableNo a,TableZone b,SpaProductRoom c WHERE a.ZoneID=b.ZoneID AND a.TableID=c.RoomID"
        ' Unlike the staff version, the insert side here also requires the zone to be non-deleted.
        SecondSelectSt = "a.TableID FROM TableNo a,TableZone b WHERE a.ZoneID=b.ZoneID AND a.Deleted=0 AND b.Deleted=0 "
        ' As in the staff version, ",id," matching needs a comma list without spaces.
        CategoryString = "," + CategoryIDList + ","
        If Category = 1 Then
            SelectIDSt = ""
            SelectDT = objDB.List("SELECT RoomID FROM SpaProductRoom WHERE ProductID=" + LinkID.ToString, objCnn)
            For SelectID1 = 0 To SelectDT.Rows.Count - 1
                SelectIDSt = SelectIDSt + "," + SelectDT.Rows(SelectID1)("RoomID").ToString
            Next SelectID1
            If Trim(SelectIDSt) = "," Or Trim(SelectIDSt) = "" Then
                SelectIDSt = "0"
            Else
                SelectIDSt = Microsoft.VisualBasic.Right(SelectIDSt, Len(SelectIDSt) - 1)
            End If
            ' The distinct non-deleted zones of the linked tables give the set of zones currently
            ' linked.
            ResultDT = objDB.List("SELECT distinct(b.ZoneID) FROM  TableNo a, TableZone b WHERE a.ZoneID=b.ZoneID AND a.TableID IN (" + SelectIDSt + ") AND a.Deleted=0 AND b.Deleted=0", objCnn)
            If ResultDT.Rows.Count > 0 Then
                For SelectID1 = 0 To ResultDT.Rows.Count - 1
                    ResultIDSt = ResultIDSt + "," + ResultDT.Rows(SelectID1)("ZoneID").ToString
                    CategorySt = "," & ResultDT.Rows(SelectID1)("ZoneID") & ","
                    If CategoryString.IndexOf(CategorySt) = -1 Then
                        ResultIDStSeparateByComma = ResultIDStSeparateByComma + "," + ResultDT.Rows(SelectID1)("ZoneID").ToString
                    End If
                Next SelectID1
                ResultIDSt = ResultIDSt + ","
            Else
                ResultIDSt = "0"
            End If
            If ResultIDSt <> "" Then
                ResultIDSt = "0" + ResultIDSt + "0"
            Else
                ResultIDSt = "0"
            End If
            If Trim(ResultIDStSeparateByComma) <> "" Then
                ResultIDStSeparateByComma = "0" + ResultIDStSeparateByComma
            End If
            ' Zones with no current link that appear in CategoryIDList are the newly chosen zones.
            ' All their non-deleted tables are inserted.
            FirstCategoryDT = objDB.List("SELECT ZoneID FROM TableZone WHERE Deleted=0 AND ZoneID NOT IN (" + ResultIDSt + ")", objCnn)
            For SelectID1 = 0 To FirstCategoryDT.Rows.Count - 1
                CategorySt = "," & FirstCategoryDT.Rows(SelectID1)("ZoneID") & ","
                If CategoryString.IndexOf(CategorySt) <> -1 Then
                    FirstCategoryStSeparateByComma = FirstCategoryStSeparateByComma + "," + FirstCategoryDT.Rows(SelectID1)("ZoneID").ToString
                End If
            Next SelectID1
            ' Linked zones missing from the list have their tables' links to this product removed.
            ' "AND 0=1" removes nothing.
            If Trim(ResultIDStSeparateByComma) <> "" Then
                WhereSt = " AND b.ZoneID IN (" + ResultIDStSeparateByComma + ")"
            Else
                WhereSt = " AND 0=1"
            End If
            If Trim(FirstCategoryStSeparateByComma) <> "" Then
                FirstCategoryStSeparateByComma = "0" + FirstCategoryStSeparateByComma
                ResultWhereSt = " AND b.ZoneID IN (" + FirstCategoryStSeparateByComma + ")"
                ResultFirstWhereSt = " AND b.ZoneID IN (" + FirstCategoryStSeparateByComma + ")"
            Else
                ResultWhereSt = " AND 0=1"
                ResultFirstWhereSt = " AND 0=1"
            End If
        ElseIf Category = 2 Then
            ' Category 2: this product's links to tables in zone SelectID are cleared. Then only
            ' the listed tables in that zone are relinked.
            WhereSt = " AND b.ZoneID=" + SelectID.ToString
            ResultWhereSt = WhereSt
            ' Only trimmed all-digit entries are kept. An empty result becomes IN (0), so nothing
            ' is inserted.
            Dim SafeIDList As String = String.Join(",", If(CategoryIDList, "").Split(","c).Select(Function(x) Trim(x)).Where(Function(x) x <> "" AndAlso x.All(Function(ch) ch >= "0"c AndAlso ch <= "9"c)))
            If SafeIDList <> "" Then
                ResultWhereSt = ResultWhereSt + " AND a.TableID IN (" + SafeIDList + ")"
            Else
                ResultWhereSt = ResultWhereSt + " AND a.TableID IN (0)"
            End If
        End If
        SelectIDSt = ""
        SelectDT = objDB.List(FirstSelectSt + WhereSt, objCnn)
        For SelectID1 = 0 To SelectDT.Rows.Count - 1
            SelectIDSt = SelectIDSt + "," + SelectDT.Rows(SelectID1)("TableID").ToString
        Next SelectID1
        If Trim(SelectIDSt) = "," Or Trim(SelectIDSt) = "" Then
            SelectIDSt = "0"
        Else
            SelectIDSt = Microsoft.VisualBasic.Right(SelectIDSt, Len(SelectIDSt) - 1)
        End If
        ' With Category outside 1 and 2, both filters are empty. Every table link of this product
        ' is then replaced with all non-deleted tables.
        DeleteSt = "DELETE FROM SpaProductRoom WHERE ProductID=" + LinkID.ToString + " AND RoomID IN (" + SelectIDSt + ")"
        InsertSt = "INSERT INTO SpaProductRoom (ProductID,RoomID) SELECT " + LinkID.ToString + "," + SecondSelectSt + ResultWhereSt
        ' Both statements commit or roll back together. The failure text includes the SQL and the
        ' exception.
        resultTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(DeleteSt, objCnn, resultTrans)
            If Trim(InsertSt) <> "" Then
                objDB.sqlExecute(InsertSt, objCnn, resultTrans)
            End If
            resultTrans.Commit()
            ResultCategory = "Success"
        Catch ex As Exception
            ErrorMsg = ex
            resultTrans.Rollback()
            ResultCategory = DeleteSt + "<p>" + InsertSt + "<p>" + ErrorMsg.ToString
        End Try
        Return ResultCategory
    End Function

    ''' <summary>
    ''' Lists table links in non-deleted zones and tables. A ZoneID, TableID or ProductID of 0 or
    ''' less drops that filter.
    ''' </summary>
    Public Function GetSpaProductRoom(ByVal ZoneID As Integer, ByVal TableID As String, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        WhereSt = ""
        If ZoneID > 0 Then WhereSt = WhereSt + " AND a.ZoneID=" + ZoneID.ToString
        ' TableID is text compared as a number, so it must be numeric.
        If TableID > 0 Then WhereSt = WhereSt + " AND b.TableID=" + TableID.ToString
        If ProductID > 0 Then WhereSt = WhereSt + " AND c.ProductID=" + ProductID.ToString
        strSt = "SELECT * FROM TableZone a,TableNo b,SpaProductRoom c WHERE a.Deleted=0 AND b.Deleted=0 AND a.ZoneID=b.ZoneID AND b.TableID=c.RoomID" + WhereSt
        ResultTable = objDB.List(strSt, objCnn)
        Return ResultTable
    End Function

    ''' <summary>
    ''' Returns the bill's order rows joined with their lines, discount rows and products. A
    ''' ComputerID or TransactionID of 0 or less drops that filter.
    ''' </summary>
    Public Function BillDetails(ByVal ComputerID As Integer, ByVal TransactionID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        WhereSt = ""
        If ComputerID > 0 Then WhereSt = WhereSt + " AND a.ComputerID=" + ComputerID.ToString
        If TransactionID > 0 Then WhereSt = WhereSt + " AND a.TransactionID=" + TransactionID.ToString
        ' These are inner joins, so an order line with no OrderDiscountDetail row is left out of
        ' the result.
        strSt = "SELECT * FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, Products d WHERE a.ComputerID=b.ComputerID AND a.TransactionID=b.TransactionID AND b.ComputerID=c.ComputerID AND b.TransactionID=c.TransactionID AND b.OrderDetailID=c.OrderDetailID AND b.ProductID=d.ProductID " + WhereSt
        ResultTable = objDB.List(strSt, objCnn)
        Return ResultTable
    End Function

    ''' <summary>
    ''' Returns the PayByCreditMoney rows for the transaction in InsertDate order.
    ''' </summary>
    Public Function GetPayDetail(ByVal ComputerID As Integer, ByVal TransactionID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        WhereSt = ""
        If ComputerID > 0 Then WhereSt = WhereSt + " AND a.ComputerID=" + ComputerID.ToString
        If TransactionID > 0 Then WhereSt = WhereSt + " AND a.TransactionID=" + TransactionID.ToString
        ' The LEFT OUTER JOIN keeps payments whose PaidStaffID matches no staff, with the staff
        ' columns as NULL. WHERE 0=0 lets each optional filter start with AND.
        strSt = "SELECT * FROM PayByCreditMoney a LEFT OUTER JOIN Staffs b ON a.PaidStaffID=b.StaffID WHERE 0=0 " + WhereSt + " Order By InsertDate"
        ResultTable = objDB.List(strSt, objCnn)
        Return ResultTable
    End Function

    ''' <summary>
    ''' Returns the PayDetail rows for the transaction with their pay type, ordered by type.
    ''' </summary>
    Public Function GetPayType(ByVal ComputerID As Integer, ByVal TransactionID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        WhereSt = ""
        If ComputerID > 0 Then WhereSt = WhereSt + " AND a.ComputerID=" + ComputerID.ToString
        If TransactionID > 0 Then WhereSt = WhereSt + " AND a.TransactionID=" + TransactionID.ToString
        ' Rows whose PayTypeID matches no PayType row get a NULL TypeID. MySQL sorts NULLs first
        ' in ascending order.
        strSt = "SELECT * FROM PayDetail a LEFT OUTER JOIN PayType b ON a.PayTypeID=b.TypeID WHERE 0=0 " + WhereSt + " Order By b.TypeID"
        ResultTable = objDB.List(strSt, objCnn)
        Return ResultTable
    End Function

    ''' <summary>
    ''' Returns True when the count of matching records is 0, and False when any record matches.
    ''' TypeID 1 counts non-deleted products by any of ProductID, ProductCode and ProductLevelID.
    ''' TypeID 2 counts package history rows, and other types count package detail rows. In both of
    ''' those cases ProductLevelID and ProductCode are always compared.
    ''' </summary>
    Public Function CheckModifyProduct(ByVal TypeID As Integer, ByVal ProductID As String, ByVal ProductCode As String, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strSt, WhereSt As String
        Dim ResultTable As New DataTable
        Dim ResultStatus As String = ""
        WhereSt = ""
        ' ProductID is text compared as a number. A value of 0 or less leaves it out.
        If ProductID > 0 Then WhereSt = WhereSt + " AND a.ProductID=" + ProductID.ToString
        ' For TypeID 1, a blank code leaves this filter out. If every filter is off, any
        ' non-deleted product gives False.
        If Trim(ProductCode) <> "" Then WhereSt = WhereSt + " AND a.ProductCode=@ProductCode"
        If ProductLevelID > 0 Then WhereSt = WhereSt + " AND d.ProductLevelID=" + ProductLevelID.ToString
        If TypeID = 1 Then
            ResultStatus = "SELECT count(*) AS totalRecord FROM Products a, ProductDept b, ProductGroup c, ProductLevel d WHERE a.ProductDeptID=b.ProductDeptID AND b.ProductGroupID=c.ProductGroupID AND c.ProductLevelID=d.ProductLevelID AND a.Deleted=0 " + WhereSt
        ElseIf TypeID = 2 Then
            ' The history rows must share both PackageID and ProductLevelID with a PackageDetail
            ' row.
            ResultStatus = "SELECT count(*) AS totalRecord FROM PackageDetail aa, PackageHistory a WHERE aa.PackageID=a.PackageID AND aa.ProductLevelID=a.ProductLevelID AND aa.ProductLevelID=" + ProductLevelID.ToString + " AND a.ProductCode=@ProductCode"
        Else
            ResultStatus = "SELECT count(*) AS totalRecord FROM PackageDetail a WHERE ProductLevelID=" + ProductLevelID.ToString + " AND ProductCode=@ProductCode"
        End If
        Using cmd As MySqlCommand = New MySqlCommand(ResultStatus, objCnn)
            ' The parameter is always added, even when the query text does not use it. The trimmed
            ' code is what is compared, so a blank code matches an empty stored code.
            cmd.Parameters.AddWithValue("@ProductCode", Trim(If(ProductCode, "")))
            Using adapter As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                adapter.Fill(ResultTable)
            End Using
        End Using
        ' The count query returns a single row.
        If ResultTable.Rows(0)("totalRecord") > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Renames a product code in PackageDetail within one product level. It runs only when the
    ''' trimmed old and new codes differ. It always returns True.
    ''' </summary>
    Public Function UpdatePackageDetail(ByVal ProductCodeOld As String, ByVal ProductCode As String, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strSt As String = ""
        If Trim(ProductCodeOld) <> Trim(ProductCode) Then
            ' Rows match on the trimmed old code, so a stored code with extra spaces is not
            ' renamed.
            strSt = "UPDATE PackageDetail SET ProductCode=@ProductCode WHERE ProductLevelID=" + ProductLevelID.ToString + " AND ProductCode=@ProductCodeOld"
            Using cmd As MySqlCommand = New MySqlCommand(strSt, objCnn)
                cmd.Parameters.AddWithValue("@ProductCode", Trim(ProductCode))
                cmd.Parameters.AddWithValue("@ProductCodeOld", Trim(ProductCodeOld))
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' Does the same rename as UpdatePackageDetail, for PackageHistory. Callers renaming a code
    ''' would normally call both so the two tables keep matching codes.
    ''' </summary>
    Public Function UpdatePackageHistory(ByVal ProductCodeOld As String, ByVal ProductCode As String, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strSt As String = ""
        ' Equal codes after trimming send no statement. Rows changed are not reported.
        If Trim(ProductCodeOld) <> Trim(ProductCode) Then
            strSt = "UPDATE PackageHistory SET ProductCode=@ProductCode WHERE ProductLevelID=" + ProductLevelID.ToString + " AND ProductCode=@ProductCodeOld"
            Using cmd As MySqlCommand = New MySqlCommand(strSt, objCnn)
                cmd.Parameters.AddWithValue("@ProductCode", Trim(ProductCode))
                cmd.Parameters.AddWithValue("@ProductCodeOld", Trim(ProductCodeOld))
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return True
    End Function


End Class
