' Applies a bulk edit of many products, posted from one web form, to the Products, ProductPrice
' and MenuItem tables. It first reduces the posted PIDList to numeric IDs and loads those
' products. It then resets their printer, activation, service-charge and sale-mode columns.
' Finally it walks the form keys in posted order, grouping keys by the product ID embedded in each
' key, and writes one Products UPDATE per run of consecutive keys. Price rows and MenuItem
' activation are written immediately, as each key is met.
Imports System.Data
Imports System.Collections.Specialized
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Web.UI.WebControls
Imports CDBNETCL
Partial Public Class CCategory

#Region "Functions & Procedures"
    ''' <summary>
    ''' Request is late-bound, so it must expose Form as a NameValueCollection and also expose
    ''' QueryString. Form keys carrying data are split on ":" and must have at least three segments,
    ''' the third being the product ID. "PP" keys also need a fourth segment holding the
    ''' ProductPriceID.
    ''' </summary>
    Function MultiProductDataUpdate(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim intProductID, intLastProductID, intProductLevelID, intProductPriceID As Integer
        Dim strProductList, strX As String
        Dim strSplit As String()
        Dim boolBatchUpdate As Boolean
        Dim tblPreferences, tblProducts, tblMenus, tblSaleMode As DataTable
        Dim I, j, k, intID, intFieldID As Integer
        Dim strProductUpdate, AllKeys() As String
        Dim strProductIDList() As String
        Dim strFieldName, strDataID, strTemp, strUpdateDate As String
        Dim strQuery As String
        Dim strPIDList As String
        Dim strStrings As NameValueCollection
        Dim lngID As Long

        ' AllKeys keeps the posted order, and the grouping below relies on that order.
        strStrings = Request.Form

        AllKeys = strStrings.AllKeys()
        ' One timestamp is taken up front, so every MenuItem and reset statement in this call
        ' writes the same UpdateDate.
        strUpdateDate = DateTimeUtil.CurrentDateTime()
        ' "0" is the fallback ID list, so the IN clause stays valid SQL and matches no product
        ' when nothing usable is posted.
        strPIDList = "0"

        ' The MenuItem table is only touched when a preference row comes back, its PropertyValue
        ' equals 1, and menuitem exists.
        tblPreferences = getProp.PropertyValue(2, 10, Request.QueryString("ProductLevelID"), objCnn)
        strQuery = "Select * From SaleMode Where Deleted = 0 "
        ' The non-deleted sale modes decide which SaleModeN columns are reset and which generic
        ' SaleModeN keys are accepted later.
        tblSaleMode = objDB.List(strQuery, objCnn)

        Dim menuExist As Boolean
        menuExist = False
        If tblPreferences.Rows.Count <> 0 Then
            If tblPreferences.Rows(0).Item("PropertyValue") = 1 Then
                menuExist = getProp.CheckTableExist("menuitem", objCnn)
            End If
        End If

        ' Each entry is trimmed and kept only if it parses as a Long. For example, "12, x,7"
        ' builds ",12,7", and Mid then drops the leading comma to give "12,7". If no entry
        ' survives, strTemp stays empty and "0" is used instead.
        If Not Request.Form("PIDList") Is Nothing Then
            strPIDList = Request.Form("PIDList")
            strProductIDList = Request.Form("PIDList").Split(","c)
            strTemp = ""
            For Each strX In strProductIDList
                If Long.TryParse(Trim(strX), lngID) Then strTemp = strTemp & "," & lngID.ToString()
            Next
            strPIDList = If(strTemp = "", "0", Mid(strTemp, 2))
        End If

        ' Only products that exist and are not deleted get reset below, even if other IDs were
        ' posted.
        tblProducts = objDB.List("select * from Products WHERE ProductID IN (" & strPIDList & ") AND Deleted=0", objCnn)

        'Reset All to Deactive State
        strTemp = ""

        ' Builds "12, 7, " from the loaded rows, and the trailing ", " is cut off before use.
        For I = 0 To tblProducts.Rows.Count - 1
            strTemp = strTemp & tblProducts.Rows(I).Item("ProductID") & ", "
        Next

        strProductUpdate = ""
        ' Sale modes with no matching column on Products are skipped. For example, sale modes 1, 2
        ' and 9 with only SaleMode1 and SaleMode2 present give ", SaleMode1 = 0, SaleMode2 = 0".
        ' The leading ", " lets this text follow the UpdateDate assignment directly.
        For I = 0 To tblSaleMode.Rows.Count - 1
            strFieldName = "SaleMode" & tblSaleMode.Rows(I).Item("SaleModeID")
            If tblProducts.Columns.Contains(strFieldName) Then strProductUpdate = strProductUpdate & ", " & strFieldName & " = 0"
        Next

        If strTemp <> "" Then
            ' Removes the final ", " so the list reads "12, 7".
            strTemp = Mid(strTemp, 1, Len(strTemp) - 2)
            ' Every listed product is first set to its off state. A reset column keeps its zero or
            ' '-1' value unless the form posts a valid value for it later. PrintGroup and VATType
            ' are not reset, so they change only when posted.
            strQuery = "UPDATE Products SET PrinterID='-1', ProductActivate=0,HasServiceCharge=0, ProductActivate=0, UpdateDate=" & strUpdateDate &
                strProductUpdate & " WHERE ProductID IN (" & strTemp & ") "

            objDB.sqlExecute(strQuery, objCnn)

            ' Menu items of the same products are deactivated together with the products. An "AV"
            ' key later reactivates them individually.
            If menuExist = True Then
                strQuery = "Update MenuItem Set Activate = 0, " & _
                        "UpdateDate = " & strUpdateDate & " Where ProductID IN (" & strTemp & ") "
                objDB.sqlExecute(strQuery, objCnn)
            End If
        End If

        ' -1 marks that no product group is open yet, so the first keyed field never triggers a
        ' flush.
        intLastProductID = -1

        strProductUpdate = ""

        ' Keys with fewer than three ":"-separated segments are ignored.
        For j = 0 To AllKeys.GetUpperBound(0)
            strSplit = AllKeys(j).Split(":")

            If strSplit.Length >= 3 Then
                ' Relies on implicit String-to-Integer conversion, so a non-numeric third segment
                ' throws and stops the remaining updates. Statements already executed stay
                ' applied.
                intProductLevelID = strSplit(2)
                ' A change of product ID closes the previous group. If one product's keys are not
                ' contiguous in the form, that product receives more than one UPDATE, with later
                ' values overwriting earlier ones.
                If intLastProductID <> intProductLevelID Then
                    If strProductUpdate <> "" Then
                        ' Each fragment ends in ", ", so Mid strips the last two characters. For
                        ' example, "PrintGroup = 3, VATType = 1, " becomes "PrintGroup = 3,
                        ' VATType = 1".
                        strQuery = "UPDATE Products SET " & Mid(strProductUpdate, 1, Len(strProductUpdate) - 2) & " WHERE ProductID=" & intLastProductID
                        objDB.sqlExecute(strQuery, objCnn)
                    End If
                    strProductUpdate = ""
                    intLastProductID = intProductLevelID
                End If

                ' The If/ElseIf chain below tests substrings anywhere in the key. The first
                ' matching marker wins, so the order of the branches matters.
                boolBatchUpdate = True
                If Not boolBatchUpdate Then
                    If AllKeys(j).IndexOf("RT:") <> -1 Then
                        If Request.Form(AllKeys(j)) = "" Then
                            objDB.sqlExecute("UPDATE Products SET PrinterID='-1' WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        Else
                            objDB.sqlExecute("UPDATE Products SET PrinterID='" + MySqlHelper.EscapeString(CStr(Request.Form(AllKeys(j)))) + "' WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("PT:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET PrintGroup=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("VT:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET VATType=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("SC:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET HasServiceCharge=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("EI:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET SaleMode1=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("TW:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET SaleMode2=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("DV:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET SaleMode3=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("DS:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET SaleMode4=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("S5:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET SaleMode5=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                        End If
                    ElseIf AllKeys(j).IndexOf("AV:") <> -1 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True Then
                            objDB.sqlExecute("UPDATE Products SET ProductActivate=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" + intProductLevelID.ToString(), objCnn)
                            If menuExist = True Then
                                strQuery = "Update MenuItem Set Activate = " & Request.Form(AllKeys(j)).ToString() & _
                                        ", UpdateDate = " & strUpdateDate & " Where ProductID = " & intProductLevelID.ToString()
                                objDB.sqlExecute(strQuery, objCnn)
                            End If
                        End If
                    ElseIf AllKeys(j).IndexOf("PP:") <> -1 And strSplit.Length >= 4 Then
                        If IsNumeric(Request.Form(AllKeys(j))) = True AndAlso IsNumeric(strSplit(3)) Then
                            objDB.sqlExecute("UPDATE ProductPrice SET ProductPrice=" + Request.Form(AllKeys(j)).ToString() + " WHERE ProductID=" & intProductLevelID.ToString() &
                                " AND ProductPriceID=" + strSplit(3).ToString(), objCnn)
                        End If
                    End If
                ElseIf AllKeys(j).IndexOf("RT:") <> -1 Then
                    ' An empty value maps to '-1', the same value the reset used. Any other value
                    ' is escaped and quoted as a string.
                    If Request.Form(AllKeys(j)) = "" Then
                        strProductUpdate = strProductUpdate & "PrinterID = '-1', "
                    Else
                        strProductUpdate = strProductUpdate & "PrinterID = '" & MySqlHelper.EscapeString(CStr(Request.Form(AllKeys(j)))) & "', "
                    End If
                ElseIf AllKeys(j).IndexOf("PT:") <> -1 Then
                    ' Values that fail IsNumeric are dropped silently, leaving the reset value or
                    ' the stored value in place.
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "PrintGroup = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("VT:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "VATType = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("SC:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "HasServiceCharge = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("EI:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "SaleMode1 = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("TW:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "SaleMode2 = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("DV:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "SaleMode3 = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("DS:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "SaleMode4 = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("S5:") <> -1 Then
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "SaleMode5 = " & Request.Form(AllKeys(j)).ToString() & ", "
                    End If
                ElseIf AllKeys(j).IndexOf("AV:") <> -1 Then
                    ' The activation value is batched into the product's UPDATE. The matching
                    ' MenuItem row, however, is written at once with the same value.
                    If IsNumeric(Request.Form(AllKeys(j))) = True Then
                        strProductUpdate = strProductUpdate & "ProductActivate = " & Request.Form(AllKeys(j)).ToString() & ", "
                        If menuExist = True Then
                            strQuery = "Update MenuItem Set Activate = " & Request.Form(AllKeys(j)).ToString() & _
                                ", UpdateDate = " & strUpdateDate & " Where ProductID = " & intProductLevelID.ToString()

                            objDB.sqlExecute(strQuery, objCnn)
                        End If
                    End If
                ElseIf AllKeys(j).IndexOf("PP:") <> -1 And strSplit.Length >= 4 Then
                    ' Price changes are never batched; each "PP" key runs its own statement. CDbl
                    ' parses with the current culture, and the invariant format always writes "."
                    ' as the decimal point. For example, "12,5" under a comma-decimal culture is
                    ' written as 12.5. A "PP" key with only three segments falls through to the
                    ' Else branch instead.
                    If IsNumeric(Request.Form(AllKeys(j))) = True AndAlso IsNumeric(strSplit(3)) Then
                        objDB.sqlExecute("UPDATE ProductPrice SET ProductPrice=" + CDbl(Request.Form(AllKeys(j))).ToString(System.Globalization.CultureInfo.InvariantCulture) + " WHERE ProductID=" + intProductLevelID.ToString() +
                            " AND ProductPriceID=" + strSplit(3).ToString(), objCnn)
                    End If
                Else
                    ' Any key without one of the fixed markers is checked against "SaleModeN:" for
                    ' each active sale mode whose column exists on Products. The trailing colon
                    ' keeps "SaleMode1:" from matching a key that contains "SaleMode11:".
                    For k = 0 To tblSaleMode.Rows.Count - 1
                        strFieldName = "SaleMode" & tblSaleMode.Rows(k).Item("SaleModeID")
                        If tblProducts.Columns.Contains(strFieldName) Then
                            If AllKeys(j).IndexOf(strFieldName & ":") <> -1 Then
                                If IsNumeric(Request.Form(AllKeys(j))) = True Then
                                    strProductUpdate = strProductUpdate & strFieldName & " = " & Request.Form(AllKeys(j)).ToString() & ", "
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next j

        ' The last group is never closed by an ID change inside the loop, so it is flushed here.
        If intLastProductID <> -1 Then
            If strProductUpdate <> "" Then
                strQuery = "UPDATE Products SET " & Mid(strProductUpdate, 1, Len(strProductUpdate) - 2) & " WHERE ProductID=" & intLastProductID
                objDB.sqlExecute(strQuery, objCnn)
            End If
        End If
        ' "Success" is returned whenever execution reaches this point, whatever the number of keys
        ' or rows changed.
        Return "Success"
    End Function
#End Region

End Class
