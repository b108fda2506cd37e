' Builds commission results for one report session: GenCommSummary copies matching sales rows from
' CommReports into CommReports_Temp, then works out each staff member's commission and writes it
' to CommSummary. FinalCommReports and CommStaffSummary read those CommSummary rows back, and
' ClearCommReports deletes the session's rows from the temp, summary and compensate tables. Every
' table is partitioned by SessionID, which each method escapes before inlining it into SQL. The
' expected order is to clear the session, run GenCommSummary once per commission, then read the
' results. Running GenCommSummary again without clearing appends a second set of summary rows.
Imports MySql.Data.MySqlClient
Imports System.Web
Imports POSMySQL.POSControl
Imports pRoMiSe.Library.Util.Util
Imports pRoMiSe.Library.Util.Language
Partial Public Class CPromotions


#Region "Commission Routine"
#Region "Commission Non UI Function"
    ''' <summary>
    ''' Returns False only when no Commission row matches CommissionID, and True otherwise, even if
    ''' no summary rows were written. Only row 0 of the Commission lookup is read for its filters
    ''' and rates.
    ''' </summary>
    Public Function GenCommSummary(ByVal SessionID As String, ByVal CommissionID As Integer, ByVal DelAction As Boolean, ByVal MonthParam As Boolean, ByVal CommMonth As Integer, ByVal CommYear As Integer, ByVal ShopIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        ' SessionID is concatenated into every statement below, so it is escaped once here and a
        ' Nothing value is left untouched.
        If SessionID IsNot Nothing Then SessionID = MySqlHelper.EscapeString(SessionID)
        Dim objCommList As DataTable
        objCommList = objDB.List("SELECT * FROM Commission WHERE CommissionID=" & CommissionID.ToString, objCnn)
        Dim Percentage As Double
        Dim ProductList() As String
        Dim i, j, k As Integer
        Dim objStaffList As DataTable
        Dim objLevelList As DataTable
        Dim SelectSQL As String
        Dim CommSQL As String
        Dim SummarySQL As String
        Dim UniqSQL As String
        Dim SaveOK As Boolean
        Dim TotalSaleValueOver As Double
        Dim StartTimeSQL As String
        Dim TotalSaleAmount As DataTable
        If objCommList.Rows.Count > 0 Then
            ' The first selected column is the literal CommissionID, so the INSERT ... SELECT
            ' further down depends on CommReports_Temp's columns being in this exact order. The
            ' join to CommissionStaff keeps only staff assigned to this commission.
            SelectSQL = "SELECT " & CommissionID.ToString & ",a.CommStaffType,a.StaffID,a.TotalStaff,StaffRoleID,StaffRoleName,StaffFirstName,StaffLastName, SalePrice,ProductID,Amount,SaleDate,StartTime,DurationTime,a.SessionID,a.ProductLevelID FROM CommReports a,CommissionStaff b WHERE a.StaffID=b.StaffID AND a.CommissionID=b.CommissionID AND b.CommissionID=" & CommissionID.ToString & " AND  a.SessionID='" & SessionID & "'"
            UniqSQL = ""
            If Not IsDBNull(objCommList.Rows(0).Item("FromDate")) Then
                If IsDate(objCommList.Rows(0).Item("FromDate")) Then
                    ' The "u" format gives a sortable date-time string, so MySQL can compare it to
                    ' SaleDate as text; a null or unparseable FromDate adds no lower bound.
                    UniqSQL &= " AND SaleDate >= '" & CDate(objCommList.Rows(0).Item("FromDate")).ToString("u") & "'"
                End If
            End If
            If Not IsDBNull(objCommList.Rows(0).Item("ToDate")) Then
                If IsDate(objCommList.Rows(0).Item("ToDate")) Then
                    UniqSQL &= " AND SaleDate <= '" & CDate(objCommList.Rows(0).Item("ToDate")).ToString("u") & "'"
                End If
            End If
            If Not IsDBNull(objCommList.Rows(0).Item("FromTime")) Then
                If IsDate(objCommList.Rows(0).Item("FromTime")) Then
                    ' Only the time of day is compared, as seconds since midnight, so a FromTime
                    ' of 09:30 becomes 34200 and keeps sales starting at or after it on any date.
                    UniqSQL &= " AND TIME_TO_SEC(TIME_FORMAT(StartTime,'%T')) >= TIME_TO_SEC('" & CDate(objCommList.Rows(0).Item("FromTime")).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
                End If
            End If
            If Not IsDBNull(objCommList.Rows(0).Item("ToTime")) Then
                If IsDate(objCommList.Rows(0).Item("ToTime")) Then
                    UniqSQL &= " AND TIME_TO_SEC(TIME_FORMAT(StartTime,'%T')) <= TIME_TO_SEC('" & CDate(objCommList.Rows(0).Item("ToTime")).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
                End If
            End If
            SummarySQL = ""
            StartTimeSQL = ""
            j = 0
            ' WeeklyString is a comma list of weekday numbers, and non-numeric entries are
            ' skipped; j counts accepted entries so that only the first one goes in without OR.
            ' For example "1,7" gives DAYOFWEEK(SaleDate) = 1 OR DAYOFWEEK(SaleDate) = 7.
            If Not IsDBNull(objCommList.Rows(0).Item("WeeklyString")) Then
                ProductList = objCommList.Rows(0).Item("WeeklyString").Split(","c)
                For i = 0 To ProductList.Length - 1
                    If IsNumeric(ProductList(i)) Then
                        If j = 0 Then
                            StartTimeSQL &= " DAYOFWEEK(SaleDate) = " & ProductList(i).ToString

                        Else
                            StartTimeSQL &= " OR DAYOFWEEK(SaleDate) = " & ProductList(i).ToString

                        End If
                        j += 1

                    End If
                Next
            End If
            If Trim(StartTimeSQL) <> "" Then
                ' The parentheses keep the OR chain from breaking out of the surrounding AND
                ' conditions.
                UniqSQL &= " AND (" & StartTimeSQL & ")"
            End If
            j = 0
            StartTimeSQL = ""
            ' Day-of-month numbers use the same pattern; it is joined with AND to the weekday
            ' group, so when both lists are set a sale must match one entry from each.
            If Not IsDBNull(objCommList.Rows(0).Item("MonthlyString")) Then
                ProductList = objCommList.Rows(0).Item("MonthlyString").Split(","c)
                For i = 0 To ProductList.Length - 1
                    If IsNumeric(ProductList(i)) Then
                        If j = 0 Then
                            StartTimeSQL &= " DAYOFMONTH(SaleDate) = " & ProductList(i).ToString

                        Else
                            StartTimeSQL &= " OR DAYOFMONTH(SaleDate) = " & ProductList(i).ToString

                        End If
                        j += 1

                    End If
                Next
            End If
            If Trim(StartTimeSQL) <> "" Then
                UniqSQL &= " AND (" & StartTimeSQL & ")"
            End If
            UniqSQL &= " AND CommStaffType=" & objCommList.Rows(0).Item("CommStaffType").ToString
            SelectSQL &= UniqSQL
            ' Only the session's temp rows are removed here; CommSummary rows from earlier runs
            ' stay in place.
            If DelAction Then
                objDB.sqlExecute("DELETE FROM CommReports_Temp WHERE SessionID='" & SessionID & "'", objCnn)
            End If

            SelectSQL = "INSERT INTO CommReports_Temp " & SelectSQL
            objDB.sqlExecute(SelectSQL, objCnn)
            UniqSQL = ""
            CommSQL = ""
            objStaffList = New DataTable
            objLevelList = New DataTable
            SaveOK = False
            ' Sums sales of this commission's listed products across all staff; this total drives
            ' the BasedOn = 1 branches, and SUM yields NULL when nothing matched.
            TotalSaleAmount = objDB.List("SELECT SUM(SalePrice) As TotalSale FROM CommReports_Temp a, CommissionProducts b WHERE a.CommissionID=b.CommissionID AND a.ProductID=b.ProductID AND a.CommissionID=" & CommissionID.ToString & " AND SessionID='" & SessionID & "'", objCnn)
            Select Case objCommList.Rows(0).Item("TypeID")
                Case 1
                    ' Flat percentage type: one row per staff member and product level, covering
                    ' only products listed in CommissionProducts.
                    CommSQL = "SELECT StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, SUM(SalePrice) as SubTotalSale, a.ProductLevelID FROM CommReports_Temp a, CommissionProducts b " & "WHERE a.CommissionID=b.CommissionID AND a.ProductID=b.ProductID AND " & "a.CommissionID=" & CommissionID.ToString & " AND a.SessionID='" & SessionID & "'" & " GROUP BY StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, a.ProductLevelID"
                    objStaffList = objDB.List(CommSQL, objCnn)
                    For k = 0 To objStaffList.Rows.Count - 1
                        ' A non-numeric StaffPercent still inserts a row, with a commission of 0.
                        ' With BasedOn = 1 every staff row gets the same value from the overall
                        ' total (5 percent of 2000 gives 100 each); otherwise it comes from the
                        ' staff member's own subtotal (5 percent of 300 gives 15).
                        If IsNumeric(objCommList.Rows(0).Item("StaffPercent")) Then
                            If objCommList.Rows(0).Item("BasedOn") = 1 Then
                                Percentage = objCommList.Rows(0).Item("StaffPercent") * TotalSaleAmount.Rows(0).Item("TotalSale") / 100
                            Else
                                Percentage = objCommList.Rows(0).Item("StaffPercent") * objStaffList.Rows(k).Item("SubTotalSale") / 100
                            End If
                        Else
                            Percentage = 0
                        End If

                        ' Single quotes in the names are doubled so the values can be inlined as
                        ' SQL string literals.
                        SummarySQL = "INSERT INTO CommSummary (CommissionID, StaffID, StaffRoleID, StaffRoleName, " & "StaffFirstName, StaffLastName, SubTotalSale, CommValue, TypeID, SessionID, ProductLevelID) " & "VALUES (" & _
                        objCommList.Rows(0).Item("CommissionID").ToString & "," & _
                        objStaffList.Rows(k).Item("StaffID").ToString & "," & _
                        objStaffList.Rows(k).Item("StaffRoleID").ToString & ",'" & _
                        Replace(objStaffList.Rows(k).Item("StaffRoleName"), "'", "''") & "','" & _
                        Replace(objStaffList.Rows(k).Item("StaffFirstName"), "'", "''") & "','" & _
                        Replace(objStaffList.Rows(k).Item("StaffLastName"), "'", "''") & "'," & _
                        objStaffList.Rows(k).Item("SubTotalSale").ToString & "," & Percentage.ToString & "," & _
                        objCommList.Rows(0).Item("TypeID").ToString & ",'" & _
                        SessionID & "'," & _
                        objStaffList.Rows(k).Item("ProductLevelID").ToString & ")"
                        objDB.sqlExecute(SummarySQL, objCnn)
                    Next
                Case 2
                    ' Per-product type, computed in SQL for each sale row. If AmountOrPercent = 1,
                    ' the fixed CommAmount is used; otherwise CommPercent of SalePrice is used,
                    ' raised to MinimumAmount (null counts as 0). Either value is split across
                    ' TotalStaff and multiplied by Amount. For example, 10 percent of 50 is 5,
                    ' raised to a minimum of 8, split over 2 staff gives 4, and times an Amount of
                    ' 3 gives 12.
                    CommSQL = "SELECT b.CommissionID, StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, " & _
                                "SUM(SalePrice) as SubTotalSale, " & _
                                "SUM((IF(AmountOrPercent=1,CommAmount/TotalStaff,IF((CommPercent*SalePrice/100)" & _
                                " >= IF(c.MinimumAmount is NULL,0,c.MinimumAmount),(CommPercent*SalePrice/100)/TotalStaff," & _
                                "c.MiniMumAmount/TotalStaff)))*a.Amount) " & _
                                "AS CommValue, 2 As TypeID,'" & SessionID & "',a.ProductLevelID FROM (CommReports_Temp a, CommissionProducts b) LEFT OUTER JOIN CommissionMinimum c ON b.ProductID=c.ProductID " & _
                                "WHERE a.ProductID=b.ProductID AND " & _
                                "a.CommissionID=b.CommissionID AND b.CommissionID=" & CommissionID.ToString & " AND a.SessionID='" & SessionID & "' " & _
                                "GROUP BY b.CommissionID, StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, ProductLevelID"
                    ' No column list is given, so the SELECT above must produce CommSummary's
                    ' columns in table order.
                    objDB.sqlExecute("INSERT INTO CommSummary " & CommSQL, objCnn)
                Case 3
                    ' Tiered type: grouped like type 1, with each group priced against the
                    ' CommissionLevels bands.
                    CommSQL = "SELECT StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, SUM(SalePrice) as SubTotalSale, a.ProductLevelID FROM CommReports_Temp a, CommissionProducts b " & "WHERE a.CommissionID=b.CommissionID AND a.ProductID=b.ProductID AND " & "a.CommissionID=" & CommissionID.ToString & " AND a.SessionID='" & SessionID & "'" & " GROUP BY StaffID, StaffRoleID, StaffRoleName, StaffFirstName, StaffLastName, a.ProductLevelID"
                    objStaffList = objDB.List(CommSQL, objCnn)
                    For k = 0 To objStaffList.Rows.Count - 1
                        ' Bands are sorted by CommLevelStart, so the search below takes the lowest
                        ' matching band. The same query runs once per staff row.
                        CommSQL = "SELECT * FROM CommissionLevels WHERE CommissionID=" & CommissionID.ToString & " Order By CommLevelStart"
                        objLevelList = objDB.List(CommSQL, objCnn)
                        ' With no levels defined there is no rate, so no staff member gets a row.
                        If objLevelList.Rows.Count = 0 Then Exit For
                        i = 0
                        Percentage = 0
                        SaveOK = False
                        ' A band matches when the amount falls in [CommLevelStart, CommLevelEnd).
                        ' With BasedOn = 1 the overall total chooses the band; otherwise the staff
                        ' member's subtotal does.
                        If objCommList.Rows(0).Item("BasedOn") = 1 Then
                            For j = 0 To objLevelList.Rows.Count - 1
                                If TotalSaleAmount.Rows(0).Item("TotalSale") >= objLevelList.Rows(j).Item("CommLevelStart") And TotalSaleAmount.Rows(0).Item("TotalSale") < objLevelList.Rows(j).Item("CommLevelEnd") Then
                                    i = j
                                    SaveOK = True
                                    Exit For
                                End If
                            Next
                        Else
                            For j = 0 To objLevelList.Rows.Count - 1
                                If objStaffList.Rows(k).Item("SubTotalSale") >= objLevelList.Rows(j).Item("CommLevelStart") And objStaffList.Rows(k).Item("SubTotalSale") < objLevelList.Rows(j).Item("CommLevelEnd") Then
                                    i = j
                                    SaveOK = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' When no band matches, i is still 0, so the last, highest-starting band
                        ' is used.
                        If Not SaveOK Then
                            If i = 0 Then i = objLevelList.Rows.Count - 1
                        End If

                        If objCommList.Rows(0).Item("BasedOn") = 1 Then
                            ' With BasedOn = 1, the rate picked by the overall total is applied to
                            ' the staff member's own subtotal.
                            Percentage = objStaffList.Rows(k).Item("SubTotalSale") * objLevelList.Rows(i).Item("CommLevelPercent") / 100
                        Else
                            ' Above the band's end, the base rate covers only up to CommLevelEnd
                            ' and the excess earns CommLevelOverPercent. For example, an end of
                            ' 1000 at 5 percent with 8 percent over, on a subtotal of 1500, gives
                            ' 50 + 40 = 90.
                            If objStaffList.Rows(k).Item("SubTotalSale") - objLevelList.Rows(i).Item("CommLevelEnd") > 0 Then
                                Percentage = objLevelList.Rows(i).Item("CommLevelEnd") * objLevelList.Rows(i).Item("CommLevelPercent") / 100
                                TotalSaleValueOver = objStaffList.Rows(k).Item("SubTotalSale") - objLevelList.Rows(i).Item("CommLevelEnd")
                            Else
                                Percentage = objStaffList.Rows(k).Item("SubTotalSale") * objLevelList.Rows(i).Item("CommLevelPercent") / 100
                                TotalSaleValueOver = 0
                            End If
                            Percentage += TotalSaleValueOver * objLevelList.Rows(i).Item("CommLevelOverPercent") / 100

                        End If
                        ' A CommExtraAOrP of 0 or False adds CommExtra as a fixed amount; any
                        ' other value treats it as a percent of the subtotal, so an extra of 2 on
                        ' 1500 adds 30.
                        If (objLevelList.Rows(i).Item("CommExtraAOrP") = 0) Or (objLevelList.Rows(i).Item("CommExtraAOrP") = False) Then
                            Percentage += objLevelList.Rows(i).Item("CommExtra")
                        Else
                            Percentage += objStaffList.Rows(k).Item("SubTotalSale") * objLevelList.Rows(i).Item("CommExtra") / 100
                        End If

                        SummarySQL = "INSERT INTO CommSummary (CommissionID, StaffID, StaffRoleID, StaffRoleName, " & "StaffFirstName, StaffLastName, SubTotalSale, CommValue, TypeID, SessionID, ProductLevelID) " & "VALUES (" & _
                        objCommList.Rows(0).Item("CommissionID").ToString & "," & _
                        objStaffList.Rows(k).Item("StaffID").ToString & "," & _
                        objStaffList.Rows(k).Item("StaffRoleID").ToString & ",'" & _
                        Replace(objStaffList.Rows(k).Item("StaffRoleName"), "'", "''") & "','" & _
                        Replace(objStaffList.Rows(k).Item("StaffFirstName"), "'", "''") & "','" & _
                        Replace(objStaffList.Rows(k).Item("StaffLastName"), "'", "''") & "'," & _
                        objStaffList.Rows(k).Item("SubTotalSale").ToString & "," & Percentage.ToString & "," & _
                        objCommList.Rows(0).Item("TypeID").ToString & ",'" & _
                        SessionID & "'," & _
                        objStaffList.Rows(k).Item("ProductLevelID").ToString & ")"
                        objDB.sqlExecute(SummarySQL, objCnn)
                    Next
            End Select
            Return True
        End If
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Clears every per-session table this class writes, so the next GenCommSummary run starts
    ''' empty; it returns True without checking the deletes.
    ''' </summary>
    Public Function ClearCommReports(ByVal SessionID As String, ByVal objCnn As MySqlConnection) As Boolean
        If SessionID IsNot Nothing Then SessionID = MySqlHelper.EscapeString(SessionID)
        objDB.sqlExecute("DELETE FROM CommReports_Temp WHERE SessionID='" & SessionID & "'", objCnn)
        objDB.sqlExecute("DELETE FROM CommSummary WHERE SessionID='" & SessionID & "'", objCnn)
        objDB.sqlExecute("DELETE FROM CommCompensate_Temp WHERE SessionID='" & SessionID & "'", objCnn)
        Return True
    End Function
    ''' <summary>
    ''' Returns one row per staff member and role with a count of their summary rows. Through the
    ''' ByRef arguments it also returns the commissions present with their names, plus the CommValue
    ''' total for each commission in CommissionID order.
    ''' </summary>
    Public Function FinalCommReports(ByRef CommSummaryData As DataTable, ByRef CommissionData As DataTable, ByVal SessionID As String, ByVal objCnn As MySqlConnection) As DataTable
        If SessionID IsNot Nothing Then SessionID = MySqlHelper.EscapeString(SessionID)
        Dim objResult As New DataTable
        objResult = objDB.List("select a.StaffID,a.StaffFirstName,a.StaffLastName,a.StaffRoleName,count(*) " & _
        "from commsummary a where SessionID='" & SessionID & "' group by a.StaffID,a.StaffFirstName," & _
        "a.StaffLastName,a.StaffRoleName", objCnn)

        CommissionData = objDB.List("select a.CommissionID,b.CommissionName,count(*) " & _
        "from commsummary a, Commission b where a.CommissionID=b.CommissionID AND SessionID='" & SessionID & "' group by a.CommissionID,b.CommissionName", objCnn)

        CommSummaryData = objDB.List("select sum(CommValue) AS TotalCommValue,CommissionID from commsummary where SessionID='" & SessionID & "' group by CommissionID order by CommissionID", objCnn)

        Return objResult
    End Function

    ''' <summary>
    ''' A StaffID of 0 returns every staff member, since the filter is only added for non-zero IDs.
    ''' The first SELECT picks up summary rows whose commission exists in Commission. The UNION adds
    ''' rows with CommissionID 0, labelled 'Compensate Amount' with 0 for StaffPercent and BasedOn.
    ''' UNION also drops exact duplicate rows.
    ''' </summary>
    Public Function CommStaffSummary(ByVal SessionID As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        If SessionID IsNot Nothing Then SessionID = MySqlHelper.EscapeString(SessionID)
        Dim FilterSQL As String
        FilterSQL = ""
        If StaffID <> 0 And IsNumeric(StaffID) Then
            FilterSQL &= " AND a.StaffID=" & StaffID.ToString
        End If
        Dim SelectSQL As String
        SelectSQL = "SELECT a.*,b.CommissionName,b.StaffPercent,b.BasedOn FROM CommSummary a, Commission b " & _
                    "WHERE a.CommissionID=b.CommissionID AND a.SessionID='" & SessionID & "'" & FilterSQL & _
                    " UNION SELECT a.*,'Compensate Amount',0,0 FROM CommSummary a WHERE a.SessionID='" & _
                    SessionID & "'" & FilterSQL & " AND a.CommissionID=0"
        Return objDB.List(SelectSQL, objCnn)
    End Function
#End Region
End Class
