Imports System.Globalization
Imports System.Web.HttpContext
Imports POSMySQL.POSControl
Imports pRoMiSeUtil
Imports POSDBSQLFront.POSDBConstant
Imports POSMySQL.DBParam
Imports System.Math
Imports MySql.Data.MySqlClient
Imports CostingClass.pRoMiSeCosting
Imports CostingClass.pRoMiSeConstant
Imports DynamicProperty.Properties
Imports PRoMiSeDyna
Partial Public Class CCategory

    ''' <summary>
    ''' Every material here must sit in a non-deleted department, group and level. The WHERE tests
    ''' Deleted=0 on all four joined tables, so a level, group or department with no matching row
    ''' below it gives no row at all, even though the joins are outer joins.
    ''' </summary>
    Public Function GetMaterialInfoByCode(ByVal MaterialDeptID As Integer, ByVal MaterialCode As String, _
                                          ByVal objCnn As MySqlConnection) As DataTable
        Dim strLimit, strSql As String
        strLimit = ""
        ' A department ID of 0 means no department filter, so all departments are searched.
        If MaterialDeptID <> 0 And IsNumeric(MaterialDeptID) Then
            strLimit = strLimit & " AND c.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        If Trim(MaterialCode) <> "" Then
            ' Backslashes are doubled before quotes are doubled, so the code reaches MySQL as
            ' typed. For example, A'1 is sent as 'A''1'.
            strLimit = strLimit & " AND d.MaterialCode='" & Replace(Replace(MaterialCode, "\", "\\"), "'", "''") & "'"
        End If
        ' CodeOrder casts the code to an unsigned number, so numeric codes sort by value. For
        ' example, 2 comes before 10, where a text sort would put 10 first. The code-level columns
        ' then break ties.
        strSql = "SELECT CAST(MaterialCode AS UNSIGNED INTEGER) AS CodeOrder,a.*,b.*,c.*,d.* " & _
                "FROM MaterialLevel a LEFT OUTER JOIN MaterialGroup b ON a.MaterialLevelID=b.MaterialLevelID " & _
                "LEFT OUTER JOIN MaterialDept c ON b.MaterialGroupID=c.MaterialGroupID " & _
                "LEFT OUTER JOIN Materials d ON c.MaterialDeptID=d.MaterialDeptID " & _
                "WHERE a.Deleted=0 AND b.Deleted=0 AND c.Deleted=0 AND d.Deleted=0 " & strLimit & _
                " ORDER BY CodeOrder,MaterialLevelCode,MaterialGroupCode,MaterialDeptCode,MaterialCode"
        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Returns the material types for one language, sorted by name. A MaterialTypeID of 0 or less
    ''' returns every type in that language.
    ''' </summary>
    Public Function GetMaterialType(ByVal MaterialTypeID As Integer, ByVal LangID As Integer, _
                                     ByVal objCnn As MySqlConnection) As DataTable
        Dim strLimit, strSql As String
        strLimit = ""
        If MaterialTypeID > 0 And IsNumeric(MaterialTypeID) Then
            strLimit = strLimit & " AND MaterialTypeID=" & MaterialTypeID.ToString
        End If
        strSql = "SELECT * FROM MaterialType WHERE LangID=" & LangID.ToString & strLimit & _
                 " ORDER BY MaterialTypeName"
        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' UnitType 1 reads large units and UnitType 2 reads small units, each joined to its
    ''' non-deleted UnitRatio rows. A unit therefore appears once per ratio that uses it.
    ''' </summary>
    Public Function GetUnit(ByVal UnitType As Integer, ByVal UnitID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSql As String
        strSql = ""
        If UnitType = 1 Then
            strSql = "SELECT * FROM UnitLarge, UnitRatio WHERE UnitLarge.UnitLargeID=UnitRatio.UnitLargeID AND UnitRatio.Deleted=0 "
            ' A UnitID of 0 or less leaves the list unfiltered.
            If UnitID > 0 Then
                strSql = strSql & " AND UnitLarge.UnitLargeID=" & UnitID.ToString
            End If
            strSql = strSql & " ORDER BY UnitLargeName"
        ElseIf UnitType = 2 Then
            strSql = "SELECT * FROM UnitSmall, UnitRatio WHERE UnitSmall.UnitSmallID=UnitRatio.UnitSmallID AND UnitRatio.Deleted=0 "
            If UnitID > 0 Then
                strSql = strSql & " AND UnitSmall.UnitSmallID=" & UnitID.ToString
            End If
            strSql = strSql & " ORDER BY UnitSmallName"
        Else
            ' Any other UnitType returns one row with a single Param column of 1, not an empty
            ' table, so callers get no unit columns in this case.
            strSql = "SELECT 1 As Param"

        End If


        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Uses the default ordering of small unit ID, then ratio, both ascending.
    ''' </summary>
    Public Function GetUnitInfo(ByVal UnitType As Integer, ByVal UnitID As Integer, _
                          ByVal objCnn As MySqlConnection) As DataTable
        Return GetUnitInfo(UnitType, UnitID, "a.UnitSmallID,a.UnitSmallRatio", objCnn)
    End Function

    ''' <summary>
    ''' Returns ratio rows joined to both of their units. UnitType 1 filters by large unit, 2 by
    ''' small unit and 3 by the ratio row's own UnitID. Any other UnitType applies no filter and
    ''' returns every non-deleted ratio.
    ''' </summary>
    Public Function GetUnitInfo(ByVal UnitType As Integer, ByVal UnitID As Integer, _
                          ByVal OrderByParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSql, strLimit As String
        strSql = ""
        strLimit = ""
        ' An empty ordering falls back to small unit ascending with the largest ratio first. Any
        ' non-empty value is appended after ORDER BY as given, so it must be a valid column list
        ' for aliases a, b and c.
        If OrderByParam = "" Then
            OrderByParam = "a.UnitSmallID,a.UnitSmallRatio DESC"
        End If
        If UnitType = 1 Then '"Large"
            strLimit = strLimit & " AND b.UnitLargeID=" & UnitID.ToString
        ElseIf UnitType = 2 Then  '"Small"
            strLimit = strLimit & " AND c.UnitSmallID=" & UnitID.ToString
        ElseIf UnitType = 3 Then  '"Ratio"
            strLimit = strLimit & " AND a.UnitID=" & UnitID.ToString
        End If
        strSql = "SELECT * FROM UnitRatio a,UnitLarge b,UnitSmall c WHERE a.Deleted=0 AND a.UnitLargeID=b.UnitLargeID " & _
                 "AND a.UnitSmallID=c.UnitSmallID" & strLimit & " ORDER BY " & OrderByParam
        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Lists the material lines of product component groups with their cost. PComponentID is the
    ''' composite key that this same query builds in the form
    ''' PGroupID:ProductID:SaleMode:MaterialID.
    ''' </summary>
    Public Function GetComponentInfo(ByVal ProductID As Integer, ByVal MaterialID As Integer, _
    ByVal PComponentID As String, ByVal PGroupID As Integer, ByVal DataType As Integer, _
                                     ByVal objCnn As MySqlConnection) As DataTable
        Dim aPComponent As String()
        ' A key with fewer than four parts, such as an empty string (one part), adds no component
        ' filter. Parts after the fourth are ignored.
        aPComponent = PComponentID.Split(New Char() {":"})
        Dim strLimit As String = ""
        If ProductID > 0 And IsNumeric(ProductID) Then
            strLimit = strLimit & " AND e.ProductID=" & ProductID.ToString
        End If
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strLimit = strLimit & " AND a.MaterialID=" & MaterialID.ToString
        End If
        If aPComponent.Length >= 4 Then
            ' Val turns each part into a number, and a non-numeric part becomes 0. For example,
            ' 12:5:1:300 filters on PGroupID 12, ProductID 5, SaleMode 1 and MaterialID 300.
            strLimit = strLimit & " AND b.PGroupID=" & Val(aPComponent(0)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.ProductID=" & Val(aPComponent(1)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.SaleMode=" & Val(aPComponent(2)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.MaterialID=" & Val(aPComponent(3)).ToString(CultureInfo.InvariantCulture)
        End If

        ' A positive PGroupID selects that group. The value -1 instead keeps only groups with no
        ' EndDate, which are the groups still in effect.
        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit = strLimit & " AND b.PGroupID=" & PGroupID.ToString
        ElseIf PGroupID = -1 Then
            strLimit = strLimit & " AND e.EndDate is NULL"
        End If
        If DataType > 0 And IsNumeric(DataType) Then
            strLimit = strLimit & " AND DataType=" & DataType.ToString
        End If


        Dim StrSql As String
        ' Cost is the amount times the material cost times the large ratio divided by the small
        ' ratio. The join on d picks the ratio row that links the line's small unit to the
        ' material's large unit. For example, amount 2, cost 10, large ratio 1 and small ratio
        ' 1000 give a cost of 0.02.
        StrSql = "SELECT CAST(CONCAT(b.PGroupID,':',b.ProductID,':',b.SaleMode,':',b.MaterialID) AS CHAR) As " & _
                 "PComponentID,a.*,b.*,c.*,d.*,e.*,MaterialAmount*MaterialCost*UnitLargeRatio/UnitSmallRatio AS Cost " & _
                 "FROM Materials a,ProductComponent b,UnitSmall c,UnitRatio d, PComponentGroup e " & _
                 "WHERE a.MaterialID=b.MaterialID " & _
                 "AND b.UnitSmallID=c.UnitSmallID AND c.UnitSmallID=d.UnitSmallID AND d.UnitLargeID=a.UnitLargeID AND b.PGroupID=e.PGroupID " & _
                 strLimit & " ORDER BY b.Ordering"

        Return objDB.List(StrSql, objCnn)
    End Function

    Public Function AddFirstComponentGroup(ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As String
        ' Passing PGroupID 0 makes the callee insert a new group for the product, with sale mode
        ' 1, set group number 0 and no required amount.
        Return AddComponentGroup(0, ProductID, 1, 0, 0, objCnn)
    End Function

    Public Function AddComponentGroup(ByVal PGroupID As Integer, ByVal ProductID As Integer, _
                                ByVal SaleMode As Integer, ByVal SetGroupNo As Integer, _
                                ByVal RequireAddAmountForProduct As Integer, _
                                ByVal objCnn As MySqlConnection) As String
        ' The set group name is stored as an empty string.
        Return AddComponentGroup(PGroupID, ProductID, SaleMode, SetGroupNo, "", RequireAddAmountForProduct, objCnn)
    End Function

    ''' <summary>
    ''' A PGroupID of 0 inserts a new group under the next free ID. Any other value updates that
    ''' group's set number, required-amount flag and name, matched on PGroupID and ProductID only,
    ''' so SaleMode is not used for an update. Both paths return "Success".
    ''' </summary>
    Public Function AddComponentGroup(ByVal PGroupID As Integer, ByVal ProductID As Integer, _
                                ByVal SaleMode As Integer, ByVal SetGroupNo As Integer, _
                                   ByVal SetGroupName As String, _
                                ByVal RequireAddAmountForProduct As Integer, _
                                ByVal objCnn As MySqlConnection) As String

        Dim strCurrentDate, strSql As String
        Dim myCulture As CultureInfo = CultureInfo.InvariantCulture
        strCurrentDate = DateTimeUtil.CurrentDate
        Dim MaxDtb, ResultDtb As DataTable
        MaxDtb = New DataTable
        ResultDtb = New DataTable

        'หาค่า PGroupID สูงสุด
        MaxDtb = objDB.List("SELECT MAX(PGroupID) AS MaxID FROM PComponentGroup", objCnn)
        Dim MaxID As Integer = 1
        ' MAX over an empty table is NULL, which fails IsNumeric, so the first group gets ID 1.
        ' Otherwise the ID is the current maximum plus one, for example 41 gives 42. The new ID is
        ' only used by the insert.
        If IsNumeric(MaxDtb.Rows(0).Item("MaxID")) Then
            MaxID = MaxDtb.Rows(0).Item("MaxID") + 1
        End If

        If PGroupID = 0 Then
            ' A new group starts on the fixed date 2000-01-01, written as an ODBC date escape.
            ' ChangeStartDate is what later moves it to a real start date.
            strSql = "INSERT INTO PComponentGroup (PGroupID,ProductID,SaleMode,StartDate,SetGroupNo," & _
                    "RequireAddAmountForProduct,SetGroupName) Values (" & MaxID.ToString & "," & ProductID.ToString & "," & _
                    SaleMode.ToString & ",{ d '2000-01-01' },"

            ' A Nothing name becomes an empty string before escaping, so the SQL still has a
            ' quoted value.
            strSql = strSql & SetGroupNo.ToString & "," & RequireAddAmountForProduct.ToString & ",'" & _
                MySqlHelper.EscapeString(If(SetGroupName, "")) & "')"

        Else
            strSql = "UPDATE PComponentGroup SET SetGroupNo=" & SetGroupNo.ToString & _
                        ", RequireAddAmountForProduct=" & RequireAddAmountForProduct.ToString & _
                        ", SetGroupName='" & MySqlHelper.EscapeString(If(SetGroupName, "")) & "' WHERE PGroupID=" & _
                        PGroupID.ToString & " AND ProductID=" & ProductID.ToString

        End If

        objDB.sqlExecute(strSql, objCnn)
        Return ("Success")
    End Function

    ''' <summary>
    ''' Both IDs must be positive, otherwise nothing is deleted and "No Data Found" is returned. The
    ''' group rows are deleted first, then their component lines, each with the same filter.
    ''' </summary>
    Public Function DelComponentGroup(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
                                     ByVal SaleMode As Integer, ByVal objCnn As MySqlConnection) As String
        If ProductID > 0 And PGroupID > 0 Then
            Dim strSql As String
            strSql = "DELETE FROM PComponentGroup WHERE PGroupID = " & PGroupID & " AND ProductID = " & ProductID
            ' A SaleMode of 0 deletes the group and its lines for every sale mode.
            If SaleMode <> 0 Then
                strSql &= " AND SaleMode = " & SaleMode
            End If
            objDB.sqlExecute(strSql, objCnn)
            strSql = "DELETE FROM ProductComponent WHERE PGroupID = " & PGroupID & " AND ProductID = " & ProductID
            If SaleMode <> 0 Then
                strSql &= " AND SaleMode = " & SaleMode
            End If
            objDB.sqlExecute(strSql, objCnn)
            Return ("Success")
        End If
        Return ("No Data Found")
    End Function

    ''' <summary>
    ''' Moves a group's start date to the date held in the DummyDate table, so DummyDate must be
    ''' called first. If the group is not the earliest of the product's groups, the group that comes
    ''' before it in start-date order is closed on the previous day.
    ''' </summary>
    Public Function ChangeStartDate(ByVal ProductID As Integer, ByVal PGroupID As Integer, ByVal objCnn As MySqlConnection) As String
        'เอาVariable  
        Dim strSql1, strSql2, StartDate, EndDate As String
        Dim DummyDtb1, DummyDtb2 As DataTable
        Dim i As Integer
        Dim myCulture As CultureInfo = CultureInfo.InvariantCulture
        Dim DateObj1, DateObj2 As DateTime

        strSql1 = ""
        strSql2 = ""
        DummyDtb1 = New DataTable
        DummyDtb2 = New DataTable

        ' This read runs before the IDs are checked, but its result is only used once both IDs are
        ' positive.
        DummyDtb2 = objDB.List("SELECT * FROM DummyDate", objCnn)

        If ProductID > 0 And IsNumeric(ProductID) And PGroupID > 0 And IsNumeric(PGroupID) Then


            ' Lists one row per group of the product, ordered by the group's earliest start date.
            ' Each PGroupID can therefore match at most one row in the loop below.
            DummyDtb1 = objDB.List("SELECT PGroupID, MIN(StartDate) AS StartDate FROM PComponentGroup WHERE ProductID=" & ProductID.ToString & " GROUP BY PGroupID ORDER BY StartDate, PGroupID", objCnn)

            ' An empty DummyDate table stops the method before any update.
            If DummyDtb2.Rows.Count = 0 Then Return ("No Data Found")
            DateObj1 = DummyDtb2.Rows(0).Item("DummyDate")
            StartDate = DateTimeUtil.FormatDate(Day(DateObj1), Month(DateObj1), DateObj1.ToString("yyyy", myCulture))


            If DummyDtb1.Rows.Count > 1 Then
                For i = 0 To DummyDtb1.Rows.Count - 1
                    ' When the chosen group is first in order, only its start date changes,
                    ' because no earlier group exists to close.
                    If i = 0 And PGroupID = DummyDtb1.Rows(i).Item("PGroupID") Then
                        ' The update matches on PGroupID alone, so it changes every
                        ' PComponentGroup row with that ID, across all of its sale modes.
                        strSql1 = "UPDATE PComponentGroup SET StartDate=" & _
                                    StartDate & " WHERE PGroupID=" & PGroupID.ToString
                        strSql2 = ""
                    ElseIf i = DummyDtb1.Rows.Count - 1 And PGroupID = DummyDtb1.Rows(i).Item("PGroupID") Then
                        DateObj2 = DateAdd(DateInterval.Day, -1, DateObj1)
                        EndDate = DateTimeUtil.FormatDate(Day(DateObj2), Month(DateObj2), DateObj2.ToString("yyyy", myCulture))
                        strSql1 = "UPDATE PComponentGroup SET StartDate=" & _
                                    StartDate & " WHERE PGroupID=" & PGroupID.ToString
                        strSql2 = "UPDATE PComponentGroup SET EndDate=" & _
                                    EndDate & " WHERE PGroupID=" & DummyDtb1.Rows(i - 1).Item("PGroupID").ToString

                    ElseIf i < DummyDtb1.Rows.Count - 1 And PGroupID = DummyDtb1.Rows(i).Item("PGroupID") Then
                        DateObj2 = DateAdd(DateInterval.Day, -1, DateObj1)
                        EndDate = DateTimeUtil.FormatDate(Day(DateObj2), Month(DateObj2), DateObj2.ToString("yyyy", myCulture))
                        strSql1 = "UPDATE PComponentGroup SET StartDate=" & _
                                    StartDate & " WHERE PGroupID=" & PGroupID.ToString
                        strSql2 = "UPDATE PComponentGroup SET EndDate=" & _
                                    EndDate & " WHERE PGroupID=" & DummyDtb1.Rows(i - 1).Item("PGroupID").ToString
                    End If


                Next

                ' Both statements stay empty when PGroupID is not among the product's groups, and
                ' the method then returns "No statement".
                If Trim(strSql1) <> "" Or Trim(strSql2) <> "" Then

                    Dim objTrans As MySqlTransaction

                    ' Both updates run in one Serializable transaction, so the new start date and
                    ' the closing EndDate are saved together or not at all. BeginTransaction needs
                    ' objCnn to be open.
                    objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

                    Try
                        If Trim(strSql1) <> "" Then
                            objDB.sqlExecute(strSql1, objCnn, objTrans)
                        End If
                        If Trim(strSql2) <> "" Then
                            objDB.sqlExecute(strSql2, objCnn, objTrans)
                        End If
                        objTrans.Commit()
                    Catch objex As Exception
                        objTrans.Rollback()
                        ' On failure the work is rolled back, and the two SQL statements, joined
                        ' by "<p>", are returned in place of "Success".
                        Return (strSql1 & "<p>" & strSql2)
                    End Try

                    Return ("Success")


                Else
                    Return ("No statement")

                End If
            ElseIf DummyDtb1.Rows.Count = 1 Then
                ' When the product has exactly one group, only its start date is set, with no
                ' transaction and no EndDate change.
                strSql1 = "UPDATE PComponentGroup SET StartDate=" & _
                            StartDate & " WHERE PGroupID=" & PGroupID.ToString
                objDB.sqlExecute(strSql1, objCnn)
                Return ("Success")
            Else
                ' A product with no groups returns "Cannot delete".
                Return ("Cannot delete")
            End If
        End If
        Return ("No Data Found")

    End Function

    ''' <summary>
    ''' Only sale-mode-1 group rows are returned. A zero or negative ID leaves that filter off.
    ''' </summary>
    Public Function GetComponentGroup(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
              ByVal objCnn As MySqlConnection) As DataTable
        Dim strLimit, strSql As String
        strLimit = ""

        If ProductID > 0 And IsNumeric(ProductID) Then
            strLimit = strLimit & " AND ProductID=" & ProductID.ToString
        End If

        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit = strLimit & " AND PGroupID=" & PGroupID.ToString
        End If

        strSql = "SELECT * FROM PComponentGroup WHERE SaleMode = 1 " & strLimit & " ORDER BY ProductID,SetGroupNo"
        Return objDB.List(strSql, objCnn)
    End Function


    ''' <summary>
    ''' Returns the receipt data of the start transaction as Type 1 and, when a positive end ID is
    ''' given, of the end transaction as Type 2. Both are limited to DocType 8 and the given
    ''' language.
    ''' </summary>
    Public Function GetComponentPeriod(ByVal StartTransactionID As Integer, ByVal EndTransactionID As Integer, _
            ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strLimit As String = ""
        Dim strSql As String = "SELECT 1 As Type,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID," & _
                               "b.DocumentTypeHeader,b.LangID FROM OrderTransaction a,DocumentType b WHERE " & _
                                "a.DocType=b.DocumentTypeID AND a.DocType=8 AND b.LangID=" & LangID.ToString & " AND a.TransactionID=" & _
                                StartTransactionID.ToString

        Dim stringEndTransaction As String = "NULL"
        If IsNumeric(EndTransactionID) And EndTransactionID > 0 Then
            stringEndTransaction = EndTransactionID.ToString
            ' The Type column differs between the two halves, so UNION keeps both rows even when
            ' both IDs name the same transaction. The ORDER BY is only added with this second
            ' half.
            strSql = strSql & " UNION SELECT 2 As Type,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID," & _
                               "b.DocumentTypeHeader,b.LangID FROM OrderTransaction a,DocumentType b WHERE " & _
                                "a.DocType=b.DocumentTypeID AND a.DocType=8 AND b.LangID=" & LangID.ToString & " AND a.TransactionID=" & _
                                stringEndTransaction & " Order By Type"
        End If
        Return objDB.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Lists the items of a product set, with each item's standard cost. The cost comes from the
    ''' item's own components in the Dummy_StdCost table.
    ''' </summary>
    Public Function GetProductSetInfo(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
          ByVal PComponentID As String, ByVal SaleMode As Integer, ByVal SelMonth As Integer, _
           ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim strSql, strLimit, strSqlOffLine As String
        strLimit = ""
        strSqlOffLine = ""
        Dim aPComponent As String()
        aPComponent = PComponentID.Split(New Char() {":"})
        If ProductID > 0 And IsNumeric(ProductID) Then
            strLimit = strLimit & " AND b.ProductID=" & ProductID.ToString
        End If
        ' The composite key filters the set item rows (c), while the other filters apply to the
        ' set's group rows (b).
        If aPComponent.Length >= 4 Then
            strLimit = strLimit & " AND c.PGroupID=" & Val(aPComponent(0)).ToString(CultureInfo.InvariantCulture) & _
                    " AND c.ProductID=" & Val(aPComponent(1)).ToString(CultureInfo.InvariantCulture) & _
                    " AND c.SaleMode=" & Val(aPComponent(2)).ToString(CultureInfo.InvariantCulture) & _
                    " AND c.MaterialID=" & Val(aPComponent(3)).ToString(CultureInfo.InvariantCulture)
        End If

        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit = strLimit & " AND b.PGroupID=" & PGroupID.ToString
        End If


        If SaleMode > 0 Then
            strLimit = strLimit & " AND b.SaleMode=" & SaleMode
        End If

        'Change to total price show
        Dim CheckProductSet As Integer
        Dim StdDtb As DataTable
        ' ProductID must match a Products row, because Rows(0) is read without a check.
        StdDtb = objDB.List("Select * from Products where ProductID=" & ProductID.ToString, objCnn)
        CheckProductSet = StdDtb.Rows(0).Item("ProductSet")
        Dim StdCostTable As String
        StdCostTable = "Dummy_StdCost"
        ' Dummy_StdCost is filled for the chosen month, year and shop before the queries below
        ' join it, so this call must come first.
        CostInfo.MaterialStdCost(StdCostTable, SelMonth, SelYear, ShopID, objCnn)
        ' When ProductSet is 7, the join on c also requires a matching SaleMode, so each group row
        ' only picks up items of its own sale mode. Otherwise items of every sale mode join to
        ' each group row.
        If CheckProductSet = 7 Then
            strSql = "select c.FlexibleProductIncludePrice,c.FlexibleProductPrice,p.ProductID,p.ProductCode,p.ProductName, " & _
                        " CAST(CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) AS CHAR) As PComponentID, c.MaterialAmount As ProductAmount, " & _
                        "SUM((c.MaterialAmount*e.MaterialAmount*std.TotalPrice)/std.TotalAmount) AS TotalPrice, s.SaleModeName, c.SaleMode, c.Ordering from Products a " & _
                        "left outer join pcomponentgroup b on a.productid=b.productid " & _
                        " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid AND b.SaleMode = c.SaleMode " & _
                        " left outer join pcomponentgroup d ON c.materialid=d.productid " & _
                        " left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID " & _
                        " left outer join " & StdCostTable & " std ON e.MaterialID=std.MaterialID " & _
                        " left outer join Products p ON c.MaterialID=p.ProductID " & _
                        " LEFT OUTER JOIN SaleMode s ON c.SaleMode = s.SaleModeID AND s.Deleted = 0" & _
                        " Where b.EndDate is NULL  AND a.ProductID=" & ProductID.ToString & strLimit & " group by " & _
                        "c.FlexibleProductIncludePrice,c.FlexibleProductPrice,p.ProductID,p.ProductCode,p.ProductName,c.ProductID,c.PGroupID, " & _
                        " c.SaleMode,c.MaterialID,c.MaterialAmount, c.Ordering, s.SaleModeName " & _
                        " Order by c.SaleMode, c.Ordering"
        Else

            strSql = "select c.FlexibleProductIncludePrice,c.FlexibleProductPrice,p.ProductID,p.ProductCode,p.ProductName, " & _
                    " CAST(CONCAT(c.PGroupID,':',c.ProductID,':',c.SaleMode,':',c.MaterialID) AS CHAR) As PComponentID, " & _
                    " c.MaterialAmount As ProductAmount, " & _
                    "SUM((c.MaterialAmount*e.MaterialAmount*std.TotalPrice)/std.TotalAmount) AS TotalPrice, " & _
                    " s.SaleModeName, c.SaleMode, c.Ordering " & _
                    " from Products a left outer join pcomponentgroup b on a.productid=b.productid" & _
                    " left outer join productcomponent c on  b.pgroupid=c.pgroupid and b.productid=c.productid" & _
                    " left outer join pcomponentgroup d ON c.materialid=d.productid " & _
                    " left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID " & _
                    " left outer join " & StdCostTable & " std ON e.MaterialID=std.MaterialID" & _
                    " left outer join Products p ON c.MaterialID=p.ProductID" & _
                    " LEFT OUTER JOIN SaleMode s ON c.SaleMode = s.SaleModeID AND s.Deleted = 0 " & _
                    " where b.EndDate is NULL  AND a.ProductID=" & ProductID.ToString & strLimit & " group by " & _
                    "c.FlexibleProductIncludePrice,c.FlexibleProductPrice,p.ProductID,p.ProductCode,p.ProductName,c.ProductID,c.PGroupID, " & _
                    " c.SaleMode,c.MaterialID,c.MaterialAmount, c.Ordering, s.SaleModeName" & _
                    " Order by c.SaleMode, c.Ordering"
        End If

        Dim componentInfoDtb As DataTable = objDB.List(strSql, objCnn)
        Return componentInfoDtb

    End Function


    Public Function GetProductSetInfo(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
             ByVal PComponentID As Integer, ByVal SelMonth As Integer, _
               ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' The integer PComponentID is not passed on. The call uses an empty composite key, which
        ' applies no component filter, and sale mode 1.
        Return GetProductSetInfo(ProductID, PGroupID, "", 1, SelMonth, SelYear, ShopID, objCnn)
    End Function


    ''' <summary>
    ''' Builds set item costs through two physical work tables, Dummy1 and Dummy2, dropped before
    ''' use and again after. The same tables are shared by every call on the database.
    ''' </summary>
    <Obsolete("Reads a column ProductComponent.PComponentID; the PComponentID is computed elsewhere.")> _
    Public Function GetProductSetInfo(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
             ByVal PComponentID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strLimit As String = ""
        Dim strLimit2 As String = ""
        If ProductID > 0 And IsNumeric(ProductID) Then
            strLimit = strLimit & " AND b.ProductID=" & ProductID.ToString
        End If
        If PComponentID > 0 And IsNumeric(PComponentID) Then
            strLimit = strLimit & " AND b.PComponentID=" & PComponentID.ToString
        End If

        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit = strLimit & " AND b.PGroupID=" & PGroupID.ToString
        End If

        ' strLimit2 carries only the group filter, so the member list below ignores the
        ' PComponentID filter.
        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit2 = strLimit2 & " AND b.PGroupID=" & PGroupID.ToString
        End If

        Dim strMaterialBom As String = ""
        ' The result is placed inside IN (...) in the next queries, so it serves as a list of IDs.
        strMaterialBom = objDB.GetDBList("SELECT MaterialID FROM ProductComponent b WHERE b.ProductID=" & ProductID.ToString & strLimit2, "MaterialID", objCnn)
        Dim strPgroup As String = ""
        strPgroup = objDB.GetDBList("SELECT PGroupID FROM PComponentGroup WHERE ProductID IN (" & strMaterialBom & ") AND EndDate is NULL", "PGroupID", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS Dummy1", objCnn)
        objDB.sqlExecute("create table Dummy1 (ProductID int, ProductCode varchar(50), productname varchar(100), cost decimal(18,4))", objCnn)
        ' Dummy1 holds one cost row per distinct combination of set member, code, name and line
        ' cost, using the same formula as in GetComponentInfo. Only current groups of the members
        ' are included.
        objDB.sqlExecute("insert into Dummy1 " & _
        "SELECT distinct(b.ProductID),e.productCode,e.ProductName,MaterialAmount*MaterialCost*UnitLargeRatio/UnitSmallRatio AS Cost " & _
            "FROM Materials a,ProductComponent b,UnitSmall c,UnitRatio d, Products e, PComponentGroup f " & _
            "WHERE e.Deleted=0 AND b.pgroupid=f.pgroupid AND a.MaterialID = b.MaterialID AND b.UnitSmallID=c.UnitSmallID " & _
            "AND c.UnitSmallID=d.UnitSmallID AND d.UnitLargeID=a.UnitLargeID AND b.ProductID=e.ProductID AND (b.ProductID IN (" & strMaterialBom & ")) " & _
                "AND (f.PGroupID IN (" & strPgroup & "))", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS Dummy2", objCnn)
        objDB.sqlExecute("create table Dummy2 (TotalCost decimal(18,4), ProductID int,ProductCode varchar(50), productname varchar(100))", objCnn)
        ' Dummy2 sums those line costs into one total cost per set member.
        objDB.sqlExecute("insert into Dummy2 " & _
                            "SELECT SUM(a.Cost) As TotalCost, a.ProductID, a.ProductCode, a.ProductName " & _
                            "FROM Dummy1 a GROUP BY a.ProductID, a.ProductCode, a.ProductName", objCnn)


        Dim strSql As String
        ' TotalPrice is the member's total cost times its amount in the set. For example, a cost
        ' of 15.5 with an amount of 2 gives 31.
        strSql = "SELECT b.PComponentID,a.ProductID,a.ProductCode,a.ProductName,a.TotalCost,b.MaterialAmount AS ProductAmount, " & _
                    "a.TotalCost*MaterialAmount As TotalPrice FROM Dummy2 a, ProductComponent b " & _
                    "WHERE a.ProductID = b.MaterialID " & strLimit & _
                    " ORDER BY b.PComponentID"

        Dim dtb8 As New DataTable
        dtb8 = objDB.List(strSql, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS Dummy1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS Dummy2", objCnn)
        Return dtb8

    End Function


    ''' <summary>
    ''' Lists the items of a set without costing. totalCost and TotalPrice are fixed at 0, deleted
    ''' items are left out, and no EndDate filter is applied.
    ''' </summary>
    Public Function GetProductSetInfo1(ByVal ProductID As Integer, ByVal PGroupID As Integer, _
             ByVal PComponentID As String, ByVal SaleMode As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSql, strLimit As String
        strLimit = ""
        Dim aPComponent As String()
        aPComponent = PComponentID.Split(New Char() {":"})
        If ProductID > 0 And IsNumeric(ProductID) Then
            strLimit = strLimit & " AND b.ProductID=" & ProductID.ToString
        End If
        If aPComponent.Length >= 4 Then
            strLimit = strLimit & " AND b.PGroupID=" & Val(aPComponent(0)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.ProductID=" & Val(aPComponent(1)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.SaleMode=" & Val(aPComponent(2)).ToString(CultureInfo.InvariantCulture) & _
                    " AND b.MaterialID=" & Val(aPComponent(3)).ToString(CultureInfo.InvariantCulture)
        End If

        If PGroupID > 0 And IsNumeric(PGroupID) Then
            strLimit = strLimit & " AND b.PGroupID=" & PGroupID.ToString
        End If


        If SaleMode > 0 Then
            ' A SaleMode of 0 or less returns items from every sale mode.
            strLimit = strLimit & " AND b.SaleMode = " & (SaleMode).ToString
        End If

        strSql = "SELECT CAST(CONCAT(b.PGroupID,':',b.ProductID,':',b.SaleMode,':',b.MaterialID) AS CHAR) AS PComponentID," & _
                "a.ProductID,a.ProductCode, a.ProductName,0 AS totalCost,b.MaterialAmount AS ProductAmount, 0 As TotalPrice, b.FlexibleProductIncludePrice, " & _
                " b.FlexibleProductPrice, b.SaleMode, b.Ordering " & _
            "FROM Products a, ProductComponent b " & _
            "WHERE a.Deleted=0 AND a.ProductID=b.MaterialID" & strLimit & _
            " ORDER BY b.Ordering"

        Dim dtb8 As DataTable = objDB.List(strSql, objCnn)
        Return dtb8

    End Function

    Public Function GetCurrentPGroupID(ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' A group is current while its EndDate is NULL. This can return several rows, one per sale
        ' mode, or none.
        Dim strSql As String = "SELECT * FROM PComponentGroup WHERE EndDate is NULL AND ProductID=" & ProductID.ToString
        Dim CurrentPGroupDtb As New DataTable
        CurrentPGroupDtb = objDB.List(strSql, objCnn)

        Return CurrentPGroupDtb

    End Function

    ''' <summary>
    ''' Keeps exactly one row in DummyDate by deleting all rows before the insert. This is the row
    ''' ChangeStartDate reads. DateString is placed into the SQL unquoted, so it must already be a
    ''' complete SQL date value.
    ''' </summary>
    Public Function DummyDate(ByVal DateString As String, ByVal objCnn As MySqlConnection) As DataTable
        objDB.sqlExecute("DELETE FROM DummyDate", objCnn)
        objDB.sqlExecute("INSERT INTO DummyDate (DummyDate) values (" & DateString & ")", objCnn)
        ' Returns the stored row as the database reads it back.
        Return (objDB.List("SELECT * FROM DummyDate", objCnn))
    End Function

End Class
