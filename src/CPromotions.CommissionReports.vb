Imports System.Data.SqlClient
Imports pRoMiSe.Library.Utils.DBMySQLUtil
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSe.Library.Utils
Imports pRoMiSe.Language.Library
Imports BackOfficeClass.LogMgr


Partial Public Class CPromotions

    ''' <summary>
    ''' Fills CommReports for one session from completed sales, in two passes: product commissions
    ''' are written with CommStaffType 1, and sale-level commissions for each transaction's
    ''' CommStaffID are written with CommStaffType 0. GenCommSummary later stages these rows by the
    ''' commission's own CommStaffType. Any exception returns False, and statements that already ran
    ''' are not undone here.
    ''' </summary>
    Public Function GenCommReports(ByVal SessionID As String, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, _
                                    ByVal CommMonth As Integer, ByVal CommYear As Integer, ByVal RoleIDList As String, _
                                    ByVal StaffFirstName As String, ByVal StaffLastName As String, _
                                    ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, _
                                    ByVal CommStaffType As Integer, _
                                    ByVal objCnn As MySqlConnection) As Boolean

        Try
            ' Check condition 
            Dim Condition As String = "", OutletCondition As String = ""
            ' Wrapping the list in commas lets ",0," match a 0 in any position. For example,
            ' "3,0,5" becomes ",3,0,5," and matches, while "10" becomes ",10," and does not. A 0
            ' anywhere in the list therefore means all roles, and no role filter is added.
            Dim tmp1 As String = "," & RoleIDList & ","
            If Trim(RoleIDList) <> "" AndAlso tmp1.IndexOf(",0,") = -1 Then Condition &= " AND d.StaffRoleID IN (" & ToIDList(RoleIDList) & ")"
            Dim tmp2 As String = "," & ShopIDList & ","
            ' The shop filter goes into both strings because the staging queries use
            ' OutletCondition, which refers only to alias a. Condition also filters on staff
            ' columns (alias d), so it can be used only where d is joined.
            If Trim(ShopIDList) <> "" AndAlso tmp2.IndexOf(",0,") = -1 Then
                Condition &= " AND a.ShopID IN (" & ToIDList(ShopIDList) & ")"
                OutletCondition &= " AND a.ShopID IN (" & ToIDList(ShopIDList) & ")"
            End If
            ' This is a contains match. Single quotes are doubled so the name stays inside the
            ' literal.
            If Trim(StaffFirstName) <> "" Then Condition &= " AND d.StaffFirstName LIKE '%" & Replace(StaffFirstName, "'", "''") & "%'"
            If Trim(StaffLastName) <> "" Then Condition &= " AND d.StaffLastName LIKE '%" & Replace(StaffLastName, "'", "''") & "%'"
            ' Radio1 selects month/year mode and Radio2 selects a date range; if both are True,
            ' Radio1 wins. A month or year of 0 adds nothing, so month 3 with year 0 matches March
            ' of every year.
            If Radio1 Then
                If CommMonth > 0 And IsNumeric(CommMonth) Then
                    Condition &= " AND MONTH(a.SaleDate)=" & CommMonth.ToString
                    OutletCondition &= " AND MONTH(a.SaleDate)=" & CommMonth.ToString
                End If
                If CommYear > 0 And IsNumeric(CommYear) Then
                    Condition &= " AND YEAR(a.SaleDate)=" & CommYear.ToString
                    OutletCondition &= " AND YEAR(a.SaleDate)=" & CommYear.ToString
                End If
            ElseIf Radio2 Then
                If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                    ' DateFrom and DateTo are inserted verbatim, so they must already be complete
                    ' SQL date expressions. BETWEEN includes both ends, and a filter is added only
                    ' when both are non-blank.
                    Condition &= " AND a.SaleDate BETWEEN " & DateFrom & " AND " & DateTo
                    OutletCondition &= " AND a.SaleDate BETWEEN " & DateFrom & " AND " & DateTo
                End If
            End If

            ' The escaped ID is used in every literal below. The following DELETE clears the
            ' session's earlier rows, so a rerun replaces the report rather than adding to it.
            Dim SafeSessionID As String = Replace(SessionID, "'", "''")

            ' Xóa All Comm Report 
            objDB.sqlExecute("DELETE FROM CommReports WHERE SessionID='" & SafeSessionID & "'", objCnn)

            ' Counts, for each order line, product and commission, the staff on that line who
            ' belong to a CommStaffType 1 commission that covers the product. Only transactions
            ' with ReceiptID > 0 and status 2 are counted. For example, two staff on a line who
            ' are both in commission 7 give TotalStaff 2, which later divides per-product amounts.
            Dim strSearch As String = "select a.TransactionID,a.ComputerID,b.OrderDetailID,cs.CommissionID,b.ProductID,count(*) AS TotalStaff " & _
                                  "FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c, " & _
                                  "OrderStaffDetail d, CommissionStaff cs, CommissionProducts cp, Commission z " & _
                                  "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                                  "AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & _
                                  "AND b.OrderDetailID=d.OrderDetailID AND b.TransactionID=d.TransactionID AND b.ComputerID=d.ComputerID " & _
                                  "AND d.StaffID=cs.StaffID " & _
                                  "AND b.ProductID=cp.ProductID " & _
                                  "AND cs.CommissionID=cp.CommissionID " & _
                                  "AND a.ReceiptID > 0 " & _
                                  "AND a.TransactionStatusID=2 " & _
                                  "AND cs.CommissionID=z.CommissionID " & _
                                  "AND z.CommStaffType=1 " + OutletCondition + " " + _
                                  "GROUP BY a.TransactionID,a.ComputerID,b.OrderDetailID,cs.CommissionID,b.ProductID"

            ' MySQL temporary tables belong to the connection. All statements must therefore use
            ' the same objCnn, and dropping first lets a second run on that connection start
            ' empty.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm0", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReportForComm0 " & _
                                "(TransactionID int, " & _
                                "ComputerID int, " & _
                                "OrderDetailID int, " & _
                                "CommissionID int, " & _
                                "ProductID int, " & _
                                "TotalStaff int)", objCnn)
            ' The insert has no column list, so the SELECT column order must match the CREATE
            ' order above.
            objDB.sqlExecute("insert into DummySaleReportForComm0 " & strSearch, objCnn)

            ' Expands the counts back to one row per staff member, so each staff row carries its
            ' line's TotalStaff.
            strSearch = "select b.TransactionID,b.ComputerID,b.OrderDetailID,d.StaffID,b.ProductID,e.CommissionID,TotalStaff " & _
                        "FROM OrderDetail b, OrderStaffDetail d , CommissionStaff cs, CommissionProducts cp, " & _
                        " DummySaleReportForComm0 e " & _
                        "WHERE b.OrderDetailID=d.OrderDetailID AND b.TransactionID=d.TransactionID AND b.ComputerID=d.ComputerID " & _
                        "AND d.StaffID=cs.StaffID " & _
                        "AND b.ProductID=cp.ProductID " & _
                        "AND cs.CommissionID=cp.CommissionID  " & _
                        "AND b.TransactionID=e.TransactionID AND b.ComputerID=e.ComputerID AND b.OrderDetailID=e.OrderDetailID " & _
                        "AND cp.CommissionID=e.CommissionID " & _
                        "AND b.ProductID=e.ProductID"
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReportForComm " & _
                                "(TransactionID int, " & _
                                "ComputerID int, " & _
                                "OrderDetailID int, " & _
                                "StaffID int, " & _
                                "ProductID int, " & _
                                "CommissionID int, " & _
                                "TotalStaff int)", objCnn)
            objDB.sqlExecute("insert into DummySaleReportForComm " & strSearch, objCnn)

            ' Writes one row per order line and staff member. When SalePrice is 0 and CommPrice is
            ' above 0, the commission price is used instead, with CommPriceVAT added when
            ' VATType=1; for example, CommPrice 100 plus VAT 7 gives 107. A NULL TotalStaff
            ' becomes 1. The conditions d.Deleted=0 and e.Deleted=0 are false when d or e is NULL,
            ' so lines without a staff row or role are dropped despite the outer joins.
            strSearch = "SELECT " & _
                        "f.CommissionID,pg.ProductLevelID,1," & _
                        "IF(f.TotalStaff is NULL,1,f.TotalStaff) AS TotalStaff," & _
                        "d.StaffID,d.StaffRoleID,e.StaffRoleName,d.StaffFirstName,d.StaffLastName," & _
                        "IF(c.SalePrice=0 AND g.CommPrice>0,IF(b.VATType=1,g.CommPrice+g.CommPriceVAT,g.CommPrice),c.SalePrice) AS SalePrice,b.ProductID,b.Amount," & _
                        "a.SaleDate,x.StartTime,x.DurationTime,'" & SafeSessionID & "' " & _
                        "FROM (OrderTransaction a, OrderDetail b , OrderDiscountDetail c, Products p, ProductDept pd, ProductGroup pg) " & _
                        "LEFT OUTER JOIN OrderCommissionDetail g ON c.OrderDetailID=g.OrderDetailID AND c.TransactionID=g.TransactionID AND c.ComputerID=g.ComputerID " & _
                        "LEFT OUTER JOIN OrderStaffDetail x ON b.OrderDetailID=x.OrderDetailID AND b.TransactionID=x.TransactionID AND b.ComputerID=x.ComputerID " & _
                        "LEFT OUTER JOIN Staffs d ON x.StaffID=d.StaffID " & _
                        "LEFT OUTER JOIN StaffRole e ON d.StaffRoleID=e.StaffRoleID " & _
                        "LEFT OUTER JOIN DummySaleReportForComm f ON b.TransactionID=f.TransactionID AND b.ComputerID=f.ComputerID AND b.OrderDetailID=f.OrderDetailID AND x.StaffID=f.StaffID AND b.ProductID=f.ProductID " & _
                        "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                        "AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & _
                        "AND b.ProductID=p.ProductID " & _
                        "AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID " & _
                        "AND a.ReceiptID > 0 " & _
                        "AND a.TransactionStatusID=2 " & _
                        "AND a.Deleted=0 AND b.OrderStatusID IN (1,5) AND b.Deleted=0 AND d.Deleted=0 AND e.Deleted=0 " + Condition
            ' With this column list, the literal 1 in the SELECT fills CommStaffType.
            strSearch = "INSERT INTO CommReports (CommissionID,ProductLevelID,CommStaffType,TotalStaff,StaffID,StaffRoleID,StaffRoleName,StaffFirstName,StaffLastName,SalePrice," & _
                            "ProductID,Amount,SaleDate,StartTime,DurationTime,SessionID) " & strSearch
            objDB.sqlExecute(strSearch, objCnn)

            strSearch = "select a.TransactionID,a.ComputerID,1 AS TotalStaff " & _
                        "FROM OrderTransaction a " & _
                        "WHERE a.ReceiptID > 0 " & _
                        "AND a.TransactionStatusID=2 " + OutletCondition + " " + _
                        "GROUP BY a.TransactionID,a.ComputerID"
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForSaleComm", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReportForSaleComm " & _
                                "(TransactionID int, " & _
                                "ComputerID int, " & _
                                "TotalStaff int)", objCnn)
            objDB.sqlExecute("insert into DummySaleReportForSaleComm " & strSearch, objCnn)

            ' Sums SalePrice per transaction and VAT type, leaving out ProductSetType values -1,
            ' -3, 14 and 16. This query does not check TransactionStatusID; the later join does.
            strSearch = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice " & _
                        "FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c " & _
                        "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                        "AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & _
                        "AND a.ReceiptID > 0 " & _
                        "AND b.ProductSetType NOT IN (-1,-3,14,16) " + OutletCondition + " " + _
                        "GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm1", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReportForComm1 " & _
                        "(TransactionID int, " & _
                        "ComputerID int, " & _
                        "VATType tinyint, " & _
                        "NoCustomer int ," & _
                        "TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReportForComm1 " & strSearch, objCnn)

            ' The staff member comes from the transaction's CommStaffID and is joined to every
            ' commission that staff member is in, so a line appears once per such commission. The
            ' join to f on VATType keeps only lines whose transaction and VAT type had a total
            ' above.
            strSearch = "SELECT " & _
                        "cs.CommissionID,a.ShopID,0,1,d.StaffID,d.StaffRoleID,e.StaffRoleName,d.StaffFirstName,d.StaffLastName,SalePrice,b.ProductID,b.Amount," & _
                        "a.SaleDate,b.StartTime,b.DurationTime,'" & SafeSessionID & "' " & _
                        "FROM (OrderTransaction a, OrderDetail b , OrderDiscountDetail c , DummySaleReportForComm1 f, CommissionStaff cs) LEFT OUTER JOIN OrderCommissionDetail g ON c.OrderDetailID=g.OrderDetailID AND c.TransactionID=g.TransactionID AND c.ComputerID=g.ComputerID " & _
                        "LEFT OUTER JOIN Staffs d ON a.CommStaffID=d.StaffID " & _
                        "LEFT OUTER JOIN StaffRole e ON d.StaffRoleID=e.StaffRoleID  " & _
                        "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                        "AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & _
                        "AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType " & _
                        "AND a.ReceiptID > 0 " & _
                        "AND a.TransactionStatusID=2 " & _
                        "AND a.Deleted=0 AND b.OrderStatusID IN (1,5) AND b.Deleted=0 AND d.Deleted=0 AND e.Deleted=0 AND a.CommStaffID=cs.StaffID " + Condition
            ' Here ShopID fills the ProductLevelID column, 0 fills CommStaffType, and 1 fills
            ' TotalStaff.
            strSearch = "INSERT INTO CommReports (CommissionID,ProductLevelID,CommStaffType,TotalStaff,StaffID,StaffRoleID,StaffRoleName,StaffFirstName,StaffLastName,SalePrice," & _
                            "ProductID,Amount,SaleDate,StartTime,DurationTime,SessionID) " & strSearch
            objDB.sqlExecute(strSearch, objCnn)

            ' The temporary tables are dropped so that the next call on this connection cannot see
            ' leftover staging rows.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm1", objCnn)
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm0", objCnn)
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForComm", objCnn)
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReportForSaleComm", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyFreeProductForComm", objCnn)
            ' True means every statement ran without an exception; it does not mean that any rows
            ' were written.
            Return True
        Catch ex As Exception
            ' The exception is discarded, so callers see only False.
            Return False
        End Try
    End Function

End Class
