Imports System
Imports System.Data
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
''' <summary>
''' Data access for members, member groups, user-defined member data, credit-money payments, smart
''' cards and service packages. Each method builds SQL text, runs it through objDB on the connection
''' the caller passes in, and returns a DataTable, a reader, a status string or a Boolean. The class
''' holds no connection and no per-call state of its own. Many lookups treat a zero or negative ID
''' argument as "no filter".
''' </summary>
Public Class CMembers
    ''' <summary>
    ''' The shared helper every method uses. List fills a DataTable, sqlExecute runs a statement,
    ''' and sqlRetrive returns a MySqlDataReader.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Date values from this helper are concatenated into SQL without added quotes, so
    ''' CurrentDateTime, CurrentDate and FormatDate must return complete SQL literals. FormatDate
    ''' results are compared with "InvalidDate" before use. Some methods declare a local variable of
    ''' the same name that hides this field.
    ''' </summary>
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    ''' <summary>
    ''' Used only by ChkDynamicAdd and ChkDynamicGroupAdd to count rows in the user-defined data
    ''' tables.
    ''' </summary>
    Dim DBInfo As New DBInfo
    ''' <summary>
    ''' Row 0 of PropertyInfo(1) carries the HeadOrBranch, ImportDataToCopyTable, YearSetting and
    ''' SystemEditionID settings read across this class. Only the ChkDynamic methods use this field;
    ''' the other methods create their own CPreferences.
    ''' </summary>
    Dim getProp As New CPreferences

    ''' <summary>
    ''' Type picks the query. 1 returns members joined to their group. 2 returns groups left-joined
    ''' to group properties and product levels, and 3 is the same as an inner join. 4 returns
    ''' groups, 5 returns members, and any other value returns all non-deleted groups. Types 1 and 4
    ''' leave out MemberGroupID 0 and 1.
    ''' </summary>
    Public Function GetMemberInfo(ByVal Type As Integer, ByVal MemberGroupID As Integer, ByVal MemberID As Integer, ByVal MemberShopID As Integer, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp As DataTable
        Dim strCodeOrder As String
        subQuery = ""
        ' CodeOrder casts MemberCode to a number so codes sort numerically when the caller orders
        ' by it. For example "9" comes before "10", which text order would reverse. Only Type 1
        ' selects it.
        strCodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        ' The default sort is by group name. OrderByParam is inserted as raw ORDER BY text, so it
        ' must name columns of the chosen query.
        If Trim(OrderByParam) = "" Then OrderByParam = "MemberGroupName"
        ' The filters name aliases a (Members), b (MemberGroup) and c (MemberGroupProp). A caller
        ' passes a negative value for any filter whose alias the chosen Type's query does not
        ' define. For example, Type 4 defines only b and Type 5 only a.
        If IsNumeric(MemberGroupID) And MemberGroupID >= 0 Then
            subQuery = subQuery & " AND b.MemberGroupID=" & MemberGroupID.ToString
        ElseIf MemberGroupID = -2 Then
            subQuery = subQuery & " AND a.InsertAtProductLevelID=0"
        End If
        If IsNumeric(MemberID) And MemberID >= 0 Then
            subQuery = subQuery & " AND a.MemberID=" & MemberID.ToString
        End If
        If IsNumeric(MemberShopID) And MemberShopID >= 0 Then
            subQuery = subQuery & " AND c.MemberShopID=" & MemberShopID.ToString
        End If
        ' b.Deleted=0 and b.MemberGroupID>1 in the WHERE clause also drop members whose group row
        ' is missing, so this LEFT JOIN returns only matched pairs.
        If Type = 1 Then
            strQuery = "SELECT " & strCodeOrder & ",a.*,b.* FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1" & subQuery & " ORDER BY " & OrderByParam
        ElseIf Type = 2 Then
            strQuery = "SELECT * FROM MemberGroup b LEFT OUTER JOIN MemberGroupProp c ON b.MemberGroupID=c.MemberGroupID LEFT OUTER JOIN ProductLevel d ON c.MemberShopID=d.ProductLevelID WHERE b.Deleted=0" & subQuery & " ORDER BY " & OrderByParam
        ElseIf Type = 3 Then
            strQuery = "SELECT * FROM MemberGroup b, MemberGroupProp c, ProductLevel d WHERE b.MemberGroupID=c.MemberGroupID AND c.MemberShopID=d.ProductLevelID AND b.Deleted=0" & subQuery & " ORDER BY " & OrderByParam
        ElseIf Type = 4 Then
            strQuery = "SELECT * FROM MemberGroup b WHERE b.Deleted=0 AND MemberGroupID > 1" & subQuery & " ORDER BY " & OrderByParam
        ElseIf Type = 5 Then
            strQuery = "SELECT * FROM Members a WHERE a.Deleted=0" & subQuery & " ORDER BY " & OrderByParam
        Else
            strQuery = "SELECT * FROM MemberGroup b WHERE b.Deleted=0" & subQuery & " ORDER BY " & OrderByParam
        End If
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Soft-deletes by setting Deleted=1 and stamping UpdateDate. The row stays in Members, and the
    ''' Deleted=0 conditions in the search methods hide it. Returns "Success", or the exception text
    ''' when the statement fails.
    ''' </summary>
    Public Function DeleteMemberData(ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim DateTimeUtil As New MyDateTime
        Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
        Dim strQuery As String
        If IsNumeric(MemberID) Then
            strQuery = "UPDATE Members SET Deleted=1,UpdateDate=" & strCurrentDate & " WHERE MemberID=" & MemberID.ToString
            Try
                objDB.sqlExecute(strQuery, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
            Return "Success"
        Else
            Return "Cannot delete"
        End If
    End Function

    ''' <summary>
    ''' Writes the password text into MemberPassword with single quotes doubled so the SQL literal
    ''' stays intact, and stamps UpdateDate. Returns "Success" or the exception text.
    ''' </summary>
    Public Function ChangeMemberPassword(ByVal MemberID As Integer, ByVal MemberPassword As String, ByVal objCnn As MySqlConnection) As String
        Dim DateTimeUtil As New MyDateTime
        Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
        Dim strQuery As String
        If IsNumeric(MemberID) Then
            strQuery = "UPDATE Members SET MemberPassword = '" & Replace(MemberPassword, "'", "''") & "',UpdateDate=" & strCurrentDate & " WHERE MemberID = " & MemberID.ToString
            Try
                objDB.sqlExecute(strQuery, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
            Return "Success"
        Else
            Return "Cannot update password"
        End If
    End Function

    ''' <summary>
    ''' Works in two steps. First it collects the MemberShopIDs already linked in MemberGroupProp,
    ''' optionally for one group or one shop. Then it returns the non-deleted ProductLevel rows
    ''' whose ID is not among them, sorted by ProductLevelOrder unless told otherwise.
    ''' </summary>
    Public Function GetShopInfo(ByVal MemberGroupID As Integer, ByVal MemberShopID As Integer, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim subQuery As String = ""
        Dim i As Integer
        Dim StrFilter As String = ""
        If Trim(OrderByParam) = "" Then OrderByParam = "ProductLevelOrder"
        If IsNumeric(MemberGroupID) And MemberGroupID >= 0 Then
            subQuery = subQuery & " AND MemberGroupID=" & MemberGroupID.ToString
        End If
        If IsNumeric(MemberShopID) And MemberShopID >= 0 Then
            subQuery = subQuery & " AND MemberShopID=" & MemberShopID.ToString
        End If
        Dim strQuery, strTmpQuery As String
        Dim rsTmp As DataTable
        rsTmp = New DataTable
        strTmpQuery = "SELECT MemberShopID FROM MemberGroupProp WHERE 0=0" & subQuery
        rsTmp = objDB.List(strTmpQuery, objCnn)
        ' Shops 2 and 5 produce ",2,5"; the leading comma is cut below to give "2,5".
        For i = 0 To rsTmp.Rows.Count - 1
            StrFilter = StrFilter & "," & rsTmp.Rows(i).Item("MemberShopID").ToString
        Next
        ' With no linked shops the list would be empty, and "NOT IN ()" is not valid SQL. The list
        ' becomes "0" instead, which keeps the statement valid and excludes only a level with ID
        ' 0.
        If Trim(StrFilter) = "," Or Trim(StrFilter) = "" Then
            StrFilter = "0"
        Else
            StrFilter = Right(StrFilter, Len(StrFilter) - 1)
        End If
        strQuery = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID NOT IN (" & StrFilter & ") ORDER BY " & OrderByParam
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Lists each card with the sum of MoneyValue over its SmartcardHistory rows as TotalValue.
    ''' Because of the LEFT JOIN, cards with no history still appear, with a NULL total. IntParam(0)
    ''' of 0 or more limits the list to one user type.
    ''' </summary>
    Public Function GetSmartCardInfo(ByVal IntParam() As Integer, ByVal StringParam() As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim SubQuery As String = ""
        Dim OrderParam As String = "a.UserType,a.SmartcardID"
        If IsNumeric(IntParam(0)) And IntParam(0) >= 0 Then
            SubQuery = SubQuery & " AND a.UserType=" & IntParam(0).ToString
        End If
        ' History rows are matched on both SmartcardID and UserType, so the same card ID under
        ' another user type keeps a separate total.
        strQuery = "SELECT SUM(MoneyValue) AS TotalValue, a.SmartcardID,a.UserType,a.UserID,a.Activated,b.Description FROM SmartCard a LEFT OUTER JOIN SmartcardUserType b ON a.UserType=b.SmartcardTypeID LEFT OUTER JOIN SmartcardHistory c ON a.SmartcardID=c.SmartcardID AND a.UserType=c.UserType WHERE Deleted=0" & SubQuery & " GROUP BY a.SmartcardID,a.UserType,a.UserID,a.Activated,b.Description ORDER BY " & OrderParam
        Dim rsTmp As DataTable
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Lists transactions with TransactionStatusID 2, a receipt ID and a PayTypeID 5 payment line,
    ''' one row per payment line. AmountPaid is summed from PayByCreditMoney. Only the first 100
    ''' rows in OrderParam order are returned; the default order is the payer name.
    ''' </summary>
    Public Function SearchCreditMoney(ByVal DateFrom As String, ByVal DateTo As String, ByVal ExtraVar() As String, ByVal LangID As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim SubQuery As String = ""
        ' Both dates must be present and are inserted as ready-made SQL date literals. BETWEEN
        ' includes both ends.
        If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
            SubQuery = SubQuery & " AND SaleDate BETWEEN " & DateFrom & " AND " & DateTo
        End If
        ' ExtraVar(0) is a partial payer-name match, ExtraVar(1) a transaction ID list, and
        ' ExtraVar(2) a Paid value. A blank or negative ExtraVar(2) leaves the paid state
        ' unfiltered.
        If Trim(ExtraVar(0)) <> "" Then SubQuery = SubQuery & " AND (PaidByName LIKE '%" & Replace(ExtraVar(0), "'", "''") & "%')"
        If Trim(ExtraVar(1)) <> "" Then SubQuery = SubQuery & " AND a.TransactionID IN (" & CPromotions.ToIDList(ExtraVar(1)) & ")"
        If IsNumeric(ExtraVar(2)) AndAlso ExtraVar(2) >= 0 Then SubQuery = SubQuery & " AND b.Paid=" & ExtraVar(2)
        If Trim(OrderParam) = "" Then OrderParam = "PaidByName"
        ' Every join matches on TransactionID and ComputerID together, the pair that identifies a
        ' transaction in these tables. Because SUM runs over a left join, AmountPaid is NULL for a
        ' payment line with no PayByCreditMoney rows yet.
        strQuery = "SELECT a.ShopID,a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate,b.PayDetailID,b.PaidByName,b.Amount,b.Paid,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,SUM(c.PayAmount) AS AmountPaid FROM OrderTransaction a LEFT OUTER JOIN PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID LEFT OUTER JOIN PayByCreditMoney c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID LEFT OUTER JOIN Members d ON a.MemberDiscountID=d.MemberID WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0 AND b.PayTypeID=5 AND a.Deleted=0 " & SubQuery & " GROUP BY a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate,b.PayDetailID,b.PaidByName,b.Amount,b.Paid,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,a.ShopID Order By " & OrderParam & " LIMIT 0, 100"
        Dim rsTmp As DataTable
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Records credit-money payments posted from a form. Each field whose key contains "ID:"
    ''' carries the target in its key and the amount in its value. All fields are checked before any
    ''' statement runs, so "Error1" (non-numeric amount) or "Error2" (amount above the limit)
    ''' returns with nothing written. Returns "OK" after writing.
    ''' </summary>
    Public Function UpdateCreditMoney(ByVal Request As Object, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer
        Dim PayID As Integer
        Dim ArrParam As String()
        Dim k As Integer
        Dim TmpCollection As NameValueCollection = Request.Form
        Dim KeyTmpCollection As String() = TmpCollection.AllKeys
        Dim TmpQuery As String()
        Dim TotalRec As Integer
        Dim rsTMP As DataTable

        ' The next PayID is one above the highest among PayByCreditMoney rows with CMTransactionID
        ' and CMComputerID both 0. MAX over no rows gives NULL, so numbering then starts at 1.
        rsTMP = objDB.List("select Max(PayID) AS MaxPayID from PayByCreditMoney where CMTransactionID=0 AND CMComputerID=0", objCnn)
        If Not IsNumeric(rsTMP.Rows(0).Item("MaxPayID")) Then
            PayID = 1
        Else
            PayID = rsTMP.Rows(0).Item("MaxPayID") + 1
        End If
        Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
        Dim strCurrentTmpDate As String = DateTimeUtil.CurrentDate()
        ' Statements are collected in TmpQuery and executed only after the loop. This is what
        ' keeps a rejected field from leaving earlier payments written.
        ReDim TmpQuery(-1)
        For i = 0 To KeyTmpCollection.GetUpperBound(0)
            If KeyTmpCollection(i).IndexOf("ID:") <> -1 Then
                ' After "ID:" is removed, the key splits into ComputerID, TransactionID, maximum
                ' amount, MemberID and PayDetailID. For example, "ID:3:1005:250:42:7" gives
                ' computer 3, transaction 1005, limit 250, member 42 and pay detail 7.
                Dim strParam As String = Replace(KeyTmpCollection(i), "ID:", "", 1, -1)
                ArrParam = strParam.Split(":")
                ' Blank fields are skipped, so only rows the user filled in produce payments.
                If Trim(Request.Form(KeyTmpCollection(i))) <> "" Then
                    If Not IsNumeric(Request.Form(KeyTmpCollection(i))) Then Return "Error1"
                    If CDbl(Request.Form(KeyTmpCollection(i))) > CDbl(ArrParam(2)) Then Return "Error2"
                    ReDim Preserve TmpQuery(TotalRec)
                    ' IntegerText reduces each ID part to a plain integer and throws
                    ' FormatException on anything else. Each insert takes the next PayID in turn.
                    TmpQuery(TotalRec) = "INSERT INTO PayByCreditMoney (PayID,TransactionID,ComputerID,MemberID,PaidStaffID,PayAmount,InsertDate,PayDate) values (" & PayID.ToString & "," & IntegerText(ArrParam(1)) & "," & IntegerText(ArrParam(0)) & "," & IntegerText(ArrParam(3)) & "," & StaffID.ToString & "," & Request.Form(KeyTmpCollection(i)).ToString & "," & strCurrentDate & "," & strCurrentTmpDate & ")"
                    TotalRec = TotalRec + 1
                    PayID = PayID + 1
                    ' Paying exactly the limit settles the line. With limit 250, an entry of 250
                    ' also sets PayDetail 7 to Paid=1, while an entry of 100 only records the
                    ' payment.
                    If CDbl(Request.Form(KeyTmpCollection(i))) = CDbl(ArrParam(2)) Then
                        ReDim Preserve TmpQuery(TotalRec)
                        TmpQuery(TotalRec) = "UPDATE PayDetail SET Paid=1 WHERE PayDetailID=" & IntegerText(ArrParam(4)) & " AND TransactionID=" & IntegerText(ArrParam(1)) & " AND ComputerID=" & IntegerText(ArrParam(0))
                        TotalRec = TotalRec + 1
                    End If
                End If
            End If
        Next
        ' Statements run in the order built, so each payment insert comes before its PayDetail
        ' update.
        For k = 0 To TotalRec - 1
            objDB.sqlExecute(TmpQuery(k), objCnn)
        Next
        Return "OK"
    End Function

    ''' <summary>
    ''' Accepts a whole number with an optional sign and surrounding spaces, parsed in invariant
    ''' culture, and returns its canonical text: " +042 " becomes "42". Nothing, decimals, grouped
    ''' digits such as "1,000" and values outside the Long range throw FormatException, which the
    ''' callers let propagate.
    ''' </summary>
    Private Function IntegerText(ByVal Value As Object) As String
        Dim Parsed As Long
        If Value Is Nothing OrElse Not Long.TryParse(Value.ToString, NumberStyles.Integer, CultureInfo.InvariantCulture, Parsed) Then
            Throw New FormatException("Invalid integer value.")
        End If
        Return Parsed.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Type 1 marks the selected PayDetail lines paid and Type 2 marks them unpaid. Any other Type,
    ''' or a failing statement, returns False. SelectedItems goes through CPromotions.ToIDList to
    ''' form the IN list.
    ''' </summary>
    Public Function ChangeCreditMoneyStatus(ByVal Type As Integer, ByVal SelectedItems As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim strQuery As String
        If Type = 1 Then
            strQuery = "UPDATE PayDetail SET Paid = 1 WHERE PayDetailID IN ( " & CPromotions.ToIDList(SelectedItems) & " )"
        ElseIf Type = 2 Then
            strQuery = "UPDATE PayDetail SET Paid = 0 WHERE PayDetailID IN ( " & CPromotions.ToIDList(SelectedItems) & " )"
        Else
            Return False
        End If
        Try
            objDB.sqlExecute(strQuery, objCnn)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns members with their group, matched by partial code, name and phone text. Each
    ''' non-blank argument is trimmed, has its quotes doubled, and adds a LIKE '%...%' condition
    ''' joined with AND.
    ''' </summary>
    Public Function SearchMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp As DataTable
        Dim strCodeOrder As String
        subQuery = ""
        strCodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        If Trim(OrderByParam) = "" Then OrderByParam = "MemberGroupName"
        Dim getProp As New CPreferences
        Dim PropertyRecord As DataTable = getProp.PropertyInfo(1, objCnn)
        ' When HeadOrBranch is 1, only members with a non-NULL UpdateDate are listed.
        If PropertyRecord.Rows(0).Item("HeadOrBranch") = 1 Then
            subQuery &= " AND a.UpdateDate is not NULL "
        End If
        If Trim(MemberCode) <> "" Then
            subQuery = subQuery & " AND a.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            subQuery = subQuery & " AND a.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            subQuery = subQuery & " AND a.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            subQuery = subQuery & " AND a.MemberTelephone LIKE '%" & Trim(Replace(MemberTelephone, "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            subQuery = subQuery & " AND a.MemberMobile LIKE '%" & Trim(Replace(MemberMobile, "'", "''")) & "%'"
        End If
        ' MemberGroupID is passed as text; "-1" and "0" both mean any group.
        If Trim(MemberGroupID) <> "" AndAlso (MemberGroupID <> "-1" And MemberGroupID <> 0) Then
            subQuery = subQuery & " AND a.MemberGroupID=" & MemberGroupID
        End If
        ' With no condition at all, "0=1" returns no rows rather than every member. Passing
        ' MemberGroupID "-1" is how a caller asks for the full list.
        If Trim(subQuery) = "" And MemberGroupID <> "-1" Then
            subQuery = " And 0=1"
        End If
        strQuery = "SELECT " & strCodeOrder & ",a.*,b.* FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1" & subQuery & " ORDER BY " & OrderByParam
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Forwards with both insert dates set to New DateTime, which the full overload treats as no
    ''' date range, and with former-code search off.
    ''' </summary>
    Public Function SearchMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal OrderByParam As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return SearchMember(MemberGroupID, MemberCode, MemberFirstName, MemberLastName, MemberTelephone, MemberMobile, New DateTime, New DateTime, False, OrderByParam, LangID, objCnn)
    End Function

    ''' <summary>
    ''' Same forwarding as the overload above, but lets the caller also search former member codes.
    ''' </summary>
    Public Function SearchMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, isIncludeSearchFromMemberCode As Boolean, ByVal OrderByParam As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return SearchMember(MemberGroupID, MemberCode, MemberFirstName, MemberLastName, MemberTelephone, MemberMobile, New DateTime, New DateTime, isIncludeSearchFromMemberCode, OrderByParam, LangID, objCnn)
    End Function

    ''' <summary>
    ''' Applies the same text filters as the basic overload. It adds optional matching on former
    ''' codes, an InputDate range, and the province name in language LangID.
    ''' </summary>
    Public Function SearchMember(ByVal MemberGroupID As String, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal insertDateStart As DateTime, ByVal insertDateEnd As DateTime, ByVal isIncludeSearchFromOldCode As Boolean, ByVal OrderByParam As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsHistoryMemberCode As DataTable
        Dim rsTmp As DataTable
        Dim strCodeOrder As String
        Dim validQuery As String

        subQuery = ""

        Dim memberIDQuery As String = ""
        ' An exact match in HistoryOfChangeMemberCode yields the members who once had this code.
        ' Their IDs become a list such as "4, 9" after Mid cuts the trailing ", ".
        If MemberCode <> "" And isIncludeSearchFromOldCode = True Then
            Dim queryHistory As String = "Select Distinct MemberID From HistoryOfChangeMemberCode Where ChangeFromMemberCode = '" + Replace(MemberCode, "'", "''") + "' "
            rsHistoryMemberCode = objDB.List(queryHistory, objCnn)
            Dim i As Integer
            For i = 0 To rsHistoryMemberCode.Rows.Count - 1
                memberIDQuery &= rsHistoryMemberCode.Rows(i).Item("MemberID") & ", "
            Next
            If memberIDQuery <> "" Then
                memberIDQuery = Mid(memberIDQuery, 1, Len(memberIDQuery) - 2)
            End If
        End If


        strCodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        If Trim(OrderByParam) = "" Then OrderByParam = "MemberGroupName"
        Dim getProp As New CPreferences
        Dim PropertyRecord As DataTable = getProp.PropertyInfo(1, objCnn)
        If PropertyRecord.Rows(0).Item("HeadOrBranch") = 1 Then
            subQuery &= " AND a.UpdateDate is not NULL "
        End If

        ' validQuery starts as "1=1" so each LIKE condition can be appended with AND. It joins the
        ' WHERE clause only when at least one condition was appended.
        validQuery = " 1=1 "
        If Trim(MemberCode) <> "" Then
            validQuery = validQuery & " AND a.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            validQuery = validQuery & " AND a.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            validQuery = validQuery & " AND a.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            validQuery = validQuery & " AND a.MemberTelephone LIKE '%" & Trim(Replace(MemberTelephone, "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            validQuery = validQuery & " AND a.MemberMobile LIKE '%" & Trim(Replace(MemberMobile, "'", "''")) & "%'"
        End If
        ' Former-code matches are ORed with the text conditions. Searching "A100" therefore finds
        ' members whose current code contains it and members who used to have code "A100".
        If validQuery <> "" And memberIDQuery <> "" Then
            validQuery = "((" & validQuery & ") OR (a.MemberID IN (" & memberIDQuery & "))) "
        ElseIf validQuery = "" And memberIDQuery <> "" Then
            validQuery = " a.MemberID IN (" & memberIDQuery & ") "
        End If

        If Trim(validQuery) <> "1=1" Then
            subQuery = subQuery & " AND " & validQuery
        End If
        If Trim(MemberGroupID) <> "" AndAlso (MemberGroupID <> "-1" And MemberGroupID <> 0) Then
            subQuery = subQuery & " AND a.MemberGroupID=" & MemberGroupID
        End If
        ' Both dates must differ from New DateTime. The end is moved one day forward and compared
        ' with <, so a range of 1 March to 31 March covers all of 31 March, up to 1 April 00:00.
        If insertDateStart <> New DateTime And insertDateEnd <> New DateTime Then
            insertDateEnd = insertDateEnd.AddDays(1)
            Dim strStartDate As String = DateTimeUtil.FormatDate(insertDateStart.Day, insertDateStart.Month, insertDateStart.Year)
            Dim strEndDate As String = DateTimeUtil.FormatDate(insertDateEnd.Day, insertDateEnd.Month, insertDateEnd.Year)

            ' FormatDate signals a bad date with "InvalidDate". In that case the date range is
            ' dropped rather than breaking the query.
            If Trim(strStartDate) <> "InvalidDate" And Trim(strEndDate) <> "InvalidDate" Then
                subQuery = subQuery & " AND (a.InputDate >= " & strStartDate & " AND a.InputDate < " & strEndDate & ")"
            End If
        End If
        ' Same empty-search rule as the basic overload: no condition and a group other than "-1"
        ' returns nothing.
        If Trim(subQuery) = "" And MemberGroupID <> "-1" Then
            subQuery = " And 0=1"
        End If
        ' The language test sits on the ON clause. Members with no province, or no province name
        ' in that language, still appear, with NULL province columns.
        strQuery = "SELECT " & strCodeOrder & ",a.*,b.*,c.* FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID  LEFT OUTER JOIN Provinces c ON a.MemberProvince=c.ProvinceID AND c.LangID=" & LangID.ToString & " WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1" & subQuery & " ORDER BY " & OrderByParam
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Forwards with both insert dates set to New DateTime, which turns off the InputDate range.
    ''' </summary>
    Public Function SearchMember(ByRef MemberIDList As String, ByVal MemberGroup As Object, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal GenderValue As Integer, ByVal OrderByParam As String, ByVal AgeSel As Integer, ByVal FromAge As String, ByVal ToAge As String, ByVal SelMonth As String, ByVal SelYear As String, ByVal SelMonth1 As String, ByVal SelYear1 As String, ByVal SelMonth2 As String, ByVal SelYear2 As String, ByVal DynamicString() As String, ByVal StaffID As Integer, ByVal ProvinceGroup As Object, ByVal MemberCity As String, ByVal ExpireRange As Integer, ByVal OnlyNotExpire As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return SearchMember(MemberIDList, MemberGroup, MemberCode, MemberFirstName, MemberLastName, MemberTelephone, MemberMobile, GenderValue, OrderByParam, AgeSel, FromAge, ToAge, SelMonth, SelYear, SelMonth1, SelYear1, SelMonth2, SelYear2, DynamicString, StaffID, ProvinceGroup, MemberCity, ExpireRange, New DateTime, New DateTime, OnlyNotExpire, LangID, objCnn)
    End Function

    ''' <summary>
    ''' Combines multi-select group and province lists, user-defined option filters, text matches,
    ''' gender, an expiry window, three birthday modes and an insert-date range. It returns the
    ''' members and writes their IDs into MemberIDList as "-1,id,id" for later IN lists such as
    ''' MemberResult's. Unlike the other overloads, OrderByParam here is a whole clause including
    ''' "ORDER BY".
    ''' </summary>
    Public Function SearchMember(ByRef MemberIDList As String, ByVal MemberGroup As Object, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal GenderValue As Integer, ByVal OrderByParam As String, ByVal AgeSel As Integer, ByVal FromAge As String, ByVal ToAge As String, ByVal SelMonth As String, ByVal SelYear As String, ByVal SelMonth1 As String, ByVal SelYear1 As String, ByVal SelMonth2 As String, ByVal SelYear2 As String, ByVal DynamicString() As String, ByVal StaffID As Integer, ByVal ProvinceGroup As Object, ByVal MemberCity As String, ByVal ExpireRange As Integer, ByVal insertDateStart As DateTime, ByVal insertDateEnd As DateTime, ByVal OnlyNotExpire As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery, strGroupList, strQueryTmp As String
        Dim rsTmp, rsDyna As DataTable
        Dim TotalDynamic As Integer
        Dim strCodeOrder As String
        Dim j, k, i, GroupRecord, TotalRecs As Integer
        Dim ProvinceQuery As String
        Dim endDate As String
        Dim beginDate As String
        Dim TmpEndDate As DateTime
        Dim SelLanguage As CultureInfo
        Dim CurrentDate As String

        subQuery = ""
        strCodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        ' The default includes the ORDER BY keywords because the value is appended after the WHERE
        ' text as is.
        If Trim(OrderByParam) = "" Then OrderByParam = " ORDER BY MemberFirstName,MemberLastName"
        strGroupList = ""
        ' MemberGroup and ProvinceGroup are late-bound list controls; only their Items, Selected
        ' and Value members are read.
        For GroupRecord = 0 To MemberGroup.Items.Count - 1
            If MemberGroup.Items(GroupRecord).Selected = True Then
                strGroupList = strGroupList & "," & MemberGroup.Items(GroupRecord).Value.ToString
            End If
        Next
        ' Selecting groups 3 and 5 gives "0,3,5,0". The wrapping zeros let ",-1," be found even
        ' when -1 is the first or last selection, and -1 means any group.
        If Trim(strGroupList) <> "" Then strGroupList = "0" & strGroupList & ",0"

        ProvinceQuery = ""
        ' Only positive province values are kept. The leading "-1" yields a list such as
        ' "-1,10,12".
        For k = 0 To ProvinceGroup.Items.Count - 1
            If ProvinceGroup.Items(k).Selected = True Then
                If ProvinceGroup.Items(k).Value > 0 Then ProvinceQuery = ProvinceQuery & "," & ProvinceGroup.Items(k).Value.ToString
            End If
        Next
        If Trim(ProvinceQuery) <> "" Then
            ProvinceQuery = "-1" & ProvinceQuery

            subQuery = subQuery & " AND a.MemberProvince IN (" & ProvinceQuery & ")"
        End If

        ' Search by dynamic member data
        strQueryTmp = ""
        TotalDynamic = 0
        ' Returns the staff member's chosen search columns in Ordering order. DynamicString(k)
        ' holds the selected option IDs for row k, so the array and these rows must line up one to
        ' one.
        rsDyna = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " ORDER BY Ordering", objCnn)
        ' Each filled column adds "(UDDID=x AND OptionID IN (...))". The first one also opens an
        ' outer parenthesis, later ones join with OR, and the parenthesis is closed after the
        ' loop.
        For k = 0 To rsDyna.Rows.Count - 1
            If Trim(DynamicString(k)) <> "" Then
                If TotalDynamic = 0 Then
                    strQueryTmp = strQueryTmp & " AND ( (UDDID=" & rsDyna.Rows(k).Item("UDDID").ToString & " AND OptionID IN (" & CPromotions.ToIDList(DynamicString(k)) & ") )"
                Else
                    strQueryTmp = strQueryTmp & " OR (UDDID=" & rsDyna.Rows(k).Item("UDDID").ToString & " AND OptionID IN (" & CPromotions.ToIDList(DynamicString(k)) & ") )"
                End If
                TotalDynamic = TotalDynamic + 1
            End If
        Next
        If Trim(strQueryTmp) <> "" Then
            strQueryTmp = strQueryTmp & " ) "
            ' Counting distinct UDDIDs per member shows how many filled columns that member
            ' matched. Only members reaching TotalDynamic matched all of them. With two filled
            ' columns, a member matching just one has TotalRecord 1 and is dropped.
            rsTmp = objDB.List("SELECT MemberStaffID AS MemberID, count(DISTINCT UDDID) AS TotalRecord FROM UserDefineValue WHERE MemberOrStaff=1 " & strQueryTmp & " group by MemberStaffID", objCnn)
            strQueryTmp = ""
            TotalRecs = rsTmp.Rows.Count - 1
            For j = 0 To TotalRecs
                If rsTmp.Rows(j).Item("TotalRecord") >= TotalDynamic Then
                    strQueryTmp = strQueryTmp & "," & rsTmp.Rows(j).Item("MemberID").ToString
                End If
            Next
            ' When no member matched every column, "0=1" makes the search return nothing instead
            ' of ignoring the option filters.
            If Trim(strQueryTmp) <> "" Then
                subQuery = subQuery & " AND a.MemberID IN (0" & strQueryTmp & ")"
            Else
                subQuery = subQuery & " AND 0=1"
            End If
        End If


        Dim getProp As New CPreferences
        Dim PropertyRecord As DataTable = getProp.PropertyInfo(1, objCnn)
        If PropertyRecord.Rows(0).Item("HeadOrBranch") = 1 Then
            subQuery &= " AND a.UpdateDate is not NULL "
        End If
        If Trim(MemberCode) <> "" Then
            subQuery = subQuery & " AND a.MemberCode LIKE '%" & Trim(Replace(MemberCode, "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            subQuery = subQuery & " AND a.MemberFirstName LIKE '%" & Trim(Replace(MemberFirstName, "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            subQuery = subQuery & " AND a.MemberLastName LIKE '%" & Trim(Replace(MemberLastName, "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            subQuery = subQuery & " AND a.MemberTelephone LIKE '%" & Trim(Replace(MemberTelephone, "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            subQuery = subQuery & " AND a.MemberMobile LIKE '%" & Trim(Replace(MemberMobile, "'", "''")) & "%'"
        End If
        If Trim(MemberCity) <> "" Then
            subQuery = subQuery & " AND a.MemberCity LIKE '%" & Trim(Replace(MemberCity, "'", "''")) & "%'"
        End If
        ' The province join has no language condition, so the language is applied here. "p.LangID
        ' is NULL" keeps members without a province.
        If LangID > 0 Then
            subQuery = subQuery & " AND (p.LangID=" & LangID.ToString & " OR p.LangID is NULL)"
        End If
        If GenderValue <> 0 Then
            subQuery = subQuery & " AND a.MemberGender=" & GenderValue.ToString
        End If
        ' The group filter applies only when groups were selected and -1 was not among them.
        If Trim(strGroupList) <> "" AndAlso strGroupList.IndexOf(",-1,") = -1 Then
            subQuery = subQuery & " AND a.MemberGroupID IN (" & strGroupList & ")"
        End If
        SelLanguage = CultureInfo.InvariantCulture

        ' Today's date as an ODBC date escape, built with invariant culture so its digits and
        ' calendar do not follow the server's culture settings.
        CurrentDate = "{ d '" & System.DateTime.Now.ToString("yyyy-MM-dd", SelLanguage) & "' }"

        ' ExpireRange 7 lists members whose expiry is set and falls before today plus 8 days.
        ' Members already expired also match unless OnlyNotExpire removes them. The year is
        ' formatted with invariant culture for the same reason as CurrentDate.
        If ExpireRange > 0 Then
            TmpEndDate = DateAdd("d", ExpireRange + 1, Date.Now)
            endDate = DateTimeUtil.FormatDate(Day(TmpEndDate), Month(TmpEndDate), TmpEndDate.ToString("yyyy", SelLanguage))
            subQuery = subQuery & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration < " & endDate & "))"
        End If
        ' Keeps members expiring today or later, and members with no expiry date.
        If OnlyNotExpire = True Then
            subQuery = subQuery & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration >= " & CurrentDate & ") Or a.MemberExpiration is NULL)"
        End If

        ' AgeSel chooses the birthday filter. 1 is an age range counted in calendar years, 2 is a
        ' single month and/or year, and 3 is a month-year span.
        If AgeSel = 1 Then
            If IsNumeric(FromAge) And IsNumeric(ToAge) Then
                Dim SelectDateBegin As DateTime
                Dim SelectDateEnd As DateTime
                ' Ages are counted from 1 January of the current year Y. Ages 20 to 30 give
                ' birthdays from 1 Jan (Y-30) up to, but not including, 1 Jan (Y-19), which covers
                ' birth years Y-30 through Y-20.
                SelectDateBegin = New DateTime(Year(Now), 1, 1, 0, 0, 0)
                SelectDateEnd = New DateTime(Year(Now), 1, 1, 0, 0, 0)
                Dim LowerYear As Integer = 1 - CInt(FromAge)
                Dim HigherYear As Integer = 0 - CInt(ToAge)
                SelectDateBegin = DateAdd("yyyy", LowerYear, SelectDateBegin).ToString("yyyy-MM-dd HH:mm:ss", SelLanguage)
                SelectDateEnd = DateAdd("yyyy", HigherYear, SelectDateEnd).ToString("yyyy-MM-dd HH:mm:ss", SelLanguage)
                ' endDate holds the later bound and beginDate the earlier one, matching the >= and
                ' < in the condition below.
                endDate = DateTimeUtil.FormatDate(Day(SelectDateBegin), Month(SelectDateBegin), SelectDateBegin.ToString("yyyy", SelLanguage))
                beginDate = DateTimeUtil.FormatDate(Day(SelectDateEnd), Month(SelectDateEnd), SelectDateEnd.ToString("yyyy", SelLanguage))
                If Trim(endDate) <> "InvalidDate" And Trim(beginDate) <> "InvalidDate" Then
                    subQuery = subQuery & " AND (a.MemberBirthDay >= " & beginDate & " AND a.MemberBirthDay < " & endDate & ")"
                End If
            End If
        ElseIf AgeSel = 2 Then
            If IsNumeric(SelMonth) Then subQuery = subQuery & " AND MONTH(a.MemberBirthDay)=" & SelMonth
            If IsNumeric(SelYear) Then subQuery = subQuery & " AND YEAR(a.MemberBirthDay)=" & SelYear
        ElseIf AgeSel = 3 Then
            ' With all four parts, months 3/2020 to 5/2021 give birthdays from 1 March 2020 up to,
            ' but not including, 1 June 2021. Here the names are reversed: endDate holds the start
            ' and beginDate the month after the end.
            If IsNumeric(SelMonth1) And IsNumeric(SelMonth2) And IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                Dim SelectDateBegin As DateTime
                Dim SelectDateEnd As DateTime
                SelectDateBegin = New DateTime(SelYear1, SelMonth1, 1, 0, 0, 0)
                SelectDateEnd = New DateTime(SelYear2, SelMonth2, 1, 0, 0, 0)
                SelectDateBegin = DateAdd("m", 0, SelectDateBegin).ToString("yyyy-MM-dd HH:mm:ss", SelLanguage)
                SelectDateEnd = DateAdd("m", 1, SelectDateEnd).ToString("yyyy-MM-dd HH:mm:ss", SelLanguage)
                endDate = DateTimeUtil.FormatDate(Day(SelectDateBegin), Month(SelectDateBegin), Year(SelectDateBegin))
                beginDate = DateTimeUtil.FormatDate(Day(SelectDateEnd), Month(SelectDateEnd), Year(SelectDateEnd))
                If Trim(endDate) <> "InvalidDate" And Trim(beginDate) <> "InvalidDate" Then
                    subQuery = subQuery & " AND (a.MemberBirthDay >= " & endDate & " AND a.MemberBirthDay < " & beginDate & ")"
                End If
            ElseIf IsNumeric(SelMonth1) And IsNumeric(SelMonth2) Then
                subQuery = subQuery & " AND ( MONTH(a.MemberBirthDay)>=" & SelMonth1 & " AND MONTH(a.MemberBirthDay)<=" & SelMonth2 & ")"
            ElseIf IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                subQuery = subQuery & " AND ( YEAR(a.MemberBirthDay)>=" & SelYear1 & " AND YEAR(a.MemberBirthDay)<=" & SelYear2 & ")"
            End If
        End If

        ' Uses the same inclusive end-day handling as the other overload's InputDate range.
        If insertDateStart <> New DateTime And insertDateEnd <> New DateTime Then
            insertDateEnd = insertDateEnd.AddDays(1)
            Dim strStartDate As String = DateTimeUtil.FormatDate(insertDateStart.Day, insertDateStart.Month, insertDateStart.Year)
            Dim strEndDate As String = DateTimeUtil.FormatDate(insertDateEnd.Day, insertDateEnd.Month, insertDateEnd.Year)

            If Trim(strStartDate) <> "InvalidDate" And Trim(strEndDate) <> "InvalidDate" Then
                subQuery = subQuery & " AND (a.InputDate >= " & strStartDate & " AND a.InputDate < " & strEndDate & ")"
            End If
        End If

        ' No condition and no -1 selection returns nothing rather than every member.
        If Trim(subQuery) = "" And strGroupList.IndexOf(",-1,") = -1 Then
            subQuery = " And 0=1"
        End If

        strQuery = "SELECT " & strCodeOrder & ",a.*,b.*,p.ProvinceName FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID LEFT OUTER JOIN Provinces p ON a.MemberProvince=p.ProvinceID WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1 " & subQuery & " " & OrderByParam
        rsTmp = objDB.List(strQuery, objCnn)
        ' MemberIDList is rebuilt from the returned rows. The leading "-1" gives "-1" when nothing
        ' matched, or a list such as "-1,12,40".
        MemberIDList = ""
        For i = 0 To rsTmp.Rows.Count - 1
            MemberIDList = MemberIDList & "," & rsTmp.Rows(i).Item("MemberID").ToString
        Next
        MemberIDList = "-1" & MemberIDList
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns member contact and ID-document fields, with the province name in LangID, for the IDs
    ''' in MemberIDList. The reader must be closed before objCnn runs another command.
    ''' </summary>
    Public Function MemberResult(ByVal LangID As Integer, ByVal MemberIDList As String, ByVal objCnn As MySqlConnection) As MySqlDataReader
        Dim rsTmp As MySqlDataReader
        rsTmp = objDB.sqlRetrive("select m.MemberCode,m.MemberFirstName,m.MemberLastName,m.MemberGender,MemberAddress1,MemberAddress2,MemberCity,ProvinceName,MemberZipCode,MemberTelephone,MemberMobile,MemberEmail,MemberBirthDay,InputDate,MemberExpiration,MemberFax,MemberAdditional,MemberIDNumber,MemberIDIssueDate,MemberIDExpiration,MemberBlood,Activated from Members m left outer join Provinces p ON m.MemberProvince=p.ProvinceID AND p.LangID=" & LangID.ToString & " where MemberID IN (" & MemberIDList & ")", objCnn)
        Return rsTmp
    End Function


    ''' <summary>
    ''' Returns a reader over every user-defined value of non-deleted members. Each row is one value
    ''' with its definition, type name and option name, ordered by member and then UDDID.
    ''' MemberIDList "-99" means all members.
    ''' </summary>
    Public Function GetBussinessType(ByVal MemberIDList As String, ByVal objCnn As MySqlConnection) As MySqlDataReader
        Dim rsTmp As MySqlDataReader
        Dim strMemberList As String = ""
        If MemberIDList <> "-99" Then
            strMemberList &= " AND m.MemberID IN (" & MemberIDList & ")"
        End If
        ' The option join stays outer so text, number and date values, which have no matching
        ' option row, still appear.
        rsTmp = objDB.sqlRetrive("select m.MemberID,m.MemberCode,a.UDDID,a.UDDTypeID,d.UDDTypeName,a.UDDName,b.OptionID,c.OptionName,b.UDVText,b.UDVValue,b.UDVDate from members m inner join userdefinevalue b ON m.memberid=b.MemberStaffID inner join userdefinedata a ON a.MemberOrStaff=b.MemberOrStaff AND a.UDDID=b.UDDID inner join UDDType d ON a.UDDTypeID=d.UDDTypeID LEFT outer join UserDefineOption c ON b.OptionID=c.OptionID AND b.UDDID=c.UDDID where b.MemberOrStaff=1 AND m.Deleted=0 " & strMemberList & " order by m.MemberID,a.UDDID ", objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Uses the same query and the same "-99" rule as GetBussinessType.
    ''' </summary>
    Public Function MemberUDDResult(ByVal MemberIDList As String, ByVal objCnn As MySqlConnection) As MySqlDataReader
        Dim rsTmp As MySqlDataReader
        Dim strMemberList As String = ""
        If MemberIDList <> "-99" Then
            strMemberList &= " AND m.MemberID IN (" & MemberIDList & ")"
        End If
        rsTmp = objDB.sqlRetrive("select m.MemberID,m.MemberCode,a.UDDID,a.UDDTypeID,d.UDDTypeName,a.UDDName,b.OptionID,c.OptionName,b.UDVText,b.UDVValue,b.UDVDate from members m inner join userdefinevalue b ON m.memberid=b.MemberStaffID inner join userdefinedata a ON a.MemberOrStaff=b.MemberOrStaff AND a.UDDID=b.UDDID inner join UDDType d ON a.UDDTypeID=d.UDDTypeID LEFT outer join UserDefineOption c ON b.OptionID=c.OptionID AND b.UDDID=c.UDDID where b.MemberOrStaff=1 AND m.Deleted=0 " & strMemberList & " order by m.MemberID,a.UDDID ", objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns per-member sales totals for the given shops, members and SaleDate range, sorted by
    ''' TotalSale descending. ShopIDList and MemberIDList go into IN lists exactly as written.
    ''' </summary>
    Public Function MemberSaleReports(ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopIDList As String, ByVal MemberIDList As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String = ""
        Dim UpdateDateString As String
        Dim strHeaderShopID As String
        Dim getProp As New CPreferences
        Dim hasAddZeros As Integer
        Dim strAdditionalZero As String = ""
        Dim PropertyRecord As DataTable = getProp.PropertyInfo(1, objCnn)
        ' With ImportDataToCopyTable set to 1, the shop list is left-padded with zeros to four
        ' characters, so "7" becomes "0007". A list of four or more characters is unchanged.
        If PropertyRecord.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For hasAddZeros = 1 To 4 - Len(ShopIDList.ToString)
                strAdditionalZero = strAdditionalZero & "0"
            Next
            strHeaderShopID = strAdditionalZero & ShopIDList.ToString
        Else
            strHeaderShopID = ""
        End If
        UpdateDateString = ""
        If Trim(ShopIDList) <> "" Then strQuery = strQuery & " AND a.ShopID IN (" & ShopIDList & ")"
        If Trim(MemberIDList) <> "" Then strQuery = strQuery & " AND a.MemberDiscountID IN (" & MemberIDList & ")"
        ' Both bounds are SQL literals. The range includes StartDate and excludes EndDate.
        If StartDate <> "" And EndDate <> "" Then
            strQuery = strQuery & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        Dim GroupByString As String
        Dim OrderByString As String
        Dim ExtraQueryString As String
        Dim SelectString As String = ""
        Dim rsTmp As DataTable

        GroupByString = " TotalSale DESC"
        ExtraQueryString = "m.MemberID,m.MemberCode, CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberFullName, m.MemberMobile, m.MemberTelephone"
        SelectString = "m.MemberID,m.MemberFirstName,m.MemberLastName,m.MemberMobile, m.MemberTelephone"
        OrderByString = " Order By TotalSale DESC"
        ' Arguments bind by position. The filters become AdditionalQuery, the empty
        ' UpdateDateString becomes ExtraQuery, ExtraQueryString becomes the select list, and
        ' SelectString becomes the GROUP BY list. Each row is therefore one member with code, full
        ' name and phones.
        rsTmp = GroupingByReportMember(strQuery, UpdateDateString, ExtraQueryString, SelectString, OrderByString, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Sums ReceiptTotalAmount and ReceiptSalePrice and counts bills for transactions with DocType
    ''' 8, TransactionStatusID 2 and a receipt ID. Transactions are linked to members through
    ''' MemberDiscountID, then grouped and ordered by the caller's text.
    ''' </summary>
    Public Function GroupingByReportMember(ByVal AdditionalQuery As String, ByVal ExtraQuery As String, ByVal SelectString As String, ByVal GroupByString As String, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim TmpQuery As String
        Dim rsTmp As DataTable
        ' A bill is counted by its TransactionID and ComputerID pair, since the same TransactionID
        ' can occur under different computers.
        TmpQuery = "SELECT " & SelectString & ",SUM(a.ReceiptTotalAmount) As TotalQty,SUM(a.ReceiptSalePrice) As " _
                   & "TotalSale, count(distinct a.TransactionID,a.ComputerID) AS TotalBill FROM ordertransaction a, " _
                   & "Members m Where a.MemberDiscountID=m.MemberID AND a.ReceiptID > 0 AND a.DocType=8 AND a.TransactionStatusID=2 " & AdditionalQuery & ExtraQuery & "  GROUP BY " & GroupByString & OrderByString
        rsTmp = objDB.List(TmpQuery, objCnn)
        Return rsTmp
    End Function


    ''' <summary>
    ''' Produces a line-level member sales breakdown. It rebuilds three scratch tables, then spreads
    ''' transaction-level service charge, VAT and other discount across order lines in proportion to
    ''' each line's price. AdditionalQuery is spliced into every query here, so it may use only
    ''' aliases a, b and c, which all of them define.
    ''' </summary>
    Public Function GroupingByReportMemberOld(ByVal AdditionalQuery As String, ByVal ExtraQuery As String, ByVal SelectString As String, ByVal GroupByString As String, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim TmpQuery As String
        Dim rsTmp As DataTable
        ' Builds DummySaleReport: for each transaction and VAT type, the sale total of the lines
        ' in member transactions. The final query divides by it to get each line's share.
        TmpQuery = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.MemberDiscountID > 0 " & AdditionalQuery & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

        ' The scratch tables are dropped and recreated on each call, so they hold only this call's
        ' rows. The order of steps matters because each later table and the final query read the
        ' tables built before them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " & TmpQuery, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        ' Builds DummySaleBeforeVAT: one row per order line with its TotalRetailPrice and
        ' service-charge flag. Its primary key makes the insert fail if a line key repeats.
        TmpQuery = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,c.TotalRetailPrice AS SalePriceBeforeVAT " & _
       " FROM ordertransaction a, orderdetail b , orderdiscountdetail c WHERE a.TransactionID=b.TransactionID" & _
       " AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
       " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & AdditionalQuery

        objDB.sqlExecute("create table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        objDB.sqlExecute("insert into DummySaleBeforeVAT " & TmpQuery, objCnn)

        ' Builds DummyServiceCharge: for each transaction, the summed pre-VAT price of its
        ' service-charge lines. This is the base that the charge is shared over.
        TmpQuery = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"
        objDB.sqlExecute("create table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyServiceCharge " & TmpQuery, objCnn)

        ' A service-charge line carries SaleBeforeVAT × ServiceCharge / base. A line of 300 in a
        ' transaction with base 1000 and charge 50 carries 15.
        TmpQuery = "SELECT " & SelectString & ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge," & _
        "SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT," & _
        "SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT," & _
        "SUM(b.Amount) AS TotalAmount," & _
        "SUM(c.TotalPrice) AS TotalPrice," & _
        "SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice," & _
        "SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT, " & _
        " SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, " & _
        "SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, " & _
        "SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, " & _
        "SUM(c.MemberDiscount) AS MemberDiscount, " & _
        "SUM(c.StaffDiscount) AS StaffDiscount, " & _
        "SUM(c.CouponDiscount) AS CouponDiscount, " & _
        "SUM(c.VoucherDiscount) AS VoucherDiscount, " & _
        "SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, " & _
        "SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
        "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, " & _
        "SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
        " FROM ordertransaction a, orderdetail b , orderdiscountdetail c , DummySaleReport f, DummySaleBeforeVAT aa left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID  " & _
        " left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
        " left outer join Members m ON a.MemberDiscountID=m.MemberID WHERE a.TransactionID=b.TransactionID" & _
        " AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID=2 " & _
        "" & AdditionalQuery & ExtraQuery & "  GROUP BY " & GroupByString & OrderByString
        rsTmp = objDB.List(TmpQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Saves a posted user-defined data form, with each field stored under a new history group.
    ''' MemberStaffID 0 makes it use the highest MemberID below 1000000. Returns "Success"; failures
    ''' surface as exceptions.
    ''' </summary>
    Public Function AddUpdateUDDHistory(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim ReturnMsg As String = ""
        Dim TmpCollection As NameValueCollection
        Dim KeyTmpCollection() As String
        Dim TotalValue As Integer
        Dim rsTmp As New DataTable
        Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
        Dim i As Integer
        Dim strParam As String
        Dim ArrParam As String()
        Dim UDDID As String
        Dim MemberID As Integer
        Dim rsTmpDate As DataTable
        Dim strDDName, strMMName, strYYName As String
        Dim strDate As String
        Dim strYear As Integer
        Dim j As Integer
        Dim ArrValue As String()
        If Request.Form("MemberStaffID") = 0 Then
            rsTmpDate = objDB.List("SELECT MAX(MemberID) AS MaxID FROM Members WHERE MemberID < 1000000", objCnn)
            MemberID = rsTmpDate.Rows.Item(0).Item("MaxID")
        Else
            MemberID = Request.Form("MemberStaffID")
        End If
        ' The member's UpdateDate is stamped first, even if no field below holds a value.
        objDB.sqlExecute("Update Members SET UpdateDate=" & strCurrentDate & " WHERE MemberID=" & MemberID.ToString, objCnn)
        TmpCollection = Request.Form
        KeyTmpCollection = TmpCollection.AllKeys
        For i = 0 To KeyTmpCollection.GetUpperBound(0)
            ' Check whether it is the UDD value
            If KeyTmpCollection(i).IndexOf("_ID") <> -1 Then
                ' A field key splits on ":" into prefix, editor type and UDDID. For example,
                ' "dd_ID:5:12" gives type 5 and definition 12. A non-integer UDDID throws.
                strParam = KeyTmpCollection(i)
                ArrParam = strParam.Split(":")
                UDDID = IntegerText(ArrParam(2))
                ' Each field opens a new history group: one above the member's highest for this
                ' definition, or 1 when there is none or it is 0.
                rsTmp = objDB.List("SELECT MAX(HistoryGroupID) AS MAXID FROM UserDefineValue WHERE MemberOrStaff = " & IntegerText(Request.Form("MemberOrStaff")) & " AND MemberStaffID = " & MemberID.ToString & " AND UDDID=" & UDDID, objCnn)
                If IsDBNull(rsTmp.Rows(0).Item("MAXID")) Then
                    TotalValue = 1
                ElseIf rsTmp.Rows(0).Item("MAXID") = 0 Then
                    TotalValue = 1
                Else
                    TotalValue = rsTmp.Rows(0).Item("MAXID") + 1
                End If
                ' Text goes to UDVText, numbers to UDVValue, option lists to OptionID and dates to
                ' UDVDate. All carry the group number computed above.
                Select Case ArrParam(1)
                    Case 1
                        ' If it is Textbox
                        If Trim(Request.Form(KeyTmpCollection(i)).ToString) <> "" Then
                            objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVText,HistoryGroupID,InsertDate,InputStaff) values (" & MemberID.ToString & "," & IntegerText(Request.Form("MemberOrStaff")) & "," & UDDID & ",'" & Replace(Trim(Request.Form(KeyTmpCollection(i)).ToString), "'", "''") & "'," & TotalValue.ToString & "," & strCurrentDate & "," & IntegerText(Request.Form("StaffID")) & ")", objCnn)
                        End If
                    Case 2
                        ' If it is Numeric box
                        If IsNumeric(Request.Form(KeyTmpCollection(i)).ToString) Then
                            objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVValue,HistoryGroupID,InsertDate,InputStaff) values (" & MemberID.ToString & "," & IntegerText(Request.Form("MemberOrStaff")) & "," & UDDID & "," & Request.Form(KeyTmpCollection(i)).ToString & "," & TotalValue.ToString & "," & strCurrentDate & "," & IntegerText(Request.Form("StaffID")) & ")", objCnn)
                        End If
                    Case 3, 4
                        ' If it is Menu or Checkbox
                        ArrValue = Request.Form(KeyTmpCollection(i)).ToString.Split(",")
                        ' A checkbox list posts a value such as "3,7,0". Each non-zero entry
                        ' becomes its own row, so options 3 and 7 are stored and 0 is skipped.
                        ' CDbl throws on a non-numeric entry.
                        For j = 0 To ArrValue.Length - 1
                            If CDbl(ArrValue(j)) <> 0 Then
                                objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,OptionID,HistoryGroupID,InsertDate,InputStaff) values (" & MemberID.ToString & "," & IntegerText(Request.Form("MemberOrStaff")) & "," & UDDID & "," & IntegerText(ArrValue(j)) & "," & TotalValue.ToString & "," & strCurrentDate & "," & IntegerText(Request.Form("StaffID")) & ")", objCnn)
                            End If
                        Next
                    ' A date is posted as three fields, dd_, mm_ and yy_, and all of them contain
                    ' "_ID" and reach this case. Only the dd_ field triggers the insert, reading
                    ' its two siblings by name, so each date is stored once.
                    Case 5
                        ' If it is Datebox
                        If KeyTmpCollection(i).IndexOf("dd_ID") <> -1 Then
                            strDDName = "dd_ID:" & ArrParam(1) & ":" & ArrParam(2)
                            strMMName = "mm_ID:" & ArrParam(1) & ":" & ArrParam(2)
                            strYYName = "yy_ID:" & ArrParam(1) & ":" & ArrParam(2)
                            Dim getProp As New CPreferences
                            Dim PropertyRecord As DataTable = getProp.PropertyInfo(1, objCnn)
                            If IsNumeric(Request.Form(strYYName)) Then
                                ' With YearSetting 1, the posted year is reduced by 543 before
                                ' formatting, so 2567 becomes 2024.
                                If PropertyRecord.Rows(0).Item("YearSetting") = 1 Then
                                    strYear = Request.Form(strYYName) - 543
                                Else
                                    strYear = Request.Form(strYYName)
                                End If
                            End If
                            strDate = DateTimeUtil.FormatDate(Request.Form(strDDName), Request.Form(strMMName), strYear.ToString)
                            ' Invalid or empty dates are skipped without error.
                            If Trim(strDate) <> "InvalidDate" And Trim(strDate) <> "" Then
                                objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVDate,HistoryGroupID,InsertDate,InputStaff) values (" & MemberID.ToString & "," & IntegerText(Request.Form("MemberOrStaff")) & "," & UDDID & "," & strDate & "," & TotalValue.ToString & "," & strCurrentDate & "," & IntegerText(Request.Form("StaffID")) & ")", objCnn)
                            End If
                        End If
                End Select
            End If
        Next
        Return "Success"
    End Function

    ''' <summary>
    ''' Returns every history entry of the definitions matching the filters, with the staff who
    ''' entered it and the option name, ordered by definition and then history group. An ID of 0, or
    ''' MemberOrStaff of 0 or below, leaves that filter out.
    ''' </summary>
    Public Function UserDefineDataHistory1(ByVal UDDGID As Integer, ByVal UDDID As Integer, ByVal MemberOrStaff As Integer, ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp As DataTable
        subQuery = ""
        If UDDID <> 0 And IsNumeric(UDDID) Then
            subQuery = subQuery & " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberOrStaff > 0 Then
            subQuery = subQuery & " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If
        If UDDGID <> 0 And IsNumeric(UDDGID) Then
            subQuery = subQuery & " AND a.UDDGID=" & UDDGID.ToString
        End If
        If MemberID <> 0 And IsNumeric(MemberID) Then
            subQuery = subQuery & " AND b.MemberStaffID=" & MemberID.ToString
        End If
        ' "b.HistoryGroupID > 0" in the WHERE clause drops definitions with no stored values, so
        ' only matched value rows are returned.
        strQuery = "SELECT a.*,b.*,c.StaffFirstName,c.StaffLastName,d.OptionName FROM UserDefineData a LEFT OUTER JOIN UserDefineValue b ON a.UDDID=b.UDDID LEFT OUTER JOIN Staffs c ON b.InputStaff=c.StaffID LEFT OUTER JOIN UserDefineOption d ON b.OptionID=d.OptionID WHERE a.deleted=0 AND b.HistoryGroupID > 0 " & subQuery & " ORDER BY a.UDDID,b.HistoryGroupID"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Deletes the listed value rows, then renumbers the history groups of UDDID so they run 1, 2,
    ''' 3 without gaps. Always returns True.
    ''' </summary>
    Public Function DeleteHistory(ByVal HistoryIDList As String, ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim i, k, n As Integer
        Dim ArrParam() As String
        Dim OptionIDs() As String
        Dim strResult As String
        Dim strQuery As String = ""
        ' Entries are comma-separated, each in the form
        ' "MemberStaffID:UDDID:OptionIDs:HistoryGroupID:MemberOrStaff" with option IDs joined by
        ' ";". For example, "12:4:3;7:2:1" deletes options 3 and 7 of definition 4 in group 2 for
        ' member 12. Shorter entries get fewer conditions, and a part that is not an integer
        ' throws.
        Dim ArrHistoryIDList() As String = HistoryIDList.Split(",")
        Dim rsMaxHistory As DataTable
        For i = 0 To ArrHistoryIDList.Length - 1
            ArrParam = ArrHistoryIDList(i).Split(":")
            strQuery = ""
            For k = 0 To ArrParam.Length - 1
                ' Member Staff ID
                If k = 0 Then
                    strQuery = strQuery & " MemberStaffID=" & IntegerText(ArrParam(k))
                ElseIf k = 1 Then
                    ' UDD ID
                    strQuery = strQuery & " AND UDDID=" & IntegerText(ArrParam(k))
                ElseIf k = 2 Then
                    ' Option ID
                    OptionIDs = ArrParam(k).Split(";"c)
                    For n = 0 To OptionIDs.Length - 1
                        OptionIDs(n) = IntegerText(OptionIDs(n))
                    Next
                    strQuery = strQuery & " AND OptionID IN (" & String.Join(",", OptionIDs) & ")"
                ElseIf k = 3 Then
                    strQuery = strQuery & " AND HistoryGroupID=" & IntegerText(ArrParam(k))
                ElseIf k = 4 Then
                    ' Member Or Staff
                    strQuery = strQuery & " AND MemberOrStaff=" & IntegerText(ArrParam(k))
                End If
            Next
            strResult = "DELETE FROM UserDefineValue WHERE " & strQuery
            objDB.sqlExecute(strResult, objCnn)
        Next

        ' Renumbering covers all rows of this UDDID together, across members, in HistoryGroupID
        ' order. Each new distinct old number maps to the next new one, so groups 1,3,3,6 become
        ' 1,2,2,3.
        rsMaxHistory = objDB.List("SELECT * FROM UserDefineValue WHERE HistoryGroupID > 0 AND UDDID=" & UDDID.ToString & " ORDER BY HistoryGroupID", objCnn)
        Dim g As Integer = 1
        strResult = ""
        For i = 0 To rsMaxHistory.Rows.Count - 1
            strResult = " UPDATE UserDefineValue SET HistoryGroupID=" & g.ToString & _
            " WHERE MemberStaffID=" & rsMaxHistory.Rows(i).Item("MemberStaffID").ToString & _
            " AND  UDDID=" & rsMaxHistory.Rows(i).Item("UDDID").ToString & _
            " AND  OptionID=" & rsMaxHistory.Rows(i).Item("OptionID").ToString & _
            " AND  HistoryGroupID=" & rsMaxHistory.Rows(i).Item("HistoryGroupID").ToString & _
            " AND  MemberOrStaff=" & rsMaxHistory.Rows(i).Item("MemberOrStaff").ToString
            objDB.sqlExecute(strResult, objCnn)
            If i < rsMaxHistory.Rows.Count - 1 Then
                If rsMaxHistory.Rows(i).Item("HistoryGroupID") <> rsMaxHistory.Rows(i + 1).Item("HistoryGroupID") Then
                    g = g + 1
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same as UserDefineDataHistory1, but restricted to definitions with UDDPropID 2 or 3. It
    ''' omits staff names and returns every column of the joined tables.
    ''' </summary>
    Public Function UserDefineDataHistory(ByVal UDDGID As Integer, ByVal UDDID As Integer, ByVal MemberOrStaff As Integer, ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp As DataTable
        subQuery = ""
        If UDDID <> 0 And IsNumeric(UDDID) Then
            subQuery = subQuery & " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberOrStaff > 0 Then
            subQuery = subQuery & " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If
        If UDDGID <> 0 And IsNumeric(UDDGID) Then
            subQuery = subQuery & " AND a.UDDGID=" & UDDGID.ToString
        End If
        If MemberID <> 0 And IsNumeric(MemberID) Then
            subQuery = subQuery & " AND b.MemberStaffID=" & MemberID.ToString
        End If
        strQuery = "SELECT * FROM UserDefineData a LEFT OUTER JOIN UserDefineValue b ON a.UDDID=b.UDDID LEFT OUTER JOIN UserDefineOption d ON b.OptionID=d.OptionID WHERE a.deleted=0 AND b.HistoryGroupID > 0 AND a.UDDPropID IN (2,3) " & subQuery & " ORDER BY a.UDDID,b.HistoryGroupID"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns one row with the highest HistoryGroupID under the same filters as
    ''' UserDefineDataHistory, or NULL when nothing matches.
    ''' </summary>
    Public Function GetMaxHistory(ByVal UDDGID As Integer, ByVal UDDID As Integer, ByVal MemberOrStaff As Integer, ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp As DataTable
        subQuery = ""
        If UDDID <> 0 And IsNumeric(UDDID) Then
            subQuery = subQuery & " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberOrStaff > 0 Then
            subQuery = subQuery & " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If
        If UDDGID <> 0 And IsNumeric(UDDGID) Then
            subQuery = subQuery & " AND a.UDDGID=" & UDDGID.ToString
        End If
        If MemberID <> 0 And IsNumeric(MemberID) Then
            subQuery = subQuery & " AND b.MemberStaffID=" & MemberID.ToString
        End If
        strQuery = "SELECT MAX(HistoryGroupID) AS MaxHistoryGroupID FROM UserDefineData a LEFT OUTER JOIN UserDefineValue b ON a.UDDID=b.UDDID LEFT OUTER JOIN UserDefineOption d ON b.OptionID=d.OptionID WHERE a.deleted=0 AND b.HistoryGroupID > 0 " & subQuery & " ORDER BY a.UDDID,b.HistoryGroupID"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns one row per package entry with member, product, sale, serving staff and receipt
    ''' details. A filter argument of 0 leaves that filter out. An entry with several staff rows
    ''' appears once per staff member.
    ''' </summary>
    Public Function GetPackageData(ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID > 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberID=" & MemberID.ToString
        If PackageID > 0 And IsNumeric(PackageID) Then SubQuery = SubQuery & " AND a.PackageID=" & PackageID.ToString
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then SubQuery = SubQuery & " AND a.ProductLevelID=" & ProductLevelID.ToString

        ' PrimaryKey joins PackageHistoryID, OrderDetailID, TransactionID and ComputerID with ":",
        ' writing 0 where no order line is linked, for example "5:0:0:0". EachPackagePrice adds
        ' CommissionPriceVAT when the package's VATType is 1.
        strQuery = "SELECT CONCAT(b.PackageHistoryID,':',IF(d.OrderDetailID is NULL,'0',d.OrderDetailID),':',IF(d.TransactionID is NULL,'0',d.TransactionID),':',IF(d.ComputerID is NULL,'0',d.ComputerID)) AS PrimaryKey,a.*,c.MemberFirstName,c.MemberLastName,b.ProductCode AS PackageProductCode,IF(a.PackageDisplayName is NULL,p.ProductName,a.PackageDisplayName) AS ProductName,e.SaleDate,d.StartTime,d.DurationTime,f.StaffFirstName,f.StaffLastName,b.PackageStatus,b.PackageHistoryID, a.PackageNote,b.CommissionPrice,IF(a.VATType=1,b.CommissionPrice+b.CommissionPriceVAT,b.CommissionPrice) AS EachPackagePrice,e.ReceiptID,e.ReceiptMonth,e.ReceiptYear,od.SalePrice,DocumentTypeHeader,e.TransactionID AS TID, e.ComputerID AS CID FROM PackageDetail a LEFT OUTER JOIN PackageHistory b ON a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN Members c ON a.MemberID=c.MemberID LEFT OUTER JOIN OrderDiscountDetail od ON a.TransactionID=od.TransactionID AND a.ComputerID=od.ComputerID AND a.OrderDetailID=od.OrderDetailID LEFT OUTER JOIN OrderDetail d ON b.TransactionID=d.TransactionID AND b.ComputerID=d.ComputerID AND b.OrderDetailID=d.OrderDetailID LEFT OUTER JOIN OrderTransaction e ON d.TransactionID=e.TransactionID AND d.ComputerID=e.ComputerID LEFT OUTER JOIN Products p ON d.ProductID=p.ProductID LEFT OUTER JOIN OrderStaffDetail sd ON d.OrderDetailID=sd.OrderDetailID AND d.TransactionID=sd.TransactionID AND d.ComputerID=sd.ComputerID LEFT OUTER JOIN Staffs f ON sd.StaffID=f.StaffID left outer join DocumentType z ON e.CloseComputerID=z.ComputerID AND z.LangID=1 AND z.DocumentTypeID=8 WHERE 0=0 " & SubQuery & " Order By a.MemberID,e.ReceiptYear desc,e.ReceiptMonth desc,e.ReceiptID desc,d.StartTime,b.ProductCode"
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Lists package entries, pricing each one by its share of the package sale price.
    ''' </summary>
    Public Function GetPackageDataOld(ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID > 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberID=" & MemberID.ToString
        If PackageID > 0 And IsNumeric(PackageID) Then SubQuery = SubQuery & " AND a.PackageID=" & PackageID.ToString

        Dim strTMPQuery As String
        ' A level filter also fixes both product level joins, so entries whose products sit under
        ' another level drop out.
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then SubQuery = SubQuery & " AND a.ProductLevelID=" & ProductLevelID.ToString & " AND pl.ProductLevelID=" & ProductLevelID.ToString & " AND pl1.ProductLevelID=" & ProductLevelID.ToString
        ' DummyPackage holds the rounded commission total of the given package and level and is
        ' rebuilt on each call. With CommissionPrice 200, total 1000 and sale price 5000, an
        ' entry's EachPackagePrice is 1000.
        strTMPQuery = "select PackageID,ProductLevelID,Round(SUM(CommissionPrice)) AS TotalSum FROM PackageHistory WHERE PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString & " GROUP BY PackageID,ProductLevelID "
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPackage", objCnn)
        objDB.sqlExecute("create table DummyPackage (PackageID int, ProductLevelID int, TotalSum decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyPackage " & strTMPQuery, objCnn)
        strQuery = "SELECT a.*,c.MemberFirstName,c.MemberLastName,g.ProductName,e.SaleDate,d.StartTime,d.DurationTime,f.StaffFirstName,f.StaffLastName,b.PackageStatus,b.PackageHistoryID, h.ProductName AS PackageName,a.PackageNote,b.CommissionPrice,pl.ProductLevelID,e.ReceiptID,e.ReceiptMonth,e.ReceiptYear,od.SalePrice,b.CommissionPrice*od.SalePrice/TotalSUM As EachPackagePrice,DocumentTypeHeader,e.TransactionID AS TID, e.ComputerID AS CID FROM PackageDetail a LEFT OUTER JOIN PackageHistory b ON a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN DummyPackage dp ON a.PackageID=dp.PackageID AND a.ProductLevelID=dp.ProductLevelID LEFT OUTER JOIN Members c ON a.MemberID=c.MemberID LEFT OUTER JOIN OrderDiscountDetail od ON a.TransactionID=od.TransactionID AND a.ComputerID=od.ComputerID AND a.OrderDetailID=od.OrderDetailID LEFT OUTER JOIN OrderDetail d ON b.TransactionID=d.TransactionID AND b.ComputerID=d.ComputerID AND b.OrderDetailID=d.OrderDetailID LEFT OUTER JOIN OrderTransaction e ON d.TransactionID=e.TransactionID AND d.ComputerID=e.ComputerID LEFT OUTER JOIN Staffs f ON d.StaffID=f.StaffID LEFT OUTER JOIN Products g ON b.ProductCode=g.ProductCode LEFT OUTER JOIN Products h ON a.ProductCode=h.ProductCode LEFT OUTER JOIN ProductDept pd ON h.ProductDeptID=pd.ProductDeptID LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID LEFT OUTER JOIN ProductLevel pl ON pg.ProductLevelID=pl.ProductLevelID LEFT OUTER JOIN ProductDept pd1 ON g.ProductDeptID=pd1.ProductDeptID LEFT OUTER JOIN ProductGroup pg1 ON pd1.ProductGroupID=pg1.ProductGroupID LEFT OUTER JOIN ProductLevel pl1 ON pg1.ProductLevelID=pl1.ProductLevelID left outer join DocumentType z ON e.CloseComputerID=z.ComputerID AND z.LangID=1 AND z.DocumentTypeID=8 WHERE g.Deleted=0 AND h.Deleted=0 " & SubQuery & " Order By a.MemberID,b.PackageStatus DESC,e.SaleDate,d.StartTime,g.ProductName"
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Returns the DisplayNum service products a member bought most, by summed quantity. It counts
    ''' order lines with ProductSetType 3, -1, -3 or -4 and OrderStatusID 1 or 5. MemberID 0 covers
    ''' all members.
    ''' </summary>
    Public Function GetTopService(ByVal MemberID As Integer, ByVal DisplayNum As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberDiscountID=" & MemberID.ToString
        strQuery = "SELECT SUM(b.Amount) AS totalAmount, c.ProductName FROM OrderTransaction a, OrderDetail b , Products c  WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.ProductID=c.ProductID AND b.ProductSetType IN (3,-1,-3,-4) AND b.OrderStatusID IN (1,5) " & SubQuery & " GROUP BY c.ProductName ORDER BY totalAmount DESC LIMIT 0," & DisplayNum.ToString
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Ranks staff by the number of those same lines they are attached to. Lines without staff are
    ''' counted together under NULL staff columns.
    ''' </summary>
    Public Function GetTopStaff(ByVal MemberID As Integer, ByVal DisplayNum As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberDiscountID=" & MemberID.ToString
        ' The comma-joined tables are in parentheses because in MySQL a comma binds more loosely
        ' than JOIN. Without them, the ON clause could not refer to b.
        strQuery = "SELECT count(*) AS totalNum ,d.StaffFirstName, d.StaffLastName, d.StaffID " & _
        " FROM (OrderTransaction a, OrderDetail b , Products c) LEFT OUTER JOIN OrderStaffDetail os ON b.TransactionID=os.TransactionID AND b.ComputerID=os.ComputerID AND b.OrderDetailID=os.OrderDetailID LEFT OUTER JOIN Staffs d  ON os.StaffID=d.StaffID " & _
        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.ProductID=c.ProductID AND b.ProductSetType IN (3,-1,-3,-4)" & _
        " AND b.OrderStatusID IN (1,5) " & SubQuery & _
        " GROUP BY d.StaffID, d.StaffFirstName, d.StaffLastName ORDER BY totalNum DESC LIMIT 0," & DisplayNum.ToString
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Returns one row per package of the member. totalUsed is the sum of PackageStatus and
    ''' totalNum the count of entries, so statuses 1,1,0 give 2 and 3. Entries with negative status
    ''' are excluded. A package with no history rows still appears, with totalNum 0.
    ''' </summary>
    Public Function GetMemberPackage(ByVal MemberID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberID=" & MemberID.ToString
        strQuery = "SELECT a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate, sum(PackageStatus) AS totalUsed, count(PackageStatus) AS totalNum, od.SalePrice, od.TotalRetailPrice, a.ComputerID, a.TransactionID FROM (PackageDetail a, Products c, ProductDept d, ProductGroup e, ProductLevel f) LEFT OUTER JOIN PackageHistory b ON a.PackageID=b.PackageID AND a.ProductLevelID=b.ProductLevelID LEFT OUTER JOIN OrderDiscountDetail od ON a.OrderDetailID=od.OrderDetailID AND a.TransactionID=od.TransactionID AND a.ComputerID=od.ComputerID WHERE a.ProductCode=c.ProductCode AND c.ProductDeptID=d.ProductDeptID AND d.ProductGroupID=e.ProductGroupID AND e.ProductLevelID=f.ProductLevelID AND a.ProductLevelID=f.ProductLevelID AND a.Deleted=0 And c.Deleted=0 AND (PackageStatus>=0 Or PackageStatus is NULL) " & SubQuery & " GROUP BY a.ProductCode,c.ProductName,a.PackageID,a.ProductLevelID,a.ExpireDate"
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Works like GetTopService, but counts ProductSetType 0, 1 or 7.
    ''' </summary>
    Public Function GetTopProduct(ByVal MemberID As Integer, ByVal DisplayNum As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery As String
        SubQuery = ""
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberDiscountID=" & MemberID.ToString
        strQuery = "SELECT SUM(b.Amount) AS totalAmount, c.ProductName FROM OrderTransaction a, OrderDetail b , Products c  WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.ProductID=c.ProductID AND b.ProductSetType IN (0,1,7) AND b.OrderStatusID IN (1,5) " & SubQuery & " GROUP BY c.ProductName ORDER BY totalAmount DESC LIMIT 0," & DisplayNum.ToString
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Returns a member's service lines, newest first, with prices, staff and product. DisplayNum
    ''' of 0 or less returns all of them.
    ''' </summary>
    Public Function GetHistoryData(ByVal MemberID As Integer, ByVal DisplayNum As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery, SubQueryLimit As String
        SubQuery = ""
        SubQueryLimit = ""
        If DisplayNum > 0 Then SubQueryLimit = " LIMIT 0," & DisplayNum.ToString
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberDiscountID=" & MemberID.ToString
        strQuery = "SELECT d.SalePrice,d.TotalRetailPrice,a.SaleDate,s.StaffFirstName, s.StaffLastName, c.ProductName, ProductSetType, a.TransactionID,a.ComputerID,b.OrderDetailID " & _
        " FROM (OrderTransaction a, OrderDetail b , Products c, OrderDiscountDetail d) LEFT OUTER JOIN Staffs s  ON b.StaffID=s.StaffID " & _
        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.ComputerID=d.ComputerID AND b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ProductID=c.ProductID AND b.ProductSetType IN (3,-1,-3,-4)" & _
        " AND b.OrderStatusID IN (1,5) " & SubQuery & _
        " ORDER BY a.SaleDate DESC " & SubQueryLimit
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' The product-line counterpart of GetHistoryData. Lines with ProductID 0 have no product row,
    ''' so the outer join keeps them and shows OtherFoodName with "*" appended.
    ''' </summary>
    Public Function GetHistoryDataProduct(ByVal MemberID As Integer, ByVal DisplayNum As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTMP As DataTable
        Dim strQuery, SubQuery, SubQueryLimit As String
        SubQuery = ""
        SubQueryLimit = ""
        If DisplayNum > 0 Then SubQueryLimit = " LIMIT 0," & DisplayNum.ToString
        If MemberID <> 0 And IsNumeric(MemberID) Then SubQuery = SubQuery & " AND a.MemberDiscountID=" & MemberID.ToString
        strQuery = "SELECT d.SalePrice,d.TotalRetailPrice,a.SaleDate,s.StaffFirstName, s.StaffLastName, IF(b.ProductID=0,CONCAT(b.OtherFoodName,'*'),c.ProductName) AS ProductName, ProductSetType, b.Amount " & _
        " FROM OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail d ON b.ComputerID=d.ComputerID AND b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID left outer join Products c ON b.ProductID=c.ProductID LEFT OUTER JOIN Staffs s  ON b.StaffID=s.StaffID " & _
        " WHERE b.ProductSetType IN (0,1,7)" & _
        " AND b.OrderStatusID IN (1,5) " & SubQuery & _
        " ORDER BY a.SaleDate DESC " & SubQueryLimit
        rsTMP = objDB.List(strQuery, objCnn)
        Return rsTMP
    End Function

    ''' <summary>
    ''' Returns option-type definitions (UDDTypeID 3 or 4, UDDPropID 1 or 3) that the staff member
    ''' has not yet added as search columns. If none have been added, the list is "0" so NOT IN
    ''' stays valid.
    ''' </summary>
    Public Function UDDForDynamic(ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery, subQuery As String
        Dim rsTmp, rs As DataTable
        Dim i As Integer
        rs = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " ORDER BY Ordering", objCnn)
        subQuery = ""
        For i = 0 To rs.Rows.Count - 1
            subQuery = subQuery & "," & rs.Rows(i).Item("UDDID").ToString
        Next
        If Trim(subQuery) = "," Or Trim(subQuery) = "" Then
            subQuery = "0"
        Else
            subQuery = Right(subQuery, Len(subQuery) - 1)
        End If
        strQuery = "SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (3,4) AND UDDPropID IN (1,3) AND UDDID NOT IN (" & subQuery & ") ORDER BY UDDName"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns the options of one definition, sorted by name.
    ''' </summary>
    Public Function UDDOption(ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim rsTmp As DataTable
        strQuery = "SELECT * FROM UserDefineOption WHERE UDDID=" & UDDID.ToString & " ORDER BY OptionName"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns the staff member's search columns in Ordering order, from the same table pair and
    ''' ordering that SearchMember uses to read DynamicString.
    ''' </summary>
    Public Function SelUDDForDynamic(ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rs As DataTable
        rs = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " ORDER BY Ordering", objCnn)
        Return rs
    End Function

    ''' <summary>
    ''' Adds a column only when the staff member does not already have it. The new row gets Ordering
    ''' 100, then all the staff member's rows are renumbered 1..n in order, so with three existing
    ''' columns the new one becomes 4.
    ''' </summary>
    Public Function AddUDDForDynamic(ByVal StaffID As Integer, ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim rsTmp As DataTable
        Dim rs As DataTable
        Dim i, r As Integer
        rsTmp = objDB.List("SELECT * FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)
        If rsTmp.Rows.Count = 0 Then
            objDB.sqlExecute("insert into MemberSearchColumn (StaffID,UDDID,Ordering) values (" & StaffID.ToString & "," & UDDID.ToString & ",100)", objCnn)
            rs = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " order by ordering", objCnn)
            For i = 0 To rs.Rows.Count - 1
                r = i + 1
                objDB.sqlExecute("update MemberSearchColumn set Ordering=" & r.ToString & " where StaffID=" & rs.Rows(i).Item("StaffID").ToString & " AND UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Removes the column and renumbers the rest, so 1,3,4 becomes 1,2,3.
    ''' </summary>
    Public Function DelUDDForDynamic(ByVal StaffID As Integer, ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim rs As DataTable
        Dim i, r As Integer
        objDB.sqlExecute("DELETE FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)
        rs = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " order by ordering", objCnn)
        For i = 0 To rs.Rows.Count - 1
            r = i + 1
            objDB.sqlExecute("update MemberSearchColumn set Ordering=" & r.ToString & " where StaffID=" & rs.Rows(i).Item("StaffID").ToString & " AND UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns definitions of types 1 to 5 with UDDPropID 1 or 3 that are not yet on the front form
    ''' list in MemberFrontUDD. That list is shared by all staff.
    ''' </summary>
    Public Function UDDForFront(ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim rsTmp As DataTable
        Dim i As Integer

        Dim rsFrontUDD As DataTable
        Dim subQuery As String
        rsFrontUDD = objDB.List("SELECT a.* FROM UserDefineData a, MemberFrontUDD b WHERE a.Deleted=0 AND a.UDDID=b.UDDID ORDER BY Ordering", objCnn)
        subQuery = ""
        For i = 0 To rsFrontUDD.Rows.Count - 1
            subQuery = subQuery & "," & rsFrontUDD.Rows(i).Item("UDDID").ToString
        Next
        If Trim(subQuery) = "," Or Trim(subQuery) = "" Then
            subQuery = "0"
        Else
            subQuery = Right(subQuery, Len(subQuery) - 1)
        End If
        strQuery = "SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (1,2,3,4,5) AND UDDPropID IN (1,3) AND UDDID NOT IN (" & subQuery & ") ORDER BY UDDName"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns the front form fields in order; a required field has "*" appended to its name.
    ''' </summary>
    Public Function SelUDDForFront(ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTmp As DataTable
        Dim strQuery As String
        strQuery = "SELECT a.UDDID,IF(b.Required = 1, CONCAT(a.UDDName,'*'), a.UDDName) AS UDDName FROM UserDefineData a, MemberFrontUDD b WHERE a.Deleted=0 AND a.UDDID=b.UDDID ORDER BY Ordering"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Uses the same add-then-renumber scheme as AddUDDForDynamic. Starting at 999999 places the
    ''' new field last. Required is stored as given.
    ''' </summary>
    Public Function AddUDDForFront(ByVal UDDID As Integer, ByVal Required As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim rsTmp As DataTable
        Dim rs As DataTable
        Dim i, r As Integer
        rsTmp = objDB.List("SELECT * FROM MemberFrontUDD WHERE UDDID=" & UDDID.ToString, objCnn)
        If rsTmp.Rows.Count = 0 Then
            objDB.sqlExecute("insert into MemberFrontUDD (UDDID,Ordering,Required) values (" & UDDID.ToString & ",999999," & Required.ToString & ")", objCnn)
            rs = objDB.List("select * from MemberFrontUDD order by ordering", objCnn)
            For i = 0 To rs.Rows.Count - 1
                r = i + 1
                objDB.sqlExecute("update MemberFrontUDD set Ordering=" & r.ToString & " where UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Removes the field and renumbers the remaining front fields from 1 without gaps.
    ''' </summary>
    Public Function DelUDDForFront(ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim rs As DataTable
        Dim i, r As Integer
        objDB.sqlExecute("DELETE FROM MemberFrontUDD WHERE UDDID=" & UDDID.ToString, objCnn)
        rs = objDB.List("select * from MemberFrontUDD order by ordering", objCnn)
        For i = 0 To rs.Rows.Count - 1
            r = i + 1
            objDB.sqlExecute("update MemberFrontUDD set Ordering=" & r.ToString & " where UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns all non-deleted option-type definitions with UDDPropID 1 or 3, sorted by name.
    ''' </summary>
    Public Function UDDSelection(ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim rsTmp As DataTable
        strQuery = "SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDPropID IN (1,3) AND UDDTypeID IN (3,4) ORDER BY UDDName"
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Adds NumAdd unused entries of one service product to a package, each with zero commission
    ''' and a matching PackageHistoryRecord. It then redistributes the package's existing unused
    ''' commission across all unused entries, including the new ones. Returns True on every path.
    ''' </summary>
    Public Function AddServiceToPackage(ByVal ProductID As Integer, ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal NumAdd As Integer, ByVal StaffID As Integer, ByVal Comment As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim rsTmp, rsProduct, rs As DataTable
        Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
        Dim i, HistoryID As Integer
        Dim TotalAmount As Integer
        Dim CanDelete As Boolean
        Dim CommToChange As Decimal
        Dim RateVAT As Decimal
        HistoryID = 1
        TotalAmount = 1
        ' Get History ID
        rs = objDB.List("select MAX(HistoryRecordID) As MaxID from PackageHistoryRecord where PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
        If Not IsDBNull(rs.Rows(0).Item("MaxID")) Then
            HistoryID = rs.Rows(0).Item("MaxID") + 1
        End If

        ' Get Total Amount
        rs = objDB.List("select MAX(PackageHistoryID) As MaxID from PackageHistory where PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
        If Not IsDBNull(rs.Rows(0).Item("MaxID")) Then
            TotalAmount = rs.Rows(0).Item("MaxID") + 1
        End If
        CommToChange = 0
        RateVAT = 0
        ' Get the unused commission total
        rsTmp = objDB.List("select sum(CommissionPrice) AS CommTotal,PackageID,ProductLevelID from PackageHistory where PackageStatus=0 AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString & " group by PackageID,ProductLevelID", objCnn)
        If rsTmp.Rows.Count > 0 Then
            If Not IsDBNull(rsTmp.Rows(0).Item("CommTotal")) Then
                CommToChange = rsTmp.Rows(0).Item("CommTotal")
            End If
        End If

        ' Get Product Code
        rsProduct = objDB.List("select * from Products where ProductID=" & ProductID.ToString, objCnn)
        ' CanDelete only records that at least one entry was added. An unknown ProductID, or
        ' NumAdd below 1, adds nothing and skips the redistribution.
        CanDelete = False
        If rsProduct.Rows.Count > 0 Then
            For i = 1 To NumAdd
                ' Add into Package History
                objDB.sqlExecute("insert into PackageHistory (PackageID,ProductLevelID,PackageHistoryID,ProductCode,PackageStatus,CommissionPrice,CommissionPriceVAT) values (" & PackageID.ToString & "," & ProductLevelID.ToString & "," & TotalAmount.ToString & ",'" & Replace(rsProduct.Rows(0).Item("ProductCode"), "'", "''") & "',0,0,0)", objCnn)

                ' Add into Package history Record
                objDB.sqlExecute("insert into PackageHistoryRecord (HistoryRecordID,PackageID,ProductLevelID,PackageHistoryID,ProductCode,HistoryStatus,CommissionPrice,CommissionPriceVAT,StaffID,InsertDate,Comment) values (" & HistoryID.ToString & "," & PackageID.ToString & "," & ProductLevelID.ToString & "," & TotalAmount.ToString & ",'" & Replace(rsProduct.Rows(0).Item("ProductCode"), "'", "''") & "',0,0,0," & StaffID.ToString & "," & strCurrentDate & ",'" & Replace(Comment, "'", "''") & "')", objCnn)

                HistoryID = HistoryID + 1
                TotalAmount = TotalAmount + 1
                CanDelete = True
            Next
        End If

        ' Update Package price
        Dim TotalCommPrice As Decimal
        Dim CommPrice As Decimal
        Dim CommPriceVAT As Decimal
        TotalCommPrice = 0

        If CanDelete = True And CommToChange > 0 Then
            ' MainPriceBeforeVAT is the product's main price without VAT. Prices of VATType 0 or 2
            ' are used as stored; others have the company VAT divided out, so 107 at 7% gives 100.
            rsProduct = objDB.List("select a.*,p.VATType,p.ProductID,pl.CompanyVAT,IF(p.VATType=0 Or p.VATType=2,pp.ProductPrice,pp.ProductPrice*100/(100+pl.CompanyVAT)) AS MainPriceBeforeVAT from PackageHistory a left outer join Products p ON a.ProductCode=p.ProductCode left outer join ProductPrice pp ON p.ProductID=pp.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID  left outer join CompanyProfile pl ON pg.ProductLevelID=pl.CompanyID where pp.MainPrice=1 AND a.PackageStatus=0 AND pg.ProductLevelID=" & ProductLevelID.ToString & " AND a.PackageID=" & PackageID.ToString, objCnn)
            ' Shared by main price: with no priced item the commissions are left as they are.
            If rsProduct.Select("MainPriceBeforeVAT > 0").Length > 0 Then
                objDB.sqlExecute("update PackageHistory set CommissionPrice=0, CommissionPriceVAT=0 where PackageStatus=0 AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
                ' Each unused entry's commission is its price share of CommToChange. With 900 to
                ' share and prices 100, 200 and 300, the entries get 150, 300 and 450.
                ' CommissionPriceVAT is that amount times the company rate unless VATType is 0,
                ' and both tables are updated.
                For i = 0 To rsProduct.Rows.Count - 1
                    If Not IsDBNull(rsProduct.Rows(i).Item("MainPriceBeforeVAT")) Then
                        TotalCommPrice = TotalCommPrice + rsProduct.Rows(i).Item("MainPriceBeforeVAT")
                    End If
                Next
                For i = 0 To rsProduct.Rows.Count - 1
                    CommPrice = rsProduct.Rows(i).Item("MainPriceBeforeVAT") * CommToChange / TotalCommPrice
                    If rsProduct.Rows(i).Item("VATType") = 0 Then
                        CommPriceVAT = 0
                    Else
                        CommPriceVAT = CommPrice * rsProduct.Rows(i).Item("CompanyVAT") / 100
                    End If
                    ' Changing
                    objDB.sqlExecute("update PackageHistory set CommissionPrice=" & CommPrice.ToString & ",CommissionPriceVAT=" & CommPriceVAT.ToString & " where PackageHistoryID=" & rsProduct.Rows(i).Item("PackageHistoryID").ToString & " AND PackageID=" & rsProduct.Rows(i).Item("PackageID").ToString & " AND ProductLevelID=" & rsProduct.Rows(i).Item("ProductLevelID").ToString, objCnn)
                    objDB.sqlExecute("update PackageHistoryRecord set CommissionPrice=" & CommPrice.ToString & ",CommissionPriceVAT=" & CommPriceVAT.ToString & " where PackageHistoryID=" & rsProduct.Rows(i).Item("PackageHistoryID").ToString & " AND PackageID=" & rsProduct.Rows(i).Item("PackageID").ToString & " AND ProductLevelID=" & rsProduct.Rows(i).Item("ProductLevelID").ToString, objCnn)
                Next
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes the listed package entries and logs each one in PackageHistoryRecord with
    ''' HistoryStatus -2 and its old commission. It then rescales the remaining unused entries so
    ''' their commission total stays as before. A blank list returns False and changes nothing.
    ''' </summary>
    Public Function AlterPackageInfo(ByVal PackageHistoryIDList As String, ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal StaffID As Integer, ByVal Comment As String, ByVal objCnn As MySqlConnection) As Boolean
        If Trim(PackageHistoryIDList) <> "" Then
            Dim rs, rsHistory As DataTable
            ' All IDs are parsed first, so one bad ID throws before any row is deleted.
            Dim strPHID As String() = Array.ConvertAll(PackageHistoryIDList.Split(","), Function(s) IntegerText(s))
            Dim strCurrentDate As String = DateTimeUtil.CurrentDateTime()
            Dim i, HistoryID As Integer
            Dim TotalCommPrice As Decimal
            Dim TotalAmount As Decimal
            HistoryID = 1
            ' Get History ID
            rsHistory = objDB.List("select MAX(HistoryRecordID) As MaxID from PackageHistoryRecord where PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
            If Not IsDBNull(rsHistory.Rows(0).Item("MaxID")) Then
                HistoryID = rsHistory.Rows(0).Item("MaxID") + 1
            End If

            TotalCommPrice = 0
            TotalAmount = 0
            ' Get Total Amount
            rs = objDB.List("select sum(CommissionPrice) AS CommTotal,PackageID,ProductLevelID from PackageHistory where PackageStatus=0 AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString & " group by PackageID,ProductLevelID", objCnn)
            If rs.Rows.Count > 0 Then
                If Not IsDBNull(rs.Rows(0).Item("CommTotal")) Then
                    TotalCommPrice = rs.Rows(0).Item("CommTotal")
                End If
            End If

            For i = 0 To strPHID.Length - 1
                ' The row is read before it is deleted so its product and commission can be
                ' logged. An ID with no matching row deletes nothing and logs nothing.
                rs = objDB.List("select * from PackageHistory where PackageHistoryID=" & strPHID(i).ToString & " AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
                objDB.sqlExecute("delete from PackageHistory where PackageHistoryID=" & strPHID(i).ToString & " AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
                If rs.Rows.Count > 0 Then
                    objDB.sqlExecute("insert into PackageHistoryRecord (HistoryRecordID,PackageID,ProductLevelID,PackageHistoryID,ProductCode,HistoryStatus,CommissionPrice,CommissionPriceVAT,StaffID,InsertDate,Comment) values (" & HistoryID.ToString & "," & PackageID.ToString & "," & ProductLevelID.ToString & "," & strPHID(i).ToString & ",'" & Replace(rs.Rows(0).Item("ProductCode"), "'", "''") & "',-2," & rs.Rows(0).Item("CommissionPrice").ToString & "," & rs.Rows(0).Item("CommissionPriceVAT").ToString & "," & StaffID.ToString & "," & strCurrentDate & ",'" & Replace(Comment, "'", "''") & "')", objCnn)
                    HistoryID = HistoryID + 1
                    TotalAmount = TotalAmount + rs.Rows(0).Item("CommissionPrice")
                End If
            Next

            ' Update to History Amount
            If TotalCommPrice > 0 Then
                ReCalculatePackage(PackageID, ProductLevelID, TotalCommPrice, TotalCommPrice - TotalAmount, objCnn)
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scales the commission of every unused entry by TotalCommPrice/NewCommPrice. It then
    ''' recomputes each entry's CommissionPriceVAT from the new price.
    ''' </summary>
    Public Function ReCalculatePackage(ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal TotalCommPrice As Decimal, ByVal NewCommPrice As Decimal, ByVal objCnn As MySqlConnection) As Boolean
        Dim rsProduct As DataTable
        Dim i As Integer
        Dim j As Boolean
        objDB.sqlExecute("update PackageHistory set CommissionPrice=(CommissionPrice*" & TotalCommPrice.ToString & ")/" & NewCommPrice.ToString & " where PackageStatus=0 AND PackageID=" & PackageID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)

        Dim RateVAT As Decimal
        rsProduct = objDB.List("select a.*,p.VATType,p.ProductID,pl.CompanyVAT from PackageHistory a left outer join Products p ON a.ProductCode=p.ProductCode left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join CompanyProfile pl ON pg.ProductLevelID=pl.CompanyID where a.PackageStatus=0 AND pg.ProductLevelID=" & ProductLevelID.ToString & " AND a.PackageID=" & PackageID.ToString, objCnn)
        ' The VAT rate is the company VAT of the entry's product level. It is 0 when there is none
        ' or the product's VATType is 0. At 7%, a commission of 100 gets VAT 7.
        For i = 0 To rsProduct.Rows.Count - 1
            If IsDBNull(rsProduct.Rows(i).Item("CompanyVAT")) = False Then
                RateVAT = rsProduct.Rows(i).Item("CompanyVAT")
            Else
                RateVAT = 0
            End If
            If rsProduct.Rows(i).Item("VATType") = 0 Then
                RateVAT = 0
            End If
            objDB.sqlExecute("update PackageHistory set CommissionPriceVAT=CommissionPrice*(" & RateVAT.ToString & "/100) where PackageHistoryID=" & rsProduct.Rows(i).Item("PackageHistoryID").ToString & " AND PackageID=" & rsProduct.Rows(i).Item("PackageID").ToString & " AND ProductLevelID=" & rsProduct.Rows(i).Item("ProductLevelID").ToString, objCnn)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the change log of one package in insert order, with product, VAT type and staff
    ''' name. Records whose product is not in a group of this level are not returned.
    ''' </summary>
    Public Function PackageHistoryData(ByVal PackageID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTmp As DataTable
        rsTmp = objDB.List("select a.*,p.VATType,p.ProductName,CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS StaffName from PackageHistoryRecord a left outer join Products p ON a.ProductCode=p.ProductCode left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join Staffs s ON a.StaffID=s.StaffID where pg.ProductLevelID=" & ProductLevelID.ToString & " AND a.PackageID=" & PackageID.ToString & " order by a.InsertDate", objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns active, non-deleted products with ProductSet 3 under the given level, sorted by
    ''' name.
    ''' </summary>
    Public Function ServiceData(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTmp As DataTable
        rsTmp = objDB.List("select p.* from Products p, ProductDept pd, ProductGroup pg " & _
        " where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID" & _
        " AND p.Deleted=0 AND p.ProductActivate=1 AND p.ProductSet=3 AND pg.ProductLevelID=" & ProductLevelID.ToString & " order by p.ProductName", objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Removes a group's access to a level. Both IDs must be positive; otherwise nothing runs and
    ''' False is returned.
    ''' </summary>
    Public Function DelMemberAccess(ByVal MemberGroupID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        If MemberGroupID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("DELETE FROM MemberGroupAccess WHERE MemberGroupID=" & MemberGroupID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts the group-level pair under the same positive-ID rule as DelMemberAccess.
    ''' </summary>
    Public Function AddMemberAccess(ByVal MemberGroupID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        If MemberGroupID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("INSERT INTO MemberGroupAccess (MemberGroupID,ProductLevelID) VALUES (" & MemberGroupID.ToString & "," & ProductLevelID.ToString & ")", objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns access pairs with group and level names for non-deleted groups. Passing 0 for either
    ''' ID leaves that filter out.
    ''' </summary>
    Public Function MemberAccessInfo(ByVal MemberGroupID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strQuery As String
        Dim rsTmp As DataTable
        strQuery = "SELECT a.*,b.MemberGroupName,c.ProductLevelName FROM MemberGroupAccess a, MemberGroup b, ProductLevel c WHERE a.MemberGroupID=b.MemberGroupID AND a.ProductLevelID=c.ProductLevelID AND b.Deleted=0"
        If MemberGroupID > 0 Then strQuery = strQuery & " AND b.MemberGroupID=" & MemberGroupID.ToString
        If ProductLevelID > 0 Then strQuery = strQuery & " AND a.ProductLevelID=" & ProductLevelID.ToString
        rsTmp = objDB.List(strQuery, objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns one row whose MaxID is NULL when MemberGroup is empty.
    ''' </summary>
    Public Function GetMaxMemberGroup(ByVal objCnn As MySqlConnection) As DataTable
        Dim rsTmp As DataTable
        rsTmp = objDB.List("select Max(MemberGroupID) AS MaxID from MemberGroup", objCnn)
        Return rsTmp
    End Function

    ''' <summary>
    ''' Returns HTML for the add-definition control: a link to the edit page, or a red notice once
    ''' the edition's limit is reached.
    ''' </summary>
    Public Function ChkDynamicAdd(ByVal MemberOrStaff As Integer, ByVal GroupIDValue As Integer, ByVal TextString As String, ByVal objCnn As MySqlConnection) As String
        Dim Total, TotalRecord As Integer
        Dim rsProperty As DataTable
        rsProperty = getProp.PropertyInfo(1, objCnn)

        TotalRecord = DBInfo.CountRecord("UserDefineData", 0, objCnn)
        Total = 0
        Dim rsLimitProperty As DataTable
        ' The limit comes from ProgramPropertyValue (type 2, property 6, key 1). If it is missing
        ' or non-numeric it stays 0, and under editions 1 and 2 the notice is then shown every
        ' time.
        rsLimitProperty = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=6 AND KeyID=1", objCnn)
        If rsLimitProperty.Rows.Count > 0 Then
            If IsNumeric(rsLimitProperty.Rows(0).Item("PropertyValue")) Then
                Total = rsLimitProperty.Rows(0).Item("PropertyValue")
            End If
        End If
        ' Editions 1 and 2 enforce the limit the same way: with a limit of 20 and 20 definitions
        ' counted, the notice is returned. Any other edition always gets the link.
        If rsProperty.Rows(0).Item("SystemEditionID") = 1 Then
            ' Small Chain
            If TotalRecord < Total Then
                Return "<a href=""../Preferences/definedata_edit.aspx?EditID=2&MemberOrStaff=" & MemberOrStaff.ToString & "&UDDGID=" & GroupIDValue.ToString & """>" & TextString & "</a>"
            Else
                Return "<span class=""redText"">" & "You can add only " & Total.ToString & " dynamic member data" & "</span>"
            End If
        ElseIf rsProperty.Rows(0).Item("SystemEditionID") = 2 Then
            ' Big Chain
            If TotalRecord < Total Then
                Return "<a href=""../Preferences/definedata_edit.aspx?EditID=2&MemberOrStaff=" & MemberOrStaff.ToString & "&UDDGID=" & GroupIDValue.ToString & """>" & TextString & "</a>"
            Else
                Return "<span class=""redText"">" & "You can add only " & Total.ToString & " dynamic member data" & "</span>"
            End If
        Else
            ' Standard Chain
            Return "<a href=""../Preferences/definedata_edit.aspx?EditID=2&MemberOrStaff=" & MemberOrStaff.ToString & "&UDDGID=" & GroupIDValue.ToString & """>" & TextString & "</a>"
        End If
    End Function

    ''' <summary>
    ''' Performs the same check for user-defined data groups, counting UserDefineDataGroup rows
    ''' against the same limit property.
    ''' </summary>
    Public Function ChkDynamicGroupAdd(ByVal MemberOrStaff As Integer, ByVal TextString As String, ByVal objCnn As MySqlConnection) As String
        Dim Total, TotalRecord As Integer
        Dim rsProperty As DataTable
        rsProperty = getProp.PropertyInfo(1, objCnn)

        Total = 0
        Dim rsLimitProperty As DataTable
        rsLimitProperty = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=6 AND KeyID=1", objCnn)
        If rsLimitProperty.Rows.Count > 0 Then
            If IsNumeric(rsLimitProperty.Rows(0).Item("PropertyValue")) Then
                Total = rsLimitProperty.Rows(0).Item("PropertyValue")
            End If
        End If
        TotalRecord = DBInfo.CountRecord("UserDefineDataGroup", 0, objCnn)

        If rsProperty.Rows(0).Item("SystemEditionID") = 1 Then
            ' Small Chain
            If TotalRecord < Total Then
                Return "<a href=""../Preferences/definedatagroup_edit.aspx?MemberOrStaff=" & MemberOrStaff.ToString & """>" & TextString & "</a>"
            Else
                Return "<span class=""redText"">" & "You can add only " & Total.ToString & " dynamic member groups" & "</span>"
            End If
        ElseIf rsProperty.Rows(0).Item("SystemEditionID") = 2 Then
            ' Big Chain
            If TotalRecord < Total Then
                Return "<a href=""../Preferences/definedatagroup_edit.aspx?MemberOrStaff=" & MemberOrStaff.ToString & """>" & TextString & "</a>"
            Else
                Return "<span class=""redText"">" & "You can add only " & Total.ToString & " dynamic member groups" & "</span>"
            End If
        Else
            ' Standard Chain
            Return "<a href=""../Preferences/definedatagroup_edit.aspx?MemberOrStaff=" & MemberOrStaff.ToString & """>" & TextString & "</a>"
        End If
    End Function

    ''' <summary>
    ''' Returns the staff assigned to one order line, with start and duration times. The line is
    ''' identified by TransactionID, ComputerID and OrderDetailID together.
    ''' </summary>
    Public Function GetServiceStaff(ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal OrderDetailID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim StrFilter, strQuery As String
        StrFilter = " AND TransactionID=" & TransactionID.ToString & " AND ComputerID=" & ComputerID.ToString & " AND OrderDetailID=" & OrderDetailID.ToString
        strQuery = "SELECT s.StaffFirstName,s.StaffLastName,a.StartTime,a.DurationTime FROM OrderStaffDetail a LEFT OUTER JOIN Staffs s ON a.StaffID=s.StaffID WHERE 0=0 " & StrFilter
        Return objDB.List(strQuery, objCnn)
    End Function
End Class
