Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.CDateTime
Imports System.Globalization
Partial Public Class CCategory

#Region "Delete"
    ''' <summary>
    ''' Deletes the row whose key column TableKey equals DelID, but only within ShopID. The table
    ''' and column names are placed into the SQL text exactly as given, so they must be real
    ''' identifiers in the schema. The result is "Success" or the exception text, so callers compare
    ''' against "Success" and do not need a Try block.
    ''' </summary>
    Public Function DelDocument(ByVal DelID As Integer, ByVal TableName As String, ByVal TableKey As String, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        If IsNumeric(DelID) Then
            Dim strSQL As String = "DELETE FROM " & TableName & " WHERE " & TableKey & "=" & DelID.ToString & " AND ShopID=" & ShopID.ToString
            Try
                objDB.sqlExecute(strSQL, objCnn)
                Return "Success"
            Catch ex As Exception
                ' The error is returned as text instead of being thrown, so nothing is rolled back
                ' or reported any other way.
                Return ex.ToString
            End Try
        Else
            Return "Cannot delete"
        End If
    End Function
#End Region

    ''' <summary>
    ''' Action picks the path. The add actions work out new IDs, build a Document INSERT and read
    ''' staged DocDetailTemp rows. They then insert the header, copy the details and clear the
    ''' staged rows in one transaction. "Update" rewrites header fields and "SetStatus" changes the
    ''' status. DocumentDate and ExtraVar(1) to ExtraVar(3) go into the SQL unquoted, so callers
    ''' pass SQL literals. ExtraVar(0) is the remark text and is escaped here. ExtraVar needs at
    ''' least one element, and Add and Update of type 1 read up to index 3.
    ''' </summary>
    Public Function AddUpdateDocument(ByVal Action As String, ByVal ShopID As Integer, ByVal DocumentID As Integer, ByVal VendorID As Integer, ByVal VendorShopID As Integer, _
                                      ByVal DocumentTypeID As Integer, ByVal DocumentDate As String, ByVal InputBy As Integer, ByVal UpdateBy As Integer, _
                                      ByVal DocumentStatus As Integer, ByVal ReceiveBy As Integer, ByVal InvoiceRef As String, ByVal DocumentIDRef As Integer, _
                                      ByVal ProductLevelID As Integer, ByVal ExtraVar() As String, _
                                      ByVal objCnn As MySqlConnection) As String
        ' The invariant culture keeps "yyyy" on the Gregorian year. A current culture with another
        ' calendar would otherwise write a different DocumentYear into both the lookup and the
        ' insert.
        Dim usCulture As CultureInfo = CultureInfo.InvariantCulture
        Dim strSQL As String = "", strDetailSQL As String = ""
        Dim strSQLTemp As String = "", strDocRefSQL As String = ""
        Dim strDetailSQLI As String = ""
        ' When Document is empty or its largest ID is not positive, the new document gets ID 1.
        Dim n As Integer = 1
        Dim rRS As DataTable
        Dim GenSQL As String
        ' A blank or all-space remark is stored as SQL NULL. Otherwise it is trimmed, escaped and
        ' quoted.
        If Trim(ExtraVar(0)) <> "" Then
            GenSQL = "'" + MySqlHelper.EscapeString(Trim(ExtraVar(0))) + "'"
        Else
            GenSQL = "NULL"
        End If
        Dim strRefSQL As String = "NULL"
        rRS = New DataTable
        ' A blank InvoiceRef stays NULL. Only the UpdateRec insert ignores strRefSQL and always
        ' writes a quoted string.
        If Trim(InvoiceRef) <> "" Then
            strRefSQL = "'" & MySqlHelper.EscapeString(Trim(InvoiceRef)) & "'"
        End If
        ' Any other Action returns "Invalid Param" without touching the database.
        If Action = "Add" Or Action = "AddTransfer" Or Action = "AddRec" Or Action = "UpdateRec" Or _
             Action = "Update" Or Action = "SetStatus" Or Action = "AddModify" Then

            ' UpdateRec also takes this branch, so it creates a new document and does not edit an
            ' existing one.
            If Action = "Add" Or Action = "AddRec" Or Action = "UpdateRec" Or Action = "AddTransfer" Or Action = "AddModify" Then
                Dim rsNum, rsID, rsDetID As DataTable
                Dim k As Integer = 1
                ' DocumentNumber counts per DocumentTypeID within the current year, across all
                ' shops. For example, if type 2's highest number this year is 41, k becomes 42.
                ' The first document of a new year gets 1.
                rsID = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentYear=" & DateTime.Now.ToString("yyyy", usCulture), objCnn)
                ' DocumentID is the highest ID in the whole table plus one. It is not counted per
                ' shop.
                rsDetID = objDB.List("SELECT MAX(DocumentID) AS MaxID FROM Document", objCnn)
                If Not IsDBNull(rsDetID.Rows(0)("MaxID")) Then
                    If IsNumeric(rsDetID.Rows(0)("MaxID")) And rsDetID.Rows(0)("MaxID") > 0 Then
                        n = rsDetID.Rows(0)("MaxID") + 1
                    End If
                End If
                If Not IsDBNull(rsID.Rows(0)("MaxNumber")) Then
                    If IsNumeric(rsID.Rows(0)("MaxNumber")) And rsID.Rows(0)("MaxNumber") > 0 Then
                        k = rsID.Rows(0)("MaxNumber") + 1
                    End If
                End If
                ' rID is the first DocDetailID for the copied detail rows. For example, a current
                ' maximum of 120 gives 121.
                rsNum = objDB.List("SELECT MAX(DocDetailID) As MaxID FROM DocDetail", objCnn)
                Dim rID As Integer = 1
                If Not IsDBNull(rsNum.Rows(0)("MaxID")) Then
                    If IsNumeric(rsNum.Rows(0)("MaxID")) And rsNum.Rows(0)("MaxID") > 0 Then
                        rID = rsNum.Rows(0)("MaxID") + 1
                    End If
                End If
                If Action = "Add" Then
                    strSQL = "INSERT INTO Document (ShopID,DocumentID,VendorID,VendorShopID," & _
                             "DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber," & _
                             "DocumentDate,InputBy,UpdateBy,DocumentStatus," & _
                             "ReceiveBy,InvoiceRef,DocumentIDRef,ProductLevelID,Remark,DueDate,TermOfPayment," & _
                             "CreditDay) " & _
                             "values (" & ShopID.ToString & "," & n.ToString & "," & VendorID.ToString & "," & VendorShopID.ToString & "," & _
                              DocumentTypeID.ToString & "," & DateTime.Now.ToString("yyyy", usCulture) & "," & DateTime.Now.Month.ToString & "," & k.ToString & "," & _
                              DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",0," & _
                              ReceiveBy.ToString & "," & strRefSQL & "," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & _
                                GenSQL & "," & ExtraVar(1) & "," & ExtraVar(2) & "," & _
                                ExtraVar(3) & _
                                ")"
                    ' Each staged row comes back with rID as MaxNumber and the new DocumentID as
                    ' DocID. The insert loop below therefore takes both IDs from the rows
                    ' themselves. Add copies only unsaved rows (DocumentID=0) that this staff
                    ' member entered for this type and shop.
                    strSQLTemp = "SELECT " & rID.ToString & " AS MaxNumber," & n.ToString & " As DocID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND StaffID=" & InputBy.ToString & " AND ShopID=" & ShopID.ToString
                    rRS = objDB.List(strSQLTemp, objCnn)
                    ' The cleanup uses the same filter as the select, so only the rows just copied
                    ' are removed.
                    strDocRefSQL = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND StaffID=" & InputBy.ToString & " AND ShopID=" & ShopID.ToString
                ElseIf Action = "AddRec" Then
                    strSQL = "INSERT INTO Document (ShopID,DocumentID,VendorID,VendorShopID," & _
                             "DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber," & _
                             "DocumentDate,InputBy,UpdateBy,DocumentStatus," & _
                             "ReceiveBy,InvoiceRef,DocumentIDRef,ProductLevelID,Remark) " & _
                             "values (" & ShopID.ToString & "," & n.ToString & "," & VendorID.ToString & "," & VendorShopID.ToString & "," & _
                              DocumentTypeID.ToString & "," & DateTime.Now.ToString("yyyy", usCulture) & "," & DateTime.Now.Month.ToString & "," & k.ToString & "," & _
                              DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",0," & _
                              ReceiveBy.ToString & "," & strRefSQL & "," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & _
                              GenSQL & _
                              ")"
                    ' AddRec copies every staged row of this type and shop, whoever entered it and
                    ' whatever its DocumentID.
                    strSQLTemp = "SELECT " & rID.ToString & " AS MaxNumber," & n.ToString & " As DocID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND ShopID=" & ShopID.ToString
                    rRS = objDB.List(strSQLTemp, objCnn)
                    strDocRefSQL = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND ShopID=" & ShopID.ToString
                    ' After the insert, the referenced document and the new one are both set to
                    ' status 2. For example, DocumentIDRef 15 and new ID 31 give "IN (15,31)".
                    strDetailSQLI = "UPDATE Document SET DocumentStatus=2 WHERE DocumentID IN (" & DocumentIDRef.ToString & "," & n.ToString & ") AND ShopID=" & ShopID.ToString
                ElseIf Action = "AddTransfer" Then
                    ' Transfers store VendorID in FromInvID and set IsSmallUnit to 1. They write
                    ' no VendorShopID or InvoiceRef, and the status starts at 0.
                    strSQL = "INSERT INTO Document (ShopID,DocumentID,FromInvID," & _
                            "DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber," & _
                            "DocumentDate,InputBy,UpdateBy,DocumentStatus," & _
                            "IsSmallUnit,ReceiveBy,DocumentIDRef,ProductLevelID,Remark) " & _
                            "values (" & ShopID.ToString & "," & n.ToString & "," & VendorID.ToString & "," & _
                             DocumentTypeID.ToString & "," & DateTime.Now.ToString("yyyy", usCulture) & "," & DateTime.Now.Month.ToString & "," & k.ToString & "," & _
                             DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",0,1," & _
                             ReceiveBy.ToString & "," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & _
                             GenSQL & ")"
                    strSQLTemp = "SELECT " & rID.ToString & " AS MaxNumber," & n.ToString & " As DocID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND ShopID=" & ShopID.ToString
                    rRS = objDB.List(strSQLTemp, objCnn)
                    strDocRefSQL = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND ShopID=" & ShopID.ToString
                ElseIf Action = "AddModify" Then
                    ' Same columns as AddTransfer, plus DocumentHeader, which takes ExtraVar(1) as
                    ' a ready SQL literal.
                    strSQL = "INSERT INTO Document (ShopID,DocumentID,FromInvID," & _
                            "DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber," & _
                            "DocumentDate,InputBy,UpdateBy,DocumentStatus," & _
                            "IsSmallUnit,ReceiveBy,DocumentIDRef,ProductLevelID,Remark,DocumentHeader) " & _
                            "values (" & ShopID.ToString & "," & n.ToString & "," & VendorID.ToString & "," & _
                             DocumentTypeID.ToString & "," & DateTime.Now.ToString("yyyy", usCulture) & "," & DateTime.Now.Month.ToString & "," & k.ToString & "," & _
                             DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",0,1," & _
                             ReceiveBy.ToString & "," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & _
                             GenSQL & "," & ExtraVar(1) & ")"
                    strSQLTemp = "SELECT " & rID.ToString & " AS MaxNumber," & n.ToString & " As DocID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND ShopID=" & ShopID.ToString
                    rRS = objDB.List(strSQLTemp, objCnn)
                    strDocRefSQL = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentID=0 AND ShopID=" & ShopID.ToString
                Else
                    ' Only UpdateRec reaches here. It inserts the document already at status 2,
                    ' and InvoiceRef is quoted even when empty, so it is stored as '' and not
                    ' NULL.
                    strSQL = "INSERT INTO Document (ShopID,DocumentID,VendorID,VendorShopID," & _
                             "DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber," & _
                             "DocumentDate,InputBy,UpdateBy,DocumentStatus," & _
                             "ReceiveBy,InvoiceRef,DocumentIDRef,ProductLevelID,Remark) " & _
                             "values (" & ShopID.ToString & "," & n.ToString & "," & VendorID.ToString & "," & VendorShopID.ToString & "," & _
                              DocumentTypeID.ToString & "," & DateTime.Now.ToString("yyyy", usCulture) & "," & DateTime.Now.Month.ToString & "," & k.ToString & "," & _
                              DocumentDate & "," & InputBy.ToString & "," & UpdateBy.ToString & ",2," & _
                              ReceiveBy.ToString & ",'" & MySqlHelper.EscapeString(If(InvoiceRef, "")) & "'," & DocumentIDRef.ToString & "," & ProductLevelID.ToString & "," & _
                              GenSQL & _
                              ")"
                    ' Only staged rows with a non-zero amount, discount, tax or unit price are
                    ' copied. The cleanup below removes every staged row of this type and shop, so
                    ' all-zero rows are discarded.
                    strSQLTemp = "SELECT " & rID.ToString & " AS MaxNumber," & n.ToString & " As DocID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND (ProductAmount <> 0 OR ProductDiscount <> 0 OR ProductTax <> 0 OR ProductPricePerUnit <> 0) AND ShopID=" & ShopID.ToString
                    rRS = objDB.List(strSQLTemp, objCnn)
                    strDocRefSQL = "DELETE FROM DocDetailTemp WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND ShopID=" & ShopID.ToString
                End If
            ElseIf Action = "Update" Then
                ' Update leaves detail rows alone and only rewrites header columns of the row
                ' found by DocumentID and ShopID. Which columns depends on DocumentTypeID.
                If DocumentTypeID = 1 Then
                    strSQL = "UPDATE Document SET VendorID=" & VendorID.ToString & "," & _
                             "VendorShopID=" & VendorShopID.ToString & "," & _
                             "DocumentDate=" & DocumentDate & "," & _
                             "UpdateBy=" & UpdateBy.ToString & "," & _
                             "Remark=" & GenSQL & "," & _
                             "DocumentIDRef=" & DocumentIDRef.ToString & "," & _
                             "DueDate=" & ExtraVar(1) & "," & _
                             "TermOfPayment=" & ExtraVar(2) & "," & _
                             "CreditDay=" & ExtraVar(3) & "" & _
                             " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
                ElseIf DocumentTypeID = 3 Or DocumentTypeID = 7 Then
                    ' Types 3 and 7 put VendorID into FromInvID, the same column the transfer
                    ' insert uses.
                    strSQL = "UPDATE Document SET FromInvID=" & VendorID.ToString & "," & _
                             "ProductLevelID=" & ProductLevelID.ToString & "," & _
                             "DocumentDate=" & DocumentDate & "," & _
                             "UpdateBy=" & UpdateBy.ToString & "," & _
                             "Remark=" & GenSQL & _
                             " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
                ElseIf DocumentTypeID = 5 Or DocumentTypeID = 6 Then
                    ' For types 5 and 6, ExtraVar(1) must be a SQL literal, because it is placed
                    ' into the SQL unquoted.
                    strSQL = "UPDATE Document SET DocumentHeader=" & ExtraVar(1) & "," & _
                             "ProductLevelID=" & ProductLevelID.ToString & "," & _
                             "DocumentDate=" & DocumentDate & "," & _
                             "UpdateBy=" & UpdateBy.ToString & "," & _
                             "Remark=" & GenSQL & _
                             " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
                ElseIf DocumentTypeID = 2 Then
                    strSQL = "UPDATE Document SET VendorID=" & VendorID.ToString & "," & _
                             "VendorShopID=" & VendorShopID.ToString & "," & _
                             "DocumentDate=" & DocumentDate & "," & _
                             "UpdateBy=" & UpdateBy.ToString & "," & _
                             "Remark=" & GenSQL & "," & _
                             "DocumentIDRef=" & DocumentIDRef.ToString & "," & _
                             "ProductLevelID=" & ProductLevelID.ToString & _
                             " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
                Else
                    strSQL = "UPDATE Document SET VendorID=" & VendorID.ToString & "," & _
                             "VendorShopID=" & VendorShopID.ToString & "," & _
                             "DocumentDate=" & DocumentDate & "," & _
                             "UpdateBy=" & UpdateBy.ToString & "," & _
                             "Remark=" & GenSQL & "," & _
                             "DocumentIDRef=" & DocumentIDRef.ToString & _
                             " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
                End If
            Else
                ' SetStatus records UpdateBy in the column that matches the new status. Status 0
                ' resets both approver and voider to 0. Any status not listed is written with no
                ' extra column.
                Dim condStatus As String = ""
                Select Case DocumentStatus
                    Case 1
                        condStatus = ",ApproveBy=" & UpdateBy.ToString
                    Case 99
                        condStatus = ",VoidBy=" & UpdateBy.ToString
                    Case 0
                        condStatus = ",ApproveBy=0,VoidBy=0"
                    Case 2
                        condStatus = ",ReceiveBy=" & UpdateBy.ToString & ",ApproveBy=" & UpdateBy.ToString
                End Select
                strSQL = "UPDATE Document SET DocumentStatus=" & DocumentStatus.ToString & condStatus & _
                         " WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString
            End If
            ' objCnn must already be open. Every statement built above runs in this serializable
            ' transaction, so the header, the copied details and the staged-row cleanup commit or
            ' fail together.
            Dim sqlTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                objDB.sqlExecute(strSQL, objCnn, sqlTrans)
                If Trim(strSQLTemp) <> "" Then
                    ' rRow starts at the first row's MaxNumber, which is rID. Row c then gets rRow
                    ' + c, so rID 121 with three staged rows gives IDs 121, 122 and 123.
                    Dim rRow As Integer = 0
                    If rRS.Rows.Count > 0 AndAlso Not IsDBNull(rRS.Rows(rRow)("MaxNumber")) Then
                        If IsNumeric(rRS.Rows(rRow)("MaxNumber")) Then
                            rRow = rRS.Rows(rRow)("MaxNumber")
                        End If
                    End If
                    For c = 0 To rRS.Rows.Count - 1
                        Dim rDetID As Integer = rRow + c
                        ' UnitName is the only text column and the only one escaped and quoted.
                        ' The other values are written as each field's ToString.
                        strDetailSQL = "INSERT INTO DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID) " & _
                                      "values (" & rDetID.ToString & "," & rRS.Rows(c)("DocID").ToString & "," & rRS.Rows(c)("ShopID").ToString & "," & rRS.Rows(c)("ProductID").ToString & "," & rRS.Rows(c)("ProductUnit").ToString & "," & rRS.Rows(c)("ProductAmount").ToString & "," & _
                                      rRS.Rows(c)("ProductDiscount").ToString & "," & rRS.Rows(c)("ProductTax").ToString & "," & rRS.Rows(c)("ProductPricePerUnit").ToString & "," & rRS.Rows(c)("ProductTaxType").ToString & "," & _
                                      rRS.Rows(c)("ProductTaxIn").ToString & "," & rRS.Rows(c)("ProductDiscountAmount").ToString & ",'" & MySqlHelper.EscapeString(rRS.Rows(c)("UnitName").ToString) & "'," & rRS.Rows(c)("UnitSmallAmount").ToString & "," & rRS.Rows(c)("UnitID").ToString & ")"
                        objDB.sqlExecute(strDetailSQL, objCnn, sqlTrans)
                    Next
                End If
                ' Staged rows are deleted only after their copies are inserted. A failed detail
                ' insert therefore rolls back and leaves them in place.
                If Trim(strDocRefSQL) <> "" Then
                    objDB.sqlExecute(strDocRefSQL, objCnn, sqlTrans)
                End If
                If Trim(strDetailSQLI) <> "" Then
                    objDB.sqlExecute(strDetailSQLI, objCnn, sqlTrans)
                End If
                sqlTrans.Commit()
                ' The add actions return the new DocumentID as text. Update, SetStatus and
                ' UpdateRec return "Success".
                If Action = "Add" Or Action = "AddTransfer" Or Action = "AddRec" Or Action = "AddModify" Then
                    Return n.ToString
                Else
                    Return "Success"
                End If
            Catch ex As Exception
                ' On any failure nothing from this call persists, and the exception text is
                ' returned in place of an ID.
                sqlTrans.Rollback()
                Return ex.ToString
            End Try
        Else
            Return "Invalid Param"
        End If
    End Function


End Class
