' Saves per-branch overrides of product settings posted from a web form into ProductShopOverwrite,
' all inside one serializable transaction. ProductByBranchUpdate first cleans the posted product
' and shop ID lists with GetNumericIDList. It then deletes the current override rows for those
' pairs and seeds fresh rows for each listed shop other than the one named in the query string,
' copying Products columns and zeroing the flags. Next it applies the posted field values, grouped
' by shop and product. Finally it drops every override row that exactly matches its Products row,
' stamps UpdateDate on both tables and commits; on failure it rolls back and logs the step
' reached.
Imports System.Text
Imports System.Collections.Specialized
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient
Partial Public Class CCategory

    ''' <summary>
    ''' Request is used late-bound and must expose Form and QueryString collections. Returns
    ''' "Success" after commit, or the exception message after rollback. Errors from the reads and
    ''' BeginTransaction before the Try block are not caught here and reach the caller.
    ''' </summary>
    Function ProductByBranchUpdate(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim keys() As String
        Dim FormData As NameValueCollection = Request.Form
        keys = FormData.AllKeys
        Dim IsResult As String
        Dim strSQL As String
        Dim strField As String
        Dim strCenterIDList As String
        Dim TempArray() As String
        Dim ProductIDArray() As String
        Dim tmpProductLevelIDList As String
        Dim tmpProductList, strUpdateField As String
        Dim fields() As String
        Dim i, j, k As Integer
        Dim OldShopID, OldProductID As Integer
        Dim NewShopID, NewProductID As String
        Dim dtOriginalProduct, dtProductSaleMode, dtProductShopOverWrite, dtProductCenter, dtOverWrite As DataTable
        Dim tran As MySqlTransaction
        Dim tmpPrinterID As String
        Dim IsInsert As Boolean

        ' Captured once, so both UpdateDate statements at the end write the same value.
        Dim CurrentDate As String = DateTimeUtil.CurrentDateTime
        Dim NowStep As String = ""

        ' Defaults to "0" so the IN (...) clauses stay valid SQL when no PIDList is posted or none
        ' of its items are numeric.
        tmpProductList = "0"
        If Request.Form("PIDList") Is Nothing = False Then
            NowStep = "Get PIDList"
            tmpProductList = GetNumericIDList(Request.Form("PIDList"))
            If tmpProductList = "" Then tmpProductList = "0"
            ProductIDArray = Split(tmpProductList, ",")
        End If

        tmpProductLevelIDList = "0"
        If Request.Form("ShopIDList") Is Nothing = False Then
            NowStep = "Get ShopIDList"
            ' For example "12, 5,x" becomes "12,5". TempArray then holds the shops that receive
            ' seeded rows.
            tmpProductLevelIDList = GetNumericIDList(Request.Form("ShopIDList"))
            TempArray = Split(tmpProductLevelIDList, ",")
            ' With no numeric shop, it goes on as when the list is not sent.
            If tmpProductLevelIDList = "" Then tmpProductLevelIDList = "0" : ReDim TempArray(-1)
        Else 'updating Shop By Shop
            ' With no shop list no rows are seeded, and the delete and compare steps match only
            ' ProductLevelID 0.
            ReDim TempArray(-1)
        End If

        ' Each returned row carries a Field column naming one table column. These names decide
        ' which columns are copied into the seeded rows.
        dtOriginalProduct = GetTableInfo(objDB, objCnn, "Products")
        dtProductShopOverWrite = GetTableInfo(objDB, objCnn, "ProductShopOverWrite")
        strSQL = "Select * From SaleMode Where Deleted = 0 "
        ' Only sale modes not marked deleted take part in resetting, posting and comparing the
        ' SaleModeN columns.
        dtProductSaleMode = objDB.List(strSQL, objCnn)

        'ใช้สำหรับ set value ให้แต่ละ shop ที่ถูกเลือก (ใน shopAllKey) ไม่รวม ShopID หลัก (ใน querystring) 
        NowStep = "Create ColList"
        Dim myField As New StringBuilder
        ' Builds the column list for the seeding INSERT: every Products column whose name lacks
        ' "SaleMode", plus the SaleMode columns that also exist in ProductShopOverWrite, so the
        ' SELECT never names a column the target lacks. Each entry is prefixed with ", " so it can
        ' follow ProductLevelID directly.
        For i = 0 To dtOriginalProduct.Rows.Count - 1
            strField = dtOriginalProduct.Rows(i)("Field")
            If InStr(strField, "SaleMode") = 0 Then
                myField.Append(", " & dtOriginalProduct.Rows(i)("Field"))
            ElseIf dtProductShopOverWrite.Select("Field = '" & dtOriginalProduct.Rows(i)("Field") & "'").Length <> 0 Then
                myField.Append(", " & dtOriginalProduct.Rows(i)("Field"))
            End If
        Next
        strCenterIDList = myField.ToString
        strSQL = "Select * From Products Where ProductID IN (" & tmpProductList & ") AND Deleted = 0 "
        ' These Products rows are read before the transaction and serve as the reference values
        ' for the comparison step after the updates.
        dtProductCenter = objDB.List(strSQL, objCnn)

        strSQL = "All Key = " & Join(FormData.AllKeys, ",")
        ' All writes below run in this transaction, so a failure at any step leaves both tables as
        ' they were before the call.
        tran = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            'ลบ shopOverwrite ของทุก shop , center ที่ถูกส่งมา แล้ว insert เข้าใหม่หมด เพื่อให้ทุก shop , ชึ่ง sql เดียวจบ 
            NowStep = "Delete Current ShopOverWrite"
            ' Removes existing overrides for every listed shop, including the base shop if it is
            ' listed, for the listed products only.
            strSQL = "Delete From ProductShopOverWrite Where ProductLevelID IN (" & tmpProductLevelIDList & ") AND ProductID IN (" & tmpProductList & ") "
            objDB.sqlExecute(strSQL, objCnn, tran)

            '----------Create Field Of OverWite ----------------------------
            strUpdateField = ""
            ' Builds ", SaleModeN = 0 " for each active sale mode whose column exists in
            ' ProductShopOverWrite. It is appended after the fixed SET items in the reset UPDATE
            ' below.
            For j = 0 To dtProductSaleMode.Rows.Count - 1
                strField = "SaleMode" & dtProductSaleMode.Rows(j)("SaleModeID")
                If IsFieldNameExist(dtProductShopOverWrite, strField) Then
                    strUpdateField = strUpdateField & ", " & strField & " = 0 "
                End If
            Next

            '----------- Insert ProductOverWrite ---------- 
            For j = 0 To TempArray.Length - 1 'ไม่บวก แล้วให้เอานเฉพาะ shop หลัก(ใน pagSession) มาเป็น base 
                ' The shop named by ProductLevelID in the query string is skipped, so it gets no
                ' seeded rows here. Each other listed shop gets one row per listed product.
                If TempArray(j) <> Request.QueryString("ProductLevelID").ToString Then
                    NowStep = "Add ProductShopOverWrite and Set base Value (Not Inlucde Base ShopID --> From QueryString) For ShopID = " & TempArray(j)
                    ' Copies the product rows with the shop ID as a literal first column; for shop
                    ' 43 this is INSERT ... (ProductLevelID, ...) SELECT 43, ... FROM Products.
                    strSQL = "INSERT INTO ProductShopOverwrite (ProductLevelID" & strCenterIDList & _
                    ") SELECT " & TempArray(j) & strCenterIDList & " FROM Products WHERE ProductID IN (" & tmpProductList & ") "
                    objDB.sqlExecute(strSQL, objCnn, tran)

                    ' Resets the seeded copy to no printer ('-1'), inactive, no service charge and
                    ' every active sale-mode column 0, before the posted values are applied.
                    strSQL = "UPDATE ProductShopOverwrite SET PrinterID='-1',ProductActivate=0,HasServiceCharge=0 " & strUpdateField & _
                        "  WHERE ProductLevelID = " & TempArray(j) & " AND ProductID IN (" & tmpProductList & ") "
                    objDB.sqlExecute(strSQL, objCnn, tran)
                End If
            Next


            ' -1 marks that no shop/product pair is pending. strUpdateField collects the SET items
            ' for the pair currently being read.
            OldShopID = -1 : OldProductID = -1
            strUpdateField = ""

            '======================= Update + Insert ------------------------------------------------
            For k = 0 To keys.GetUpperBound(0)
                ' Posted keys have the form PREFIX:shopID:productID, e.g. "PT:43:7". Keys with
                ' fewer than three parts are ignored.
                fields = keys(k).Split(":")
                If fields.Length >= 3 Then 'PT:43:7 name has type:(db) only 3 is enough
                    NewShopID = fields(1)
                    NewProductID = fields(2)

                    ' A new pair flushes the pending SET items to the previous pair, so one UPDATE
                    ' is issued per run of consecutive keys for the same pair. Non-adjacent keys
                    ' for one pair produce separate UPDATEs. OldShopID is an Integer, so a
                    ' non-numeric shop part throws and the whole call rolls back.
                    If OldShopID <> NewShopID Or OldProductID <> NewProductID Then
                        '---------------------------------------update : insert = false-------------
                        If strUpdateField <> "" Then
                            ' Mid drops the trailing ", " left by the last item.
                            strSQL = "UPDATE ProductShopOverwrite SET " & Mid(strUpdateField, 1, Len(strUpdateField) - 2) & _
                                " WHERE ProductLevelID=" & OldShopID & " AND ProductID=" & OldProductID
                            objDB.sqlExecute(strSQL, objCnn, tran)
                        End If
                        '-----------------------------update : sub-total : finish----------------
                        strUpdateField = ""
                        OldShopID = NewShopID
                        OldProductID = NewProductID
                    End If

                    IsInsert = True
                    If IsInsert = False Then
                        Select Case True
                            Case keys(k).IndexOf("RT:") <> -1
                                If Request.Form(keys(k)) = "" Then
                                    tmpPrinterID = "-1"
                                Else
                                    tmpPrinterID = Replace(Replace(Request.Form(keys(k)), "\", "\\"), "'", "''")
                                End If
                                strSQL = "UPDATE ProductShopOverwrite SET PrinterID='" & tmpPrinterID & _
                                    "' WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                objDB.sqlExecute(strSQL, objCnn, tran)
                            Case keys(k).IndexOf("PT:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET PrintGroup=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("VT:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET VATType=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("SC:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET HasServiceCharge=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("EI:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET SaleMode1=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("TW:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET SaleMode2=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("DV:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET SaleMode3=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("DS:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET SaleMode4=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("S5:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET SaleMode5=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                            Case keys(k).IndexOf("AV:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strSQL = "UPDATE ProductShopOverwrite SET ProductActivate=" & Request.Form(keys(k)).ToString & _
                                        " WHERE ProductLevelID=" & NewShopID.ToString & " AND ProductID=" & NewProductID.ToString
                                    objDB.sqlExecute(strSQL, objCnn, tran)
                                End If
                        End Select
                    Else
                        ' Each recognised prefix adds "Column = value, " to strUpdateField. Select
                        ' Case True takes the first prefix found anywhere in the key, and
                        ' non-numeric values are skipped without error.
                        Select Case True
                            Case keys(k).IndexOf("RT:") <> -1
                                ' An empty printer value becomes '-1', the same as the reset.
                                ' Otherwise backslashes and single quotes are doubled so the value
                                ' fits the quoted SQL literal.
                                If Request.Form(keys(k)) = "" Then
                                    tmpPrinterID = "-1"
                                Else
                                    tmpPrinterID = Replace(Replace(Request.Form(keys(k)), "\", "\\"), "'", "''")
                                End If
                                strUpdateField = strUpdateField & "PrinterID = '" & tmpPrinterID & "', "
                            Case keys(k).IndexOf("PT:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "PrintGroup = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("VT:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "VATType = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("SC:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "HasServiceCharge = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            ' The prefixes EI, TW, DV, DS and S5 map to SaleMode1 through
                            ' SaleMode5, in that order.
                            Case keys(k).IndexOf("EI:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "SaleMode1 = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("TW:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "SaleMode2 = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("DV:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "SaleMode3 = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("DS:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "SaleMode4 = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("S5:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "SaleMode5 = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case keys(k).IndexOf("AV:") <> -1
                                If IsNumeric(Request.Form(keys(k))) Then
                                    strUpdateField = strUpdateField & "ProductActivate = " & Request.Form(keys(k)).ToString & ", "
                                End If
                            Case Else
                                ' Other keys are matched against "SaleModeN:" for each active sale
                                ' mode whose column exists in the override table. For example, key
                                ' "SaleMode7:43:7" with value 25 adds "SaleMode7 = 25, ". The
                                ' colon stops "SaleMode1:" from matching "SaleMode11:".
                                For j = 0 To dtProductSaleMode.Rows.Count - 1
                                    strField = "SaleMode" & dtProductSaleMode.Rows(j)("SaleModeID") 'SaleMode1,2,3...10....
                                    '--------------------------------------------- Insert : sub-total : start-------------------------
                                    If IsFieldNameExist(dtProductShopOverWrite, strField) AndAlso keys(k).IndexOf(strField & ":") <> -1 Then
                                        If IsNumeric(Request.Form(keys(k))) Then
                                            strUpdateField = strUpdateField & strField & " = " & Request.Form(keys(k)).ToString & ", "
                                        End If
                                    End If
                                    '--------------------------------------------- Insert : sub-total : finish-------------------------
                                Next
                        End Select
                    End If
                End If
            Next

            '--------------------------------------------- Insert : finish-------------------------------------
            If OldShopID <> -1 Or OldProductID <> -1 Then
                '---------------------------------------update : insert = false-------------
                If strUpdateField <> "" Then
                    ' Flushes the SET items of the last pair, which the loop never writes because
                    ' no later key changes the pair.
                    strSQL = "UPDATE ProductShopOverwrite SET " & Mid(strUpdateField, 1, Len(strUpdateField) - 2) & _
                        " WHERE ProductLevelID=" & OldShopID & " AND ProductID=" & OldProductID
                    objDB.sqlExecute(strSQL, objCnn, tran)
                End If
                strUpdateField = ""
                OldShopID = -1 : OldProductID = -1
            End If

            ' For each listed product, finds override rows of the listed shops whose PrinterID,
            ' PrintGroup, VATType, HasServiceCharge, ProductActivate and shared SaleMode columns
            ' all equal the Products row, then deletes them. Only overrides that differ from the
            ' central product remain.
            For i = 0 To dtProductCenter.Rows.Count - 1
                NowStep = "Compare Data From OverWrite and Original Product "
                strSQL = "SELECT * FROM ProductShopOverwrite WHERE ProductLevelID IN (" & tmpProductLevelIDList & _
                    ") AND ProductID = " & dtProductCenter.Rows(i)("ProductID") & " AND " & _
                    (" PrinterID='" & dtProductCenter.Rows(i)("PrinterID").ToString & "' AND PrintGroup=" & _
                    dtProductCenter.Rows(i)("PrintGroup").ToString & " AND ") & (" VATType=" & dtProductCenter.Rows(i)("VATType").ToString & _
                    " AND HasServiceCharge=" & dtProductCenter.Rows(i)("HasServiceCharge").ToString & " AND ") & _
                    " ProductActivate=" & dtProductCenter.Rows(i)("ProductActivate").ToString

                ' Only sale modes present in both tables are compared; other columns do not affect
                ' whether a row is deleted.
                For j = 0 To dtProductSaleMode.Rows.Count - 1
                    strField = "SaleMode" & dtProductSaleMode.Rows(j)("SaleModeID")
                    If dtProductCenter.Columns.Contains(strField) And IsFieldNameExist(dtProductShopOverWrite, strField) Then
                        strSQL = strSQL & (" AND " & strField & " = " & dtProductCenter.Rows(i)(strField))
                    End If
                Next

                ' Runs inside the transaction, so it sees the rows seeded and updated above.
                dtOverWrite = objDB.List(strSQL, objCnn, tran)
                myField = New StringBuilder()
                If dtOverWrite.Rows.Count > 0 Then
                    For j = 0 To dtOverWrite.Rows.Count - 1
                        myField.Append(dtOverWrite.Rows(j)("ProductLevelID") & ", ")
                    Next

                    strSQL = myField.ToString
                    ' Mid removes the trailing ", " from the collected shop IDs.
                    strSQL = "Delete From ProductShopOverwrite WHERE ProductLevelID IN (" & Mid(strSQL, 1, Len(strSQL) - 2) & _
                        ") AND ProductID = " & dtProductCenter.Rows(i)("ProductID")
                    NowStep = "Delete ProductShopOverWrite : " & strSQL
                    objDB.sqlExecute(strSQL, objCnn, tran)
                End If
            Next

            ' CurrentDate is concatenated unquoted, so the string from DateTimeUtil is used as-is
            ' in the SQL. The second statement stamps the override rows of these products for all
            ' shops, not only the listed ones.
            objDB.sqlExecute("UPDATE Products SET UpdateDate=" & CurrentDate & " WHERE ProductID IN (" & tmpProductList & ")", objCnn, tran)
            objDB.sqlExecute("UPDATE ProductShopOverwrite SET UpdateDate=" & CurrentDate & " WHERE ProductID IN (" & tmpProductList & ")", objCnn, tran)
            tran.Commit()
            IsResult = "Success"

        Catch ex As Exception
            ' Rollback undoes the delete, seed, update and compare steps together.
            tran.Rollback()
            ' NowStep names the last stage reached, so the logged row shows where the failure
            ' happened.
            strSQL = "Update ProductByBranch Error At Step = " & NowStep & " : " & ex.ToString
            InsertErrorDetail(objDB, objCnn, strSQL)
            IsResult = ex.Message
        End Try
        Return IsResult
    End Function

    ''' <summary>
    ''' Keeps only the items of a comma-separated list that parse as Integer after trimming,
    ''' rejoined with commas and no spaces. For example " 3, a,,12 " gives "3,12". Input with no
    ''' numeric item gives an empty string, which the caller replaces with "0".
    ''' </summary>
    Private Shared Function GetNumericIDList(ByVal IDList As String) As String
        Dim Result As New StringBuilder
        Dim ID As Integer
        For Each Item As String In Split(IDList, ",")
            If Integer.TryParse(Trim(Item), ID) Then
                If Result.Length > 0 Then Result.Append(",")
                Result.Append(ID)
            End If
        Next
        Return Result.ToString
    End Function

End Class
