Imports System.Globalization
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.GlobalFunctions.MyDateTime
Imports MySql.Data.MySqlClient
Imports System.Text
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeLanguage.ClanguageUtil
Imports System.Web.HttpContext
Imports CostingClass
Partial Public Class CCategory

    ''' <summary>
    ''' Builds and runs one INSERT or UPDATE for a document line. The line goes into DocDetailTemp
    ''' when Table is "Temp" and into DocDetail otherwise. The unit name, unit ID and small-unit
    ''' amount are resolved first. A DocDetailID of 0 inserts a new row; any other value updates
    ''' that row. The function returns "Success", or on any execution failure the SQL text it
    ''' attempted, so callers must compare against "Success".
    ''' </summary>
    Public Function AUDDocument(ByVal Table As String, ByVal ShopID As Integer, ByVal DocDetailID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal ProductID As Integer, _
                                ByVal ProductUnit As Integer, ByVal ProductAmount As Decimal, ByVal ProductDiscount As Decimal, ByVal ProductTax As Decimal, ByVal ProductPricePerUnit As Decimal, _
                                ByVal TaxType As Integer, ByVal TaxInValue As Decimal, ByVal StaffID As Integer, ByVal ProductDiscountAmount As Decimal, ByVal selUnit As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Dim NewDocDetailID As Integer
        Dim dtDocDetail As New DataTable
        ' The new ID is the table's current maximum plus one, e.g. a maximum of 41 gives 42. The
        ' table name is "DocDetail" followed by Table. An empty table yields a NULL maximum, which
        ' falls through to 1. The ID is computed even for updates, where it is not used.
        dtDocDetail = objDB.List("SELECT MAX(DocDetailID) AS MaxNumber FROM DocDetail" & Table, objCnn)
        If Not IsDBNull(dtDocDetail.Rows(0)("MaxNumber")) Then
            ' A maximum that is non-numeric or not positive also restarts numbering at 1.
            If IsNumeric(dtDocDetail.Rows(0)("MaxNumber")) And dtDocDetail.Rows(0)("MaxNumber") > 0 Then
                NewDocDetailID = dtDocDetail.Rows(0)("MaxNumber") + 1
            Else
                NewDocDetailID = 1
            End If
        Else
            NewDocDetailID = 1
        End If
        Dim dtProductUnit As New DataTable
        ' The rows returned here supply UnitSmallName, UnitLargeName, UnitID and UnitSmallRatio.
        ' When selUnit is 0, row 0 is read directly, so at least one row must exist.
        dtProductUnit = GetUnitInfo(2, ProductUnit, objCnn)
        Dim ProductUnitName As String
        Dim ProductSmallAmount As Decimal
        ' These defaults survive when selUnit matches no row: an empty unit name, UnitID 0 and a
        ' small amount of 1.
        ProductSmallAmount = 1
        Dim iUnit As Integer = 1
        ProductUnitName = ""
        Dim UnitID As Integer
        ' selUnit 0 means the first row's small unit, where the small amount equals the entered
        ' amount. Any other selUnit is a 1-based row position using that row's large unit.
        If selUnit = 0 Then
            ' Single quotes are doubled because the name is placed inside a quoted SQL literal
            ' below.
            ProductUnitName = Replace(dtProductUnit.Rows(0)("UnitSmallName"), "'", "''")
            UnitID = dtProductUnit.Rows(0)("UnitID")
            ProductSmallAmount = ProductAmount
        Else
            For i As Integer = 0 To dtProductUnit.Rows.Count - 1
                If iUnit = selUnit Then
                    ProductUnitName = Replace(dtProductUnit.Rows(i)("UnitLargeName"), "'", "''")
                    UnitID = dtProductUnit.Rows(i)("UnitID")
                    ' The amount is converted into small units through the row's ratio. Example: a
                    ' ratio of 12 and an amount of 3 store 36 as UnitSmallAmount.
                    ProductSmallAmount = dtProductUnit.Rows(i)("UnitSmallRatio") * ProductAmount
                    Exit For
                End If
                iUnit = iUnit + 1
            Next
        End If

        ' Only the temp table carries DocumentTypeID and StaffID; the DocDetail statements omit
        ' both columns.
        If Table = "Temp" Then
            If DocDetailID = 0 Then
                SQL = "INSERT INTO DocDetailTemp (DocDetailID,DocumentTypeID,DocumentID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,StaffID,ProductDiscountAmount,ShopID,UnitName,UnitID,UnitSmallAmount) " & _
                    "values (" & NewDocDetailID.ToString & "," & DocumentTypeID.ToString & "," & DocumentID.ToString & "," & ProductID.ToString & "," & ProductUnit.ToString & "," & ProductAmount.ToString & "," & ProductDiscount.ToString & "," & ProductTax.ToString & "," & _
                    ProductPricePerUnit.ToString & "," & TaxType.ToString & "," & TaxInValue.ToString & "," & StaffID.ToString & "," & ProductDiscountAmount.ToString & "," & ShopID.ToString & ",'" & ProductUnitName & "'," & UnitID.ToString & "," & ProductSmallAmount.ToString & ")"
            Else
                ' The update rewrites every column except DocDetailID and ShopID. The row is
                ' matched by DocDetailID alone.
                SQL = "UPDATE DocDetailTemp SET DocumentTypeID=" & DocumentTypeID.ToString & ",DocumentID=" & DocumentID.ToString & ",ProductID=" & ProductID.ToString & ",ProductUnit=" & ProductUnit.ToString & ",ProductAmount=" & ProductAmount.ToString & ",ProductDiscount=" & ProductDiscount.ToString & ",ProductTax=" & _
                      ProductTax.ToString & ",ProductPricePerUnit=" & ProductPricePerUnit.ToString & ",ProductTaxType=" & TaxType.ToString & ",ProductTaxIn=" & TaxInValue.ToString & ",StaffID=" & StaffID.ToString & ",ProductDiscountAmount=" & ProductDiscountAmount.ToString & _
                      ",UnitName='" & ProductUnitName & "',UnitID=" & UnitID.ToString & ",UnitSmallAmount=" & ProductSmallAmount.ToString & " WHERE DocDetailID=" & DocDetailID.ToString
            End If
        Else
            If DocDetailID = 0 Then
                SQL = "INSERT INTO DocDetail (DocDetailID,DocumentID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,ShopID,UnitName,UnitID,UnitSmallAmount) " & _
                    "values (" & NewDocDetailID.ToString & "," & DocumentID.ToString & "," & ProductID.ToString & "," & ProductUnit.ToString & "," & ProductAmount.ToString & "," & ProductDiscount.ToString & "," & _
                    ProductTax.ToString & "," & ProductPricePerUnit.ToString & "," & TaxType.ToString & "," & TaxInValue.ToString & "," & ProductDiscountAmount.ToString & "," & ShopID.ToString & ",'" & ProductUnitName & "'," & UnitID.ToString & "," & ProductSmallAmount.ToString & ")"
            Else
                ' Same rewrite as the temp branch, without DocumentTypeID and StaffID.
                SQL = "UPDATE DocDetail SET DocumentID=" & DocumentID.ToString & ",ProductID=" & ProductID.ToString & ",ProductUnit=" & ProductUnit.ToString & ",ProductAmount=" & ProductAmount.ToString & ",ProductDiscount=" & ProductDiscount.ToString & ",ProductTax=" & _
                          ProductTax.ToString & ",ProductPricePerUnit=" & ProductPricePerUnit.ToString & ",ProductTaxType=" & TaxType.ToString & ",ProductTaxIn=" & TaxInValue.ToString & ",ProductDiscountAmount=" & ProductDiscountAmount.ToString & _
                          ",UnitName='" & ProductUnitName & "',UnitID=" & UnitID.ToString & ",UnitSmallAmount=" & ProductSmallAmount.ToString & " WHERE DocDetailID=" & DocDetailID.ToString
            End If

        End If
        ' Execution failures are not rethrown. The statement text is returned in place of
        ' "Success".
        Try
            objDB.sqlExecute(SQL, objCnn)
            Return "Success"
        Catch ex As Exception
            Return SQL
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per product with TotalCost, the sum of MaterialAmount times MaterialCost
    ''' over its components, e.g. 2×5 plus 1×3 gives 13. A positive ProductID limits the result to
    ''' one product. A positive PGroupID limits it to one component group. PGroupID -1 keeps only
    ''' groups whose EndDate is NULL. Zero or other negatives add no group filter.
    ''' </summary>
    Public Function GetProductCost(ByVal ProductID As Integer, ByVal PGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQLCondition As String
        SQLCondition = ""
        ' An Integer argument always passes IsNumeric, so the positive test alone decides whether
        ' the filter is added.
        If ProductID > 0 And IsNumeric(ProductID) Then
            SQLCondition = SQLCondition & " AND e.ProductID=" & ProductID.ToString
        End If
        If PGroupID > 0 And IsNumeric(PGroupID) Then
            SQLCondition = SQLCondition & " AND e.PGroupID=" & PGroupID.ToString
        ElseIf PGroupID = -1 Then
            SQLCondition = SQLCondition & " AND e.EndDate is NULL"
        End If

        ' Four tables are joined through MaterialID, ProductID and PGroupID. Alias e is the
        ' component group, which the optional filters target.
        Dim mySQL As String = "SELECT SUM(MaterialAmount*MaterialCost) AS TotalCost,d.ProductID,ProductName FROM ProductComponent a, Materials b, Products d, PComponentGroup e " & _
                   "WHERE a.MaterialID = b.MaterialID And a.ProductID = d.ProductID AND a.PGroupID=e.PGroupID" & SQLCondition & " Group By d.ProductID,ProductName"

        Return objDB.List(mySQL, objCnn)
    End Function
    ''' <summary>
    ''' Writes the value from MyDateTime.CurrentDateTime into UpdateDate without quotes, so that
    ''' value must already be a usable SQL date expression. The function returns True whenever
    ''' execution does not throw; execution errors propagate to the caller.
    ''' </summary>
    Public Function UpdateProductDate(ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim MyDateTime As New POSMySQL.GlobalFunctions.MyDateTime
        Dim CurrentDate As String = MyDateTime.CurrentDateTime
        Dim SQL As String
        SQL = "UPDATE Products SET UpdateDate=" & CurrentDate & " WHERE ProductID=" & ProductID.ToString
        objDB.sqlExecute(SQL, objCnn)
        Return True
    End Function
    ''' <summary>
    ''' Adds or updates one form-backed row of TableName and, for ProductPrice, can first reset the
    ''' product's main-price flags. Everything runs in a single serializable transaction. An empty
    ''' TableKey means no row statement is built, and only the reset can run.
    ''' </summary>
    Public Function ProductAction(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal TableName As String, ByVal TableKey As String, ByVal MainPrice As Integer, ByVal objCnn As MySqlConnection) As String
        Dim myTrans As MySqlTransaction
        Dim Action As String = "Update"
        Dim SQL, SQLPrice, SQLResult As String
        Dim MyArr As String() = New String(1) {}
        SQLPrice = ""
        SQL = ""
        If TableKey <> "" Then
            ' The form field named by TableKey holds the row key. A value of 0 means a new row, so
            ' the query builder is asked to add; any other value asks it to update.
            If Request.Form(TableKey) = 0 Then
                Action = "Add"
            End If
            SQL = getDB.AddUpdateQuery(TableName, TableKey, Request, ExtraSQL, Action, objCnn)
        End If
        ' When the row being saved is meant to be the main price, MainPrice is cleared on every
        ' price of the product first. The row statement then runs after this reset inside the same
        ' transaction.
        If TableName = "ProductPrice" And MainPrice = 1 Then
            SQLPrice = "UPDATE " & TableName & " SET MainPrice=0 WHERE ProductID=" & ToIdLiteral(Request.Form("ProductID").ToString)
        End If
        ' Both statements share this transaction, so a failing row statement also rolls back the
        ' MainPrice reset. The connection must already be open.
        myTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If Trim(SQLPrice) <> "" Then
                objDB.sqlExecute(SQLPrice, objCnn, myTrans)
            End If
            If TableKey <> "" Then
                objDB.sqlExecute(SQL, objCnn, myTrans)
            End If
            myTrans.Commit()
            Return "Success"
        Catch ex As Exception
            myTrans.Rollback()
            ' Failure returns the full exception text, not "Success".
            SQLResult = ex.ToString
            Return SQLResult
        End Try
    End Function

    ''' <summary>
    ''' "Delete" removes one price row by ProductPriceID. "SetDefault" clears MainPrice on all of
    ''' the product's prices and then sets it on ProductPriceID. Any other action returns "Invalid
    ''' Param" without touching the database.
    ''' </summary>
    Public Function PriceAction(ByVal Action As String, ByVal ProductID As Integer, ByVal ProductPriceID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL, SQLSetDefault As String
        SQL = ""
        SQLSetDefault = ""
        If Action = "SetDefault" Or Action = "Delete" Then
            ' IsNumeric is always true for these Integer arguments, so "Delete" always takes the
            ' first branch and "SetDefault" the second.
            If Action = "Delete" And IsNumeric(ProductPriceID) Then
                SQLSetDefault = "DELETE FROM ProductPrice WHERE ProductPriceID=" & ProductPriceID.ToString
            ElseIf IsNumeric(ProductID) Then
                SQLSetDefault = "UPDATE ProductPrice SET MainPrice=0 WHERE ProductID=" & ProductID.ToString
                SQL = "UPDATE ProductPrice SET MainPrice=1 WHERE ProductPriceID=" & ProductPriceID.ToString
            End If
            Dim myTrans As MySqlTransaction
            ' The two SetDefault statements commit together, so a failure in the second leaves the
            ' original main-price flags in place.
            myTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                objDB.sqlExecute(SQLSetDefault, objCnn, myTrans)
                ' SQL stays empty for "Delete", so only the single DELETE runs.
                If SQL <> "" Then
                    objDB.sqlExecute(SQL, objCnn, myTrans)
                End If
                myTrans.Commit()
                Return "Success"
            Catch ex As Exception
                myTrans.Rollback()
                Return ex.ToString
            End Try
        Else
            Return "Invalid Param"
        End If
    End Function

    'Follow ODBCDate style Ex. {d '2007-06-28'}
    Public Function ODBCDateAdd(ByVal ODBCDate As String, ByVal NoDay As Integer) As String
        'ODBCDate = Fix Date {d '2007-06-28'}
        Dim DateArray As String()
        Dim MyDateString As String
        Dim MySelDate, MySelMonth, MySelYear As Integer
        Dim OCulture As CultureInfo
        Dim MySelDateObj As Date
        Try
            OCulture = System.Globalization.CultureInfo.InvariantCulture
            ' Removes quotes, braces and every lowercase "d", turning "{d '2007-06-28'}" into
            ' "2007-06-28".
            MyDateString = Trim(Replace(Replace(Replace(Replace(ODBCDate, "'", ""), "{", ""), "}", ""), "d", ""))
            DateArray = MyDateString.Split("-")
            ' Fewer than three parts returns an empty string. An impossible date such as month 13
            ' throws inside New Date, is caught, and also returns an empty string.
            If DateArray.Length >= 3 Then
                MySelYear = DateArray(0)
                MySelMonth = DateArray(1)
                MySelDate = DateArray(2)
                MySelDateObj = New Date(MySelYear, MySelMonth, MySelDate, 0, 0, 0)
                ' A negative NoDay moves backwards across month and year ends. Example: "{d
                ' '2007-03-01'}" with -1 gives 28 February 2007.
                MySelDateObj = DateAdd("d", NoDay, MySelDateObj)
                ' The result is rebuilt from day, month and a four-digit invariant-culture year.
                ' Callers insert it directly into SQL as a date value.
                Return DateTimeUtil.FormatDate(CStr(DateAndTime.Day(MySelDateObj)), CStr(DateAndTime.Month(MySelDateObj)), MySelDateObj.ToString("yyyy", OCulture))
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' A ProductPriceID of 0 closes the product's latest price period on the day before
    ''' FromDateString and inserts a new main price starting that day. Any other ID only updates
    ''' that row's price and prepaid price.
    ''' </summary>
    Public Function AUDUpdatePrice(ByVal ProductPriceID As Integer, ByVal ProductID As Integer, ByVal ProductPrice As Decimal, ByVal PrepaidPrice As String, ByVal FromDateString As String, ByVal objCnn As MySqlConnection) As String
        Dim SQLInsert, SQLParaPrepaidPrice, SQLParaPrepaidPrice1, FromDate, ToDate As String
        Dim EndDate As String = ""
        Dim NewProductPriceID, iProductID As Integer
        Dim LastPriceRow As DataTable
        Dim OCulture As CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        iProductID = ProductID
        ' PriceBeginDate and PriceEndDate are the period bounds used when the product has no
        ' earlier price row.
        FromDate = PriceBeginDate
        ToDate = PriceEndDate
        ' A blank prepaid price is stored as 0. Non-decimal text returns the exception text before
        ' any database change.
        If Trim(PrepaidPrice) = "" Then
            SQLParaPrepaidPrice = "0"
            SQLParaPrepaidPrice1 = ",PrepaidPrice=0"
        Else
            Try
                SQLParaPrepaidPrice = CStr(CDec(PrepaidPrice))
            Catch ex As Exception
                Return ex.ToString
            End Try
            SQLParaPrepaidPrice1 = ",PrepaidPrice=" & SQLParaPrepaidPrice
        End If
        ' Sorting by ToDate descending makes row 0 the period that ends last; only that row is
        ' closed below.
        LastPriceRow = objDB.List("SELECT * FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " ORDER BY ToDate DESC", objCnn)
        If ProductPriceID = 0 Then
            NewProductPriceID = GetInsertPriceID(ProductID, objCnn)
            If LastPriceRow.Rows.Count > 0 Then
                ' Example: a new price starting on the 10th sets the previous row's ToDate to the
                ' 9th.
                EndDate = ODBCDateAdd(FromDateString, -1)
                objDB.sqlExecute("UPDATE ProductPrice SET ToDate=" & EndDate & " WHERE ProductPriceID=" & LastPriceRow.Rows(0)("ProductPriceID").ToString, objCnn)
                FromDate = ODBCDateAdd(FromDateString, 0)
                ToDate = PriceEndDate
            End If
            ' Every existing row of the product is flagged as main before the insert, and the new
            ' row also carries 1. These updates run without a transaction, so they remain even if
            ' the insert fails.
            objDB.sqlExecute("UPDATE ProductPrice SET MainPrice=1 WHERE ProductID=" & ProductID.ToString, objCnn)
            SQLInsert = "INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,PrepaidPrice,FromDate,ToDate) values (" & NewProductPriceID.ToString & "," & iProductID.ToString & "," & _
                ProductPrice.ToString & ",1," & SQLParaPrepaidPrice & "," & FromDate & "," & ToDate & ")"
        Else
            SQLInsert = "UPDATE ProductPrice SET ProductPrice=" & ProductPrice.ToString & SQLParaPrepaidPrice1 & " WHERE ProductPriceID=" & ProductPriceID.ToString
        End If
        Try
            objDB.sqlExecute(SQLInsert, objCnn)
            Return "Success"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Maps five fixed sale modes, 1 to 5, to prices. Mode 1 takes ProductPrice and modes 2 to 5
    ''' take the string prices. The call then delegates to the array overload with an empty remark,
    ''' where non-numeric entries such as blanks are skipped.
    ''' </summary>
    Public Function AUDUpdatePrice(ByVal SMData As DataTable, ByVal ProductPriceID As Integer, ByVal ProductID As Integer, ByVal ProductPrice As Decimal, _
        ByVal ProductPriceSM2 As String, ByVal ProductPriceSM3 As String, ByVal ProductPriceSM4 As String, ByVal ProductPriceSM5 As String, ByVal PrepaidPrice As String, ByVal FromDateString As String, _
        ByVal FromDatePara As String, ByVal ToDatePara As String, ByVal objCnn As MySqlConnection) As String

        Dim AllSMID(4) As Integer
        Dim AllSMPrice(4) As String
        AllSMID(0) = 1
        AllSMPrice(0) = CStr(ProductPrice)
        AllSMID(1) = 2
        AllSMPrice(1) = ProductPriceSM2
        AllSMID(2) = 3
        AllSMPrice(2) = ProductPriceSM3
        AllSMID(3) = 4
        AllSMPrice(3) = ProductPriceSM4
        AllSMID(4) = 5
        AllSMPrice(4) = ProductPriceSM5

        Return AUDUpdatePrice(AllSMID, ProductPriceID, ProductID, AllSMPrice, PrepaidPrice, FromDateString, FromDatePara, ToDatePara, "", objCnn)
    End Function
    ''' <summary>
    ''' smID and smPrice are parallel, so smPrice must be at least as long as smID. A ProductPriceID
    ''' of 0 starts a new period for the product. Any other value rewrites the rows of the existing
    ''' period given by FromDatePara and ToDatePara. All rows are written by one multi-row INSERT at
    ''' the end. The function returns "Success" unless something throws.
    ''' </summary>
    Public Function AUDUpdatePrice(ByVal smID() As Integer, ByVal ProductPriceID As Integer, ByVal ProductID As Integer, ByVal smPrice() As String, _
        ByVal PrepaidPrice As String, ByVal FromDateString As String, _
        ByVal FromDatePara As String, ByVal ToDatePara As String, ByVal remark As String, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Dim PrepaidPriceFromDB As Date
        Dim LastPriceRow As DataTable

        Dim PriceDataView As DataRow()

        Dim SQLParaPrepaidPrice, NewToDate, FromDatePara_UpdateToDatabase, ToDatePara_UpdateToDatabase, SaleModeList As String
        Dim strFromDate As String = PriceBeginDate
        Dim strToDate As String = PriceEndDate
        Dim NewProductPriceID, ProductPriceID_Running As Integer
        Dim OCulture As CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim i As Integer
        Dim SQLProductPrice As StringBuilder

        ' A non-blank prepaid price is passed to CDec later, so non-numeric text throws there
        ' rather than here.
        If Trim(PrepaidPrice) = "" Then
            SQLParaPrepaidPrice = "0"
        Else
            SQLParaPrepaidPrice = PrepaidPrice
        End If

        SQLProductPrice = New StringBuilder

        'calculate Variable
        If ProductPriceID = 0 Then
            SQL = "SELECT * FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " ORDER BY ToDate DESC"
            LastPriceRow = objDB.List(SQL, objCnn)
            If LastPriceRow.Rows.Count > 0 Then
                ' The product had a price.
                NewToDate = ODBCDateAdd(FromDateString, -1)

                ' The latest row's dates are re-rendered as invariant-culture ODBC literals. This
                ' lets the updates below match every sale-mode row sharing that period, not only
                ' row 0.
                PrepaidPriceFromDB = LastPriceRow.Rows(0)("FromDate")
                FromDatePara_UpdateToDatabase = "{ d '" & PrepaidPriceFromDB.ToString("yyyy-MM-dd", OCulture) & "' }"


                PrepaidPriceFromDB = LastPriceRow.Rows(0)("ToDate")
                ToDatePara_UpdateToDatabase = "{ d '" & PrepaidPriceFromDB.ToString("yyyy-MM-dd", OCulture) & "' }"

                SQL = "UPDATE ProductPrice SET ToDate=" & NewToDate & " WHERE ProductID = " & CStr(ProductID) & " AND FromDate=" & FromDatePara_UpdateToDatabase & " AND ToDate=" & ToDatePara_UpdateToDatabase
                objDB.sqlExecute(SQL, objCnn)
                ' ProductPriceOverWrite rows for the same product and period are closed on the
                ' same day, keeping both tables' periods aligned.
                SQL = "UPDATE ProductPriceOverWrite SET ToDate=" & NewToDate & " WHERE ProductID = " & CStr(ProductID) & " AND FromDate=" & FromDatePara_UpdateToDatabase & " AND ToDate=" & ToDatePara_UpdateToDatabase
                objDB.sqlExecute(SQL, objCnn)

                strFromDate = ODBCDateAdd(FromDateString, 0)
                strToDate = PriceEndDate
            End If
            ' Existing rows are flagged as main before the new rows, which are also inserted with
            ' MainPrice 1.
            SQL = "UPDATE ProductPrice SET MainPrice=1 WHERE ProductID=" & ProductID.ToString
            objDB.sqlExecute(SQL, objCnn)

            ' Add all sale mode, the NewProductPriceID will increase
            NewProductPriceID = GetInsertPriceID(ProductID, objCnn)
            ' IDs run consecutively from GetInsertPriceID, and skipped modes consume none.
            ' Example: a start of 50 with only modes 1 and 3 priced gives 50 and 51.
            For i = 0 To smID.Length - 1
                If IsNumeric(smPrice(i)) Then
                    SQLProductPrice.Append(StringForAddNewProductPrice(NewProductPriceID, ProductID, CDec(smPrice(i)), 1, CDec(SQLParaPrepaidPrice), strFromDate, strToDate, smID(i), remark) + ", ")
                    NewProductPriceID = NewProductPriceID + 1
                End If
            Next
        Else
            ' Both bounds are normalised through ODBCDateAdd with 0 days. The lookup can then
            ' fetch every sale-mode row of that period, and the re-inserted rows share one date
            ' format.
            FromDatePara = ODBCDateAdd(FromDatePara, 0)
            ToDatePara = ODBCDateAdd(ToDatePara, 0)
            SQL = "Select * From ProductPrice Where ProductID = " & CStr(ProductID) & " AND FromDate = " & FromDatePara & " AND ToDate = " & ToDatePara
            LastPriceRow = objDB.List(SQL, objCnn)
            SaleModeList = ""

            NewProductPriceID = GetInsertPriceID(ProductID, objCnn)
            For i = 0 To smID.Length - 1
                ' An existing mode keeps its ProductPriceID and is listed for deletion. A missing
                ' mode takes the next new ID.
                PriceDataView = LastPriceRow.Select("SaleMode = " & CStr(smID(i)))
                If PriceDataView.Length = 0 Then
                    ' Price not found
                    ProductPriceID_Running = NewProductPriceID
                Else
                    SaleModeList = SaleModeList & CStr(smID(i)) + ", "

                    ProductPriceID_Running = PriceDataView(0)("ProductPriceID")
                End If

                ' A listed mode whose new price is non-numeric is deleted below but not
                ' re-inserted, so clearing a price removes that mode from the period.
                If IsNumeric(smPrice(i)) Then
                    SQLProductPrice.Append(StringForAddNewProductPrice(ProductPriceID_Running, ProductID, CDec(smPrice(i)), 1, CDec(SQLParaPrepaidPrice), FromDatePara, ToDatePara, smID(i), remark) + ", ")
                    ' If it new insert. the next insert id will increase.
                    If PriceDataView.Length = 0 Then
                        NewProductPriceID = NewProductPriceID + 1
                    End If
                End If

            Next

            ' The trailing ", " is cut off. The listed rows are deleted and then re-inserted with
            ' their old IDs, which stands in for an update.
            If SaleModeList <> "" Then
                SQL = "Delete From ProductPrice Where SaleMode IN (" & Mid(SaleModeList, 1, Len(SaleModeList) - 2) & ") AND ProductID = " & CStr(ProductID) & " AND  FromDate = " & FromDatePara & " AND ToDate = " & ToDatePara
                objDB.sqlExecute(SQL, objCnn)
            End If

        End If
        ' Insert all 
        SQL = SQLProductPrice.ToString
        ' An empty builder means no numeric prices, so nothing is inserted. Otherwise the final ",
        ' " separator is trimmed.
        If SQL <> "" Then
            SQL = "INSERT INTO ProductPrice(ProductPriceID, ProductID, ProductPrice, Mainprice, PrepaidPrice, FromDate, ToDate, SaleMode, PriceRemark) VALUES " & _
                Mid(SQL, 1, Len(SQL) - 2)
            objDB.sqlExecute(SQL, objCnn)
        End If
        Return "Success"

    End Function

    ''' <summary>
    ''' Formats one VALUES tuple in the insert's column order. Decimals use the invariant culture so
    ''' the separator is always a dot. The dates are inserted unquoted as already-formatted date
    ''' literals. The remark is quoted after passing through ReplaceSuitableStringForSQL.
    ''' </summary>
    Private Function StringForAddNewProductPrice(ByVal productPriceID As Integer, ByVal productID As Integer, _
    ByVal productPrice As Decimal, ByVal isMainPrice As Integer, ByVal prepaidPrice As Decimal, ByVal fromDate As String, ByVal toDate As String, ByVal saleMode As Integer, ByVal remark As String) As String
        Return "(" & CStr(productPriceID) & ", " & CStr(productID) & ", " & productPrice.ToString(CultureInfo.InvariantCulture) & ", " & CStr(isMainPrice) & ", " & prepaidPrice.ToString(CultureInfo.InvariantCulture) & _
            ", " & fromDate & ", " & toDate & ", " & CStr(saleMode) & ", '" & ReplaceSuitableStringForSQL(remark) & "') "
    End Function

End Class
