' Product price tiers, product-type lists, shop lists by staff role and material unit settings are
' read and written here, each through an objDB call on the MySqlConnection the caller passes in.
' MultiProductPrice replaces a product's extra price rows in one pass: it deletes them, then
' inserts new ones with IDs taken from GetInsertPriceID. GetProductLevelAccess builds its query
' from the Property row with ID 1, a shop count and the caller's mode code. It can then cut the
' result down to chosen shop groups. The other two functions add optional filters and run a single
' SELECT.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl.CDBUtil
Imports System.Web

Partial Public Class CCategory

#Region "Product"

    Public Function MultiProductPrice(ByVal ProductID As Integer, ByVal ProductPrice2 As String, ByVal ProductPrice3 As String, ByVal ProductPrice4 As String, _
                                        ByVal ProductPrice5 As String, ByVal objCnn As MySqlConnection) As String
        Dim ProductPriceID, ProductPriceNo, LoadProductID As Integer
        Dim ReturnMsg As String = ""

        LoadProductID = ProductID

        'Delete the product's additional prices in ProductPrice Table
        objDB.sqlExecute("DELETE FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " AND MainPrice > 1", objCnn)

        ' IDs are taken in a row from this starting value. Each price that is written takes the
        ' next one, so a skipped blank price uses no ID.
        ProductPriceID = GetInsertPriceID(ProductID, objCnn)

        ' A blank or whitespace-only argument skips its tier, and the delete above already removed
        ' its old row. For example, if ProductPrice2 is blank and ProductPrice3 is "10", the first
        ' ID goes to a MainPrice 3 row.
        If Trim(ProductPrice2) <> "" Then
            'Selling Price 1
            objDB.sqlExecute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,PrepaidPrice,MainPrice,FromDate,ToDate) values (" & ProductPriceID.ToString & _
                                    "," & LoadProductID.ToString & "," & Val(Replace(ProductPrice2, ",", "")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & "NULL,2," & PriceBeginDate & _
                                    "," & PriceEndDate & ")", objCnn)
            ProductPriceID += 1
        End If

        If Trim(ProductPrice3) <> "" Then
            'Selling Price 2
            objDB.sqlExecute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,PrepaidPrice,MainPrice,FromDate,ToDate) values (" & ProductPriceID.ToString & _
                                    "," & LoadProductID.ToString & "," & Val(Replace(ProductPrice3, ",", "")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & "NULL,3," & PriceBeginDate & _
                                    "," & PriceEndDate & ")", objCnn)
            ProductPriceID += 1
        End If

        If Trim(ProductPrice4) <> "" Then
            'Selling Price 3
            objDB.sqlExecute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,PrepaidPrice,MainPrice,FromDate,ToDate) values (" & ProductPriceID.ToString & _
                                    "," & LoadProductID.ToString & "," & Val(Replace(ProductPrice4, ",", "")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & "NULL,4," & PriceBeginDate & _
                                    "," & PriceEndDate & ")", objCnn)
            ProductPriceID += 1
        End If

        If Trim(ProductPrice5) <> "" Then
            'Selling Price 4
            objDB.sqlExecute("INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,PrepaidPrice,MainPrice,FromDate,ToDate) values (" & ProductPriceID.ToString & _
                                    "," & LoadProductID.ToString & "," & Val(Replace(ProductPrice5, ",", "")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & "NULL,5," & PriceBeginDate & _
                                    "," & PriceEndDate & ")", objCnn)
            ProductPriceID += 1
        End If

        ' "Success" is the only value this function returns, whichever prices were written.
        Return "Success"
    End Function

    ''' <summary>
    ''' Returns ProductType rows joined to their ProductTypeName rows, sorted by DisplayOrder.
    ''' </summary>
    Public Function ProductTypeData(ByVal ShopType As Integer, ByVal LangID As Integer, ByVal IsComment As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim FilterQuery, sqlstr As String
        FilterQuery = ""

        ' A LangID of 0 or less adds no language filter, so a type can come back once for each
        ' language it has a name in.
        If LangID > 0 Then FilterQuery = FilterQuery & " AND b.LangID = " & LangID.ToString
        ' IsComment 1 or 2 comes before ShopType, so ShopType is ignored then. Otherwise ShopType
        ' 3 gives types 1 to 3, ShopType 4 gives type 1 only, and any other value gives types 1
        ' and 2.
        If IsComment = 1 Then
            FilterQuery = FilterQuery & " AND a.ProductType IN (4)"
        ElseIf IsComment = 2 Then
            FilterQuery = FilterQuery & " AND a.ProductType IN (5)"
        ElseIf ShopType = 3 Then
            FilterQuery = FilterQuery & " AND a.ProductType IN (1,2,3)"
        ElseIf ShopType = 4 Then
            FilterQuery = FilterQuery & " AND a.ProductType IN (1)"
        Else
            FilterQuery = FilterQuery & " AND a.ProductType IN (1,2)"
        End If

        sqlstr = "select * from ProductType a, ProductTypeName b where a.ProductTypeID=b.ProductTypeID " & FilterQuery & " order by b.DisplayOrder"
        Return objDB.List(sqlstr, objCnn)
    End Function

#End Region

    Public Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Passing "-1" makes the filter loop below see a negative entry and set blnHasMasterShop,
        ' so this overload returns the query result with no group filtering.
        Return GetProductLevelAccess(ProductLevelID, StaffRoleID, "-1", objCnn)
    End Function
    ''' <summary>
    ''' ProductLevelID is a mode code here, not a shop to look up. -99 lists inventory locations, -1
    ''' adds an "All Shops" row, -999 lists shops above ID 1, and any other value lists all shops
    ''' from ID 1 up. StaffRoleID 1 reads ProductLevel directly. Other roles are joined to their
    ''' access table.
    ''' </summary>
    Public Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal onlyShopInGroupOfMasterShopID As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim i, k As Integer
        Dim sqlstr, sqlQty, str As String
        Dim dtResult As DataTable
        Dim dtData, dtTempData As DataTable
        Dim IsMasterQueryStr As String, IsMasterShop, IsMultibranch As Boolean
        Dim TotalShopNum As Integer
        Dim CheckShopArray() As String
        Dim strSelectedMasterShopID As String
        Dim blnHasMasterShop, blnHasIndivdualShop As Boolean

        IsMasterQueryStr = ""

        ' The MultiBranch column of the Property row with ID 1 decides whether rows with a nonzero
        ' MasterShop are left out.
        dtData = objDB.List("select * from Property where ID=1", objCnn)

        IsMultibranch = False

        'MasterShop 
        sqlQty = "select count(*) As TotalShop from ProductLevel where IsShop=1 AND Deleted=0 AND ProductLevelID>1"
        ' The count leaves out ProductLevelID 1 and deleted rows. It is compared with 1 below to
        ' decide on the MasterShop filter.
        dtTempData = objDB.List(sqlQty, objCnn)
        TotalShopNum = 0
        ' The count is copied only when it is not DBNull, and it stays 0 otherwise.
        If IsDBNull(dtTempData.Rows(0)("TotalShop")) = False Then
            TotalShopNum = dtTempData.Rows(0)("TotalShop")
        End If
        ' END MasterShop 
        If dtData.Rows.Count > 0 Then
            ' The MasterShop=0 filter is used only when MultiBranch is 1 and more than one shop is
            ' counted. For example, MultiBranch 1 with 3 shops filters, but with 1 shop it does
            ' not. If Property has no rows, both flags stay off.
            If dtData.Rows(0)("MultiBranch") = 1 And TotalShopNum > 1 Then
                IsMasterQueryStr = IsMasterQueryStr & " AND MasterShop=0 "
            End If
            If dtData.Rows(0)("MultiBranch") = 1 Then
                IsMultibranch = True
            End If
        End If
        If StaffRoleID = 1 Then
            If ProductLevelID = -99 Then
                'Get all inventory locations
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 AND ProductLevelID >= 1 " & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -1 Then
                ' The synthetic row has ID 0 and order -1, so it sorts ahead of real shops, which
                ' all have order values from the table. Its MasterShop and MasterShopLink are 0,
                ' so group filtering treats it as an individual shop.
                sqlstr = "SELECT 0 As ProductLevelID, '' As ProductLevelCode,'-- All Shops --' As ProductLevelName, -1 As ProductLevelOrder, 0 As MasterShop, 0 As MasterShopLink " &
                        "UNION SELECT ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,MasterShop,MasterShopLink FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID >= 1 " & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -999 Then
                If IsMultibranch = True Then
                    If TotalShopNum = 1 Then
                        ' With only one shop counted, master shops are kept for role 1 even in
                        ' multi-branch mode.
                        sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
                    Else
                        sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND MasterShop=0 ORDER BY ProductLevelOrder,ProductLevelCode"
                    End If
                Else
                    sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelCode"
                End If
            Else
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID >= 1 " & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        Else
            If ProductLevelID = -99 Then
                'Get all inventory locations
                sqlstr = "SELECT * FROM ProductLevel a, StaffRoleAccessInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1 AND a.ProductLevelID >= 1 AND b.StaffRoleID=" & StaffRoleID.ToString & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -1 Then
                ' Unlike role 1, non-admin roles also need ShowInReport=1 here and under -999.
                sqlstr = "SELECT 0 As ProductLevelID, '' As ProductLevelCode,'-- All Shops --' As ProductLevelName, -1 As ProductLevelOrder, 0 As MasterShop, 0 As MasterShopLink " &
                        "UNION SELECT a.ProductLevelID,a.ProductLevelCode,a.ProductLevelName,ProductLevelOrder,a.MasterShop,a.MasterShopLink FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ShowInReport=1 AND a.ProductLevelID >= 1 AND b.StaffRoleID=" & StaffRoleID.ToString & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -999 Then
                If IsMultibranch = True Then
                    sqlstr = "SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ShowInReport=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
                Else
                    sqlstr = "SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ShowInReport=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
                End If
            Else
                sqlstr = "SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ProductLevelID >= 1 AND b.StaffRoleID=" & StaffRoleID.ToString & IsMasterQueryStr & " ORDER BY ProductLevelOrder,ProductLevelName"
            End If

        End If

        dtResult = objDB.List(sqlstr, objCnn)

        ' The argument is a comma-separated list of numbers. 0 asks for individual shops, a
        ' positive number names a shop whose group is wanted, and any negative number stops all
        ' filtering. Entries that are not numbers are ignored.
        If onlyShopInGroupOfMasterShopID <> "" Then
            CheckShopArray = Split(onlyShopInGroupOfMasterShopID, ",")
            blnHasMasterShop = False
            blnHasIndivdualShop = False
            strSelectedMasterShopID = ""

            For k = 0 To CheckShopArray.Length - 1
                If IsNumeric(CheckShopArray(k)) Then
                    i = CInt(CheckShopArray(k))
                    If i = 0 Then
                        blnHasIndivdualShop = True
                    ElseIf i > 0 Then
                        strSelectedMasterShopID = strSelectedMasterShopID & CheckShopArray(k) & ", "
                    Else
                        blnHasMasterShop = True
                        ' Once a negative entry is found, the loop stops and filtering is skipped,
                        ' so dtResult comes back as queried, without a SelectedShop column.
                        Exit For
                    End If
                End If
            Next

            If blnHasMasterShop = False Then
                ' SelectedShop is a work column. Every row starts at 0, the rules below set it to
                ' 1, and rows still at 0 are removed at the end.
                dtResult.Columns.Add("SelectedShop", Type.GetType("System.Int32"))

                For i = 0 To dtResult.Rows.Count - 1
                    dtResult.Rows(i)("SelectedShop") = 0
                Next

                If blnHasIndivdualShop = True Then
                    Dim drArrProductLevel As DataRow()
                    ' Rows whose MasterShopLink and MasterShop are both 0 count as individual
                    ' shops. This includes the synthetic "All Shops" row.
                    drArrProductLevel = dtResult.Select("MasterShopLink = 0 AND MasterShop = 0")
                    For i = 0 To drArrProductLevel.Length - 1
                        drArrProductLevel(i)("SelectedShop") = 1
                    Next
                End If

                If strSelectedMasterShopID <> "" Then
                    Dim drArrProductLevel As DataRow()
                    ' Mid drops the trailing ", " from the list, so "12, 15, " becomes "12, 15"
                    ' for the IN clause.
                    sqlstr = "Select MasterShop From ProductLevel Where ProductLevelID IN (" & Mid(strSelectedMasterShopID, 1, Len(strSelectedMasterShopID) - 2) & ") "
                    dtTempData = objDB.List(sqlstr, objCnn)
                    strSelectedMasterShopID = ""
                    For i = 0 To dtTempData.Rows.Count - 1
                        ' A shop's nonzero MasterShop value is what other rows hold in
                        ' MasterShopLink. Shops with MasterShop 0 add nothing, so naming only
                        ' those marks no rows.
                        If dtTempData.Rows(i)("MasterShop") <> 0 Then
                            strSelectedMasterShopID = strSelectedMasterShopID & dtTempData.Rows(i)("MasterShop") & ", "
                        End If
                    Next
                    If strSelectedMasterShopID <> "" Then
                        drArrProductLevel = dtResult.Select("MasterShopLink IN (" & Mid(strSelectedMasterShopID, 1, Len(strSelectedMasterShopID) - 2) & ") ")
                        For i = 0 To drArrProductLevel.Length - 1
                            drArrProductLevel(i)("SelectedShop") = 1
                        Next
                    End If
                End If

                For i = 0 To dtResult.Rows.Count - 1
                    ' Removing rows makes the table shorter, but the loop's upper bound was fixed
                    ' at the start. This guard stops the loop once the index reaches the new row
                    ' count.
                    If i = dtResult.Rows.Count Then
                        Exit For
                    End If
                    If dtResult.Rows(i)("SelectedShop") <> 1 Then
                        dtResult.Rows.RemoveAt(i)
                        ' Stepping i back means the row that moved into the removed slot is
                        ' checked on the next pass. Without it, the row after each removed row
                        ' would be skipped.
                        i = i - 1
                    End If
                Next

            End If
        End If

        Return dtResult
    End Function

    Public Function MaterialDocUnit(ByVal SettingGroupID As Integer, ByVal DocumentTypeID As Integer, ByVal MaterialID As Integer, ByVal SelectUnitLargeID As Integer,
                                    ByVal UnitSmallID As Integer, ByVal IsDefault As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlstr, FilterQuery As String

        FilterQuery = ""
        ' A negative IsDefault leaves out the IsDefault filter, so default and non-default rows
        ' both come back. 0 or a positive value matches exactly.
        If IsDefault >= 0 Then FilterQuery = FilterQuery & " AND IsDefault=" & IsDefault.ToString

        ' All five IDs must match exactly. No wildcard value is handled, so 0 only matches rows
        ' stored with 0.
        sqlstr = "select * from materialdocumenttypeunitsetting where SettingGroupID=" & SettingGroupID.ToString & " AND DocumentTypeID=" & DocumentTypeID.ToString & " AND MaterialID=" & MaterialID.ToString & " AND " &
                    "SelectUnitLargeID=" & SelectUnitLargeID.ToString & " AND UnitSmallID=" & UnitSmallID.ToString & FilterQuery

        Return objDB.List(sqlstr, objCnn)
    End Function
End Class
