' Stores payment-type settings in the database, creates the stock document types tied to a payment
' type, and controls which shops offer each payment type. Both AddUpdatePayType overloads take
' TypeID 0 to mean a new row and pick the next ID in the 100–1000 range. They call
' AddOtherReceiptDocType inside their own serializable transaction, so the PayType row and its
' document types are committed or rolled back together. ApplyPayTypeToShop rewrites the
' comma-delimited PayTypeAvailable column of ComputerName rows. ToSqlNumber normalizes numeric
' text before it is concatenated into SQL, and all queries go through objDB.
Imports MySql.Data.MySqlClient

Imports POSMySQL.POSControl


Partial Public Class CPreferences

    ''' <summary>
    ''' Numeric settings arrive as text and each one passes through ToSqlNumber, so blank or
    ''' non-numeric text throws a FormatException before any SQL runs for that path. Returns the
    ''' generated TypeID for a new row, or the given PayTypeID for an update.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, ByVal PayTypeCode As String, ByVal DefaultPayPrice As String, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As String, ByVal MaximumCanPayPrice As String, ByVal IsSignature As Integer, ByVal NoPrintReceiptCopy As String, ByVal PayTypeProp As String, ByVal GroupPay As Integer, ByVal DefaultCreditCardType As Integer, ByVal DefaultBankName As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim strSQL As String = ""
        Dim intMaxID As Integer
        Dim objTrx As MySqlTransaction
        Dim strIsPrintOtherReceipt As String
        Dim newPayTypeID As Integer

        newPayTypeID = PayTypeID
        If PayTypeID = 0 Then
            Dim objDT As DataTable
            ' Only IDs from 100 to 1000 are considered, so IDs outside that band do not affect
            ' numbering. For example, a highest ID of 105 gives 106.
            objDT = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            ' When no row falls in the range, MAX returns NULL and the first ID becomes 100.
            If IsNumeric(objDT.Rows(0).Item("MaxID")) Then
                intMaxID = objDT.Rows(0).Item("MaxID") + 1
            Else
                intMaxID = 100
            End If

            ' The string fills two insert columns, IsOtherReceipt and IsPrintOtherReceipt. A value
            ' of 0 gives "0,0", 1 gives "1,0", and any other value (for example 2) gives "1,1".
            If IsOtherReceipt = 0 Then
                strIsPrintOtherReceipt = "0,0"
            ElseIf IsOtherReceipt = 1 Then
                strIsPrintOtherReceipt = "1,0"
            Else
                strIsPrintOtherReceipt = "1,1"
            End If

            newPayTypeID = intMaxID
            ' The insert and the document-type creation share this transaction, so a failure in
            ' either leaves neither behind.
            objTrx = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' IsSale is always written as 1 and Deleted as 0. GroupPay is stored in
                ' NotCheckSamePaymentDetail, and text values have single quotes doubled so they
                ' stay inside the SQL literals.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,IsPrintOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType,DefaultPayPrice,IsFixPrice,MinimumCanPayPrice,MaximumCanPayPrice,PrintSignatureInReceipt,NoPrintReceiptCopy,PayTypeProperty,NotCheckSamePaymentDetail,DefaultCreditCardType,DefaultBankName) values (" & intMaxID.ToString & ",'" & Replace(PayType, "'", "''") & "'," & PayTypeGroupID.ToString & ",'" & Replace(DisplayName, "'", "''") & "'," & ToSqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & Replace(PayTypeCode, "'", "''") & "'," & strIsPrintOtherReceipt.ToString & "," & ToSqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & "," & ToSqlNumber(DefaultPayPrice) & "," & IsFixPrice.ToString & "," & ToSqlNumber(MinimumCanPayPrice) & "," & ToSqlNumber(MaximumCanPayPrice) & "," & IsSignature.ToString & "," & ToSqlNumber(NoPrintReceiptCopy) & ",'" & Replace(PayTypeProp, "'", "''") & "'," & GroupPay.ToString & "," & DefaultCreditCardType.ToString & "," & DefaultBankName.ToString & ")", objCnn, objTrx)
                ' Any positive IsOtherReceipt creates the sale and void stock document types for
                ' the new ID.
                If IsOtherReceipt > 0 Then
                    AddOtherReceiptDocType(intMaxID, DisplayName, objCnn, objTrx)
                End If
                objTrx.Commit()
            Catch myerror As Exception
                ' Nothing is saved, and the exception is passed on to the caller.
                objTrx.Rollback()
                Throw
            End Try
        Else
            ' The update runs outside a transaction. It leaves IsOtherReceipt and
            ' IsPrintOtherReceipt unchanged and never creates document types.
            objDB.sqlExecute("update PayType set PayType='" & Replace(PayType, "'", "''") & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & Replace(DisplayName, "'", "''") & "',PrepaidDiscountPercent=" & ToSqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & ToSqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & Replace(PayTypeCode, "'", "''") & "',DefaultPayPrice=" & ToSqlNumber(DefaultPayPrice) & ",IsFixPrice=" & IsFixPrice.ToString & ",MinimumCanPayPrice=" & ToSqlNumber(MinimumCanPayPrice) & ",MaximumCanPayPrice=" & ToSqlNumber(MaximumCanPayPrice) & ",PrintSignatureInReceipt=" & IsSignature.ToString & ",NoPrintReceiptCopy=" & ToSqlNumber(NoPrintReceiptCopy) & ",PayTypeProperty='" & Replace(PayTypeProp, "'", "''") & "',NotCheckSamePaymentDetail=" & GroupPay.ToString & ",DefaultCreditCardType=" & DefaultCreditCardType.ToString & ",DefaultBankName=" & DefaultBankName.ToString & " where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        Return newPayTypeID
    End Function

    ''' <summary>
    ''' Numbers arrive as Decimal and are written with InvariantCulture, so the decimal separator is
    ''' always a period. Optional columns are written only when the PayType table actually has them.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal payTypeCode As String, ByVal PayType As String, ByVal DisplayName As String, ByVal PayTypeOrdering As Decimal, ByVal PrepaidDiscountPercent As Decimal, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, ByVal isPrintOtherReceipt As Integer, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal AdjustAmountToPayType As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, ByVal DefaultPayPrice As Decimal, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As Decimal, ByVal MaximumCanPayPrice As Decimal, ByVal otherReceiptSkipExcludeAndServiceCharge As Integer, ByVal otherReceiptCashInProductID As Integer, ByVal otherReceiptPrinterID As Integer, ByVal IsSignature As Integer, ByVal useNoRoundingPrice As Integer, ByVal NoPrintReceiptCopy As String, ByVal PayTypeProp As String, ByVal notGroupSamePayDetail As Integer, ByVal DefaultCreditCardType As Integer, ByVal DefaultBankName As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim strSQL As String = ""
        Dim blnPrintOtherReceipt As Boolean
        Dim dt As DataTable

        Dim newPayTypeID As Integer
        Dim newPayTypeCode As Integer
        newPayTypeID = PayTypeID

        ' The text values are quote-escaped once here, and the escaped forms are what the SQL
        ' below uses.
        PayType = Replace(PayType, "'", "''")
        DisplayName = Replace(DisplayName, "'", "''")
        payTypeCode = Replace(payTypeCode, "'", "''")

        Dim strScript As String
        ' DESCRIBE returns one row per table column, with its name in Field. The checks below use
        ' that result to include optional columns only where the table has them.
        strScript = "Describe PayType "
        dt = objDB.List(strScript, objCnn)
        ' for IsPrintOtherReceipt
        Dim strColumn As String
        strColumn = ""
        Dim strColumnvalue As String
        strColumnvalue = ""
        Dim strColumnValueUpdate As String
        strColumnValueUpdate = ""

        Dim dtRows() As DataRow
        ' Each block found appends ", Col" to the column list, ", value" to the insert values and
        ' ", Col = value" to the update set. For example, if only IsPrintOtherReceipt and
        ' DefaultBankName exist, strColumn becomes ", IsPrintOtherReceipt, DefaultBankName". The
        ' leading commas let these pieces follow the fixed lists directly.
        dtRows = dt.Select("Field = 'IsPrintOtherReceipt'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", IsPrintOtherReceipt"
            strColumnvalue = strColumnvalue & ", " & isPrintOtherReceipt & " "
            strColumnValueUpdate = strColumnValueUpdate & ", IsPrintOtherReceipt = " & isPrintOtherReceipt & " "
        End If

        ' for DefaultCreditCardType
        dtRows = dt.Select("Field = 'DefaultCreditCardType'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", DefaultCreditCardType"
            strColumnvalue = strColumnvalue & ", " & DefaultCreditCardType & " "
            strColumnValueUpdate = strColumnValueUpdate & ", DefaultCreditCardType = " & DefaultCreditCardType & " "
        End If

        ' for DefaultBankName
        dtRows = dt.Select("Field = 'DefaultBankName'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", DefaultBankName"
            strColumnvalue = strColumnvalue & ", " & DefaultBankName & " "
            strColumnValueUpdate = strColumnValueUpdate & ", DefaultBankName = " & DefaultBankName & " "
        End If

        ' for UseNoRoundingPrice
        dtRows = dt.Select("Field = 'UseNoRoundingPrice'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", UseNoRoundingPrice"
            strColumnvalue = strColumnvalue & ", " & useNoRoundingPrice & " "
            strColumnValueUpdate = strColumnValueUpdate & ", UseNoRoundingPrice = " & useNoRoundingPrice & " "
        End If

        ' for AdjustAmountToPayType
        dtRows = dt.Select("Field = 'AdjustAmountToPayType'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", AdjustAmountToPayType"
            strColumnvalue = strColumnvalue & ", " & AdjustAmountToPayType & " "
            strColumnValueUpdate = strColumnValueUpdate & ", AdjustAmountToPayType = " & AdjustAmountToPayType & " "
        End If

        ' for OtherReceiptSkipExcludeVATAndServiceCharge
        dtRows = dt.Select("Field = 'OtherReceiptSkipExcludeVATAndServiceCharge'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", OtherReceiptSkipExcludeVATAndServiceCharge"
            strColumnvalue = strColumnvalue & ", " & otherReceiptSkipExcludeAndServiceCharge & " "
            strColumnValueUpdate = strColumnValueUpdate & ", OtherReceiptSkipExcludeVATAndServiceCharge = " & otherReceiptSkipExcludeAndServiceCharge & " "
        End If

        ' for OtherReceiptHasCashInProductID
        dtRows = dt.Select("Field = 'OtherReceiptHasCashInProductID'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", OtherReceiptHasCashInProductID"
            strColumnvalue = strColumnvalue & ", " & otherReceiptCashInProductID & " "
            strColumnValueUpdate = strColumnValueUpdate & ", OtherReceiptHasCashInProductID = " & otherReceiptCashInProductID & " "
        End If

        ' for OtherReceiptPrinterID
        dtRows = dt.Select("Field = 'OtherReceiptPrinterID'")
        If dtRows.Length > 0 Then
            strColumn = strColumn & ", OtherReceiptPrinterID"
            strColumnvalue = strColumnvalue & ", " & otherReceiptPrinterID & " "
            strColumnValueUpdate = strColumnValueUpdate & ", OtherReceiptPrinterID = " & otherReceiptPrinterID & " "
        End If

        ' A new ID is numbered exactly as in the other overload: highest TypeID in 100–1000 plus
        ' one, or 100 when none exists.
        If PayTypeID = 0 Then
            strScript = "Select Max(TypeID) AS MaxID from PayType Where TypeID <= 1000 AND TypeID >= 100"
            dt = objDB.List(strScript, objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                newPayTypeCode = dt.Rows(0)("MaxID") + 1
            Else
                newPayTypeCode = 100
            End If

            ' On insert, any positive IsOtherReceipt leads to document-type creation.
            If IsOtherReceipt > 0 Then
                blnPrintOtherReceipt = True
            Else
                blnPrintOtherReceipt = False
            End If
        Else
            ' On update, document types are created only when no PaymentTypeMaterialDocument row
            ' exists for this pay type, so saving again does not create a second pair. Setting
            ' IsOtherReceipt to 0 leaves existing document types in place.
            If IsOtherReceipt > 0 Then
                strScript = "Select * From PaymentTypeMaterialDocument Where PayTypeID = " & PayTypeID
                dt = objDB.List(strScript, objCnn)
                If dt.Rows.Count = 0 Then
                    blnPrintOtherReceipt = True
                Else
                    blnPrintOtherReceipt = False
                End If
            Else
                blnPrintOtherReceipt = False
            End If

        End If

        Dim objTrx As MySqlTransaction
        ' The insert or update and the document-type creation commit together or not at all.
        objTrx = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If PayTypeID = 0 Then
                newPayTypeID = newPayTypeCode
                ' Unlike the other overload, IsOtherReceipt is stored as passed.
                ' IsPrintOtherReceipt comes from its own parameter and only through strColumn.
                strScript = "Insert INTO PayType(TypeID, PayType, PayTypeGroupID, DisplayName, PrepaidDiscountPercent, IsVAT, IsRequire, IsSale, Deleted, PayTypeCode, IsOtherReceipt, PayTypeOrdering, IsOpenDrawer, ConvertPayTypeTo, IsDisplayNameByOriginalPayType, DefaultPayPrice, IsFixPrice, MinimumCanPayPrice ,MaximumCanPayPrice ,PrintSignatureInReceipt, NoPrintReceiptCopy, PayTypeProperty, NotCheckSamePaymentDetail" & strColumn & ") VALUES(" & newPayTypeCode & ", '" & PayType & "', " & PayTypeGroupID & ", '" & DisplayName & "', " & PrepaidDiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & IsVAT & ", " & IsRequire & ", 1, 0, '" & payTypeCode & "', " & IsOtherReceipt & ", " & PayTypeOrdering.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & IsOpenDrawer & ", " & ConvertPayTypeTo & ", " & IsDisplayNameByOriginalPayType & ", " & DefaultPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & IsFixPrice & ", " & MinimumCanPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & MaximumCanPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & IsSignature & ", " & ToSqlNumber(NoPrintReceiptCopy) & ", '" & Replace(PayTypeProp, "'", "''") & "', " & notGroupSamePayDetail & "" & strColumnvalue & ") "
            Else
                newPayTypeID = PayTypeID
                ' The update does not change IsOtherReceipt. Optional columns are appended through
                ' strColumnValueUpdate before the WHERE clause.
                strScript = "Update PayType Set Paytype = '" & PayType & "', PayTypeGroupID = " & PayTypeGroupID & ", DisplayName = '" & DisplayName & "', PrepaidDiscountPercent = " & PrepaidDiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", IsVAT = " & IsVAT & ", IsRequire = " & IsRequire & ", PayTypeOrdering = " & PayTypeOrdering.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", IsOpenDrawer = " & IsOpenDrawer & ", ConvertPayTypeTo = " & ConvertPayTypeTo & ", IsDisplayNameByOriginalPayType = " & IsDisplayNameByOriginalPayType & ", PayTypeCode = '" & payTypeCode & "', DefaultPayPrice = " & DefaultPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", IsFixPrice = " & IsFixPrice & ", MinimumCanPayPrice = " & MinimumCanPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", MaximumCanPayPrice = " & MaximumCanPayPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", PrintSignatureInReceipt = " & IsSignature & ", NoPrintReceiptCopy = " & ToSqlNumber(NoPrintReceiptCopy) & ", PayTypeProperty = '" & Replace(PayTypeProp, "'", "''") & "', NotCheckSamePaymentDetail = " & notGroupSamePayDetail & "" & strColumnValueUpdate & " Where TypeID = " & PayTypeID & ""
            End If
            objDB.sqlExecute(strScript, objCnn, objTrx)

            If blnPrintOtherReceipt Then
                ' newPayTypeID holds the generated ID on insert and the given ID on update, so the
                ' link row points at the right PayType.
                AddOtherReceiptDocType(newPayTypeID, DisplayName, objCnn, objTrx)
            End If
            objTrx.Commit()
        Catch myError As Exception
            ' Nothing is saved, and the error is passed on to the caller.
            objTrx.Rollback()
            Throw

        End Try

        Return newPayTypeID
    End Function

    ''' <summary>
    ''' Creates two DocumentType IDs, sale first and then void, writing one row per product level
    ''' and language for each. It then records both IDs against the pay type in
    ''' PaymentTypeMaterialDocument. It uses the caller's connection and transaction and returns
    ''' "Success" even when it inserts nothing.
    ''' </summary>
    Public Function AddOtherReceiptDocType(ByVal PayTypeID As Integer, ByVal PayTypeName As String, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As String
        Dim strSQL As String
        Dim i As Integer
        Dim j As Integer
        Dim ii As Integer

        Dim strValues As String = ""

        Dim SaleDocumentNameTypeID As Integer
        Dim VoidDocumentNameTypeID As Integer

        Dim strShowOnSearchFlags As String
        Dim dtProductLevel As DataTable
        Dim dtProductLevel1 As DataTable
        Dim dtLanguage As DataTable

        dtProductLevel = objDB.List("select * from ProductLevel", objCnn, objTrx)
        ' The row for ProductLevelID 1 supplies the fallback header prefix. If that row is
        ' missing, Rows(0) throws inside the loop.
        dtProductLevel1 = objDB.List("select * from ProductLevel where ProductLevelID=1", objCnn, objTrx)
        dtLanguage = objDB.List("select * from Language", objCnn, objTrx)

        ' A blank name or a non-positive ID skips every insert.
        If Not Trim(PayTypeName) = "" And PayTypeID > 0 Then

            Dim strProductLevelCode As String
            Dim dt As DataTable
            Dim k As Integer
            Dim strDocumentTypeName As String
            Dim sb As System.Text.StringBuilder

            ' 0 = Sale
            ' 1 = Void
            k = 0
            Do While k <= 1
                ' The maximum is re-read on each pass, so the void ID follows the sale ID just
                ' inserted. IDs start at 101: a maximum of 57 gives 101 and 102, while 150 gives
                ' 151 and 152.
                dt = objDB.List("select Max(DocumentTypeID) AS MaxID from DocumentType", objCnn, objTrx)
                If IsNumeric(dt.Rows(0).Item("MaxID")) Then
                    If dt.Rows(0).Item("MaxID") <= 100 Then
                        j = 101
                    Else
                        j = dt.Rows(0).Item("MaxID") + 1
                    End If
                Else
                    j = 101
                End If
                If k = 0 Then
                    ' These six values fill the columns from ShowOnSearch through
                    ' CalculateStandardProfitLoss. Sale and void differ only in MovementInStock,
                    ' which is -1 for sale and 1 for void.
                    strShowOnSearchFlags = "0,-1,0,0,1,0"
                    SaleDocumentNameTypeID = j
                    strDocumentTypeName = "Stock for pay type: " & PayTypeName
                    ' The header suffix is "S" or "V" plus the pay type ID, for example S105 and
                    ' V105.
                    strProductLevelCode = "S" & PayTypeID.ToString
                Else
                    strShowOnSearchFlags = "0,1,0,0,1,0"
                    VoidDocumentNameTypeID = j
                    strDocumentTypeName = "Void Stock for pay type: " & PayTypeName
                    strProductLevelCode = "V" & PayTypeID.ToString
                End If

                Dim insertProductLvlCode As String
                Dim recordCount As Integer = 0
                sb = New System.Text.StringBuilder
                ' Every product level is paired with every language in one multi-row insert, so 3
                ' levels and 2 languages give 6 rows. recordCount places a comma before every row
                ' except the first.
                For i = 0 To dtProductLevel.Rows.Count - 1
                    For ii = 0 To dtLanguage.Rows.Count - 1
                        If recordCount > 0 Then
                            sb = sb.Append(",")
                        End If
                        If Not IsDBNull(dtProductLevel.Rows(i).Item("ProductLevelCode")) Then
                            ' A level whose code has the same length as level 1's code uses its
                            ' own code as the prefix; otherwise, or when its code is NULL, level
                            ' 1's code is used. With level 1 code "HQ", code "B1" gives "B1S105"
                            ' and code "BR01" gives "HQS105".
                            If Len(dtProductLevel.Rows(i).Item("ProductLevelCode")) = Len(dtProductLevel1.Rows(0).Item("ProductLevelCode")) Then
                                insertProductLvlCode = dtProductLevel.Rows(i).Item("ProductLevelCode") & strProductLevelCode
                            Else
                                insertProductLvlCode = dtProductLevel1.Rows(0).Item("ProductLevelCode") & strProductLevelCode
                            End If
                        Else
                            insertProductLvlCode = dtProductLevel1.Rows(0).Item("ProductLevelCode") & strProductLevelCode
                        End If
                        ' The product level ID is written into ShopID and ComputerID is always 0.
                        sb = sb.Append("(" & j.ToString & "," & dtLanguage.Rows(ii).Item("LangID").ToString & "," & dtProductLevel.Rows(i).Item("ProductLevelID").ToString & ",0,'" & Replace(insertProductLvlCode, "'", "''") & "','" & Replace(strDocumentTypeName, "'", "''") & "'," & strShowOnSearchFlags & ")")
                        recordCount = recordCount + 1
                    Next

                Next i

                strSQL = "INSERT INTO DocumentType (DocumentTypeID,LangID,ShopID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch,MovementInStock,IsAddReduceDoc,CalculateInProfitLoss,CalculateNetUse,CalculateStandardProfitLoss) values " & sb.ToString
                objDB.sqlExecute(strSQL, objCnn, objTrx)

                k += 1
            Loop
            ' The link row lets AddUpdatePayType detect later that this pay type already has its
            ' document types.
            strSQL = "INSERT INTO PaymentTypeMaterialDocument (PayTypeID,SaleDocumentTypeID,VoidDocumentTypeID) values (" & PayTypeID.ToString & "," & SaleDocumentNameTypeID.ToString & "," & VoidDocumentNameTypeID.ToString & ")"
            objDB.sqlExecute(strSQL, objCnn, objTrx)
        End If
        Return "Success"
    End Function
    ''' <summary>
    ''' PayTypeAvailable holds IDs wrapped in commas, such as ",100,105,". The method first removes
    ''' PayTypeID from every non-deleted computer, then adds it back to computers in the selected
    ''' product levels. SelColList is late-bound and must expose Items whose entries have a Value.
    ''' None of the updates run in a transaction.
    ''' </summary>
    Public Function ApplyPayTypeToShop(ByVal ColList As Object, ByVal SelColList As Object, ByVal PayTypeID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim i As Integer
        Dim SQL, strValue As String
        'getting all shop from server
        dt = objDB.List("select * from ComputerName where Deleted=0", objCnn)
        For i = 0 To dt.Rows.Count - 1
            ' Matching ",id," removes only whole entries. For example, removing 105 from
            ' ",100,105,107," gives ",100,107,", and an entry such as 1050 is untouched.
            strValue = Replace(dt.Rows(i).Item("PayTypeAvailable"), "," & PayTypeID.ToString & ",", ",")
            objDB.sqlExecute("update ComputerName set PayTypeAvailable='" & strValue & "' where ComputerID=" & dt.Rows(i).Item("ComputerID").ToString, objCnn)
        Next
        'inserting selected shop to server
        strValue = ""
        For i = 0 To SelColList.Items.Count - 1
            ' Each selected value passes through ToSqlNumber, so non-numeric input throws at this
            ' point, after the removal updates above have already been applied.
            strValue += "," + ToSqlNumber(CStr(SelColList.Items(i).Value))
        Next
        If strValue <> "" Then
            ' The leading "0" turns ",3,5" into a valid IN list, "0,3,5".
            strValue = "0" & strValue
            ' Selected values are matched against ProductLevelID, so every computer in a chosen
            ' level receives the pay type.
            SQL = "select * from ComputerName where ProductLevelID IN (" & strValue & ")"
            dt = objDB.List(SQL, objCnn)

            For i = 0 To dt.Rows.Count - 1
                ' An empty list becomes ",105,". Otherwise "105," is appended to a list that
                ' already ends in a comma, for example ",100," becomes ",100,105,". Because the
                ' removal ran first, the ID is not listed twice.
                If dt.Rows(i).Item("PayTypeAvailable") = "" Then
                    SQL = "," & PayTypeID.ToString & ","
                Else
                    SQL = dt.Rows(i).Item("PayTypeAvailable") + PayTypeID.ToString + ","
                End If
                objDB.sqlExecute("update ComputerName set PayTypeAvailable='" & SQL & "' where ComputerID=" & dt.Rows(i).Item("ComputerID").ToString, objCnn)
            Next i
        End If


        Return "Success"


    End Function

    ''' <summary>
    ''' Parses with the Float style and the invariant culture, then writes the value back
    ''' invariantly, so the result is a bare number safe to place unquoted in SQL. "12.50" stays
    ''' "12.50" and "1e3" becomes "1000". A grouping comma such as "1,5", an empty string or
    ''' non-numeric text throws a FormatException, and Nothing throws an ArgumentNullException.
    ''' </summary>
    Private Shared Function ToSqlNumber(ByVal value As String) As String
        Return Decimal.Parse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
