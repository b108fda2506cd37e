Imports System
Imports System.Web.HtmlControls
Imports System.Math
Imports System.String
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Partial Public Class SynData

    ''' <summary>
    ''' Returns an empty table when no product level has the ID SourceShopID. Otherwise it returns,
    ''' per active unexpired promotion price group, counts of this level's products taken from two
    ''' sources. One is the group's promotionproducts rows. The other is the level's products that
    ''' have no PromotionDiscount row for the group. The timestamp is spliced in unquoted, as
    ''' DateTimeUtil.CurrentDateTime returns it.
    ''' </summary>
    Public Function ShopPromotionList(ByVal SourceShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStatus As String
        Dim t As DataTable
        Dim rd As DataTable
        Dim i As Integer
        Dim currentDatetime As String
        currentDatetime = DateTimeUtil.CurrentDateTime()

        sqlStatus = "select * from productlevel where productlevelid=" & SourceShopID.ToString
        rd = objDB.List(sqlStatus, objCnn)

        If rd.Rows.Count > 0 Then
            ' AmountType 100 groups are excluded here, so they also never reach the second half of
            ' the final UNION. The first half has no such filter.
            sqlStatus = "select * from PromotionPriceGroup a where a.Activated=1 AND a.AmountType<>100 " & _
                        " AND (PriceToDate is NULL OR PriceToDate >= " & currentDatetime & ") "
            t = objDB.List(sqlStatus, objCnn)

            ' MySQL temporary tables belong to the session, so every step below must run on the
            ' same objCnn. Dropping first lets a repeated call on one connection recreate the
            ' table.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromoProducts", objCnn)
            objDB.sqlExecute("create temporary table DummyPromoProducts (PriceGroupID int,ProductID int)", objCnn)

            ' Each qualifying group is paired with every non-deleted product of the level. For
            ' example, 3 groups and 40 products give 120 rows.
            For i = 0 To t.Rows.Count - 1
                sqlStatus = " select " & t.Rows(i).Item("PriceGroupID").ToString & " AS PriceGroupID, ProductID from Products p, ProductDept pd, productgroup pg" & _
                            " where  p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID" & _
                            " AND p.Deleted=0 AND pg.ProductLevelID=" & rd.Rows(0).Item("ProductLevelID").ToString

                objDB.sqlExecute("insert into DummyPromoProducts " & sqlStatus, objCnn)
            Next

            ' The index is added after the bulk inserts and before the anti-join below, which
            ' looks up rows by group and product.
            objDB.sqlExecute("ALTER TABLE DummyPromoProducts ADD INDEX PriceGroupIDIndex(PriceGroupID,ProductID)", objCnn)


            ' The left join with "b.productid is NULL" keeps only the group and product pairs that
            ' have no PromotionDiscount row.
            sqlStatus = " select a.PriceGroupID,a.ProductID from DummyPromoProducts a left outer join PromotionDiscount b" & _
                        " ON a.PriceGroupID=b.PriceGroupID AND a.ProductID=b.ProductID where b.productid is NULL"
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPromoProducts1", objCnn)
            objDB.sqlExecute("create temporary table DummyPromoProducts1 (PriceGroupID int,ProductID int)", objCnn)
            objDB.sqlExecute("insert into DummyPromoProducts1 " & sqlStatus, objCnn)


            ' UNION drops exact duplicate rows. When both halves give the same count for the same
            ' group and level, only one row comes back. Different counts give two rows for that
            ' group.
            sqlStatus = "select count(*) AS TotalNum,a.PriceGroupID,a.PromotionPriceName,pg.ProductLevelID " & _
                        " from PromotionPriceGroup a, promotionproducts b, Products p, ProductDept pd, productgroup pg " & _
                        " where a.PriceGroupID=b.PriceGroupID AND b.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID " & _
                        " AND pd.ProductGroupID=pg.ProductGroupID AND a.Activated=1 " & _
                        " AND (PriceToDate is NULL OR PriceToDate >= " & currentDatetime & ") " & _
                        " AND pg.ProductLevelID=" & rd.Rows(0).Item("ProductLevelID").ToString & _
                        " group by a.PriceGroupID,a.PromotionPriceName,pg.ProductLevelID " & _
                        " UNION select count(*) AS TotalNum,a.PriceGroupID,a.PromotionPriceName,pg.ProductLevelID " & _
                        " from PromotionPriceGroup a, DummyPromoProducts1 b, Products p, ProductDept pd, productgroup pg " & _
                        " where a.PriceGroupID=b.PriceGroupID AND b.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID " & _
                        " AND pd.ProductGroupID=pg.ProductGroupID AND a.Activated=1 " & _
                        " AND (PriceToDate is NULL OR PriceToDate >= " & currentDatetime & ") " & _
                        " AND pg.ProductLevelID=" & rd.Rows(0).Item("ProductLevelID").ToString & _
                        " group by a.PriceGroupID,a.PromotionPriceName,pg.ProductLevelID "

            Return objDB.List(sqlStatus, objCnn)
        Else
            Return rd
        End If
    End Function
    ''' <summary>
    ''' The result depends on TypeID. With TypeID 4, it lists either groups or departments as ID and
    ''' name pairs for picking. Otherwise it lists full product rows. Either way, the optional
    ''' filters built below narrow the result.
    ''' </summary>
    Public Function GetExportProduct( _
                                ByVal TypeID As Integer, _
                                ByVal TypeGroup As Integer, _
                                ByVal ProductLevelID As Integer, _
                                ByVal ProductGroupID As Integer, _
                                ByVal ProductDeptID As Integer, _
                                ByVal ProductID As Integer, _
                                ByVal ProductCode As String, _
                                ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlWhere As String
        Dim sqlStatus As String
        Dim pdt As String
        Dim pld As String
        sqlWhere = ""

        ' A value of zero or below adds no filter. The conditions are appended in a fixed order:
        ' group, department, product, level, then code. For example, level 3, department 15 and
        ' code " A1 " give " AND c.ProductDeptID=15 AND a.ProductLevelID=3 AND
        ' d.ProductCode='A1'".
        If ProductGroupID > 0 And IsNumeric(ProductGroupID) Then
            sqlWhere = sqlWhere & " AND b.ProductGroupID=" & ProductGroupID.ToString
        End If


        If ProductDeptID > 0 And IsNumeric(ProductDeptID) Then
            sqlWhere = sqlWhere & " AND c.ProductDeptID=" & ProductDeptID.ToString
        End If


        If ProductID > 0 And IsNumeric(ProductID) Then
            sqlWhere = sqlWhere & " AND d.ProductID=" & ProductID.ToString
        End If


        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            sqlWhere = sqlWhere & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        If Strings.Trim(ProductCode) <> "" Then
            sqlWhere = sqlWhere & " AND d.ProductCode='" & MySqlHelper.EscapeString(Strings.Trim(ProductCode)) & "'"
        End If

        ' When level, group and department are all negative, "0=1" is added, so the query returns
        ' no rows.
        If ProductLevelID < 0 And ProductGroupID < 0 And ProductDeptID < 0 Then
            sqlWhere = sqlWhere & " AND 0=1"
        End If

        ' In both branches the WHERE tests such as b.Deleted=0 fail on NULL, so levels without a
        ' group are dropped despite the LEFT OUTER JOIN.
        If TypeID = 4 Then

            If TypeGroup = 1 Then
                pdt = " b.ProductGroupName"
                ' Groups are returned under the column names ProductID and ProductName, with their
                ' names prefixed "PG:".
                pld = " b.ProductGroupID As ProductID,CONCAT('PG:',b.ProductGroupName) AS ProductName"

                sqlStatus = "SELECT " & pld & _
                                " FROM ProductLevel a" & _
                                " LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID" & _
                                " WHERE a.Deleted=0 AND b.Deleted=0 " & _
                                sqlWhere & _
                                " Order By " & pdt
            Else
                pdt = " c.ProductDeptName"
                ' Department IDs are offset by 9000000 so they sit apart from group IDs in the
                ' same ProductID column. For example, department 15 becomes 9000015 with the name
                ' "PD:" followed by its name.
                pld = " c.ProductDeptID+9000000 As ProductID,CONCAT('PD:',c.ProductDeptName) AS ProductName"
                sqlStatus = "SELECT " & pld & _
                                " FROM ProductLevel a" & _
                                " LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID" & _
                                " left outer join Productdept c on b.productgroupid=c.productgroupid" & _
                                " WHERE a.Deleted=0 AND b.Deleted=0 and c.deleted=0 " & _
                                sqlWhere & _
                                " Order By " & pdt
            End If

        Else
            ' CodeOrder gives the product code as a number for callers, but the rows themselves
            ' are sorted by product name.
            sqlStatus = "SELECT CAST(ProductCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.* FROM ProductLevel a" & _
                                " LEFT OUTER JOIN ProductGroup b ON a.ProductLevelID=b.ProductLevelID" & _
                                " LEFT OUTER JOIN ProductDept c ON b.ProductGroupID=c.ProductGroupID" & _
                                " LEFT OUTER JOIN Products d ON c.ProductDeptID=d.ProductDeptID" & _
                                " WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & _
                                sqlWhere & _
                                " ORDER BY d.ProductName"
        End If
        Return objDB.List(sqlStatus, objCnn)
    End Function


End Class
