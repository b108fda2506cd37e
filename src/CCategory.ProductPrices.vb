Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class CCategory

#Region "Declaration"

#End Region

#Region "Product Price"
	''' <summary>
	''' Records one price per sale mode for a product. ProductPriceID 0 starts a new dated period,
	''' and any other value edits the period named by FromDatePara and ToDatePara. The statements
	''' run directly on objCnn with no transaction, and the result is "Success" whatever they did.
	''' </summary>
	Public Function AUDUpdatePrice_Old( _
	ByVal SMData As DataTable, _
	ByVal ProductPriceID As Integer, _
	ByVal ProductID As Integer, _
	ByVal ProductPrice As Decimal, _
	ByVal ProductPriceSM2 As String, _
	ByVal ProductPriceSM3 As String, _
	ByVal ProductPriceSM4 As String, _
	ByVal ProductPriceSM5 As String, _
	ByVal PrepaidPrice As String, _
	ByVal FromDateString As String, _
	ByVal FromDatePara As String, _
	ByVal ToDatePara As String, _
	ByVal objCnn As MySqlConnection) As String

		Dim ProductPriceData, PreviousData As DataTable
		Dim ToDateDate As Date
		Dim FromDateToUse, PreviousFromDateString As String
		Dim i, PriceID As Integer
		Dim CultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
		Dim ProductPriceIDLocal As Integer
		Dim PrepaidPriceLocal, PrepaidPriceUpdate, FromDateString2, ProductPriceLocal, SQLTxt As String
		Dim ReturnString As String = ""
		Dim ToDateString As String

		' ProductPriceIDLocal holds the product ID and fills the ProductID column of inserted
		' rows.
		ProductPriceIDLocal = ProductID

		' If the product has no earlier rows, a new price spans PriceBeginDate to PriceEndDate and
		' FromDateString is not used.
		FromDateToUse = PriceBeginDate
		Dim DateToUse As String = PriceEndDate

		' A blank prepaid price is stored as 0 in both inserts and updates. A non-blank one must
		' convert with CDec, or the call throws.
		If VB.Trim(PrepaidPrice) = "" Then
			PrepaidPriceLocal = "0"
			PrepaidPriceUpdate = ",PrepaidPrice=0"
		Else
			PrepaidPriceLocal = CDec(PrepaidPrice).ToString(CultureInfo)
			PrepaidPriceUpdate = ",PrepaidPrice=" & PrepaidPriceLocal
		End If

		' Sorted by ToDate descending, so row 0 is the period that ends last.
		PreviousData = objDB.List("SELECT * FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " ORDER BY ToDate DESC", objCnn)
		If ProductPriceID = 0 Then ' New Price
			'Update Previous Data
			If PreviousData.Rows.Count > 0 Then
				' The latest period is cut to end at FromDateString moved by -1 through
				' ODBCDateAdd, so it stops before the new period begins. FromDateString is placed
				' unquoted in the SQL and must already be a date literal.
				FromDateString2 = ODBCDateAdd(FromDateString, -1)
				ToDateDate = PreviousData.Rows(0)("FromDate")
				PreviousFromDateString = "{ d '" & ToDateDate.ToString("yyyy-MM-dd", CultureInfo) & "' }"
				ToDateDate = PreviousData.Rows(0)("ToDate")
				ToDateString = "{ d '" & ToDateDate.ToString("yyyy-MM-dd", CultureInfo) & "' }"
				' The period is matched on its exact old FromDate and ToDate, rebuilt in the { d
				' 'yyyy-MM-dd' } form, so every sale-mode row of that period is cut together.
				SQLTxt = "UPDATE ProductPrice SET ToDate=" & FromDateString2 & " WHERE ProductID=" & PreviousData.Rows(0)("ProductID").ToString & _
				" AND FromDate=" & PreviousFromDateString & " AND ToDate=" & ToDateString
				objDB.sqlExecute(SQLTxt, objCnn)

				' ProductPriceOverWrite is cut with the same product and period key.
				SQLTxt = "UPDATE ProductPriceOverWrite SET ToDate=" & FromDateString2 & " WHERE ProductID=" & PreviousData.Rows(0)("ProductID").ToString & _
				" AND FromDate=" & PreviousFromDateString & " AND ToDate=" & ToDateString
				objDB.sqlExecute(SQLTxt, objCnn)

				FromDateToUse = FromDateString
				DateToUse = PriceEndDate

			End If

			' Every existing row of the product, including any with MainPrice above 1, is set to
			' MainPrice 1 before the new rows are added.
			objDB.sqlExecute("UPDATE ProductPrice SET MainPrice=1 WHERE ProductID=" & ProductID.ToString, objCnn)

			For i = 0 To SMData.Rows.Count - 1 Step 1
				' An ID is requested on every pass, even for a sale mode that ends up with no
				' price.
				PriceID = GetInsertPriceID(ProductID, objCnn)
				ProductPriceLocal = ""
				' SaleModeID 1 takes the decimal ProductPrice, and modes 2 to 5 take their string
				' arguments only when numeric. For example, SaleModeID 3 with "12.5" inserts 12.5,
				' while "" or "abc" skips that mode. Any other SaleModeID is skipped.
				If SMData.Rows(i)("SaleModeID") = 1 Then
					If IsNumeric(ProductPrice) Then
						ProductPriceLocal = ProductPrice.ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 2 Then
					If IsNumeric(ProductPriceSM2) Then
						ProductPriceLocal = CDec(ProductPriceSM2).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 3 Then
					If IsNumeric(ProductPriceSM3) Then
						ProductPriceLocal = CDec(ProductPriceSM3).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 4 Then
					If IsNumeric(ProductPriceSM4) Then
						ProductPriceLocal = CDec(ProductPriceSM4).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 5 Then
					If IsNumeric(ProductPriceSM5) Then
						ProductPriceLocal = CDec(ProductPriceSM5).ToString(CultureInfo)
					End If
				End If

				If VB.Trim(ProductPriceLocal) <> "" Then
					SQLTxt = _
						"INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,PrepaidPrice,FromDate,ToDate,SaleMode) " & _
							"Values (" & PriceID.ToString & "," & ProductPriceIDLocal.ToString & "," & ProductPriceLocal & "," & _
							"1," & _
							PrepaidPriceLocal & "," & _
							FromDateToUse & "," & _
							DateToUse & "," & _
							SMData.Rows(i)("SaleModeID").ToString & _
							")"
					objDB.sqlExecute(SQLTxt, objCnn)
				End If
			Next
		Else
			' In edit mode the period comes from the para arguments, which replace FromDateString.
			' ProductPriceID only chooses this branch.
			ToDateString = ToDatePara
			FromDateString = FromDatePara
			For i = 0 To SMData.Rows.Count - 1 Step 1
				ProductPriceLocal = ""
				If SMData.Rows(i)("SaleModeID") = 1 Then
					If IsNumeric(ProductPrice) Then
						ProductPriceLocal = ProductPrice.ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 2 Then
					If IsNumeric(ProductPriceSM2) Then
						ProductPriceLocal = CDec(ProductPriceSM2).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 3 Then
					If IsNumeric(ProductPriceSM3) Then
						ProductPriceLocal = CDec(ProductPriceSM3).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 4 Then
					If IsNumeric(ProductPriceSM4) Then
						ProductPriceLocal = CDec(ProductPriceSM4).ToString(CultureInfo)
					End If
				ElseIf SMData.Rows(i)("SaleModeID") = 5 Then
					If IsNumeric(ProductPriceSM5) Then
						ProductPriceLocal = CDec(ProductPriceSM5).ToString(CultureInfo)
					End If
				End If
				' Looks up the row for this sale mode in exactly that period. If none is found,
				' the mode gets a new row instead of an update.
				SQLTxt = "Select * from ProductPrice Where ProductID=" & ProductID.ToString & " AND SaleMode=" & SMData.Rows(i)("SaleModeID").ToString & " AND  FromDate=" & FromDateString & " AND ToDate=" & ToDateString
				ProductPriceData = objDB.List(SQLTxt, objCnn)

				If ProductPriceLocal <> "" Then
					If ProductPriceData.Rows.Count = 0 Then
						PriceID = GetInsertPriceID(ProductID, objCnn)
						SQLTxt = _
							"INSERT INTO ProductPrice (ProductPriceID,ProductID,ProductPrice,MainPrice,PrepaidPrice,FromDate,ToDate,SaleMode) " & _
								" values (" & PriceID.ToString & "," & ProductID.ToString & "," & ProductPriceLocal.ToString & "," & _
								"1," & _
								PrepaidPriceLocal & "," & _
								FromDateString & "," & _
								ToDateString & "," & _
								SMData.Rows(i)("SaleModeID").ToString & _
								")"

					Else
						' Only the first matching row is updated, and its prepaid price is
						' overwritten too, with 0 when PrepaidPrice was blank.
						SQLTxt = _
							"UPDATE ProductPrice SET ProductPrice=" & ProductPriceLocal.ToString & PrepaidPriceUpdate & _
								" WHERE ProductPriceID=" & ProductPriceData.Rows(0)("ProductPriceID").ToString

					End If
					objDB.sqlExecute(SQLTxt, objCnn)
				End If
			Next
		End If

		Return "Success"

	End Function

	''' <summary>
	''' Deletes one price row by its ID, then re-chains the product's remaining periods so they run
	''' back to back from PriceBeginDate to PriceEndDate. All writes share one serializable
	''' transaction, and a failure rolls back and returns the exception text. An ID of 0 or less
	''' changes nothing and still returns "Success".
	''' </summary>
	Public Function DeleteProductPrice(ByVal ProductPriceID As Integer, ByVal ProductID As Integer, ByVal objCnn As MySqlConnection) As String
		Dim SQLTxt As String
		Dim FromDateString, ToDateString As String
		Dim CultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
		Dim ProductPriceData As DataTable
		Dim i As Integer
		Dim isMainPrice As String
		Dim PreviousToDate As String = ""

		If ProductPriceID > 0 Then
			Dim objTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
			Try
				' The delete runs first so the removed row's period drops out of the list below,
				' unless other sale modes still use that period.
				SQLTxt = "DELETE FROM ProductPrice WHERE ProductPriceID=" & ProductPriceID.ToString
				objDB.sqlExecute(SQLTxt, objCnn, objTrans)

				' GROUP BY gives one row per distinct period, in start order, so all sale-mode
				' rows of a period move together.
				SQLTxt = "SELECT FromDate,ToDate,DAY(ToDate) As ToDateDay,MONTH(ToDate) As ToDateMonth,YEAR(ToDate) As ToDateYear FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " GROUP BY FromDate,ToDate ORDER BY FromDate"
				ProductPriceData = objDB.List(SQLTxt, objCnn)
				For i = 0 To ProductPriceData.Rows.Count - 1 Step 1
					isMainPrice = "1"

					' For example, with periods P1, P2 and P3 left, P1 starts at PriceBeginDate.
					' P2 starts at ODBCDateAdd(P1's ToDate, 1), P3 at ODBCDateAdd(P2's ToDate, 1),
					' and P3 ends at PriceEndDate. The gap left by the deleted period is closed
					' this way.
					If i = 0 Then
						FromDateString = PriceBeginDate
					Else
						FromDateString = PreviousToDate
					End If

					ToDateString = DateTimeUtil.FormatDate(ProductPriceData.Rows(i)("ToDateDay"), ProductPriceData.Rows(i)("ToDateMonth"), ProductPriceData.Rows(i)("ToDateYear"))
					' The next start is taken from the original ToDate before the last period's
					' end is replaced.
					PreviousToDate = ODBCDateAdd(ToDateString, 1)

					If i = ProductPriceData.Rows.Count - 1 Then
						ToDateString = PriceEndDate
					End If
					' Rows are matched by the period's original dates as read above. Every
					' remaining row ends with MainPrice 1.
					SQLTxt = _
							"UPDATE ProductPrice SET FromDate=" & FromDateString & ",ToDate=" & ToDateString & ",MainPrice=" & isMainPrice & " WHERE ProductID=" & ProductID.ToString & _
							" AND FromDate={ d '" & CDate(ProductPriceData.Rows(i)("FromDate")).ToString("yyyy-MM-dd", CultureInfo) & "' } AND ToDate={ d '" & CDate(ProductPriceData.Rows(i)("ToDate")).ToString("yyyy-MM-dd", CultureInfo) & "' }"
					objDB.sqlExecute(SQLTxt, objCnn, objTrans)

				Next
				objTrans.Commit()
			Catch ex As Exception
				objTrans.Rollback()
				Return ex.ToString()
			End Try
		End If


		Return "Success"

	End Function

	''' <summary>
	''' Deletes a whole period for every sale mode of a product from ProductPrice and
	''' ProductPriceOverWrite. It then re-chains the remaining periods in both tables the same way
	''' as the other overload. FromDateString and ToDateString go unquoted into the SQL and must
	''' already be date literals. A ProductID of 0 or less changes nothing and returns "Success".
	''' </summary>
	Public Function DeleteProductPrice(ByVal ProductPriceID As Integer, ByVal ProductID As Integer, ByVal FromDateString As String, ByVal ToDateString As String, ByVal objCnn As MySqlConnection) As String
		Dim LocalDBDate As Date
		Dim FromLocalDBDate, ToLocalDBDate, SQLTxt As String
		Dim CultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
		Dim PreviousData As DataTable
		Dim i As Integer
		Dim isMainPrice As String
		Dim NextFromDate As String = ""

		If ProductID > 0 Then
			Dim objTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
			Try
				SQLTxt = "DELETE FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " AND FromDate=" & FromDateString & " AND ToDate=" & ToDateString
				objDB.sqlExecute(SQLTxt, objCnn, objTrans)
				SQLTxt = "DELETE FROM ProductPriceOverWrite WHERE ProductID=" & ProductID.ToString & " AND FromDate=" & FromDateString & " AND ToDate=" & ToDateString
				objDB.sqlExecute(SQLTxt, objCnn, objTrans)

				' Periods are read from ProductPrice only. ProductPriceOverWrite rows move only
				' where their period matches one found here.
				SQLTxt = "SELECT count(*),FromDate,ToDate,DAY(FromDate) As FromDateDay,MONTH(FromDate) As FromDateMonth, " & _
				"YEAR(FromDate) As FromDateYear, DAY(ToDate) As ToDateDay,MONTH(ToDate) As ToDateMonth," & _
				"YEAR(ToDate) As ToDateYear FROM ProductPrice WHERE ProductID=" & ProductID.ToString & " GROUP BY FromDate,ToDate ORDER BY FromDate"
				PreviousData = objDB.List(SQLTxt, objCnn)

				Dim Previous_FromDate, Previous_ToDate As String
				For i = 0 To PreviousData.Rows.Count - 1 Step 1

					LocalDBDate = CDate(PreviousData.Rows(i)("FromDate"))
					FromLocalDBDate = "{ d '" & LocalDBDate.ToString("yyyy-MM-dd", CultureInfo) & "' }"

					LocalDBDate = CDate(PreviousData.Rows(i)("ToDate"))
					ToLocalDBDate = "{ d '" & LocalDBDate.ToString("yyyy-MM-dd", CultureInfo) & "' }"

					isMainPrice = "1"

					' The chain is the same as in the other overload. The first period starts at
					' PriceBeginDate, each later one at ODBCDateAdd of the previous original
					' ToDate by 1, and the last ends at PriceEndDate.
					If i = 0 Then
						Previous_FromDate = PriceBeginDate
					Else
						Previous_FromDate = NextFromDate
					End If

					Previous_ToDate = DateTimeUtil.FormatDate(PreviousData.Rows(i)("ToDateDay"), PreviousData.Rows(i)("ToDateMonth"), PreviousData.Rows(i)("ToDateYear"))
					NextFromDate = ODBCDateAdd(Previous_ToDate, 1)

					If i = PreviousData.Rows.Count - 1 Then
						Previous_ToDate = PriceEndDate
					End If
					SQLTxt = _
							"UPDATE ProductPrice SET FromDate=" & Previous_FromDate & ",ToDate=" & Previous_ToDate & ",MainPrice=" & isMainPrice & " WHERE ProductID=" & ProductID.ToString & _
							" AND FromDate=" & FromLocalDBDate & " AND ToDate=" & ToLocalDBDate
					objDB.sqlExecute(SQLTxt, objCnn, objTrans)

					' These rows get the same new dates as ProductPrice, so both tables stay on
					' matching periods.
					SQLTxt = _
							"UPDATE ProductPriceOverWrite SET FromDate=" & Previous_FromDate & ",ToDate=" & Previous_ToDate & ",MainPrice=" & isMainPrice & " WHERE ProductID=" & ProductID.ToString & _
							" AND FromDate=" & FromLocalDBDate & " AND ToDate=" & ToLocalDBDate
					objDB.sqlExecute(SQLTxt, objCnn, objTrans)

				Next
				objTrans.Commit()
			Catch ex As Exception
				objTrans.Rollback()
				Return ex.ToString()
			End Try
		End If


		Return "Success"

	End Function

#End Region

End Class
