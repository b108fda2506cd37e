Partial Public Class CPromotions
#Region "Variables Declaration"
#End Region
#Region "Reports"
    ''' <summary>
    ''' Builds HTML table rows for the products a staff member sold in SessionID that have no
    ''' commission setting in CommIDList. It adds a closing Total row and passes the summed sale
    ''' price back through TotalNoComm. CommIDList is spliced unchanged into IN (...), so it must be
    ''' a comma-separated numeric list.
    ''' </summary>
    Public Function NoCommText(ByVal CommIDList As String, ByVal SessionID As String, _
                    ByVal StaffID As String, ByVal SubTotalSale As Double, ByRef TotalNoComm As Double, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtb As DataTable = New DataTable()
        Dim sResult As String = ""
        Dim CommPIDList, NoCommProducts, tProductName As String
        Dim m As Integer
        Dim TotoalNoComm As Double = 0

        'Get Products From Commission Products
        CommPIDList = objDB.GetDBList("select * from CommReports_Temp a, commissionproducts b where a.commissionid=b.commissionid and a.productid=b.productid and a.staffid=" & StaffID.ToString & " AND b.commissionid IN (" & CommIDList & ") Order By b.ProductID", "ProductID", objCnn)
        ' The commissioned-product list is matched by staff and commission only, not by SessionID.
        ' When it is empty, "0" keeps NOT IN (0) valid and excludes nothing.
        If CommPIDList = "" Then CommPIDList = "0"
        'Sum Saleprice & Amount Per Product for NO comm Products
        NoCommProducts = "SELECT SUM(SalePrice) AS SubTotalPrice, SUM(Amount) As TotalAmount,a.ProductID,b.ProductID,b.ProductName" & _
                " FROM CommReports a LEFT OUTER JOIN Products b ON a.ProductID=b.ProductID" & _
                " WHERE  a.ProductID NOT IN (" & CommPIDList & ") AND StaffID=" & StaffID.ToString & " AND a.SessionID='" & EscapeSql(SessionID) & "' GROUP BY a.ProductID,b.ProductID,b.ProductName"

        dtb = objDB.List(NoCommProducts, objCnn)

        For m = 0 To dtb.Rows.Count - 1
            ' A NULL name means the LEFT JOIN found no Products row for that ProductID, so the
            ' sale is labelled "Out of menu products".
            If IsDBNull(dtb.Rows(m).Item("ProductName")) = False Then
                tProductName = dtb.Rows(m).Item("ProductName")
            Else
                tProductName = "Out of menu products"
            End If

            ' Format with "##,##0.00" adds thousands separators and two decimals, so 1234.5 shows
            ' as "1,234.50". The two trailing cells are fixed at 0.00 because these products earn
            ' no commission.
            sResult = sResult & "<tr><td align=""left"" class=""text"">" & tProductName & "</td>" & _
            "<td align=""right"" class=""text"">" & Format(dtb.Rows(m).Item("SubTotalPrice"), "##,##0.00") & "</td>" & _
            "<td align=""right"" class=""text"">" & Format(dtb.Rows(m).Item("TotalAmount"), "##,##0.00") & "</td>" & _
                "<td align=""right"" class=""text"">" & "0.00" & "</td>" & _
                  "<td align=""right"" class=""text"">" & "0.00" & "</td></tr>"

            ' Only SubTotalPrice is accumulated. The total row prints "-" in place of an amount
            ' total.
            TotoalNoComm = TotoalNoComm + dtb.Rows(m).Item("SubTotalPrice")
        Next

        sResult = sResult & "<tr><td align=""right"" class=""text"">" & "Total" & "</td>" & _
        "<td align=""right"" class=""text"">" & Format(TotoalNoComm, "##,##0.00") & "</td>" & _
        "<td align=""right"" class=""text"">" & "-" & "</td>" & _
            "<td align=""right"" class=""text"">" & "0.00" & "</td>" & _
              "<td align=""right"" class=""text"">" & "0.00" & "</td></tr>"

        TotalNoComm = TotoalNoComm

        Return sResult

    End Function

    ''' <summary>
    ''' Empties all four commission report work tables for every session at once. All four deletes
    ''' are committed together or rolled back together. Returns "Success" or the exception text.
    ''' </summary>
    Public Function ClearTempComm(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim ResetString1, ResetString2, ResetString3, ResetString4 As String
        Dim ObjTrans As MySql.Data.MySqlClient.MySqlTransaction

        ResetString1 = "DELETE FROM CommReports"
        ResetString2 = "DELETE FROM CommReports_Temp"
        ResetString3 = "DELETE FROM CommSummary"
        ResetString4 = "DELETE FROM CommCompensate_Temp"

        ObjTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try

            objDB.sqlExecute(ResetString1, objCnn, ObjTrans)
            objDB.sqlExecute(ResetString2, objCnn, ObjTrans)
            objDB.sqlExecute(ResetString3, objCnn, ObjTrans)
            objDB.sqlExecute(ResetString4, objCnn, ObjTrans)

            ObjTrans.Commit()

        Catch ex As Exception
            ObjTrans.Rollback()
            Return ex.ToString
        End Try
        Return "Success"

    End Function
    ''' <summary>
    ''' Returns the session's rows that have a positive shortfall, ordered by SaleDate. StaffID 0
    ''' means all staff.
    ''' </summary>
    Public Function CommCompensate(ByVal StaffID As Integer, ByVal SessionID As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sSQL As String = ""

        If StaffID <> 0 And IsNumeric(StaffID) Then
            sSQL = sSQL & " AND StaffID=" & StaffID.ToString
        End If

        Dim sSQLString As String = "SELECT * FROM CommCompensate_Temp WHERE CompensateAmount > 0 AND SessionID='" & EscapeSql(SessionID) & "'" & sSQL & " Order By SaleDate"

        Return objDB.List(sSQLString, objCnn)
    End Function
    ''' <summary>
    ''' Reads the session's CommSummary rows. A StaffID or CommissionID of 0 skips that filter.
    ''' </summary>
    Public Function CommStaffData(ByVal SessionID As String, ByVal StaffID As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sSQL As String = ""

        If StaffID <> 0 And IsNumeric(StaffID) Then
            sSQL = sSQL & " AND a.StaffID=" & StaffID.ToString
        End If

        If CommissionID <> 0 And IsNumeric(CommissionID) Then
            sSQL = sSQL & " AND a.CommissionID=" & CommissionID.ToString
        End If

        Dim sSQLString As String = "SELECT a.* FROM CommSummary a WHERE a.SessionID='" & EscapeSql(SessionID) & "'" & sSQL

        Return objDB.List(sSQLString, objCnn)
    End Function
    ''' <summary>
    ''' For each sale date, staff member and product level in the session, sums commission from
    ''' TypeID 2 commissions for staff whose MinPerDay is above 0. AmountOrPercent 1 adds
    ''' CommAmount, and otherwise CommPercent of SalePrice. Example: MinPerDay 500 with 300 fixed
    ''' plus 5% of 2000 gives 400, so CompensateAmount is 100; a total of 600 gives 0.
    ''' </summary>
    Public Function GenCommCompensate(ByVal SessionID As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim sSQL As String = ""
        Dim sInsertCompensate, sInsertSummary, sSelectNewTemp As String

        sSelectNewTemp = "SELECT a.SaleDate, a.StaffID, s.MinPerDay, " & _
        "SUM(IF(AmountOrPercent=1,CommAmount,CommPercent*SalePrice/100)) AS CommValue, " & _
        "IF(SUM(IF(AmountOrPercent=1,CommAmount,CommPercent*SalePrice/100)) >= s.MinPerDay, 0, MinPerDay - SUM(IF(AmountOrPercent=1,CommAmount,CommPercent*SalePrice/100))) AS CompensateAmount,'" & _
        EscapeSql(SessionID) & "',a.ProductLevelID" & _
        " FROM CommReports_Temp a, CommissionProducts b, Commission c, Staffs s" & _
        " WHERE a.ProductID=b.ProductID AND a.CommissionID=b.CommissionID AND b.CommissionID=c.CommissionID" & _
        " AND a.StaffID=s.StaffID AND s.MinPerDay > 0 AND c.TypeID=2 AND a.SessionID='" & EscapeSql(SessionID) & "'" & _
        " GROUP BY a.SaleDate, a.StaffID,s.MinPerDay, a.ProductLevelID"

        ' The INSERT has no column list, so CommCompensate_Temp's columns must be in the SELECT's
        ' order. Rows are only added here; ClearTempComm is what removes them.
        sInsertCompensate = "insert into CommCompensate_Temp " & sSelectNewTemp

        objDB.sqlExecute(sInsertCompensate, objCnn)

        ' Totals each staff member's shortfall into one CommSummary row, with literal zeros for
        ' the columns not computed here. This INSERT also depends on the table's column order.
        sInsertSummary = "SELECT 0,a.StaffID,b.StaffRoleID,StaffRoleName,StaffFirstName,StaffLastName,0,SUM(CompensateAmount) AS TotalCompensate,0,SessionID,ProductLevelID" & _
        " FROM CommCompensate_Temp a, Staffs b, StaffRole c" & _
        " WHERE a.StaffID=b.StaffID AND b.StaffRoleID=c.StaffRoleID AND a.SessionID='" & EscapeSql(SessionID) & "'" & _
        " GROUP BY a.StaffID,b.StaffRoleID,SessionID"

        objDB.sqlExecute("insert into CommSummary " & sInsertSummary, objCnn)

        ' Returns True whenever both statements run. A failure surfaces as an exception from
        ' sqlExecute.
        Return True
    End Function
    ''' <summary>
    ''' Lists active TypeID 2 commissions with their assigned staff and each staff member's
    ''' MinPerDay. There is one row per staff-commission pair, and StaffID 0 returns all staff.
    ''' </summary>
    Public Function ChkCommItem(ByVal StaffID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sSQL As String = ""

        If StaffID <> 0 And IsNumeric(StaffID) Then
            sSQL = sSQL & " AND c.StaffID=" & StaffID.ToString
        End If

        Dim sSQLString As String = "SELECT a.CommissionID,c.StaffID,c.MinPerDay FROM Commission a, CommissionStaff b, Staffs c WHERE " & _
        " a.Activated=1 AND a.CommissionID=b.CommissionID AND a.TypeID=2" & _
       " AND b.StaffID=c.StaffID " & sSQL

        Return objDB.List(sSQLString, objCnn)
    End Function
#End Region
#Region "Discount Promotion"
    ''' <summary>
    ''' Only types 4 and 5 select anything. Any other Type adds "AND 0=1", which returns an empty
    ''' table with the same columns.
    ''' </summary>
    Public Function GetCVPromoInfo1(ByVal Type As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim MySQL, sOrderBy As String
        Dim sSQL As String = ""

        sOrderBy = " a.VoucherTypeID"
        If Type = 4 Or Type = 5 Then
            sSQL = sSQL & " AND TypeID=" & Type.ToString
        Else
            sSQL = sSQL & " AND 0=1"
        End If

        MySQL = "select count(VoucherID) AS totalAmount, sum(Used) AS TotalUsed, a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate" & _
                " from VoucherDetail a left outer join Vouchers b on (a.VoucherTypeID = b.VoucherTypeID)" & _
                " where a.Deleted=0 AND a.ReuseCoupon=1 AND b.VoucherID=1 " & sSQL & _
                " group by a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate" & _
                " ORDER BY " & sOrderBy

        Return objDB.List(MySQL, objCnn)
    End Function
    ''' <summary>
    ''' Lists reusable voucher types that are activated, not deleted, and have no expiry or expire
    ''' on or after today. CurrentDate is spliced unquoted, so MyDateTime must supply it already
    ''' formed as an SQL literal.
    ''' </summary>
    Public Function GetCVPromoFront(ByVal Type As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim MySQL, sOrderBy, CurrentDate As String
        Dim sSQL As String = ""

        sOrderBy = " a.VoucherTypeID"
        Dim datTime As New POSMySQL.GlobalFunctions.MyDateTime
        CurrentDate = datTime.CurrentDate

        If Type = 4 Or Type = 5 Then
            sSQL = sSQL & " AND TypeID=" & Type.ToString
        Else
            sSQL = sSQL & " AND 0=1"
        End If
        MySQL = "select a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate" & _
                " from VoucherDetail a  where a.Deleted=0 AND a.Activated=1 AND (a.ExpireDate is NULL" & _
                " OR a.ExpireDate >= " & CurrentDate & ") AND a.ReuseCoupon=1 " & sSQL & _
                " group by a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate" & _
                " ORDER BY " & sOrderBy

        Return objDB.List(MySQL, objCnn)
    End Function
    ''' <summary>
    ''' Builds each button's label from its order and Type. For example, Type 1 with Discount 10 at
    ''' order 4 shows "4:Discount 10.00 %". A Type outside 1 to 6 yields a NULL DiscountName.
    ''' </summary>
    Public Function DiscountButton(ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim MySQLQuery As System.String

        MySQLQuery = "SELECT ID, CASE Type" & _
        " WHEN 1 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Discount ', FORMAT(Discount,2), ' %')" & _
        " WHEN 2 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Discount Amunt ', FORMAT(Discount,2), ' ')" & _
        " WHEN 3 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Member: ', MemberStaffCode)" & _
        " WHEN 4 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Staff: ', MemberStaffCode)" & _
        " WHEN 5 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Coupon: ', CouponTypeName)" & _
        " WHEN 6 THEN CONCAT(CAST(ButtonOrder AS CHAR),':Voucher: ', CouponTypeName)" & _
        " END AS DiscountName" & _
        " FROM discountbutton WHERE deleted=0 ORDER BY ButtonOrder"

        Return objDB.List(MySQLQuery, objCnn)
    End Function
    ''' <summary>
    ''' Removes the row outright, unlike DelPromotionGroup, which only flags it. Order numbers are
    ''' not renumbered, so ReOrderingButton can close the gap. Always returns True.
    ''' </summary>
    Public Function DelDiscountButton(ByVal DelID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim MySQL As String

        MySQL = "DELETE FROM DiscountButton WHERE ID=" & DelID.ToString

        objDB.sqlExecute(MySQL, objCnn)
        Return True
    End Function
    ''' <summary>
    ''' The new ID is MAX(ID)+1 and the new ButtonOrder is MAX(ButtonOrder)+2. This puts the button
    ''' last in the step-of-2 numbering that OrderingButton and ReOrderingButton keep. An empty
    ''' table gives ID 1 and order 2. A Type outside 1 to 6 inserts nothing and returns "No Data".
    ''' </summary>
    Public Function AddDiscountButton(ByVal TypeID As Integer, ByVal ItemValue As String, ByVal ItemText As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim MySQLQuery, MySQLCmd As String
        Dim dtb1, dtb2 As DataTable
        Dim MaxID, TotalNewOrder As Integer

        MySQLQuery = "SELECT MAX(ID) AS MaxID FROM DiscountButton"
        dtb1 = objDB.List(MySQLQuery, objCnn)

        If IsDBNull(dtb1.Rows(0).Item("MaxID")) Then
            MaxID = 1
        Else
            If dtb1.Rows(0).Item("MaxID") > 0 Then
                MaxID = dtb1.Rows(0).Item("MaxID") + 1
            Else
                MaxID = 1
            End If
        End If

        MySQLQuery = "SELECT MAX(ButtonOrder) AS MaxOrder FROM DiscountButton"
        dtb2 = objDB.List(MySQLQuery, objCnn)

        If IsDBNull(dtb2.Rows(0).Item("MaxOrder")) Then
            TotalNewOrder = 2
        Else
            If dtb2.Rows(0).Item("MaxOrder") > 0 Then
                TotalNewOrder = dtb2.Rows(0).Item("MaxOrder") + 2
            Else
                TotalNewOrder = 2
            End If
        End If

        If TypeID = 3 Then
            ' The duplicate check is on MemberStaffCode regardless of Type. A code already used
            ' for a member button also blocks a staff button, and the reverse.
            MySQLQuery = "SELECT * From DiscountButton WHERE MemberStaffCode='" & EscapeSql(ItemValue) & "'"
            dtb1 = objDB.List(MySQLQuery, objCnn)

            If dtb1.Rows.Count = 0 Then
                MySQLCmd = "INSERT INTO DiscountButton (ID,Type,MemberStaffCode,ButtonOrder) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & EscapeSql(ItemValue) & "'," & TotalNewOrder.ToString & ")"
                objDB.sqlExecute(MySQLCmd, objCnn)

                Return "Success"
            Else
                Return "Selected member promotion already exists"
            End If
        ElseIf TypeID = 4 Then
            MySQLQuery = "SELECT * From DiscountButton WHERE MemberStaffCode='" & EscapeSql(ItemValue) & "'"
            dtb1 = objDB.List(MySQLQuery, objCnn)

            If dtb1.Rows.Count = 0 Then
                MySQLCmd = "INSERT INTO DiscountButton (ID,Type,MemberStaffCode,ButtonOrder) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & EscapeSql(ItemValue) & "'," & TotalNewOrder.ToString & ")"
                objDB.sqlExecute(MySQLCmd, objCnn)

                Return "Success"
            Else
                Return "Selected staff promotion already exists"
            End If
        ElseIf TypeID = 5 Then
            ' Coupon and voucher buttons share this CouponTypeName check. A name used for one type
            ' is rejected for the other.
            MySQLQuery = "SELECT * From DiscountButton WHERE CouponTypeName='" & EscapeSql(ItemValue) & "'"
            dtb1 = objDB.List(MySQLQuery, objCnn)

            If dtb1.Rows.Count = 0 Then
                MySQLCmd = "INSERT INTO DiscountButton (ID,Type,CouponTypeName,CouponHeader,ButtonOrder) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & EscapeSql(ItemValue) & "','" & EscapeSql(ItemText) & "'," & TotalNewOrder.ToString & ")"
                objDB.sqlExecute(MySQLCmd, objCnn)

                Return "Success"
            Else
                Return "Selected coupon promotion already exists"
            End If
        ElseIf TypeID = 6 Then
            MySQLQuery = "SELECT * From DiscountButton WHERE CouponTypeName='" & EscapeSql(ItemValue) & "'"
            dtb1 = objDB.List(MySQLQuery, objCnn)

            If dtb1.Rows.Count = 0 Then
                MySQLCmd = "INSERT INTO DiscountButton (ID,Type,CouponTypeName,CouponHeader,ButtonOrder) values (" & MaxID.ToString & "," & TypeID.ToString & ",'" & EscapeSql(ItemValue) & "','" & EscapeSql(ItemText) & "'," & TotalNewOrder.ToString & ")"
                objDB.sqlExecute(MySQLCmd, objCnn)

                Return "Success"
            Else
                Return "Selected voucher promotion already exists"
            End If
        ElseIf TypeID = 1 Or TypeID = 2 Then
            MySQLQuery = "SELECT * From DiscountButton WHERE CouponHeader='" & EscapeSql(ItemValue) & "'"
            dtb1 = objDB.List(MySQLQuery, objCnn)

            ' ItemValue is spliced unquoted only after IsNumeric passes. A percent (Type 1) must
            ' be above 0 and at most 100, so "0" and "150" are rejected. An amount (Type 2)
            ' accepts any numeric value.
            If IsNumeric(ItemValue) = True Then
                If TypeID = 1 And (ItemValue > 100 Or ItemValue <= 0) Then
                    Return "Percent discount value must be the number between 0 and 100"
                Else
                    MySQLCmd = "INSERT INTO DiscountButton (ID,Type,Discount,ButtonOrder) values (" & MaxID.ToString & "," & TypeID.ToString & "," & ItemValue & "," & TotalNewOrder.ToString & ")"
                    objDB.sqlExecute(MySQLCmd, objCnn)

                    Return "Success"
                End If
            Else
                Return "Discount value must be numeric number"
            End If
        End If

        Return "No Data"
    End Function
    ''' <summary>
    ''' Moves one DiscountButton and then renumbers every button 2, 4, 6, and so on. Because orders
    ''' are spaced by 2, Up subtracts 3: a button at 6 becomes 3, which falls between 2 and 4, so it
    ''' ends up second. Down adds 3 the same way. A numeric ItemAction sets the order directly. Any
    ''' other table name does nothing, and the result is always True.
    ''' </summary>
    Public Function OrderingButton(ByVal TableName As String, ByVal IDValue As Integer, ByVal ItemAction As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim MySQL As String
        Dim dtb, dtb2, dtb3 As DataTable
        Dim NewOrder, j As Integer
        Dim FieldString, FieldID As String

        If TableName = "DiscountButton" Then
            FieldString = "ButtonOrder"
            FieldID = "ID"
        Else
            FieldString = ""
            FieldID = ""
        End If

        If FieldString <> "" And FieldID <> "" Then
            ' The ID must exist, since Rows(0) is read without a count check. Only
            ' "DiscountButton" can reach this point, so no caller-supplied table name enters the
            ' SQL.
            dtb = objDB.List("SELECT " & FieldString & " FROM " & TableName & " WHERE " & FieldID & "=" & IDValue.ToString, objCnn)
            dtb2 = objDB.List("SELECT MAX(" & FieldString & ") AS MaxOrder FROM " & TableName, objCnn)

            If ItemAction = "Up" Then
                NewOrder = dtb.Rows(0).Item(FieldString) - 3
            ElseIf ItemAction = "Down" Then
                NewOrder = dtb.Rows(0).Item(FieldString) + 3
            Else
                If IsNumeric(ItemAction) Then
                    NewOrder = CInt(ItemAction)
                Else
                    NewOrder = CInt(dtb.Rows(0).Item(FieldString))
                End If
            End If

            If NewOrder <> -1 Or NewOrder < dtb2.Rows(0).Item("MaxOrder") + 3 Then
                MySQL = "UPDATE " & TableName & " SET " & FieldString & "=" & NewOrder.ToString & " WHERE " & FieldID & "=" & IDValue.ToString
                objDB.sqlExecute(MySQL, objCnn)

                dtb3 = objDB.List("SELECT " & FieldString & "," & FieldID & " FROM " & TableName & " Order By " & FieldString, objCnn)

                ' Renumbering by 2 in the current order leaves a one-step gap between neighbours,
                ' so the next ±3 move lands strictly between two buttons.
                j = 2
                For i As Integer = 0 To dtb3.Rows.Count - 1
                    MySQL = "UPDATE " & TableName & " SET " & FieldString & "=" & j.ToString & " WHERE " & FieldID & "=" & dtb3.Rows(i).Item(FieldID).ToString
                    objDB.sqlExecute(MySQL, objCnn)
                    j = j + 2
                Next
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Renumbers buttons 2, 4, 6, and so on, keeping their current order. After the button at 4 is
    ''' deleted from 2, 4, 6, the rest become 2 and 4.
    ''' </summary>
    Public Function ReOrderingButton(ByVal TableName As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim MySQL, FieldString, FieldID As String
        Dim dtb3 As DataTable
        Dim j As Integer

        If TableName = "DiscountButton" Then
            FieldString = "ButtonOrder"
            FieldID = "ID"
        Else
            FieldString = ""
            FieldID = ""
        End If

        If FieldString <> "" And FieldID <> "" Then
            dtb3 = objDB.List("SELECT " & FieldString & "," & FieldID & " FROM " & TableName & " Order By " & FieldString, objCnn)

            j = 2
            For i As Integer = 0 To dtb3.Rows.Count - 1
                MySQL = "UPDATE " & TableName & " SET " & FieldString & "=" & j.ToString & " WHERE " & FieldID & "=" & dtb3.Rows(i).Item(FieldID).ToString
                objDB.sqlExecute(MySQL, objCnn)
                j = j + 2
            Next
        End If

        Return True
    End Function

#End Region
#Region "Reports"
    ''' <summary>
    ''' Lists sold order lines of closed transactions (status 2) in order statuses 1, 3 or 5, with
    ''' sale price, staff, product, member and document type. Radio1 filters by month and year, and
    ''' Radio2 by a date range passed as ready SQL literals. Neither radio means no date filter.
    ''' DisplayAll False keeps only the listed product set types.
    ''' </summary>
    Public Function ServiceReports(ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal Radio3 As Boolean, ByVal Radio4 As Boolean, ByVal DisplayAll As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sSQLString, Datekey, shopcode As String
        Dim sSQL As String = ""
        Dim objpre As New CPreferences
        Dim dtb As DataTable
        Dim i, j As Integer

        dtb = objpre.PropertyInfo(1, objCnn)
        Dim emptyStr As String = ""
        ' When property 1 has ImportDataToCopyTable set to 1, the query reads that shop's copy
        ' tables, whose names end in a four-digit zero-padded shop ID.
        If dtb.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            ' Pads the ID to four digits. For shop 12, Len is 2, so two zeros are added, giving
            ' "ordertransaction0012". An ID of four or more digits gets no padding.
            For j = 1 To 4 - Len(ShopID.ToString)
                emptyStr = emptyStr & "0"
            Next

            shopcode = emptyStr & ShopID.ToString
        Else
            shopcode = ""
        End If

        'Build Shop Condition
        If ShopID > 0 Then
            sSQL = sSQL & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        'Build Member Condition
        If Trim(MemberFirstName) <> "" Then
            sSQL = sSQL & " AND e.MemberFirstName LIKE '%" & EscapeSql(MemberFirstName) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            sSQL = sSQL & " AND e.MemberLastName LIKE '%" & EscapeSql(MemberLastName) & "%'"
        End If

        If DisplayAll = False Then
            sSQL = sSQL & " AND b.ProductSetType IN (3,-1,-3,-4,-13,9) "
        End If

        'Build Date Condition
        If Radio1 = True Then   'Month/Year
            If selMonth > 0 And IsNumeric(selMonth) Then
                sSQL = sSQL & " AND MONTH(a.SaleDate)=" & selMonth.ToString
            End If

            If selYear > 0 And IsNumeric(selYear) Then
                sSQL = sSQL & " AND YEAR(a.SaleDate)=" & selYear.ToString
            End If

        ElseIf Radio2 = True Then   'Date From - Date To
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                sSQL = sSQL & " AND a.SaleDate BETWEEN " & DateFrom & " AND " & DateTo
            End If
        End If

        Datekey = ""
        Datekey = "a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ' A product missing from Products shows as "**" plus OtherFoodName. MemberDiscountID 0
        ' shows "**" plus TransactionName. Because dt.LangID is tested in the WHERE clause, lines
        ' without a matching DocumentType row are left out.
        sSQLString = "select a.TransactionID,a.ComputerID,b.OrderDetailID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,DocumentTypeHeader,a.SaleDate,f.SalePrice,c.StaffID,c.StaffFirstName,c.StaffLastName,b.ProductID, " &
            "IF(d.ProductName is NULL, CONCAT(""**"",b.OtherFoodName),d.ProductName) AS ProductName," &
            "b.Amount,b.StartTime,b.DurationTime,b.OrderStatusID, IF(a.MemberDiscountID = 0, CONCAT(""**"",a.TransactionName), CONCAT( e.MemberFirstName, "" "", e.MemberLastName)) AS MemberFullName, a.MemberDiscountID" &
            " from (ordertransaction" & shopcode & " a, orderdetail" & shopcode & " b, orderdiscountdetail" & shopcode & " f)" &
            " left outer join staffs c on b.StaffID=c.StaffID" &
            " left outer join products d ON b.ProductID = d.ProductID" &
            " left outer join Members e ON a.MemberDiscountID=e.MemberID" &
            " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID" &
            " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=f.TransactionID AND b.ComputerID=f.ComputerID AND b.OrderDetailID=f.OrderDetailID AND a.TransactionStatusID=2 AND b.OrderStatusID IN (1,3,5) AND dt.LangID=" & LangID.ToString & sSQL & " order by a.SaleDate," & Datekey

        Return objDB.List(sSQLString, objCnn)
    End Function
#End Region
#Region "Promotion Price Group"
    ''' <summary>
    ''' Lists non-deleted promotion groups with the number of non-deleted PromotionPriceGroup rows
    ''' in each. Groups with none get 0 through the IF on NULL. DummyPromotionGroup is a regular
    ''' table visible to every connection, and it is dropped before and after use. Group 0 shows a
    ''' fixed placeholder name.
    ''' </summary>
    Public Function PromotionGroup(ByVal PromotionGroupID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sSQL, sSQLString As String
        Dim dtb As DataTable
        Dim dumstr As String = ""

        If PromotionGroupID > 0 Then
            sSQL = sSQL & " AND a.PromotionGroupID=" & PromotionGroupID.ToString
            dumstr = dumstr & " AND PromotionGroupID=" & PromotionGroupID.ToString
        End If

        sSQLString = "select PromotionGroupID,count(*) as totalRecord" & _
        " from PromotionPriceGroup where Deleted=0 " & dumstr & " group by PromotionGroupID"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionGroup", objCnn)
        objDB.sqlExecute("create table DummyPromotionGroup (PromotionGroupID int, totalRecord int)", objCnn)
        objDB.sqlExecute("insert into DummyPromotionGroup " & sSQLString, objCnn)

        sSQLString = "select a.PromotionGroupID,IF(a.PromotionGroupID = 0,'--- Please Select Promotion Group ---',PromotionGroupName) AS PromotionGroupName,IF(b.totalRecord is NULL,0,b.totalRecord) AS totalRecord" & _
        " from PromotionGroup a left outer join DummyPromotionGroup b ON a.PromotionGroupID=b.PromotionGroupID" & _
        " where a.Deleted=0 " & sSQL & " order by PromotionGroupID"

        dtb = objDB.List(sSQLString, objCnn)

        'Drop temporary table
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionGroup", objCnn)

        Return dtb
    End Function
    ''' <summary>
    ''' A blank name changes nothing yet still returns "Success", and every path returns "Success".
    ''' A new group gets MAX(PromotionGroupID)+1, so a highest ID of 5 gives 6. An empty table
    ''' returns NULL MaxID, which fails IsNumeric and gives 1.
    ''' </summary>
    Public Function AddUpdatePromotionGroup(ByVal PromotionGroupID As Integer, ByVal PromotionGroupName As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim sSQL As String = ""
        If Trim(PromotionGroupName) <> "" Then
            If PromotionGroupID = 0 Then
                Dim dtb As DataTable
                Dim maxID As Integer
                dtb = objDB.List("select Max(PromotionGroupID) AS MaxID from PromotionGroup", objCnn)
                If IsNumeric(dtb.Rows(0).Item("MaxID")) Then
                    maxID = dtb.Rows(0).Item("MaxID") + 1
                Else
                    maxID = 1
                End If
                objDB.sqlExecute("insert into PromotionGroup (PromotionGroupID,PromotionGroupName) values (" & maxID.ToString & ",'" & EscapeSql(PromotionGroupName) & "')", objCnn)
            Else
                objDB.sqlExecute("update PromotionGroup set PromotionGroupName='" & EscapeSql(PromotionGroupName) & "' where PromotionGroupID=" & PromotionGroupID.ToString, objCnn)
            End If
        End If

        Return "Success"
    End Function
    ''' <summary>
    ''' Only sets Deleted=1, so the row stays in the table but is hidden by queries that filter
    ''' Deleted=0. Always returns True.
    ''' </summary>
    Public Function DelPromotionGroup(ByVal PromotionGroupID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim sCmd As String = ""

        sCmd = "update PromotionGroup set Deleted=1 where PromotionGroupID= " & PromotionGroupID.ToString
        objDB.sqlExecute(sCmd, objCnn)

        Return True

    End Function
#End Region

    ''' <summary>
    ''' Returns an empty string for Nothing, so callers' quoted literals become ''. The escaped
    ''' output is meant to sit inside single quotes and does nothing for values spliced unquoted.
    ''' </summary>
    Private Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

End Class
