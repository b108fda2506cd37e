' Creates and edits rows of the PayType table through five AddUpdatePayType overloads. Each later
' overload adds columns to the previous one's insert and update. A PayTypeID of 0 means insert:
' the next ID comes from the highest TypeID between 100 and 1000, and the insert runs in a
' transaction together with AddOtherReceiptDocType when the pay type is an other-receipt type. Any
' other ID means a plain update of that row with no transaction. Every text value passes through
' SqlText and every numeric string through SqlNumber before it is joined into the SQL.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSe.Util

Partial Public Class CPreferences
#Region "Private Variable and Property"
#End Region
#Region "Pay Type"
    ''' <summary>
    ''' Base overload that writes the core pay-type columns. It returns the string "Success"
    ''' whenever no exception is raised, so database errors reach the caller as exceptions rather
    ''' than through the return value.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, ByVal PayTypeCode As String, ByVal objCnn As MySqlConnection) As String
        Dim ret As String = ""
        ' Zero selects the insert branch. Any nonzero value is used as the TypeID in the update's
        ' WHERE clause.
        If PayTypeID = 0 Then

            Dim dtTemp As DataTable
            ' Only IDs from 100 to 1000 are considered, so rows with TypeIDs below 100 or above
            ' 1000 do not affect the new number.
            dtTemp = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            Dim MyNewID As Integer
            ' MAX over no matching rows yields NULL, which IsNumeric rejects, so the first
            ' generated ID is 100. Otherwise the new ID follows the current maximum: existing IDs
            ' 100, 101 and 105 give 106.
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) Then
                MyNewID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MyNewID = 100
            End If
            Dim objTrans As MySqlTransaction
            ' The PayType insert and the document type registration share one Serializable
            ' transaction. Any exception rolls both back, so an other-receipt pay type is not left
            ' without its document type. The exception is then rethrown to the caller.
            objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' IsSale is always inserted as 1 and Deleted as 0, so a new pay type starts
                ' active, and the update branch writes neither column. Passing objTrans makes this
                ' insert commit or roll back together with the document type row.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType) values (" & MyNewID.ToString & ",'" & SqlText(PayType) & "'," & PayTypeGroupID.ToString & ",'" & SqlText(DisplayName) & "'," & SqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & SqlText(PayTypeCode) & "'," & IsOtherReceipt.ToString & "," & SqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & ")", objCnn, objTrans)
                ' The document type is registered only at creation. The update branch neither
                ' changes IsOtherReceipt nor calls AddOtherReceiptDocType, so turning an existing
                ' pay type into an other-receipt type is not done by this method.
                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(MyNewID, DisplayName, objCnn, objTrans)
                End If
                ' The commit comes after AddOtherReceiptDocType, so the pay type and its document
                ' type become visible together.
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                ' A bare Throw rethrows the original exception with its stack trace, after the
                ' rollback has ended the transaction.
                Throw
            End Try
        Else
            ' Every editable column is overwritten from the arguments, so callers must pass the
            ' current values for fields they do not mean to change. TypeID itself is never
            ' changed, and the statement runs directly on objCnn.
            objDB.sqlExecute("update PayType set PayType='" & SqlText(PayType) & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & SqlText(DisplayName) & "',PrepaidDiscountPercent=" & SqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & SqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & SqlText(PayTypeCode) & "' where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function
    ''' <summary>
    ''' Same flow as the base overload, with DefaultPayPrice, IsFixPrice, MinimumCanPayPrice and
    ''' MaximumCanPayPrice added to both insert and update. The three price strings go through
    ''' SqlNumber, so a caller can pass "NULL" to store SQL NULL.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, ByVal PayTypeCode As String, ByVal DefaultPayPrice As String, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As String, ByVal MaximumCanPayPrice As String, ByVal objCnn As MySqlConnection) As String
        Dim ret As String = ""
        If PayTypeID = 0 Then
            Dim dtTemp As DataTable
            dtTemp = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            Dim MyNewID As Integer
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) Then
                MyNewID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MyNewID = 100
            End If
            Dim objTrans As MySqlTransaction
            objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' The column list and the value list must stay in the same order. The four
                ' price-related values are appended at the end of both.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType,DefaultPayPrice,IsFixPrice,MinimumCanPayPrice,MaximumCanPayPrice) values (" & MyNewID.ToString & ",'" & SqlText(PayType) & "'," & PayTypeGroupID.ToString & ",'" & SqlText(DisplayName) & "'," & SqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & SqlText(PayTypeCode) & "'," & IsOtherReceipt.ToString & "," & SqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & "," & SqlNumber(DefaultPayPrice) & "," & IsFixPrice.ToString & "," & SqlNumber(MinimumCanPayPrice) & "," & SqlNumber(MaximumCanPayPrice) & ")", objCnn, objTrans)
                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(MyNewID, DisplayName, objCnn, objTrans)
                End If
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                Throw
            End Try
        Else
            ' The four price-related columns are overwritten on every update, just like the core
            ' columns.
            objDB.sqlExecute("update PayType set PayType='" & SqlText(PayType) & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & SqlText(DisplayName) & "',PrepaidDiscountPercent=" & SqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & SqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & SqlText(PayTypeCode) & "',DefaultPayPrice=" & SqlNumber(DefaultPayPrice) & ",IsFixPrice=" & IsFixPrice.ToString & ",MinimumCanPayPrice=" & SqlNumber(MinimumCanPayPrice) & ",MaximumCanPayPrice=" & SqlNumber(MaximumCanPayPrice) & " where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Adds PrintSignatureInReceipt, filled from IsSignature, and NoPrintReceiptCopy, which goes
    ''' through SqlNumber so a count such as "2" is written unquoted.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, _
                                     ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, _
                                     ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, _
                                     ByVal PayTypeCode As String, ByVal DefaultPayPrice As String, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As String, _
                                     ByVal MaximumCanPayPrice As String, _
                                     ByVal IsSignature As Integer, ByVal NoPrintReceiptCopy As String, _
                                     ByVal objCnn As MySqlConnection) As String
        Dim ret As String = ""
        If PayTypeID = 0 Then
            Dim dtTemp As DataTable
            dtTemp = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            Dim MyNewID As Integer
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) Then
                MyNewID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MyNewID = 100
            End If
            Dim objTrans As MySqlTransaction
            objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' IsSignature is written as its integer text, while NoPrintReceiptCopy is
                ' normalized as a number string.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType,DefaultPayPrice,IsFixPrice,MinimumCanPayPrice,MaximumCanPayPrice,PrintSignatureInReceipt,NoPrintReceiptCopy) values (" & MyNewID.ToString & ",'" & SqlText(PayType) & "'," & PayTypeGroupID.ToString & ",'" & SqlText(DisplayName) & "'," & SqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & SqlText(PayTypeCode) & "'," & IsOtherReceipt.ToString & "," & SqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & "," & SqlNumber(DefaultPayPrice) & "," & IsFixPrice.ToString & "," & SqlNumber(MinimumCanPayPrice) & "," & SqlNumber(MaximumCanPayPrice) & "," & IsSignature.ToString & "," & SqlNumber(NoPrintReceiptCopy) & ")", objCnn, objTrans)
                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(MyNewID, DisplayName, objCnn, objTrans)
                End If
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                Throw
            End Try
        Else
            ' The two extra columns are written here too. Like the other update branches, this one
            ' leaves IsOtherReceipt, IsSale and Deleted as they are.
            objDB.sqlExecute("update PayType set PayType='" & SqlText(PayType) & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & SqlText(DisplayName) & "',PrepaidDiscountPercent=" & SqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & SqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & SqlText(PayTypeCode) & "',DefaultPayPrice=" & SqlNumber(DefaultPayPrice) & ",IsFixPrice=" & IsFixPrice.ToString & ",MinimumCanPayPrice=" & SqlNumber(MinimumCanPayPrice) & ",MaximumCanPayPrice=" & SqlNumber(MaximumCanPayPrice) & ",PrintSignatureInReceipt=" & IsSignature.ToString & ",NoPrintReceiptCopy=" & SqlNumber(NoPrintReceiptCopy) & " where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Adds PayTypeProperty, taken from PayTypeProp as quoted text escaped by SqlText rather than
    ''' as a number.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, _
                                     ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, _
                                     ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, _
                                     ByVal PayTypeCode As String, ByVal DefaultPayPrice As String, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As String, _
                                     ByVal MaximumCanPayPrice As String, _
                                     ByVal IsSignature As Integer, ByVal NoPrintReceiptCopy As String, ByVal PayTypeProp As String, _
                                     ByVal objCnn As MySqlConnection) As String
        Dim ret As String = ""
        If PayTypeID = 0 Then
            Dim dtTemp As DataTable
            dtTemp = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            Dim MyNewID As Integer
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) Then
                MyNewID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MyNewID = 100
            End If
            Dim objTrans As MySqlTransaction
            objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' Apart from PayType, DisplayName and PayTypeCode, PayTypeProp is the only quoted
                ' value in this statement.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType,DefaultPayPrice,IsFixPrice,MinimumCanPayPrice,MaximumCanPayPrice,PrintSignatureInReceipt,NoPrintReceiptCopy,PayTypeProperty) values (" & MyNewID.ToString & ",'" & SqlText(PayType) & "'," & PayTypeGroupID.ToString & ",'" & SqlText(DisplayName) & "'," & SqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & SqlText(PayTypeCode) & "'," & IsOtherReceipt.ToString & "," & SqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & "," & SqlNumber(DefaultPayPrice) & "," & IsFixPrice.ToString & "," & SqlNumber(MinimumCanPayPrice) & "," & SqlNumber(MaximumCanPayPrice) & "," & IsSignature.ToString & "," & SqlNumber(NoPrintReceiptCopy) & ",'" & SqlText(PayTypeProp) & "')", objCnn, objTrans)
                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(MyNewID, DisplayName, objCnn, objTrans)
                End If
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                Throw
            End Try
        Else
            objDB.sqlExecute("update PayType set PayType='" & SqlText(PayType) & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & SqlText(DisplayName) & "',PrepaidDiscountPercent=" & SqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & SqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & SqlText(PayTypeCode) & "',DefaultPayPrice=" & SqlNumber(DefaultPayPrice) & ",IsFixPrice=" & IsFixPrice.ToString & ",MinimumCanPayPrice=" & SqlNumber(MinimumCanPayPrice) & ",MaximumCanPayPrice=" & SqlNumber(MaximumCanPayPrice) & ",PrintSignatureInReceipt=" & IsSignature.ToString & ",NoPrintReceiptCopy=" & SqlNumber(NoPrintReceiptCopy) & ",PayTypeProperty='" & SqlText(PayTypeProp) & "' where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' The most complete overload. It returns the TypeID as an Integer instead of "Success", so a
    ''' caller that inserted learns the generated ID. It also writes IsPrintOtherReceipt and stores
    ''' GroupPay in NotCheckSamePaymentDetail.
    ''' </summary>
    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String, ByVal DisplayName As String, _
                                     ByVal PrepaidDiscountPercent As String, ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal IsOtherReceipt As Integer, _
                                     ByVal PayTypeOrdering As String, ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer, ByVal IsDisplayNameByOriginalPayType As Integer, _
                                     ByVal PayTypeCode As String, ByVal DefaultPayPrice As String, ByVal IsFixPrice As Integer, ByVal MinimumCanPayPrice As String, _
                                     ByVal MaximumCanPayPrice As String, _
                                     ByVal IsSignature As Integer, ByVal NoPrintReceiptCopy As String, ByVal PayTypeProp As String, ByVal GroupPay As Integer, _
                                     ByVal objCnn As MySqlConnection) As Integer
        Dim ret As String = ""
        ' For an update, this is the caller's PayTypeID. For an insert, it becomes the generated
        ' ID before the transaction starts.
        Dim NewTypeID As Integer = PayTypeID
        If PayTypeID = 0 Then
            Dim dtTemp As DataTable
            dtTemp = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000 AND TypeID >= 100", objCnn)
            Dim MyNewID As Integer
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) Then
                MyNewID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MyNewID = 100
            End If
            ' IsOtherReceipt is widened into two comma-separated values that fill the
            ' IsOtherReceipt and IsPrintOtherReceipt columns from one slot of the VALUES list. 0
            ' gives "0,0", 1 gives "1,0", and 2 or any other value gives "1,1".
            Dim strIsOtherReceipt As String
            If IsOtherReceipt = 0 Then
                strIsOtherReceipt = "0,0"
            ElseIf IsOtherReceipt = 1 Then
                strIsOtherReceipt = "1,0"
            Else
                strIsOtherReceipt = "1,1"
            End If
            ' NewTypeID is set before the transaction, so it holds the new ID once the commit
            ' succeeds. If the insert fails, the exception propagates and nothing is returned.
            NewTypeID = MyNewID
            Dim objTrans As MySqlTransaction
            objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' IsOtherReceipt and IsPrintOtherReceipt are listed as a pair to match the two
                ' values in strIsOtherReceipt, so any change to that mapping must still produce
                ' exactly two values.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent,IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,IsPrintOtherReceipt,PayTypeOrdering,IsOpenDrawer,ConvertPayTypeTo,IsDisplayNameByOriginalPayType,DefaultPayPrice,IsFixPrice,MinimumCanPayPrice,MaximumCanPayPrice,PrintSignatureInReceipt,NoPrintReceiptCopy,PayTypeProperty,NotCheckSamePaymentDetail) values (" & MyNewID.ToString & ",'" & SqlText(PayType) & "'," & PayTypeGroupID.ToString & ",'" & SqlText(DisplayName) & "'," & SqlNumber(PrepaidDiscountPercent) & "," & IsVAT.ToString & "," & IsRequire.ToString & ",1,0,'" & SqlText(PayTypeCode) & "'," & strIsOtherReceipt.ToString & "," & SqlNumber(PayTypeOrdering) & "," & IsOpenDrawer.ToString & "," & ConvertPayTypeTo.ToString & "," & IsDisplayNameByOriginalPayType.ToString & "," & SqlNumber(DefaultPayPrice) & "," & IsFixPrice.ToString & "," & SqlNumber(MinimumCanPayPrice) & "," & SqlNumber(MaximumCanPayPrice) & "," & IsSignature.ToString & "," & SqlNumber(NoPrintReceiptCopy) & ",'" & SqlText(PayTypeProp) & "'," & GroupPay.ToString & ")", objCnn, objTrans)
                ' The test is greater than zero rather than equal to 1, so both the 1 and 2
                ' settings register the document type.
                If IsOtherReceipt > 0 Then
                    AddOtherReceiptDocType(MyNewID, DisplayName, objCnn, objTrans)
                End If
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                Throw
            End Try
        Else
            ' GroupPay is written to NotCheckSamePaymentDetail here as well. IsOtherReceipt and
            ' IsPrintOtherReceipt keep the values set at insert.
            objDB.sqlExecute("update PayType set PayType='" & SqlText(PayType) & "',PayTypeGroupID=" & PayTypeGroupID.ToString & ",DisplayName='" & SqlText(DisplayName) & "',PrepaidDiscountPercent=" & SqlNumber(PrepaidDiscountPercent) & ",IsVAT=" & IsVAT.ToString & ",IsRequire=" & IsRequire.ToString & ",PayTypeOrdering=" & SqlNumber(PayTypeOrdering) & ",IsOpenDrawer=" & IsOpenDrawer.ToString & ",ConvertPayTypeTo=" & ConvertPayTypeTo.ToString & ",IsDisplayNameByOriginalPayType=" & IsDisplayNameByOriginalPayType.ToString & ",PayTypeCode='" & SqlText(PayTypeCode) & "',DefaultPayPrice=" & SqlNumber(DefaultPayPrice) & ",IsFixPrice=" & IsFixPrice.ToString & ",MinimumCanPayPrice=" & SqlNumber(MinimumCanPayPrice) & ",MaximumCanPayPrice=" & SqlNumber(MaximumCanPayPrice) & ",PrintSignatureInReceipt=" & IsSignature.ToString & ",NoPrintReceiptCopy=" & SqlNumber(NoPrintReceiptCopy) & ",PayTypeProperty='" & SqlText(PayTypeProp) & "',NotCheckSamePaymentDetail=" & GroupPay.ToString & " where TypeID=" & PayTypeID.ToString, objCnn)
        End If
        ' For an update this returns the caller's PayTypeID unchanged, so 105 in gives 105 back.
        ' For an insert it returns the generated ID.
        Return NewTypeID
    End Function

    ''' <summary>
    ''' Escapes a string for use inside single quotes in MySQL by doubling each backslash and then
    ''' each single quote, so it's a\b becomes it''s a\\b. The caller supplies the surrounding
    ''' quotes.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        ' Doubling quotes adds no backslashes, so the order of the two replacements does not
        ' change the result.
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Turns a numeric string into a SQL literal. A value that parses as a decimal is emitted
    ''' unquoted in invariant form, the word NULL becomes the SQL NULL keyword, and anything else is
    ''' sent as an escaped, quoted string.
    ''' </summary>
    Private Function SqlNumber(ByVal value As String) As String
        Dim number As Decimal
        ' Nothing is treated as empty, and surrounding spaces are removed before parsing, so "
        ' 12.5 " parses as 12.5.
        Dim text As String = If(value, "").Trim()
        ' NumberStyles.Float allows a sign, a decimal point and an exponent but no thousands
        ' separators. Invariant culture fixes the decimal point as '.', so the result does not
        ' depend on the machine's regional settings, and "12,5" does not parse.
        If Decimal.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
            ' Decimal keeps its scale when formatted, so "12.50" is written as 12.50 and "-3" as
            ' -3, always with '.' as the separator.
            Return number.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' The comparison ignores case, so "null" or "Null" also store SQL NULL rather than a
        ' string.
        If String.Equals(text, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return "NULL"
        End If
        ' Values such as "12,5" or "abc" reach here and are written as '12,5' and 'abc', with any
        ' quotes or backslashes inside escaped by SqlText.
        Return "'" & SqlText(text) & "'"
    End Function
#End Region

End Class
