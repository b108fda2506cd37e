Imports System.Data.SqlClient
Imports POSMySQL
Imports pRoMiSeLicenseLib
Imports DynamicProperty.Configuration
Imports pRoMiSeLanguage
Imports pRoMiSeUtil
Imports MySql.Data.MySqlClient

Partial Public Class CPromotions

#Region "Voucher campaign"
    ''' <summary>
    ''' Creates or updates a voucher type header in VoucherDetail. When NumOfVoucher is positive and
    ''' a type ID is known, it also adds one Vouchers row per number from StartNumber on. All of
    ''' this runs inside one serializable transaction. ExpireDate, InsertDate and UpdateDate go into
    ''' the SQL exactly as passed, so the caller supplies them as SQL expressions such as a quoted
    ''' date or NULL. Returns "Success", or the header SQL text when a statement fails and the
    ''' transaction is rolled back.
    ''' </summary>
    Function AddUpdateCVPromo(ByVal Type As Integer,ByVal VoucherTypeID As Integer, _
                              ByVal VoucherTypeName As String, ByVal VoucherHeader As String, ByVal SoldVoucher As Integer, _
                                    ByVal ExpireDate As String, ByVal InputBy As Integer, _
                                    ByVal UpdateBy As Integer, ByVal InsertDate As String, _
                                    ByVal UpdateDate As String, ByVal Activated As Integer, _
                                    ByVal Deleted As Integer, _
                                    ByVal StartNumber As Integer, ByVal NumOfVoucher As Integer, _
                                    ByVal ReuseCoupon As Integer, ByVal TypeID As Integer, _
                                    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim Sql As String = ""
        Dim MaxID As Integer = 0
        Dim I As Integer = 0
        Dim J As Integer
        Dim dtTemp As DataTable
        Dim txn As MySqlTransaction
        Dim EndNo As Integer = 1
        ' VoucherTypeID 0 means a new type. The new ID is the current maximum plus one, and it is
        ' read before the transaction begins.
        If VoucherTypeID = 0 Then
            dtTemp = objDB.List("SELECT MAX(VoucherTypeID) As MaxID FROM VoucherDetail", objCnn)
            ' MAX over an empty table gives a null, which IsNumeric rejects, so the first type
            ' gets ID 1.
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) = True Then
                MaxID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MaxID =  1
            End If
            Sql = "INSERT INTO VoucherDetail (VoucherTypeID,VoucherTypeName,VoucherHeader,SoldVoucher,ExpireDate,InputBy,UpdateBy,Activated,ReuseCoupon,TypeID,InsertDate,UpdateDate) values (" & _
                MaxID.ToString & ",'" & MySqlHelper.EscapeString(If(VoucherTypeName, "")) & "','" & MySqlHelper.EscapeString(If(VoucherHeader, "")) & "'," & _
                SoldVoucher.ToString & "," & ExpireDate & "," & InputBy.ToString & "," & UpdateBy.ToString & "," & _
                Activated.ToString & "," & ReuseCoupon.ToString & "," & _
                TypeID.ToString & "," & InsertDate & "," & UpdateDate & ")"
        ElseIf VoucherTypeID > 0 And Type = 0 Then
            ' An existing type with Type 0 only rewrites these header fields; InputBy, InsertDate
            ' and TypeID keep their stored values. MaxID stays 0 on this path, so the voucher
            ' block below adds nothing.
            Sql = "UPDATE VoucherDetail SET VoucherTypeName='" & MySqlHelper.EscapeString(If(VoucherTypeName, "")) & "',ExpireDate=" & ExpireDate & ",VoucherHeader='" & MySqlHelper.EscapeString(If(VoucherHeader, "")) & "',Activated=" & _
                Activated.ToString & ",UpdateBy=" & UpdateBy.ToString & ",UpdateDate=" & _
                UpdateDate & ",SoldVoucher=" & SoldVoucher.ToString & ",ReuseCoupon=" & ReuseCoupon.ToString & " WHERE VoucherTypeID=" & VoucherTypeID.ToString
        Else
            ' An existing ID with a nonzero Type writes no header and only adds vouchers to that
            ' type. A negative ID leaves MaxID negative, so nothing is added.
            MaxID = VoucherTypeID
        End If
        ' With no vouchers to add, the window collapses to 1..1. The lookup below still runs but
        ' touches at most one ID.
        I = 1 : EndNo = 1
        If NumOfVoucher > 0 And MaxID > 0 Then
            ' StartNumber 100 with NumOfVoucher 50 gives the window 100..149.
            I = StartNumber
            EndNo = I + NumOfVoucher - 1
        End If
        Dim IStr As String = ""
        Dim SqlStr As String
        ' Numbers already stored for the type in that window are collected first, so the loop can
        ' skip them instead of inserting them again.
        dtTemp = objDB.List("SELECT VoucherID FROM Vouchers WHERE VoucherID BETWEEN " & I.ToString & " AND " & EndNo.ToString & " AND VoucherTypeID=" & MaxID.ToString, objCnn)
        For J=0 To dtTemp.Rows.Count-1
            IStr = IStr & "," & dtTemp.Rows(J).Item("VoucherID").ToString
        Next J
        ' IStr ends up like ",100,103," with commas on both sides, so searching for ",10," cannot
        ' match inside ",100,".
        IStr = IStr & ","
        ' The header write and every voucher insert pass txn, so a failure in any of them rolls
        ' all of them back together.
        txn = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If Trim(Sql) <> "" Then objDB.sqlExecute(Sql, objCnn, txn)
            If NumOfVoucher > 0 And MaxID > 0 Then
                For J=0 To NumOfVoucher-1
                    Dim xI As Integer = I + J
                    Dim Str As String = "," & xI.ToString & ","
                    ' Numbers found in IStr are skipped, and every other number in the window gets
                    ' a Vouchers row with Used 0.
                    If IStr.IndexOf(Str) = -1 Then
                        SqlStr = "INSERT INTO Vouchers (VoucherID,VoucherTypeID,Used) values (" & xI.ToString & "," & MaxID.ToString & ",0)"
                        objDB.sqlExecute(SqlStr, objCnn, txn)
                    End If
                Next J
            End If
            txn.Commit()
        Catch ex As Exception
            txn.Rollback()
            ' Any result other than "Success" therefore marks a call whose writes were all rolled
            ' back.
            Return Sql
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Uses the same header logic as AddUpdateCVPromo, but the header statement runs at once
    ''' without a transaction. New voucher numbers are then recorded as a range in VoucherRange
    ''' through AddMoreCV, not as individual Vouchers rows. Returns "Success" unless an exception
    ''' escapes.
    ''' </summary>
    Function AddUpdateCVPromo_New(ByVal Type As Integer, _
                                  ByVal VoucherTypeID As Integer, ByVal VoucherTypeName As String, _
                                    ByVal VoucherHeader As String, ByVal SoldVoucher As Integer, ByVal ExpireDate As String, ByVal InputBy As Integer, _
                                    ByVal UpdateBy As Integer, ByVal InsertDate As String, _
                                    ByVal UpdateDate As String, ByVal Activated As Integer, _
                                    ByVal Deleted As Integer, _
                                    ByVal StartNumber As Integer, ByVal NumOfVoucher As Integer, _
                                    ByVal ReuseCoupon As Integer, ByVal TypeID As Integer, _
                                    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim Sql As String = ""
        Dim MaxID As Integer = 0
        Dim I As Integer = 0
        Dim dtTemp As DataTable
        Dim EndNo As Integer = 1
        If VoucherTypeID = 0 Then
            dtTemp = objDB.List("SELECT MAX(VoucherTypeID) As MaxID FROM VoucherDetail", objCnn)
            If IsNumeric(dtTemp.Rows(0).Item("MaxID")) = True Then
                MaxID = dtTemp.Rows(0).Item("MaxID") + 1
            Else
                MaxID =  1
            End If
            Sql = "INSERT INTO VoucherDetail (VoucherTypeID,VoucherTypeName,VoucherHeader,SoldVoucher,ExpireDate,InputBy,UpdateBy,Activated,ReuseCoupon,TypeID,InsertDate,UpdateDate) values (" & _
                MaxID.ToString & ",'" & MySqlHelper.EscapeString(If(VoucherTypeName, "")) & "','" & MySqlHelper.EscapeString(If(VoucherHeader, "")) & "'," & _
                SoldVoucher.ToString & "," & ExpireDate & "," & InputBy.ToString & "," & UpdateBy.ToString & "," & _
                Activated.ToString & "," & ReuseCoupon.ToString & "," & _
                TypeID.ToString & "," & InsertDate & "," & UpdateDate & ")"
        ElseIf VoucherTypeID > 0 And Type = 0 Then
            Sql = "UPDATE VoucherDetail SET VoucherTypeName='" & MySqlHelper.EscapeString(If(VoucherTypeName, "")) & "',ExpireDate=" & ExpireDate & ",VoucherHeader='" & MySqlHelper.EscapeString(If(VoucherHeader, "")) & "',Activated=" & _
                Activated.ToString & ",UpdateBy=" & UpdateBy.ToString & ",UpdateDate=" & _
                UpdateDate & ",SoldVoucher=" & SoldVoucher.ToString & ",ReuseCoupon=" & ReuseCoupon.ToString & " WHERE VoucherTypeID=" & VoucherTypeID.ToString
        Else
            ' As in AddUpdateCVPromo, MaxID takes the given ID only on the path that writes no
            ' header. After an update it stays 0, so no range is added.
            MaxID = VoucherTypeID
        End If
        If Trim(Sql) <> "" Then objDB.sqlExecute(Sql, objCnn)
        I = 1 : EndNo = 1
        If NumOfVoucher > 0 And MaxID > 0 Then
            I = StartNumber
            EndNo = I + NumOfVoucher - 1
            ' StartNumber and NumOfVoucher are passed on unchanged, and AddMoreCV works out the
            ' end number itself.
            AddMoreCV(MaxID, I, NumOfVoucher, objCnn)
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Merges the range StartNumber..StartNumber+NumOfVoucher-1 into one type's VoucherRange rows,
    ''' so the new range and the stored ranges it overlaps end up as one row. The case is chosen by
    ''' how many stored ranges contain the new start (dtChk1) and the new end (dtChk2). When either
    ''' count is above 1, no branch matches and nothing changes. Returns "Success" unless an
    ''' exception escapes.
    ''' </summary>
    Function AddMoreCV(ByVal VoucherTypeID As Integer, ByVal StartNumber As Integer, ByVal NumOfVoucher As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim dtChk1 As DataTable
        Dim dtChk2 As DataTable
        Dim dtGet As DataTable
        Dim I As Integer
        Dim dtDel As DataTable
        Dim dtGetStart As DataTable
        Dim dtGetEnd As DataTable
        Dim Sql As String = ""
        Dim StartNo As Integer = 1
        Dim EndNo As Integer = 1
        ' A NumOfVoucher or StartNumber of zero or less leaves VoucherRange untouched.
        If NumOfVoucher > 0 And StartNumber > 0 Then
            StartNo = StartNumber
            ' StartNumber 5 with NumOfVoucher 21 gives EndNo 25.
            EndNo = StartNo + NumOfVoucher - 1
            dtChk1 = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & StartNo.ToString & " and endno>=" & StartNo.ToString, objCnn)
            dtChk2 = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & EndNo.ToString & " and endno>=" & EndNo.ToString, objCnn)
            ' Neither end falls inside a stored range. Ranges lying wholly inside the new one are
            ' deleted and the new range is inserted, so stored 10-20 with new 5-30 leaves the
            ' single row 5-30.
            If dtChk1.Rows.Count = 0 And dtChk2.Rows.Count = 0 Then
                dtGet = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno>=" & StartNo.ToString & " and endno<=" & EndNo.ToString, objCnn)
                For I=0 To dtGet.Rows.Count-1
                    objDB.sqlExecute("delete from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtGet.Rows(I).Item("StartNo").ToString & " and EndNo=" & dtGet.Rows(I).Item("EndNo").ToString, objCnn)
                Next I
                objDB.sqlExecute("insert into VoucherRange (VoucherTypeID,StartNo,EndNo) values (" & VoucherTypeID.ToString & "," & StartNo.ToString & "," & EndNo.ToString & ")", objCnn)
            ElseIf dtChk1.Rows.Count = 1 And dtChk2.Rows.Count = 1 Then
                dtGet = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & StartNo.ToString & " and endno>=" & EndNo.ToString, objCnn)
                ' When one stored range already covers both ends, nothing changes. Otherwise the
                ' range holding the start is stretched to the end of the range holding the end.
                If dtGet.Rows.Count=0 Then
                    ' With stored 1-10 and 20-30 and new 5-25, this finds 20-30, the range holding
                    ' the end, plus any ranges lying between the two; all of them are deleted.
                    dtDel = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno>" & StartNo.ToString & " and endno<=" & EndNo.ToString & " union " & _
                                       "select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & EndNo.ToString & " and endno>=" & EndNo.ToString, objCnn)
                    ' dtGetStart receives the range holding the new end, and dtGetEnd the range
                    ' holding the new start.
                    dtGetStart = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & EndNo.ToString & " and endno>=" & EndNo.ToString, objCnn)
                    dtGetEnd = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & StartNo.ToString & " and endno>=" & StartNo.ToString, objCnn)
                    For I=0 To dtDel.Rows.Count-1
                        objDB.sqlExecute("delete from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtDel.Rows(I).Item("StartNo").ToString & " and EndNo=" & dtDel.Rows(I).Item("EndNo").ToString, objCnn)
                    Next I
                    ' Continuing the example, 1-10 becomes 1-30.
                    objDB.sqlExecute("update VoucherRange set EndNo=" & dtGetStart.Rows(0).Item("EndNo").ToString & " where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtGetEnd.Rows(0).Item("StartNo").ToString & " and EndNo=" & dtGetEnd.Rows(0).Item("EndNo").ToString, objCnn)
                End If
            ElseIf dtChk1.Rows.Count = 0 And dtChk2.Rows.Count = 1 Then
                ' Only the end falls inside a stored range. Ranges inside the new one are deleted,
                ' and the start of the range holding the end is moved down, so stored 20-30 with
                ' new 5-25 becomes 5-30.
                dtGetStart = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & EndNo.ToString & " and endno>=" & EndNo.ToString, objCnn)
                dtDel = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno>=" & StartNo.ToString & " and endno<" & EndNo.ToString, objCnn)
                For I=0 To dtDel.Rows.Count-1
                    objDB.sqlExecute("delete from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtDel.Rows(I).Item("StartNo").ToString & " and EndNo=" & dtDel.Rows(I).Item("EndNo").ToString, objCnn)
                Next I
                objDB.sqlExecute("update VoucherRange set StartNo=" & StartNo.ToString & " where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtGetStart.Rows(0).Item("StartNo").ToString & " and EndNo=" & dtGetStart.Rows(0).Item("EndNo").ToString, objCnn)
            ElseIf dtChk1.Rows.Count = 1 And dtChk2.Rows.Count = 0 Then
                ' Only the start falls inside a stored range. Later ranges ending by the new end
                ' are deleted, and the range holding the start is extended, so stored 1-10 with
                ' new 5-15 becomes 1-15.
                dtGetEnd = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno<=" & StartNo.ToString & " and endno>=" & StartNo.ToString, objCnn)
                dtDel = objDB.List("select * from voucherrange where vouchertypeid=" & VoucherTypeID.ToString & " and startno>" & StartNo.ToString & " and endno<=" & EndNo.ToString, objCnn)
                For I=0 To dtDel.Rows.Count-1
                    objDB.sqlExecute("delete from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtDel.Rows(I).Item("StartNo").ToString & " and EndNo=" & dtDel.Rows(I).Item("EndNo").ToString, objCnn)
                Next I
                objDB.sqlExecute("update VoucherRange set EndNo=" & EndNo.ToString & " where VoucherTypeID=" & VoucherTypeID.ToString & " and StartNo=" & dtGetEnd.Rows(0).Item("StartNo").ToString & " and EndNo=" & dtGetEnd.Rows(0).Item("EndNo").ToString, objCnn)
            End If
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Marks voucher numbers of one type as used by inserting Vouchers rows with Used 1 and
    ''' ComputerID 0. IDList holds comma-separated entries, each a single number or a "from-to"
    ''' range, so "5,10-12" covers 5, 10, 11 and 12. A number is marked only when a VoucherRange row
    ''' of the type contains it and no Vouchers row for it already has Used above 0. Returns
    ''' "Success" unless an exception escapes.
    ''' </summary>
    Function ModifyVouchers_New(ByVal VoucherTypeID As Integer, ByVal IDList As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim Str As String = IDList
        Dim A() As String, Sql As String
        Dim dtNum As DataTable
        Dim dtUsed As DataTable
        Dim I, J As Integer
        Dim s() As String
        A = Str.Split(","c)
        For I = 0 To A.Length - 1
            If IsNumeric(A(I)) Then
                Sql = "Select * From VoucherRange Where VoucherTypeID = " & VoucherTypeID & " AND startno <= " & A(I).ToString & " and endno >= " & A(I).ToString
                dtNum = objDB.List(Sql, objCnn)
                Sql = "Select * from Vouchers Where VoucherTypeID = " & VoucherTypeID.ToString & " AND VoucherID=" & A(I).ToString & " and Used > 0 "
                dtUsed = objDB.List(Sql, objCnn)
                If dtUsed.Rows.Count = 0 And dtNum.Rows.Count > 0 Then
                    Sql = "INSERT into Vouchers (VoucherID,VoucherTypeID,ComputerID,Used) Values (" & A(I).ToString & "," & VoucherTypeID.ToString & ",0 ,1) "
                    objDB.sqlExecute(Sql, objCnn)
                End If
            Else
                ' Any entry that is not numeric is tried as a range. Text with no dash or with
                ' more than one dash gives a split length other than 2 and is ignored.
                s = A(I).Split("-"c)
                If s.Length = 2 Then
                    If IsNumeric(s(0)) And IsNumeric(s(1)) Then
                        ' A reversed range such as "12-10" is skipped.
                        If CDbl(s(1)) >= CDbl(s(0)) Then
                            ' Each number in the range makes two lookups before any insert, so a
                            ' wide range costs two queries per number.
                            For J = CInt(s(0)) To CInt(s(1))
                                Sql = "Select * from VoucherRange Where VoucherTypeID = " & VoucherTypeID.ToString & " and startno<=" & J.ToString & " and endno>=" & J.ToString
                                dtNum = objDB.List(Sql, objCnn)
                                Sql = "Select * from Vouchers Where vouchertypeid=" & VoucherTypeID.ToString & " and VoucherID=" & J.ToString & " and Used > 0"
                                dtUsed = objDB.List(Sql, objCnn)
                                If dtUsed.Rows.Count = 0 And dtNum.Rows.Count > 0 Then
                                    Sql = "INSERT into Vouchers (VoucherID,VoucherTypeID,ComputerID,Used) Values (" & J.ToString & "," & VoucherTypeID.ToString & ",0,1) "
                                    objDB.sqlExecute(Sql, objCnn)
                                End If
                            Next J
                        End If
                    End If
                End If
            End If
        Next I
        Return "Success"
    End Function

    ''' <summary>
    ''' Lists the undeleted voucher types in VoucherDetail, ordered by ID. A VoucherTypeID of 0 or
    ''' more limits the list to that type, and a negative one lists all types. Only Type 4 or 5
    ''' selects rows, filtered on TypeID. Any other Type adds "0=1", which returns VoucherDetail's
    ''' columns with no rows. Used is not read.
    ''' </summary>
    Function GetCVPromoInfo_New(ByVal Type As Integer,ByVal VoucherTypeID As Integer, ByVal Used As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strWhere As String = ""
        Dim strOrderField As String = " a.VoucherTypeID"
        ' IsNumeric on an Integer always passes, so only the sign of VoucherTypeID decides whether
        ' the filter applies.
        If IsNumeric(VoucherTypeID) = True And VoucherTypeID >= 0 Then strWhere = strWhere & " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        If Type = 4 Or Type = 5 Then
            strWhere = strWhere & " AND TypeID=" & Type.ToString
        Else
            strWhere = strWhere & " AND 0=1"
        End If

        Dim Str As String = "select * From VoucherDetail a  where a.Deleted=0 " & strWhere & " ORDER BY " & strOrderField
        Dim dt As DataTable = objDB.List(Str, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' For every voucher type with the given TypeID, the returned table holds how many times its
    ''' vouchers were paid with. dtTotalNumberOfCV receives how many numbers the type's ranges hold.
    ''' </summary>
    Function ListCVTotalUseRecord(ByVal typeID As Integer, ByRef dtTotalNumberOfCV As DataTable, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Each range counts EndNo-StartNo+1 numbers, so ranges 1-100 and 201-250 give 150. Types
        ' with no range row do not appear.
        Dim Str As String = "Select vd.VoucherTypeID, Sum(vr.EndNo - vr.StartNo + 1) as TotalNumber " & _
                            "From VoucherDetail vd, VoucherRange vr " & _
                            "Where vd.TypeID = " & typeID & " AND vd.VoucherTypeID = vr.VoucherTypeID AND vd.Deleted = 0 " & _
                            "Group By vd.VoucherTypeID " & _
                            "Order By vd.VoucherTypeID "
        dtTotalNumberOfCV = objDB.List(Str, objCnn)

        ' A use is a PayByVoucher row whose order has a nonzero ReceiptID and TransactionStatusID
        ' 2 or 11. Types without such rows are absent from the result.
        Str = "SELECT a.VoucherTypeID, Count(*) As TotalNumberOfUse " & _
              " FROM VoucherDetail a, OrderTransaction ot, PayByVoucher pv " & _
              " WHERE a.Deleted=0 AND a.TypeID = " & typeID & " AND " & _
              " ot.TransactionID = pv.TransactionID AND " & _
              " ot.ComputerID = pv.ComputerID AND ot.ReceiptID <> 0 ANd ot.TransactionStatusID IN (2,11) AND " & _
              " pv.VoucherTypeID = a.VoucherTypeID " & _
              " GROUP BY a.VoucherTypeID " & _
              " ORDER BY a.VoucherTypeID "
              Return objDB.List(Str, objCnn)
    End Function

    ''' <summary>
    ''' Gives totals for one voucher type: TotalNum is the count of numbers in its ranges, and
    ''' TotalUsed is its uses. The return value is the one-row table that held the used total, not
    ''' the ranges.
    ''' </summary>
    Function GetCVPromoRecord(ByRef TotalNum As Integer, ByRef TotalUsed As Integer, ByVal VoucherTypeID As Integer, ByVal ReuseCoupon As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strWhere As String = ""
        Dim strOrderField As String = " a.VoucherTypeID"
        Dim Sql As String = "select * from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString
        Dim dt As DataTable = objDB.List(Sql, objCnn)
        Dim I As Integer
        TotalNum = 0 : TotalUsed = 0
        For I=0 To dt.Rows.Count-1
            ' Ranges 1-100 and 201-250 give TotalNum 150.
            TotalNum = TotalNum + (dt.Rows(I).Item("EndNo") - dt.Rows(I).Item("StartNo")) + 1
        Next I
        ' Without reuse, each voucher counts once if Used is above 0. With reuse, Used is summed,
        ' so a voucher used three times adds 3.
        If ReuseCoupon=0 Then
            dt = objDB.List("select count(*) AS TotalUsed from Vouchers where Used>0 and VoucherTypeID=" & VoucherTypeID.ToString, objCnn)
            If IsNumeric(dt.Rows(0).Item("TotalUsed"))=True Then TotalUsed = dt.Rows(0).Item("TotalUsed")
        Else
            dt = objDB.List("select SUM(Used) AS TotalUsed from Vouchers where VoucherTypeID=" & VoucherTypeID.ToString, objCnn)
            ' SUM over no rows gives a null, which IsNumeric rejects, so TotalUsed stays 0.
            If IsNumeric(dt.Rows(0).Item("TotalUsed"))=True Then TotalUsed = dt.Rows(0).Item("TotalUsed")
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns one row per voucher number of a type, with how often it was paid with on completed
    ''' orders. RangeTable is set to the type's ranges, and TotalUsedCV to the sum of the per-number
    ''' counts.
    ''' </summary>
    Function GetCVPromoDetails_New(ByRef RangeTable As DataTable, ByRef TotalUsedCV As Integer, ByVal Type As Integer, ByVal VoucherTypeID As Integer, _
                                   ByVal VoucherHeader As String, ByVal VoucherID As Integer, _
                                   ByVal Used As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strWhere As String = ""
        Dim Sql As String
        ' A negative VoucherTypeID or VoucherID drops that filter. VoucherID filters on the
        ' payment rows, not on Vouchers.
        If IsNumeric(VoucherTypeID) = True And VoucherTypeID >= 0 Then strWhere = strWhere & " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        If IsNumeric(VoucherID) = True And VoucherID >= 0 Then strWhere = strWhere & " AND pv.VoucherID=" & VoucherID.ToString
        If Trim(VoucherHeader) <> "" Then strWhere = strWhere & " AND a.VoucherHeader='" & MySqlHelper.EscapeString(VoucherHeader) & "'"
        ' Type 1 and Type 0 add conditions on DiscountPercent and Price, and any other Type adds
        ' none.
        If Type = 1 Then
            strWhere = strWhere & " AND DiscountPercent=0"
        ElseIf Type = 0 Then
            strWhere = strWhere & " AND Price=0"
        End If
        
        Sql = "select * from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString
        RangeTable = objDB.List(Sql, objCnn)

        Dim dtDetail As DataTable = objDB.List("select * from VoucherDetail where VoucherTypeID=" & VoucherTypeID.ToString, objCnn)
        ' A type with no VoucherDetail row, including any negative ID, gets an empty table and
        ' TotalUsedCV 0.
        If dtDetail.Rows.Count > 0 Then
            If dtDetail.Rows(0).Item("ReuseCoupon") = 0 Then
                Sql = "SELECT a.ReuseCoupon,a.VoucherTypeName,a.VoucherHeader,a.SoldVoucher,a.ExpireDate," & _
                  "b.VoucherID,b.Used,0 As NumUse " & _
                  " FROM VoucherDetail a, Vouchers b WHERE a.VoucherTypeID=b.VoucherTypeID AND a.Deleted=0 and b.Used>0 " & strWhere & _
                  " ORDER BY a.VoucherTypeID,b.VoucherID"
            Else
                Sql = "SELECT a.ReuseCoupon,a.VoucherTypeName,a.VoucherHeader,a.SoldVoucher,a.ExpireDate," & _
                  "b.VoucherID,1 AS Used,SUM(b.Used) As NumUse " & _
                  " FROM VoucherDetail a, Vouchers b WHERE a.VoucherTypeID=b.VoucherTypeID AND a.Deleted=0 " & strWhere & _
                  " GROUP BY a.ReuseCoupon,a.VoucherTypeName,a.VoucherHeader,a.SoldVoucher,a.ExpireDate,b.VoucherID " & _
                  " ORDER BY a.VoucherTypeID,b.VoucherID"
            End If
            ' Counts PayByVoucher rows per voucher number on orders with a nonzero ReceiptID and
            ' TransactionStatusID 2 or 11. Used and NumUse both hold that count.
            Sql = "SELECT a.VoucherTypeID, a.ReuseCoupon, a.VoucherTypeName, a.VoucherHeader, a.SoldVoucher, a.ExpireDate, " & _
                  " pv.VoucherID, Count(*) AS Used, Count(*) As NumUse " & _
                  " FROM VoucherDetail a, OrderTransaction ot, PayByVoucher pv " & _
                  " WHERE a.Deleted=0 AND ot.TransactionID = pv.TransactionID AND " & _
                  " ot.ComputerID = pv.ComputerID ANd ot.ReceiptID <> 0 ANd ot.TransactionStatusID IN (2,11) AND " & _
                  " pv.VoucherTypeID = a.VoucherTypeID " & strWhere & _
                  " GROUP BY a.VoucherTypeID, a.ReuseCoupon, a.VoucherTypeName, a.VoucherHeader, a.SoldVoucher, a.ExpireDate, pv.VoucherID " & _
                  " ORDER BY a.VoucherTypeID, pv.VoucherID "
            Dim I As Integer
            Dim dt As DataTable = objDB.List(Sql, objCnn)
            TotalUsedCV = 0
            ' Voucher numbers 7 and 9, used 2 and 3 times, give TotalUsedCV 5.
            For I = 0 To dt.Rows.Count - 1
                TotalUsedCV = TotalUsedCV + dt.Rows(I).Item("NumUse")
            Next I
            Return dt
        Else
            ' The "0=1" condition returns bankname's columns with no rows.
            Sql = "select * from bankname where 0=1"
            Dim dt As DataTable = objDB.List(Sql, objCnn)
            TotalUsedCV = 0
            Return dt
        End If
    End Function

#End Region


End Class
