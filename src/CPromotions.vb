Imports MySql.Data.MySqlClient
Imports POSMySQL

Partial Public Class CPromotions

    ''' <summary>
    ''' Shared database helper: every read here goes through its List, which returns a DataTable,
    ''' and every write goes through sqlExecute, with the transaction passed as a third argument
    ''' where one is open.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime

    ''' <summary>
    ''' Reads from PromotionPriceGroup and skips soft-deleted rows, which DelPromo marks with
    ''' Deleted=1. A negative argument turns its filter off: (-1, -1) returns every non-deleted
    ''' group, active or not, while (5, 1) adds " AND PriceGroupID=5 AND Activated=1". Rows are
    ''' sorted by PriceGroupID.
    ''' </summary>
    Public Function GetPromotionInfo(ByVal PriceGroupID As Integer, ByVal Activated As Integer, ByVal StringParam As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim strCondition As String = ""
        Dim OrderBy As String = " PriceGroupID"

        ' The sign of the value decides whether the filter is added, so -1 is the "any" value and
        ' 0 is a real filter value.
        If IsNumeric(PriceGroupID) And PriceGroupID >= 0 Then
            strCondition += " AND PriceGroupID=" & PriceGroupID.ToString
        End If

        If IsNumeric(Activated) And Activated >= 0 Then
            strCondition += " AND Activated=" & Activated.ToString
        End If

        ' Each condition begins with " AND", so the pieces can follow Deleted=0 directly in any
        ' combination.
        Dim SelectCommand As String = "SELECT * FROM PromotionPriceGroup WHERE Deleted=0 " & strCondition & " ORDER BY " & OrderBy
        Return objDB.List(SelectCommand, objCnn)

    End Function

    ''' <summary>
    ''' Takes the highest ProductID in Products as the product just added, so it must run after that
    ''' product's row is written. When SelPromo is true, it links that product to each non-deleted
    ''' price group in PromotionDiscount. It returns True whenever no exception escapes, and
    ''' exceptions from the helper reach the caller.
    ''' </summary>
    Public Function PromoProduct(ByVal SelPromo As Boolean, ByVal objCnn As MySqlConnection) As Boolean

        Dim SQL As String
        Dim dt As DataTable

        'Get The Largest ProductID
        SQL = "SELECT MAX(ProductID) AS MAXProductID FROM Products"
        dt = objDB.List(SQL, objCnn)
        ' On an empty Products table MAX gives NULL and CInt throws, so at least one product must
        ' exist before this is called.
        Dim NewProductID As Integer = CInt(dt.Rows(0)("MAXProductID"))

        If SelPromo Then 'When the product is added, add the products into the PromotionDiscount table.
            Dim i As Integer
            Dim PromoGroup As New DataTable
            ' Passing -1, -1 fetches every non-deleted group, whether activated or not.
            PromoGroup = GetPromotionInfo(-1, -1, "", objCnn)
            If PromoGroup.Rows.Count > 0 Then
                For i = 0 To PromoGroup.Rows.Count - 1
                    ' Groups whose AmountType is 100 get no PromotionDiscount row for the new
                    ' product.
                    If PromoGroup.Rows(i)("AmountType") <> 100 Then
                        SQL = "insert into PromotionDiscount (PriceGroupID,ProductID) values (" & PromoGroup.Rows(i)("PriceGroupID").ToString & "," & NewProductID.ToString & ")"
                        ' Each insert runs on its own with no transaction, so a failure partway
                        ' through leaves the rows already inserted in place.
                        objDB.sqlExecute(SQL, objCnn)
                    End If
                Next
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' A PriceGroupID of 0 inserts a new group; any other value updates the row with that ID. Only
    ''' the name, weekly and monthly strings go through SqlText. The date, time, discount and
    ''' insert/update date strings are concatenated as given, so callers must pass them already
    ''' formed as SQL literals, such as a quoted date or NULL. The result is "Success", or the
    ''' attempted statement if execution throws; callers compare it against "Success".
    ''' </summary>
    Public Function AddUpdatePromo(ByVal PromotionGroupID As Integer, ByVal PriceGroupID As Integer, ByVal PromotionPriceName As String, ByVal PriceFromDate As String, ByVal PriceToDate As String, ByVal PriceFromTime As String, ByVal PriceToTime As String, _
    ByVal PercentDiscount As String, ByVal DiscountAmount As String, ByVal WeeklyString As String, ByVal MonthlyString As String, _
    ByVal PriceType As Integer, ByVal Activated As Integer, ByVal InputBy As Integer, ByVal UpdateBy As Integer, _
    ByVal InsertDate As String, ByVal UpdateDate As String, ByVal AllowOtherPromo As Integer, ByVal AmountType As Integer, ByVal ProductAmount As String, ByVal GolfPromo As Integer, ByVal AllowOtherPromoSameLV As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL As String
        ' A blank weekly or monthly string becomes the unquoted NULL literal. Anything else is
        ' quoted and escaped: "  " gives NULL, "1,3" gives '1,3'.
        Dim weekly As String = "NULL"
        Dim monthly As String = "NULL"

        If Trim(WeeklyString) <> "" Then
            weekly = SqlText(WeeklyString)
        End If
        If Trim(MonthlyString) <> "" Then
            monthly = SqlText(MonthlyString)
        End If

        'Add Promotion Price Group
        If PriceGroupID = 0 Then
            ' PriceGroupID is not in the column list, so the new row's ID comes from the table
            ' definition. InputBy and InsertDate are written only here; the UPDATE branch leaves
            ' them unchanged.
            SQL = "INSERT INTO PromotionPriceGroup (PromotionGroupID,PromotionPriceName,PriceFromDate,PriceToDate,PriceFromTime,PriceToTime,PercentDiscount,DiscountAmount,WeeklyString,MonthlyString,PriceType,Activated,InputBy,UpdateBy,AllowOtherPromo,AllowOtherPromoSameLV,GolfPromo,InsertDate,UpdateDate) values (" & PromotionGroupID.ToString & "," & SqlText(PromotionPriceName) & "," & PriceFromDate & "," & PriceToDate & "," & PriceFromTime & "," & PriceToTime & "," & PercentDiscount & "," & DiscountAmount & "," & weekly & "," & monthly & "," & PriceType.ToString & "," & Activated.ToString & "," & InputBy.ToString & "," & UpdateBy.ToString & "," & AllowOtherPromo.ToString & "," & AllowOtherPromoSameLV.ToString & "," & GolfPromo.ToString & "," & InsertDate & "," & UpdateDate & ")"
        Else
            SQL = "UPDATE PromotionPriceGroup SET PromotionPriceName=" & SqlText(PromotionPriceName) & ",PriceFromDate=" & PriceFromDate & ",PriceToDate=" & PriceToDate & _
                ",PriceFromTime=" & PriceFromTime & ",PriceToTime=" & PriceToTime & _
                ",WeeklyString=" & weekly & ",MonthlyString=" & monthly & ",PriceType=" & PriceType.ToString & ",Activated=" & Activated.ToString & _
                ",UpdateBy=" & UpdateBy.ToString & ",UpdateDate=" & UpdateDate & ",AllowOtherPromo=" & AllowOtherPromo.ToString & _
                ",AllowOtherPromoSameLV=" & AllowOtherPromoSameLV.ToString & ",GolfPromo=" & GolfPromo.ToString & ",PromotionGroupID=" & PromotionGroupID.ToString & " WHERE PriceGroupID=" & PriceGroupID.ToString
        End If

        Try
            objDB.sqlExecute(SQL, objCnn)
            Return "Success"
        Catch ex As Exception
            ' The exception is discarded and the SQL text is returned in its place, so the caller
            ' sees the statement rather than the error message.
            Return SQL
        End Try

    End Function

    'Overload with CalculateVATWhenFreeBill
    Public Function AddUpdatePromo(ByVal PromotionGroupID As Integer, ByVal PriceGroupID As Integer, ByVal PromotionPriceName As String, ByVal PriceFromDate As String, ByVal PriceToDate As String, ByVal PriceFromTime As String, ByVal PriceToTime As String, _
   ByVal PercentDiscount As String, ByVal DiscountAmount As String, ByVal WeeklyString As String, ByVal MonthlyString As String, _
   ByVal PriceType As Integer, ByVal Activated As Integer, ByVal InputBy As Integer, ByVal UpdateBy As Integer, _
   ByVal InsertDate As String, ByVal UpdateDate As String, ByVal AllowOtherPromo As Integer, ByVal AmountType As Integer, ByVal ProductAmount As String, ByVal GolfPromo As Integer, ByVal AllowOtherPromoSameLV As Integer, ByVal CalculateVATWhenFreeBill As Integer, ByVal objCnn As MySqlConnection) As String


        ' This matches the other overload step for step, except that CalculateVATWhenFreeBill is
        ' written by both the INSERT and the UPDATE. A column change to one overload's statements
        ' usually has to be repeated in the other.
        Dim SQL As String
        Dim weekly As String = "NULL"
        Dim monthly As String = "NULL"

        If Trim(WeeklyString) <> "" Then
            weekly = SqlText(WeeklyString)
        End If
        If Trim(MonthlyString) <> "" Then
            monthly = SqlText(MonthlyString)
        End If

        'Add Promotion Price Group
        If PriceGroupID = 0 Then
            SQL = "INSERT INTO PromotionPriceGroup (PromotionGroupID,PromotionPriceName,PriceFromDate,PriceToDate,PriceFromTime,PriceToTime,PercentDiscount,DiscountAmount,WeeklyString,MonthlyString,PriceType,Activated,InputBy,UpdateBy,AllowOtherPromo,AllowOtherPromoSameLV,GolfPromo,CalculateVATWhenFreeBill,InsertDate,UpdateDate) values (" & PromotionGroupID.ToString & "," & SqlText(PromotionPriceName) & "," & PriceFromDate & "," & PriceToDate & "," & PriceFromTime & "," & PriceToTime & "," & PercentDiscount & "," & DiscountAmount & "," & weekly & "," & monthly & "," & PriceType.ToString & "," & Activated.ToString & "," & InputBy.ToString & "," & UpdateBy.ToString & "," & AllowOtherPromo.ToString & "," & AllowOtherPromoSameLV.ToString & "," & GolfPromo.ToString & "," & CalculateVATWhenFreeBill.ToString & "," & InsertDate & "," & UpdateDate & ")"
        Else
            SQL = "UPDATE PromotionPriceGroup SET PromotionPriceName=" & SqlText(PromotionPriceName) & ",PriceFromDate=" & PriceFromDate & ",PriceToDate=" & PriceToDate & _
                ",PriceFromTime=" & PriceFromTime & ",PriceToTime=" & PriceToTime & _
                ",WeeklyString=" & weekly & ",MonthlyString=" & monthly & ",PriceType=" & PriceType.ToString & ",Activated=" & Activated.ToString & _
                ",UpdateBy=" & UpdateBy.ToString & ",UpdateDate=" & UpdateDate & ",AllowOtherPromo=" & AllowOtherPromo.ToString & _
                ",AllowOtherPromoSameLV=" & AllowOtherPromoSameLV.ToString & ",GolfPromo=" & GolfPromo.ToString & ",PromotionGroupID=" & PromotionGroupID.ToString & ",CalculateVATWhenFreeBill=" & CalculateVATWhenFreeBill.ToString & " WHERE PriceGroupID=" & PriceGroupID.ToString
        End If

        Try
            objDB.sqlExecute(SQL, objCnn)
            Return "Success"
        Catch ex As Exception
            Return SQL
        End Try

    End Function

    ''' <summary>
    ''' Soft-deletes the group by setting Deleted=1 and Activated=0, which hides it from
    ''' GetPromotionInfo. It then hard-deletes the group's rows from four child tables. All five
    ''' statements share one Serializable transaction, so either all of them take effect or none do.
    ''' On error the full exception text is returned.
    ''' </summary>
    Public Function DelPromo(ByVal PriceGroupID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL As String = "UPDATE PromotionPriceGroup SET Deleted=1,Activated=0 WHERE PriceGroupID=" & PriceGroupID.ToString
        Dim SQL1 As String = "DELETE FROM PromotionDiscount WHERE PriceGroupID=" & PriceGroupID.ToString
        Dim SQL2 As String = "DELETE FROM PromotionLink WHERE PriceGroupID=" & PriceGroupID.ToString
        Dim SQL3 As String = "DELETE FROM PromotionBonusProduct WHERE PriceGroupID=" & PriceGroupID.ToString
        Dim SQL4 As String = "DELETE FROM PromotionProducts WHERE PriceGroupID=" & PriceGroupID.ToString

        Dim mytransact As MySqlTransaction
        ' BeginTransaction sits outside the Try, so it needs an open connection with no
        ' transaction already pending on it; if it fails, the exception reaches the caller.
        mytransact = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(SQL, objCnn, mytransact)
            objDB.sqlExecute(SQL1, objCnn, mytransact)
            objDB.sqlExecute(SQL2, objCnn, mytransact)
            objDB.sqlExecute(SQL3, objCnn, mytransact)
            objDB.sqlExecute(SQL4, objCnn, mytransact)
            mytransact.Commit()
        Catch ex As Exception
            ' After the rollback the group keeps its Deleted and Activated values and all its
            ' child rows.
            mytransact.Rollback()
            Return ex.ToString
        End Try

        Return "Success"

    End Function

    ''' <summary>
    ''' Writes Activation as given, with no range check, and returns either the exception text or
    ''' "Success".
    ''' </summary>
    Public Function ActivatePromo(ByVal PriceGroupID As Integer, ByVal Activation As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL As String = "UPDATE PromotionPriceGroup SET Activated=" & Activation.ToString & " WHERE PriceGroupID=" & PriceGroupID.ToString
        Try
            objDB.sqlExecute(SQL, objCnn)
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "Success"

    End Function

    '*********************************************************************************************
    '************************ Cashvoucher Promotion Managment*********************************

    Public Function GetCVPromoInfo(ByVal Type As Integer, ByVal VoucherTypeID As Integer, ByVal Used As Integer, ByVal objCnn As MySqlConnection) As DataTable

        ' Returns one summary row per voucher type with a count of its vouchers and the sum of
        ' their Used values. With Used stored as 0 or 1, TotalUsed is the number of used vouchers.
        ' The left outer join keeps types that have no vouchers, giving totalAmount 0 and
        ' TotalUsed NULL, unless a Used filter is added; that compare fails on the NULL Used of
        ' such a type. Used=0, for example, counts only unused vouchers.
        Dim strCondition As String = ""
        Dim OrderBy As String = " a.VoucherTypeID"

        If IsNumeric(VoucherTypeID) And VoucherTypeID >= 0 Then
            strCondition += " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        End If

        If IsNumeric(Used) And Used >= 0 Then
            strCondition += " AND Used=" & Used.ToString
        End If

        ' Only Type 4 or 5 is matched against TypeID. Any other value adds " AND 0=1", which
        ' returns an empty table that still has the full set of columns.
        If Type = 4 Or Type = 5 Then
            strCondition += " AND TypeID=" & Type.ToString
        Else
            strCondition += " AND 0=1"
        End If

        Dim SelectCommand As String = "select count(VoucherID) AS totalAmount, sum(Used) AS TotalUsed, a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate, ReuseCoupon from VoucherDetail a left outer join Vouchers b on (a.VoucherTypeID = b.VoucherTypeID) where a.Deleted=0 " & strCondition & " group by a.VoucherTypeID, VoucherTypeName, VoucherHeader, Activated, SoldVoucher, ExpireDate, ReuseCoupon ORDER BY " & OrderBy
        Return objDB.List(SelectCommand, objCnn)

    End Function

    ''' <summary>
    ''' Returns whole VoucherDetail rows that are not deleted. Type 1 keeps rows with
    ''' DiscountPercent=0, Type 0 keeps rows with Price=0, and any other Type adds no such filter. A
    ''' blank VoucherHeader is ignored; any other header is escaped through SqlText before matching.
    ''' </summary>
    Public Function GetCVPromo(ByVal Type As Integer, ByVal VoucherTypeID As Integer, ByVal VoucherHeader As String, ByVal objCnn As MySqlConnection) As DataTable

        Dim strCondition As String = ""
        If IsNumeric(VoucherTypeID) And VoucherTypeID >= 0 Then
            strCondition += " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        End If

        If Trim(VoucherHeader) <> "" Then
            strCondition += " AND a.VoucherHeader=" & SqlText(VoucherHeader)
        End If
        If Type = 1 Then
            strCondition += " AND DiscountPercent=0"
        ElseIf Type = 0 Then
            strCondition += " AND Price=0"
        End If
        Dim SelectCommand As String = "select *  from VoucherDetail a where a.Deleted=0 " & strCondition
        Return objDB.List(SelectCommand, objCnn)

    End Function

    'Used parameter is also part of the condition
    Public Function GetCVPromoDetails(ByVal Type As Integer, ByVal VoucherTypeID As Integer, ByVal VoucherHeader As String, ByVal VoucherID As Integer, ByVal Used As Integer, ByVal objCnn As MySqlConnection) As DataTable

        ' Returns one row per voucher. VoucherTypeID and VoucherID filter when they are >= 0, but
        ' Used filters only when it is > 0, so Used=0 returns used and unused vouchers alike.
        Dim strCondition As String = ""
        If IsNumeric(VoucherTypeID) And VoucherTypeID >= 0 Then
            strCondition += " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        End If
        If IsNumeric(VoucherID) And VoucherID >= 0 Then
            strCondition += " AND b.VoucherID=" & VoucherID.ToString
        End If
        If IsNumeric(Used) And Used > 0 Then
            strCondition += " AND b.Used=" & Used.ToString
        End If
        If Trim(VoucherHeader) <> "" Then
            strCondition += " AND a.VoucherHeader=" & SqlText(VoucherHeader)
        End If
        If Type = 1 Then
            strCondition += " AND DiscountPercent=0"
        ElseIf Type = 0 Then
            strCondition += " AND Price=0"
        End If
        Dim dt As DataTable
        ' The inner join leaves out types that have no vouchers. The constant 0 AS NumUse gives
        ' this result the same columns as the reuse-coupon query below.
        Dim SelectCommand As String = "SELECT a.ReuseCoupon,a.VoucherTypeName,a.VoucherHeader,a.SoldVoucher,a.ExpireDate,b.VoucherID,b.Used,0 As NumUse " & _
                                      " FROM VoucherDetail a, Vouchers b WHERE a.VoucherTypeID=b.VoucherTypeID AND a.Deleted=0 " & strCondition & " ORDER BY a.VoucherTypeID,b.VoucherID"
        dt = objDB.List(SelectCommand, objCnn)
        'If a.reuse coupon=1, count pay by voucher where voucher id and voucher type id exists
        If dt.Rows.Count = 1 Then
            If dt.Rows(0)("ReuseCoupon") = 1 Then
                ' Voucher_Temp is an ordinary table, not a TEMPORARY one, so any session can see
                ' it. Each call drops and rebuilds it, and nothing removes it afterwards.
                objDB.sqlExecute("DROP TABLE IF EXISTS Voucher_Temp", objCnn)
                objDB.sqlExecute("create table Voucher_Temp (VoucherID INT NOT NULL, VoucherTypeID INT NOT NULL, NumUse INT NOT NULL DEFAULT '0')", objCnn)
                'Count pay by voucher and pass to temp table
                objDB.sqlExecute("insert into Voucher_Temp SELECT VoucherID,VoucherTypeID,count(*) As NumUse FROM PayByVoucher" & If(VoucherTypeID >= 0, " WHERE VoucherTypeID=" & VoucherTypeID.ToString, "") & " GROUP BY VoucherID,VoucherTypeID", objCnn)
                'Get All data for form
                Dim SelectCommand2 As String = "SELECT a.ReuseCoupon,a.VoucherTypeName,a.VoucherHeader,a.SoldVoucher,a.ExpireDate,b.VoucherID,b.Used,c.NumUse " & _
                                              " FROM VoucherDetail a LEFT OUTER JOIN Vouchers b ON a.VoucherTypeID=b.VoucherTypeID LEFT OUTER JOIN Voucher_Temp c ON b.VoucherID=c.VoucherID AND b.VoucherTypeID=c.VoucherTypeID WHERE a.Deleted=0 " & strCondition & " ORDER BY a.VoucherTypeID,b.VoucherID"
                ' The outer joins give a voucher with no payments a NumUse of NULL rather than 0.
                ' The same strCondition filters apply, so the rows match the first query's
                ' selection.
                Return objDB.List(SelectCommand2, objCnn)
            Else
                Return dt
            End If
        Else
            Return dt
        End If

    End Function

    ''' <summary>
    ''' Type 1 sets Activated on the VoucherDetail row for the type. Type 2 soft-deletes that row
    ''' and marks every voucher of the type Used=1, both inside one transaction. Any other Type
    ''' changes nothing and still returns "Success".
    ''' </summary>
    Public Function ModifyCV(ByVal Type As Integer, ByVal VoucherTypeID As Integer, ByVal Activation As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL2 As String = ""
        Dim SQL As String

        If Type = 1 Then 'Activate the Individual Voucher
            SQL = "UPDATE VoucherDetail SET Activated=" & Activation.ToString & " WHERE VoucherTypeID=" & VoucherTypeID.ToString
        ElseIf Type = 2 Then 'Delete VoucherDetails and Vouchers with VoucherTypeID
            SQL = "UPDATE VoucherDetail SET Deleted=1 WHERE VoucherTypeID=" & VoucherTypeID.ToString
            SQL2 = "UPDATE Vouchers SET Used=1 WHERE VoucherTypeID=" & VoucherTypeID.ToString
        Else 'dummy
            ' Running a harmless statement lets every Type take the same transaction path.
            SQL = "SELECT 0"
        End If

        'Deleting and activating should be done one by one. So using the transaction.
        Dim mytransact As MySqlTransaction
        mytransact = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(SQL, objCnn, mytransact)
            If Trim(SQL2) <> "" Then
                objDB.sqlExecute(SQL2, objCnn, mytransact)
            End If
            mytransact.Commit()
        Catch ex As Exception
            mytransact.Rollback()
            Return ex.ToString
        End Try

        Return "Success"

    End Function

    ''' <summary>
    ''' Hard-deletes the listed vouchers of one type, with no transaction. The list goes through
    ''' ToIDList before it is placed inside IN (...). A blank list or a VoucherTypeID of 0 or below
    ''' runs SELECT 0 instead and still returns "Success".
    ''' </summary>
    Public Function ModifyVouchers(ByVal VoucherTypeID As Integer, ByVal IDList As String, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Try
            If Not Trim(IDList) = "" And VoucherTypeID > 0 Then
                SQL = "DELETE FROM Vouchers WHERE VoucherTypeID=" & VoucherTypeID.ToString & " AND VoucherID IN (" & ToIDList(IDList) & ")"
            Else 'dummy
                SQL = "SELECT 0"
            End If
            objDB.sqlExecute(SQL, objCnn)
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "Success"

    End Function

    '------------insert and update Cash Voucher Promo  Details --------------------
    Public Function AddUpdateCVPromo(ByVal Type As Integer, ByVal VoucherTypeID As Integer, ByVal VoucherTypeName As String, ByVal VoucherHeader As String, ByVal SoldVoucher As Integer, ByVal ExpireDate As String, ByVal InputBy As Integer, ByVal UpdateBy As Integer, ByVal InsertDate As String, ByVal UpdateDate As String, ByVal Activated As Integer, ByVal Deleted As Integer, ByVal NumOfVoucher As Integer, ByVal ReuseCoupon As Integer, ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As String
        ' VoucherTypeID 0 creates a new type whose ID is MAX+1, or 1 on an empty table, where MAX
        ' is NULL and so IsNumeric is false. VoucherTypeID > 0 with Type 0 updates that type's
        ' detail row. Any other combination writes no detail row and only adds vouchers to the
        ' type given.
        Dim SQL As String = ""
        Dim SQL1 As String
        Dim i As Integer
        Dim VoucherID As Integer
        Dim NewVoucherTypeID As Integer = 0
        Dim dt, dt2 As DataTable
        Dim CurVoucherID As Integer

        'Inserting VoucherDetail data
        If VoucherTypeID = 0 Then 'New Voucher

            'Get new VoucherTypeID first and pass to Vouchers
            dt = objDB.List("SELECT MAX(VoucherTypeID) As MaxID FROM VoucherDetail", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                NewVoucherTypeID = dt.Rows(0)("MaxID") + 1
            Else
                NewVoucherTypeID = 1
            End If

            SQL = "INSERT INTO VoucherDetail (VoucherTypeID,VoucherTypeName,VoucherHeader,SoldVoucher,ExpireDate,InputBy,UpdateBy,Activated,ReuseCoupon,TypeID,InsertDate,UpdateDate) values (" & NewVoucherTypeID.ToString & "," & SqlText(VoucherTypeName) & "," & SqlText(VoucherHeader) & "," & SoldVoucher.ToString & "," & ExpireDate & "," & InputBy.ToString & "," & UpdateBy.ToString & "," & Activated.ToString & "," & ReuseCoupon.ToString & "," & TypeID.ToString & "," & InsertDate & "," & UpdateDate & ")"

        ElseIf VoucherTypeID > 0 And Type = 0 Then 'Modify Existing Cash Voucher with Type=0
            SQL = "UPDATE VoucherDetail SET VoucherTypeName=" & SqlText(VoucherTypeName) & ",ExpireDate=" & ExpireDate & ",VoucherHeader=" & SqlText(VoucherHeader) & ",Activated=" & Activated.ToString & ",UpdateBy=" & UpdateBy.ToString & ",UpdateDate=" & UpdateDate & ",SoldVoucher=" & SoldVoucher.ToString & ",ReuseCoupon=" & ReuseCoupon.ToString & _
                 " WHERE VoucherTypeID=" & VoucherTypeID.ToString

        Else 'Type=1
            ' In the update branch NewVoucherTypeID stays 0, so NumOfVoucher is ignored there and
            ' no vouchers are added. A negative VoucherTypeID gives a negative value here, which
            ' also adds nothing.
            NewVoucherTypeID = VoucherTypeID
        End If

        'Get the first VoucherID for the new vouchers
        VoucherID = 1 'Initialization
        ' New voucher IDs continue after the type's current highest ID. If type 3 holds vouchers
        ' up to 10 and NumOfVoucher is 5, IDs 11 to 15 are inserted. A type with no vouchers
        ' starts at 1. Both MAX reads run before the transaction begins.
        If NumOfVoucher > 0 And NewVoucherTypeID > 0 Then
            dt2 = objDB.List("SELECT MAX(VoucherID) As MaxID FROM Vouchers WHERE VoucherTypeID=" & NewVoucherTypeID.ToString, objCnn)
            If IsNumeric(dt2.Rows(0)("MaxID")) Then
                VoucherID = dt2.Rows(0)("MaxID") + 1
            End If
        End If

        'AddUpdateCVPromo runs in the transaction basis. Either both tables should be updated or not at all.
        Dim mytransact As MySqlTransaction
        mytransact = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' When only vouchers are being added, SQL is still empty and no detail statement runs.
            If Trim(SQL) <> "" Then
                objDB.sqlExecute(SQL, objCnn, mytransact)
            End If
            If NumOfVoucher > 0 And NewVoucherTypeID > 0 Then
                For i = 0 To NumOfVoucher - 1
                    CurVoucherID = VoucherID + i
                    SQL1 = "INSERT INTO Vouchers (VoucherID,VoucherTypeID,Used) values (" & CurVoucherID.ToString & "," & NewVoucherTypeID.ToString & ",0)"
                    objDB.sqlExecute(SQL1, objCnn, mytransact)
                Next i
            End If
            mytransact.Commit()
            Return "Success"
        Catch ex As Exception
            mytransact.Rollback()
            ' The returned text is the VoucherDetail statement even when a Vouchers insert caused
            ' the failure. It is an empty string when only vouchers were being added.
            Return SQL
        End Try

    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string, escapes the value with MySqlHelper.EscapeString and
    ''' wraps it in single quotes, so it's becomes 'it\'s'. Callers append the result directly as a
    ''' SQL string literal.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        If Value Is Nothing Then
            Value = ""
        End If
        Return "'" & MySqlHelper.EscapeString(Value) & "'"
    End Function

End Class
