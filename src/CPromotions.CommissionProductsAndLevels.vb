' Keeps the product lists behind commissions, price-group promotions, bonus products and reward
' points, and the tiered commission levels, in MySQL through the class's objDB helper and the
' caller's connection. AddUpdateCommProduct walks posted form keys and, for each chosen group,
' department or product, deletes the matching rows in the target table and then re-inserts them
' with an INSERT ... SELECT over the product hierarchy. CommLevel and MaxCommLevel read
' CommissionLevels. AUDCommLevel adds, updates or deletes one level, then relies on CommLevel's
' ordering by CommLevelStart to move the neighbouring level's start so the tiers stay joined.
Imports System.Text
Imports System.Web
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeUtil
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports MySql.Data.MySqlClient

Partial Public Class CPromotions

    ''' <summary>
    ''' TypeID selects the table: 100 is PromotionProducts, 6 is PromotionBonusProduct, 10 is
    ''' RewardProducts, and any other value is CommissionProducts. Category sets the hierarchy level
    ''' of the posted IDs: 1 is group, 2 is department, 3 is product. Any other Category adds no
    ''' filter, so each posted key then applies to every product the join returns. The method
    ''' returns "Success" whether or not any key was processed.
    ''' </summary>
    Public Function AddUpdateCommProduct(ByVal SelectID As Integer, ByVal TypeID As Integer, ByVal LinkID As Integer, ByVal Category As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim strSpecialExclude As String = ""
        Dim strExistExclude As String = ""
        Dim strAddProduct As String = ""
        Dim strAmount As String
        Dim strSQL As String
        Dim arrKeys As String()
        Dim AllKeys As Specialized.NameValueCollection
        Dim i, lngID As Integer
        Dim iID As String
        Dim strProductLift As String = ""
        Dim CompareLocation, strTemp As String
        Dim j As Integer
        Dim strInAmOrPr, strInAmount, strInPercent As String
        Dim dblAmOrPr As Double
        Dim strAmOrPr As String
        Dim tblTemp As New DataTable
        Dim strDelete, strAdd As String
        ' Lists ProductIDs that already have a row in the target table, for any link.
        ' CompareLocation is appended later to narrow it to the selected node. The delete then
        ' filters by LinkID.
        If TypeID = 100 Then
            strInAmOrPr = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, PromotionProducts e WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID=e.ProductID"

        ElseIf TypeID = 6 Then
            strInAmOrPr = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, PromotionBonusProduct e WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID=e.ProductID"
        ElseIf TypeID = 10 Then
            strInAmOrPr = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, RewardProducts e WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID=e.ProductID"

        Else
            strInAmOrPr = "SELECT d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d, CommissionProducts e WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.ProductID=e.ProductID"
        End If
        ' This is the tail of the SELECT used by every insert. It starts with d.ProductID, so each
        ' INSERT column list must end with ProductID. Deleted products and ProductSet 2 are left
        ' out.
        strProductLift = "d.ProductID FROM ProductLevel a,ProductGroup b,ProductDept c,Products d WHERE a.ProductLevelID=b.ProductLevelID AND b.ProductGroupID=c.ProductGroupID AND c.ProductDeptID=d.ProductDeptID AND d.Deleted=0 AND  d.ProductSet<>2 "
        AllKeys = Request.Form
        arrKeys = AllKeys.AllKeys

        ' "ID_<n>" carries the value and "APID<n>" carries the amount-or-percent flag for node n.
        ' A key is skipped when its value is blank or non-numeric, when its suffix is non-numeric,
        ' or when the APID field is not numeric.
        For i = 0 To arrKeys.GetUpperBound(0)
            If arrKeys(i).IndexOf("ID_") <> -1 Then
                If Trim(Request.Form(arrKeys(i))) <> "" And IsNumeric(Replace(arrKeys(i), "ID_", "")) And IsNumeric(Request.Form(arrKeys(i))) Then
                    iID = Replace(arrKeys(i), "ID_", "")
                    strTemp = "APID" & iID
                    If Not IsNumeric(Request.Form(strTemp)) Then
                        Continue For
                    End If
                    dblAmOrPr = CDbl(Request.Form(strTemp))
                    ' Invariant culture keeps a dot as the decimal separator in the SQL text, so
                    ' 12.5 is written as "12.5", never "12,5".
                    strAmOrPr = dblAmOrPr.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    CompareLocation = ""
                    If Category = 1 Then
                        CompareLocation = " AND b.ProductGroupID=" & iID
                    ElseIf Category = 2 Then
                        CompareLocation = " AND c.ProductDeptID=" & iID
                    ElseIf Category = 3 Then
                        CompareLocation = " AND d.ProductID=" & iID
                    End If
                    ' A flag of 0 means the value is a percentage. ID_7=10 with APID7=0 gives
                    ' amount 0 and percent 10. With APID7=1 it gives amount 10 and percent 0.
                    If dblAmOrPr = 0 Then
                        strAmount = "0"
                        strInPercent = CDbl(Request.Form(arrKeys(i))).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        strAmount = CDbl(Request.Form(arrKeys(i))).ToString(System.Globalization.CultureInfo.InvariantCulture)
                        strInPercent = "0"
                    End If
                    ' Builds a comma list of the existing ProductIDs under the node. Rows 4 and 9
                    ' give ",4,9", and the leading comma is stripped to "4,9". An empty result
                    ' becomes "0", so IN (0) is still valid SQL.
                    tblTemp = objDB.List(strInAmOrPr & CompareLocation, objCnn)
                    strSpecialExclude = ""
                    Dim strTempEX As New Text.StringBuilder
                    For j = 0 To tblTemp.Rows.Count - 1
                        strTempEX = strTempEX.Append("," & tblTemp.Rows(j).Item("ProductID").ToString)
                    Next
                    strSpecialExclude = strTempEX.ToString
                    If Trim(strSpecialExclude) = "," Or Trim(strSpecialExclude) = "" Then
                        strSpecialExclude = "0"
                    Else
                        strSpecialExclude = Microsoft.VisualBasic.Right(strSpecialExclude, Len(strSpecialExclude) - 1)
                    End If

                    ' Running the delete before the insert makes a re-save replace the node's rows
                    ' instead of duplicating them.
                    If TypeID = 100 Then
                        strDelete = "DELETE FROM PromotionProducts WHERE PriceGroupID=" & LinkID.ToString & " AND ProductID IN (" & strSpecialExclude & ")"
                    ElseIf TypeID = 6 Then
                        strDelete = "DELETE FROM PromotionBonusProduct WHERE PriceGroupID=" & LinkID.ToString & " AND ProductID IN (" & strSpecialExclude & ")"
                    ElseIf TypeID = 10 Then
                        strDelete = "DELETE FROM RewardProducts WHERE RewardPointID=" & LinkID.ToString & " AND ProductID IN (" & strSpecialExclude & ")"
                    Else
                        strDelete = "DELETE FROM CommissionProducts WHERE CommissionID=" & LinkID.ToString & " AND ProductID IN (" & strSpecialExclude & ")"
                    End If
                    ' A value of 0 leaves both parts "0". No insert is then built, so only the
                    ' delete runs and the node's products are removed from the list.
                    If strAmount = "0" And strInPercent = "0" Then
                        strAdd = ""
                    ElseIf TypeID = 100 Then
                        strAdd = "INSERT INTO PromotionProducts (PriceGroupID,DiscountAmount,DiscountPercent,AmountOrPercent,ProductID) " & _
                                "SELECT " & LinkID.ToString & "," & strAmount & "," & strInPercent & "," & strAmOrPr & "," & _
                                strProductLift & CompareLocation

                    ElseIf TypeID = 6 Then
                        ' Bonus rows are further limited to ProductSet 0, 1 or 3.
                        strAdd = "INSERT INTO PromotionBonusProduct (PriceGroupID,DiscountAmount,DiscountPercent,AmountOrPercent,ProductID) " & _
                            "SELECT " & _
                            LinkID.ToString & "," & strAmount & "," & strInPercent & "," & strAmOrPr & "," & _
                            strProductLift & CompareLocation & " AND d.ProductSet IN (0,1,3) "

                    ElseIf TypeID = 10 Then

                        ' Points come only from strAmount. With APID 0, strAmount is "0", so
                        ' ProductPoints is inserted as 0 while the posted value is ignored.
                        strAdd = "INSERT INTO RewardProducts (RewardPointID,ProductPoints,ProductID) " & _
                                   " SELECT " & LinkID.ToString & "," & strAmount & "," & _
                                   strProductLift & CompareLocation
                    Else

                        strAdd = "INSERT INTO CommissionProducts (CommissionID,CommAmount,CommPercent,AmountOrPercent,ProductID) " & _
                           "SELECT " & LinkID.ToString & "," & strAmount & "," & strInPercent & "," & strAmOrPr & "," & _
                           strProductLift & CompareLocation

                    End If


                    If Trim(strDelete) <> "" Then
                        objDB.sqlExecute(strDelete, objCnn)

                    End If
                    ' The insert runs only after the delete, so the final rows reflect only this
                    ' posted value.
                    If Trim(strAdd) <> "" Then

                        objDB.sqlExecute(strAdd, objCnn)
                    End If
                End If
            End If
        Next
        Return "Success"
    End Function

    ''' <summary>
    ''' A CommLevelID of 0 adds no level filter. The rows are ordered by commission and then by
    ''' start. AUDCommLevel depends on that order to treat row i+1 as the next tier.
    ''' </summary>
    Public Function CommLevel(ByVal CommLevelID As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL, sqlWhere As String
        sqlWhere = ""

        If CommLevelID <> 0 And IsNumeric(CommLevelID) Then
            sqlWhere = sqlWhere & " AND CommLevelID=" & CommLevelID.ToString
        End If
        ' And binds tighter than Or, so this reads as (CommissionID > 0) Or (CommissionID = -1).
        ' Zero and other negatives return levels for every commission.
        If CommissionID > 0 And IsNumeric(CommissionID) Or CommissionID = -1 Then
            sqlWhere = sqlWhere & " AND CommissionID=" & CommissionID.ToString
        End If
        strSQL = "SELECT * FROM CommissionLevels WHERE 0=0 " & sqlWhere & " ORDER BY CommissionID,CommLevelStart"
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Type 1 returns only the highest CommLevelStart, and any other Type also returns the highest
    ''' CommLevelEnd. A CommissionID of 0 takes the maxima across all commissions.
    ''' </summary>
    Public Function MaxCommLevel(ByVal Type As Integer, ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlWhere, Field, strSQL As String
        sqlWhere = ""
        Field = ""
        If CommissionID <> 0 And IsNumeric(CommissionID) Then
            sqlWhere = sqlWhere & " AND CommissionID=" & CommissionID.ToString
        End If
        If Type = 1 Then
            Field = "MAX(CommLevelStart) As CommLevelStart"
        Else
            Field = "MAX(CommLevelStart) As CommLevelStart,MAX(CommLevelEnd) As CommLevelEnd"
        End If

        strSQL = "SELECT " & Field & " FROM CommissionLevels WHERE 0=0 " & sqlWhere
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Action is "Add", "Update" or "Delete". The result is "Invalid input", the exception text
    ''' when a statement throws, or "Success".
    ''' </summary>
    Public Function AUDCommLevel(ByVal Action As String, ByVal CommLevelID As Integer, ByVal CommissionID As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim tblMax As DataTable
        Dim i As Integer
        Dim dblAmount As Double
        Dim strSQL, strSQL1, strCommExtra, strCommLevelOverRate As String
        ' The levels are read before any change, so the positions of the neighbouring rows match
        ' their state before this action.
        tblMax = CommLevel(0, CommissionID, objCnn)

        ' The optional over-rate and extra fields default to "0". Thousands separators are
        ' stripped, so "1,000" is written as 1000.
        If Not IsNumeric(Request.Form("CommLevelOverPercent")) Then
            strCommLevelOverRate = "0"
        Else
            strCommLevelOverRate = Replace(Request.Form("CommLevelOverPercent"), ",", "").ToString
        End If
        If Not IsNumeric(Request.Form("CommExtra")) Then
            strCommExtra = "0"
        Else
            strCommExtra = Replace(Request.Form("CommExtra"), ",", "").ToString
        End If

        ' Add and Update need all five fields to be numeric. Delete needs none of them.
        If (Action = "Add" Or Action = "Update") And Not (IsNumeric(Request.Form("CommissionID")) And IsNumeric(Request.Form("CommLevelStart")) And IsNumeric(Request.Form("CommLevelEnd")) And IsNumeric(Request.Form("CommLevelPercent")) And IsNumeric(Request.Form("CommExtraAOrP"))) Then
            Return "Invalid input"
        End If

        strSQL = ""
        strSQL1 = ""
        If Action = "Add" Then
            strSQL = "INSERT INTO CommissionLevels " & _
              "(CommissionID,CommLevelStart,CommLevelEnd,CommLevelPercent,CommLevelOverPercent,CommExtra,CommExtraAOrP) values (" & _
             Request.Form("CommissionID") & "," & _
             Replace(Request.Form("CommLevelStart"), ",", "") & "," & _
             Replace(Request.Form("CommLevelEnd"), ",", "") & "," & _
             Replace(Request.Form("CommLevelPercent"), ",", "") & "," & _
             strCommLevelOverRate & "," & strCommExtra & "," & Request.Form("CommExtraAOrP") & ")"
        ElseIf Action = "Update" Then
            strSQL = "UPDATE CommissionLevels SET CommissionID=" & Request.Form("CommissionID") & _
             ",CommLevelStart=" & Replace(Request.Form("CommLevelStart"), ",", "") & _
             ",CommLevelEnd=" & Replace(Request.Form("CommLevelEnd"), ",", "") & _
             ",CommLevelPercent=" & Replace(Request.Form("CommLevelPercent"), ",", "") & _
             ",CommLevelOverPercent=" & strCommLevelOverRate & _
             ",CommExtra=" & strCommExtra & _
             ",CommExtraAOrP=" & Request.Form("CommExtraAOrP") & " WHERE CommLevelID=" & CommLevelID.ToString
            ' When the updated level is not the last one, the next level's start is set to the new
            ' end. With tiers 0–1000 and 1000–5000, updating the first to end at 1500 sets the
            ' second to start at 1500.00.
            For i = 0 To tblMax.Rows.Count - 1
                If i <> tblMax.Rows.Count - 1 Then
                    If tblMax.Rows(i).Item("CommLevelID") = CommLevelID Then

                        dblAmount = Request.Form("CommLevelEnd")
                        ' Format adds two decimals and grouping, and Replace then strips the
                        ' commas. 1500 becomes "1,500.00" and then "1500.00".
                        strSQL1 = "UPDATE CommissionLevels SET CommLevelStart=" & Replace(Format(dblAmount, "##,##0.00"), ",", "") & " WHERE CommLevelID=" & tblMax.Rows(i + 1).Item("CommLevelID").ToString
                    End If
                End If
            Next
        ElseIf Action = "Delete" And IsNumeric(CommLevelID) Then
            strSQL = "DELETE FROM CommissionLevels WHERE CommLevelID=" & CommLevelID.ToString
            ' Deleting the first level resets the next level's start to 0. Deleting a middle level
            ' gives the next level the previous level's end. Deleting the last level needs no
            ' adjustment. With tiers 0–1000, 1000–5000 and 5000–9000, deleting the middle one
            ' moves the third to start at 1000.00.
            For i = 0 To tblMax.Rows.Count - 1
                If tblMax.Rows(i).Item("CommLevelID") = CommLevelID Then

                    If i = 0 Then
                        If tblMax.Rows.Count > 1 Then
                            strSQL1 = "UPDATE CommissionLevels SET CommLevelStart=0 WHERE CommLevelID=" & tblMax.Rows(i + 1).Item("CommLevelID").ToString
                        End If
                    ElseIf i <> tblMax.Rows.Count - 1 Then
                        dblAmount = tblMax.Rows(i - 1).Item("CommLevelEnd")
                        strSQL1 = "UPDATE CommissionLevels SET CommLevelStart=" & Replace(Format(dblAmount, "##,##0.00"), ",", "") & " WHERE CommLevelID=" & tblMax.Rows(i + 1).Item("CommLevelID").ToString
                    Else
                        strSQL1 = ""
                    End If
                End If
            Next
        End If
        ' The main statement runs first and the neighbour adjustment second. If the first one
        ' throws, the adjustment is not attempted.
        Try
            objDB.sqlExecute(strSQL, objCnn)
            If Trim(strSQL1) <> "" Then
                objDB.sqlExecute(strSQL1, objCnn)
            End If

        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "Success"
    End Function

End Class
