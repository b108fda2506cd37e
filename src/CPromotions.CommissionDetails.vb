' Turns sale rows staged in CommReports_Temp for one report session into commission report output
' for the CPromotions class. CommDetailText works out one staff member's commission under one
' scheme and returns HTML table rows. It has four calculation types: flat percent, per-item,
' tiered levels and branch-target bonuses. CommLevelDetails and CommItemDetails return DataTables
' of summed quantities and prices per product for listing. CommDetailText and CommItemDetails each
' drop and rebuild the temporary table CommItem_Temp, so they must run on the connection that can
' see the staged session rows. Every query goes through objDB as SQL text with its filter values
' concatenated in.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Web

Partial Public Class CPromotions

#Region "Commission"

    ''' <summary>
    ''' Returns a fragment of &lt;tr&gt; rows only, with no enclosing table, whose cell count
    ''' depends on TypeID (1 to 4); any other TypeID returns an empty string. BasedOn = 1 makes the
    ''' session-wide total of the commission drive TotalAmount, otherwise the caller's SubTotalSale
    ''' is used. CommMonth and CommYear are only read by TypeID 4.
    ''' </summary>
    Public Function CommDetailText(ByVal SessionID As String, ByVal TypeID As Integer, ByVal CommissionID As Integer, ByVal StaffID As String, ByVal SubTotalSale As Double, ByVal StaffPercent As Double, ByVal UnitText As String, ByVal BasedOn As Integer, ByVal CommMonth As Integer, ByVal CommYear As Integer, ByVal objCnn As MySqlConnection) As String
        Dim CommDetailTextValue As String = ""
        Dim objRsList, objRsItemList As New DataTable
        Dim objRsList2, objRsList3 As DataTable
        Dim StaffCommPercent As Double
        Dim CheckMax, SelectedAmount, TotalAmount As Double
        Dim SQL As String
        Dim IsFound As Boolean = False
        Dim CommKeepUnit, CommKeep As String
        Dim i, SelectedAmountRowIndex As Integer
        Dim CommBonus, StaffTarget As Double
        ' Backslashes and single quotes are both doubled so the text can sit inside a
        ' single-quoted MySQL literal in the queries below.
        Dim SafeSessionID As String = Replace(Replace(SessionID, "\", "\\"), "'", "''")
        Dim SafeStaffID As String = Replace(Replace(StaffID, "\", "\\"), "'", "''")
        ' The SUM covers every staff member's rows for this commission in the session. It runs
        ' whatever BasedOn is, and as an aggregate without GROUP BY it returns one row.
        Dim objRsCommTotal As DataTable = objDB.List("SELECT SUM(SalePrice) As TotalSale FROM CommReports_Temp WHERE CommissionID=" & CommissionID.ToString & " AND SessionID='" & SafeSessionID & "'", objCnn)
        CommKeepUnit = ""

        ' With BasedOn = 1 the session total for the commission is used; with any other value the
        ' caller's SubTotalSale is used.
        If BasedOn = 1 Then
            TotalAmount = objRsCommTotal.Rows(0)("TotalSale")
        Else
            TotalAmount = SubTotalSale
        End If
        If TypeID = 1 Then
            ' all items
            CommBonus = StaffPercent * TotalAmount / 100

            ' Flat percentage: for example TotalAmount 2,000 at StaffPercent 5 gives CommBonus
            ' 100, shown in a single three-cell row.
            CommDetailTextValue = CommDetailTextValue & "<tr><td align=""right"" class=""text"">" & Format(TotalAmount, "##,##0.00") & "</td><td align=""right"" class=""text"">" & Format(StaffPercent, "##,##0.00") & "%</td><td align=""right"" class=""text"">" & Format(CommBonus, "##,##0.00") & "</td></tr>"
        ElseIf TypeID = 2 Then
            ' selected items only
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS CommItem_Temp", objCnn)
            ' A temporary table is visible only to this connection; the preceding drop keeps a
            ' repeated call from failing on an existing table.
            objDB.sqlExecute("create temporary table CommItem_Temp (CommissionID int, ProductID int, StaffID int, TotalStaff int, StaffRoleID int, StaffRoleName varchar(100), StaffFirstName varchar(100), StaffLastName varchar(100), SalePrice decimal(18,4), Amount smallint, CommValue decimal(18,4), AmountOrPercent bit, CommAmount decimal(18,2), CommPercent decimal(18,2))", objCnn)

            ' For each sale row, a fixed-amount product gives CommAmount split by TotalStaff. A
            ' percent product gives CommPercent of SalePrice, or the product minimum if that is
            ' higher, split the same way. The result is multiplied by Amount, for example 10% of
            ' 50 = 5, minimum 8 wins, 8/2 staff = 4, times 3 units = 12. When the minimum wins,
            ' AmountOrPercent is reported as 1 and CommAmount as the minimum.
            SQL = "SELECT b.CommissionID, a.ProductID, StaffID, TotalStaff, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, SalePrice as SubTotalSale, Amount AS TotalAmount, IF(AmountOrPercent=1,CommAmount/TotalStaff,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),(CommPercent*SalePrice/100)/TotalStaff,c.MiniMumAmount/TotalStaff))*Amount AS CommValue, " & _
                "IF(b.AmountOrPercent=1,b.AmountOrPercent,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),0,1)) AS AmountOrPercent, IF(b.AmountOrPercent=1,b.CommAmount,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),b.CommAmount,c.MinimumAmount)) AS CommAmount, " & _
                "b.CommPercent " & _
                "FROM (CommReports_Temp a, CommissionProducts b) LEFT OUTER JOIN CommissionMinimum c ON b.ProductID=c.ProductID WHERE a.ProductID=b.ProductID AND a.CommissionID=b.CommissionID AND b.CommissionID=" & CommissionID.ToString & " AND a.SessionID='" & SafeSessionID & "' AND a.StaffID='" & SafeStaffID & "'"
            ' INSERT ... SELECT without a column list, so the SELECT columns fill CommItem_Temp by
            ' position: SubTotalSale lands in SalePrice and TotalAmount in Amount.
            objDB.sqlExecute("INSERT INTO CommItem_Temp " & SQL, objCnn)

            ' Groups per product and per distinct commission setting, so one product can give
            ' several rows. Rows whose CommValue or CommAmount is NULL are left out of both the
            ' listing and the total.
            SQL = "select SUM(SalePrice) AS SubTotalPrice, SUM(Amount) AS TotalAmount, SUM(CommValue) AS CommValue, CommissionID, StaffID, TotalStaff, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, b.ProductName, CommAmount, CommPercent, AmountOrPercent, b.ProductID from CommItem_Temp a, Products b " & _
                "where a.ProductID=b.ProductID AND CommValue is not NULL and CommAmount is not NULL group by CommissionID, StaffID, TotalStaff, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, b.ProductName, CommAmount, CommPercent, AmountOrPercent, b.ProductID"
            objRsItemList = objDB.List(SQL, objCnn)

            ' The grouped rows are already held in objRsItemList, so the temporary table is not
            ' needed past this point.
            objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS CommItem_Temp", objCnn)

            For i = 0 To objRsItemList.Rows.Count - 1 Step 1
                ' The bit column may come back as a number or a Boolean, so both forms are
                ' compared.
                If objRsItemList.Rows(i)("AmountOrPercent") = 1 Or objRsItemList.Rows(i)("AmountOrPercent") = True Then
                    ' Only the displayed rate differs between the branches: a fixed amount with
                    ' UnitText or a percentage. The bonus is CommValue in both.
                    CommKeepUnit = Format(objRsItemList.Rows(i)("CommAmount"), "##,##0.00") & " " & UnitText
                    CommBonus = objRsItemList.Rows(i)("CommValue")
                Else
                    CommKeepUnit = Format(objRsItemList.Rows(i)("CommPercent"), "##,##0.00") & "%"
                    CommBonus = objRsItemList.Rows(i)("CommValue")
                End If

                CommDetailTextValue += "<tr><td align=""left"" class=""text"">" + objRsItemList.Rows(i)("ProductName") + "</td><td align=""right"" class=""text"">" + Format(objRsItemList.Rows(i)("SubTotalPrice"), "##,##0.00") + "</td><td align=""right"" class=""text"">" + Format(objRsItemList.Rows(i)("TotalAmount"), "##,##0.00") + "</td><td align=""right"" class=""text"">" + CommKeepUnit + "</td><td align=""right"" class=""text"">" + Format(objRsItemList.Rows(i)("TotalStaff"), "##,##0") + "</td><td align=""right"" class=""text"">" + Format(CommBonus, "##,##0.00") + "</td></tr>"
                ' StaffCommPercent starts at 0 and sums the bonuses of all listed products for the
                ' total row.
                StaffCommPercent = StaffCommPercent + CommBonus
            Next
            ' The label spans five columns so the total lines up under the sixth, bonus column of
            ' the product rows.
            CommDetailTextValue = CommDetailTextValue + "<tr bgColor=""#ebebeb""><td colspan=""5"" align=""right"" class=""text"">Total</td><td align=""right"" class=""text"">" & Format(StaffCommPercent, "##,##0.00") & "</td></tr>"
        ElseIf TypeID = 3 Then
            ' % increasing levels
            SQL = "SELECT * FROM CommissionLevels WHERE CommissionID=" & CommissionID.ToString & " Order By CommLevelStart"
            ' Levels are read in ascending start order, and a level matches when start <=
            ' TotalAmount < end.
            objRsList = objDB.List(SQL, objCnn)
            SelectedAmountRowIndex = 0
            CommBonus = 0
            IsFound = False
            ' For example, with levels 0–1,000 and 1,000–5,000, a TotalAmount of exactly 1,000
            ' selects the second level, since the end is exclusive.
            For i = 0 To objRsList.Rows.Count - 1 Step 1
                If TotalAmount >= objRsList.Rows(i)("CommLevelStart") And TotalAmount < objRsList.Rows(i)("CommLevelEnd") Then
                    SelectedAmountRowIndex = i
                    IsFound = True
                    Exit For
                End If
            Next
            ' If no range matched, the index is still 0, so the last (highest-starting) level is
            ' used for totals above or outside every range.
            If Not IsFound Then
                ' Get Max Level
                If SelectedAmountRowIndex = 0 Then
                    SelectedAmountRowIndex = objRsList.Rows.Count - 1
                End If
            End If
            ' BasedOn = 1 applies the level percent to all of SubTotalSale. Otherwise the part up
            ' to CommLevelEnd gets CommLevelPercent and the excess gets CommLevelOverPercent:
            ' 6,000 with end 5,000, 3% and 5% gives 150 + 50 = 200.
            If BasedOn = 1 Then
                CommBonus = (SubTotalSale * objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent")) / 100
            Else
                If SubTotalSale - objRsList.Rows(SelectedAmountRowIndex)("CommLevelEnd") > 0 Then
                    CommBonus = (objRsList.Rows(SelectedAmountRowIndex)("CommLevelEnd") * objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent")) / 100
                    SelectedAmount = objRsList.Rows(SelectedAmountRowIndex)("CommLevelEnd")
                    CheckMax = SubTotalSale - objRsList.Rows(SelectedAmountRowIndex)("CommLevelEnd")

                Else
                    CommBonus = (SubTotalSale * objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent")) / 100
                    SelectedAmount = SubTotalSale
                    CheckMax = 0
                End If
                CommBonus = CommBonus + ((CheckMax * objRsList.Rows(SelectedAmountRowIndex)("CommLevelOverPercent")) / 100)
            End If
            ' CommExtraAOrP 0/False makes CommExtra a flat amount added to the bonus. Otherwise it
            ' is a percent of SubTotalSale, for example 1% of 6,000 adds 60.
            If objRsList.Rows(SelectedAmountRowIndex)("CommExtraAOrP") = 0 Or objRsList.Rows(SelectedAmountRowIndex)("CommExtraAOrP") = False Then
                CommBonus = CommBonus + objRsList.Rows(SelectedAmountRowIndex)("CommExtra")
                CommKeepUnit = " " & UnitText
                CommKeep = Format(objRsList.Rows(SelectedAmountRowIndex)("CommExtra"), "##,##0.00")
            Else
                CommBonus = CommBonus + ((SubTotalSale * objRsList.Rows(SelectedAmountRowIndex)("CommExtra")) / 100)
                CommKeepUnit = "%"
                ' CommKeep holds the text of the extra term for the formula line printed below.
                CommKeep = "(" & Format(SubTotalSale, "##,##0.00") & "x" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommExtra"), "##,##0.00") & "/100)"
            End If

            ' One five-cell row shows sale, level percent, over-level percent, extra with its
            ' unit, and the final bonus.
            CommDetailTextValue = CommDetailTextValue + "<tr><td align=""right"" class=""text"">" & Format(SubTotalSale, "##,##0.00") & "</td><td align=""right"" class=""text"">" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent"), "##,##0.00") & "%</td><td align=""right"" class=""text"">" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommLevelOverPercent"), "##,##0.00") & "%</td><td align=""right"" class=""text"">" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommExtra"), "##,##0.00") & CommKeepUnit & "</td><td align=""right"" class=""text"">" & Format(CommBonus, "##,##0.00") & "</td></tr>"

            ' The formula line mirrors whichever BasedOn branch computed CommBonus, so a change to
            ' the calculation above needs a matching change here.
            If BasedOn = 1 Then
                CommDetailTextValue = CommDetailTextValue + "<tr><td align=""left"" colspan=""5"" class=""smalltext"">" & "(" & Format(SubTotalSale, "##,##0.00") & "x" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent"), "##,##0.00") & "/100)+" & CommKeep & " = " & Format(CommBonus, "##,##0.00") & "</td></tr>"
            Else
                ' SelectedAmount and CheckMax were set only in the non-BasedOn branch above, and
                ' they are the two parts of the split formula.
                CommDetailTextValue = CommDetailTextValue + "<tr><td align=""left"" colspan=""5"" class=""smalltext"">" & "(" & Format(SelectedAmount, "##,##0.00") & "x" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommLevelPercent"), "##,##0.00") & "/100)+(" & Format(CheckMax, "##,##0.00") & "*(" & Format(objRsList.Rows(SelectedAmountRowIndex)("CommLevelOverPercent"), "##,##0.00") & "/100))+" & CommKeep & " = " & Format(CommBonus, "##,##0.00") & "</td></tr>"
            End If
        ElseIf TypeID = 4 Then
            ' One Time Bonuses
            StaffTarget = 0
            Dim staffcommtotalAmt As Double = 0

            ' CommissionBrachTotalTemp holds the session's branch sale totals per product level.
            ' Each level becomes one block of output rows.
            SQL = "select a.*,b.ProductLevelName from CommissionBrachTotalTemp a, ProductLevel b where a.ProductLevelID=b.ProductLevelID AND SessionID='" & SafeSessionID & "'"

            objRsList = objDB.List(SQL, objCnn)

            For i = 0 To objRsList.Rows.Count - 1 Step 1
                ' Fetches this staff member's sales per product within the current level; a level
                ' where the staff sold nothing adds no rows.
                SQL = "select SUM(SalePrice) AS TotalPrice, SUM(Amount) AS TotalAmount,a.TotalStaff,a.ProductID,p.ProductName from commreports_temp a, commissionproducts b, products p where a.commissionid=b.commissionid and a.productid=b.productid and a.productid=p.productid and a.commissionid=" & CommissionID.ToString & " AND staffid='" & SafeStaffID & "' AND ProductLevelID=" & objRsList.Rows(i)("ProductLevelID").ToString & " AND a.SessionID='" & SafeSessionID & "' group by a.ProductID,p.ProductName,a.TotalStaff"
                objRsList2 = objDB.List(SQL, objCnn)
                If objRsList2.Rows.Count > 0 Then
                    Dim branchTotalSale, branchTotalAmount, BranchStaffTotalComm As Double
                    branchTotalSale = 0
                    branchTotalAmount = 0
                    BranchStaffTotalComm = 0

                    ' Looks up the target for this commission, level, month and year; only the
                    ' first matching row is used.
                    objRsList3 = objDB.List("select * from CommissionBrachTotalTemp a, CommissionTarget b where a.CommissionID=b.CommissionID AND a.ProductLevelID=b.ProductLevelID AND a.CommissionID=" & CommissionID.ToString & " AND b.TargetMonth=" & CommMonth.ToString & " AND b.TargetYear=" & CommYear.ToString & " AND a.ProductLevelID=" & objRsList.Rows(i)("ProductLevelID").ToString & " AND a.SessionID='" & SafeSessionID & "'", objCnn)
                    If objRsList3.Rows.Count > 0 Then
                        ' Reaching the target selects AboveTargetPercent. For example, a target of
                        ' 100,000 with a branch sale of 120,000 uses the above rate, and 90,000
                        ' uses the below rate.
                        If objRsList3.Rows(0)("BranchTotalSale") >= objRsList3.Rows(0)("TargetAmount") Then
                            StaffTarget = objRsList3.Rows(0)("AboveTargetPercent")
                        Else
                            StaffTarget = objRsList3.Rows(0)("BelowTargetPercent")
                        End If
                    Else
                        StaffTarget = 0
                    End If

                    ' One row per product; the level name appears only in the first row of its
                    ' block.
                    For i1 As Integer = 0 To objRsList2.Rows.Count - 1 Step 1

                        branchTotalSale += objRsList2.Rows(i1)("TotalPrice")
                        branchTotalAmount += objRsList2.Rows(i1)("TotalAmount")

                        CommDetailTextValue = CommDetailTextValue & "<tr>"
                        If i1 = 0 Then
                            CommDetailTextValue += "<td align=""left"" class=""text"">" + objRsList.Rows(i)("ProductLevelName") + "</td>"
                        Else
                            CommDetailTextValue = CommDetailTextValue & "<td align=""left"" class=""text"">&nbsp;</td>"
                        End If

                        CommDetailTextValue += "<td align=""left"" class=""text"">" + objRsList2.Rows(i1)("ProductName") + "</td>"
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(objRsList2.Rows(i1)("TotalAmount"), "##,##0.00") & "</td>"

                        ' CommKeepUnit is not assigned in this branch, so it adds only the empty
                        ' string it was initialised with.
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(objRsList2.Rows(i1)("TotalPrice"), "##,##0.00") & CommKeepUnit & "</td>"

                        If objRsList3.Rows.Count > 0 Then
                            CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(StaffTarget, "##,##0.00") & "%</td>"
                            CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & objRsList2.Rows(i1)("TotalStaff").ToString & "</td>"
                            ' The staff share is TotalPrice times StaffTarget percent, split among
                            ' TotalStaff. For example, 2,000 at 4% with 2 staff gives 40.
                            CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format((objRsList2.Rows(i1)("TotalPrice") * StaffTarget) / (100 * objRsList2.Rows(i1)("TotalStaff")), "##,##0.00") & "</td>"
                            ' BranchStaffTotalComm collects the shares for this level's summary
                            ' row and is reset for each level.
                            BranchStaffTotalComm += (objRsList2.Rows(i1)("TotalPrice") * StaffTarget) / (100 * objRsList2.Rows(i1)("TotalStaff"))
                            staffcommtotalAmt += (objRsList2.Rows(i1)("TotalPrice") * StaffTarget) / (100 * objRsList2.Rows(i1)("TotalStaff"))
                        Else
                            CommDetailTextValue = CommDetailTextValue & "<td align=""left"" class=""text"">-</td>"
                            CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & objRsList2.Rows(i1)("TotalStaff").ToString & "</td>"
                            CommDetailTextValue = CommDetailTextValue & "<td align=""left"" class=""text"">-</td>"
                        End If
                        CommDetailTextValue = CommDetailTextValue & "</tr>"
                    Next

                    ' The summary row has seven cells, matching the product rows, and shows the
                    ' target against the branch sale.
                    If objRsList3.Rows.Count > 0 Then
                        CommDetailTextValue = CommDetailTextValue & "<tr bgColor=""#ebebeb"">"
                        CommDetailTextValue += "<td align=""left"" class=""text"">Summary for " + objRsList.Rows(i)("ProductLevelName") + "</td>"

                        CommDetailTextValue = CommDetailTextValue & "<td align=""left"" class=""text"">Target = " & Format(objRsList3.Rows(0)("TargetAmount"), "##,##0.00") & ": Total Sale = " & Format(objRsList3.Rows(0)("BranchTotalSale"), "##,##0.00") & "</td>"
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(branchTotalAmount, "##,##0.00") & "</td>"
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(branchTotalSale, "##,##0.00") & "</td>"

                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(StaffTarget, "##,##0.00") & "%</td>"
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">&nbsp;</td>"
                        CommDetailTextValue = CommDetailTextValue & "<td align=""right"" class=""text"">" & Format(BranchStaffTotalComm, "##,##0.00") & "</td>"
                        CommDetailTextValue = CommDetailTextValue & "</tr>"
                    Else
                        CommDetailTextValue = CommDetailTextValue & "<tr bgColor=""#ebebeb"">"
                        ' colspan 7 spans the full width of the seven-cell product rows when no
                        ' target exists for the period.
                        CommDetailTextValue = CommDetailTextValue & "<td align=""left"" colspan=""7"" class=""text"">Targeting is not set.</td></tr>"
                    End If

                End If
            Next

        End If

        ' The rows are returned in the order they were appended.
        Return CommDetailTextValue
    End Function

    ''' <summary>
    ''' Every filter is optional: a negative CommissionID or StaffID, or a blank session, leaves
    ''' that condition out. TypeID 1 sums per commission and product; any other value also splits by
    ''' SaleDate.
    ''' </summary>
    Public Function CommLevelDetails(ByVal TypeID As Integer, ByVal SessionIDValue As String, ByVal StaffID As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        'Commission
        Dim WhereString, SQL As String
        WhereString = ""
        ' IsNumeric is always true for an Integer argument, so only the >= 0 test decides whether
        ' the filter is added.
        If IsNumeric(CommissionID) And CommissionID >= 0 Then
            WhereString = WhereString + " AND a.CommissionID=" & CommissionID.ToString
        End If
        If IsNumeric(StaffID) And StaffID >= 0 Then
            WhereString = WhereString + " AND StaffID=" & StaffID.ToString
        End If
        If Not Trim(SessionIDValue) = "" Then
            ' Escaped the same way as in CommDetailText before it is placed in a quoted literal.
            WhereString = WhereString + " AND SessionID='" & Replace(Replace(SessionIDValue, "\", "\\"), "'", "''") & "'"
        End If

        ' The join to CommissionProducts restricts the report to products that belong to the row's
        ' commission.
        If TypeID = 1 Then
            SQL = "SELECT SUM(a.Amount) AS TotalAmount, SUM(SalePrice) AS TotalPrice,b.ProductName,c.CommissionName" & _
                " FROM CommReports_Temp a, Products b, Commission c, CommissionProducts d " & _
                " WHERE a.ProductID=b.ProductID AND a.CommissionID=c.CommissionID AND a.ProductID=d.ProductID AND a.CommissionID=d.CommissionID " & WhereString & _
                " GROUP BY c.CommissionName,b.ProductName ORDER BY c.CommissionName,b.ProductName"
        Else
            SQL = "SELECT SUM(a.Amount) AS TotalAmount, SUM(SalePrice) AS TotalPrice,b.ProductName,a.SaleDate,c.CommissionName" & _
                " FROM CommReports_Temp a, Products b, Commission c, CommissionProducts d" & _
                " WHERE a.ProductID=b.ProductID AND a.CommissionID=c.CommissionID AND a.ProductID=d.ProductID AND a.CommissionID=d.CommissionID " & WhereString & _
                " GROUP BY c.CommissionName,a.SaleDate,b.ProductName ORDER BY c.CommissionName,a.SaleDate,b.ProductName"
        End If

        ' Assigning to the function name sets the return value.
        CommLevelDetails = objDB.List(SQL, objCnn)

    End Function

    ''' <summary>
    ''' Filters work as in CommLevelDetails. Commission values are computed per sale row and summed
    ''' per date, commission, product and setting. Unlike TypeID 2 of CommDetailText, the value here
    ''' is not multiplied by Amount.
    ''' </summary>
    Public Function CommItemDetails(ByVal SessionIDValue As String, ByVal StaffID As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim WhereString, SQL As String
        WhereString = ""
        If IsNumeric(CommissionID) And CommissionID >= 0 Then
            WhereString = WhereString + " AND a.CommissionID=" & CommissionID.ToString
        End If
        If IsNumeric(StaffID) And StaffID >= 0 Then
            WhereString = WhereString + " AND StaffID=" & StaffID.ToString
        End If
        If Not Trim(SessionIDValue) = "" Then
            WhereString = WhereString + " AND SessionID='" & Replace(Replace(SessionIDValue, "\", "\\"), "'", "''") & "'"
        End If

        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS CommItem_Temp", objCnn)
        ' SaleDate comes first so the positional INSERT below lines up with the SELECT's leading
        ' a.SaleDate.
        objDB.sqlExecute("create temporary table CommItem_Temp (SaleDate datetime, CommissionID int, ProductID int, StaffID int, TotalStaff int, StaffRoleID int, StaffRoleName varchar(100), StaffFirstName varchar(100), StaffLastName varchar(100), SalePrice decimal(18,4), Amount smallint, CommValue decimal(18,4), AmountOrPercent bit, CommAmount decimal(18,2), CommPercent decimal(18,2))", objCnn)
        ' Same fixed, percent and minimum rule as CommDetailText, giving one staff share per sale
        ' row.
        SQL = "SELECT a.SaleDate, b.CommissionID, a.ProductID, StaffID, TotalStaff, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, SalePrice as SubTotalSale, Amount AS TotalAmount, IF(AmountOrPercent=1,CommAmount/TotalStaff,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),(CommPercent*SalePrice/100)/TotalStaff,c.MiniMumAmount/TotalStaff)) AS CommValue, " & _
                "IF(b.AmountOrPercent=1,b.AmountOrPercent,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),0,1)) AS AmountOrPercent, IF(b.AmountOrPercent=1,b.CommAmount,IF((CommPercent*SalePrice/100) >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),b.CommAmount,c.MinimumAmount)) AS CommAmount, " & _
                "b.CommPercent " & _
                "FROM (CommReports_Temp a, CommissionProducts b) LEFT OUTER JOIN CommissionMinimum c ON b.ProductID=c.ProductID WHERE a.ProductID=b.ProductID AND a.CommissionID=b.CommissionID " & WhereString
        objDB.sqlExecute("INSERT INTO CommItem_Temp " & SQL, objCnn)

        ' Rows with different commission settings for the same product and date stay separate
        ' because those columns are grouping keys.
        SQL = "SELECT SUM(a.Amount) AS TotalAmount, SUM(SalePrice) AS TotalPrice, SUM(CommValue) AS CommValue,a.TotalStaff,b.ProductName,a.SaleDate,c.CommissionName,a.AmountOrPercent,a.CommAmount,a.CommPercent" & _
            " FROM CommItem_Temp a, Products b, Commission c" & _
            " WHERE a.ProductID=b.ProductID AND a.CommissionID=c.CommissionID" & _
            " GROUP BY a.TotalStaff,c.CommissionName,a.SaleDate,b.ProductName,a.AmountOrPercent,a.CommAmount,a.CommPercent ORDER BY a.SaleDate,c.CommissionName,b.ProductName"
        CommItemDetails = objDB.List(SQL, objCnn)
        ' The result is already in the returned DataTable, so the temporary table is dropped
        ' before returning.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS CommItem_Temp", objCnn)
    End Function

#End Region

End Class
