Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Drawing.Imaging
Imports System.Math
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.CUtil
Imports CostingClass.CStock
Imports CostingClass.CProcess
Imports POSMySQL.POSControl

Imports System.Web
Imports System.Web.UI.WebControls.Menu
Imports System.Web.HttpContext

Imports pRoMiSeLicenseLib.CCommonLib
Imports pRoMiSeLicenseLib.CCommon

Imports DynamicProperty

Imports BackOfficeClass.CConfiguration
Imports BackOfficeClass.CCurrency
Imports BackOfficeClass.CCompany

Partial Public Class CPromotions
    Public Function PromotionType(ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim BindTypeID As String = ""
        If TypeID > 0 Then
            BindTypeID = " AND TypeID=" & TypeID.ToString
        End If
        Dim StrSQL As String = "SELECT * FROM PromotionDiscountType WHERE 0=0 " & BindTypeID & " Order By TypeID"
        PromotionType = New DataTable
        PromotionType = objDB.List(StrSQL, objCnn)
    End Function

    Public Function PromotionData(ByVal PriceGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim BindPriceGroupID As String = ""
        If PriceGroupID > 0 Then
            BindPriceGroupID = " AND PriceGroupID=" & PriceGroupID.ToString
        End If
        Dim StrSQL As String = "SELECT * FROM PromotionPriceGroup WHERE 0=0 " & BindPriceGroupID & " Order By PriceGroupID"
        PromotionData = New DataTable
        PromotionData = objDB.List(StrSQL, objCnn)
    End Function

    ''' <summary>
    ''' Saves the discount settings of one price group. It builds a single UPDATE on
    ''' PromotionPriceGroup from TypeID and the mode flags, plus an optional delete of its
    ''' PromotionBonusProduct rows. It then runs them, clears one detail table and, for most types,
    ''' rebuilds PromotionLink, all in one transaction. It returns True only after a commit, and
    ''' False when PriceGroupID &lt;= 0, no SET clause was built, a number failed to parse or any
    ''' statement failed. The group and unit parameters are late-bound Objects read through Items,
    ''' Selected, Value and SelectedItem.Value.
    ''' </summary>
    Public Function PromoPriceUpdate(ByVal PriceGroupID As Integer, ByVal TypeID As Integer, _
                                     ByVal SelPercent As Boolean, ByVal SelAmount As Boolean, ByVal SelRedeem As Boolean, _
                                     ByVal SelEach As Boolean, ByVal PercentDiscount As String, _
                                     ByVal DiscountAmount As String, ByVal OverPrice As String, _
                                     ByVal CouponGroup As Object, ByVal VoucherGroup As Object, _
                                     ByVal PercentDiscount_C As String, ByVal DiscountAmount_V As String, _
                                     ByVal MemberGroup As Object, ByVal StaffGroup As Object, _
                                     ByVal RadioPage9_1 As Boolean, ByVal RadioPage9_2 As Boolean, _
                                     ByVal RadioPage9_3 As Boolean, ByVal RadioPage9_4 As Boolean, _
                                     ByVal RadioPage9_1_1 As Boolean, ByVal RadioPage9_1_2 As Boolean, _
                                     ByVal RadioPage9_2_1 As Boolean, ByVal RadioPage9_2_2 As Boolean, _
                                     ByVal EveryN As String, ByVal MorethanN As String, _
                                     ByVal EveryB As String, ByVal MorethanB As String, ByVal Page9Discount As String,
                                     ByVal PercentUnit As Object, ByVal NAmount As String, ByVal NDiscount As String, _
                                     ByVal PercentUnitN As Object, ByVal objCnn As MySqlConnection) As Boolean
        Dim ActionSQL As String = ""
        ' Universal stays True for every TypeID except 2, and decides whether the PromotionLink
        ' rows of the group are rebuilt after the update.
        Dim Universal As Boolean = True
        Dim ReturnSuccess As Boolean
        Dim AmountType As String
        Dim DeleteSQL As String = ""
        Dim RedeemType As Integer
        Dim i As Integer

        ' With PriceGroupID <= 0 nothing is built, ActionSQL stays empty and the function returns
        ' False further down without opening a transaction.
        If PriceGroupID > 0 Then
            Try
                ' TypeIDs 1, 3 and 4 share one layout, 2 and 5 have their own, and any other
                ' TypeID leaves ActionSQL empty, so the call returns False.
                Select Case TypeID
                    Case 1, 3, 4
                        Dim EventType As String
                        ' The flags are tested in the order percent, amount, each, redeem, and the
                        ' first one set wins. Each branch zeroes the other discount column so only
                        ' one kind of discount is stored.
                        If SelPercent Then
                            EventType = " TypeID=" & TypeID.ToString & _
                                        ",AmountType=0,ProductAmount=0,PriceAmount=0," & _
                                        "OverPrice=" & SqlNumber(OverPrice)
                            EventType &= ",DiscountAmount=0,PercentDiscount=" & SqlNumber(PercentDiscount)
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelAmount Then
                            EventType = " TypeID=" & TypeID.ToString & _
                                        ",AmountType=0,ProductAmount=0,PriceAmount=0," & _
                                        "OverPrice=" & SqlNumber(OverPrice)
                            EventType &= ",PercentDiscount=0,DiscountAmount=" & SqlNumber(DiscountAmount)
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelEach Then
                            ' AmountType 100 marks the each mode in the stored row. SelEach itself
                            ' later chooses promotiondiscount instead of promotionproducts as the
                            ' table to clear.
                            EventType = " TypeID=" & TypeID.ToString & _
                                        ",AmountType=100,ProductAmount=0,PriceAmount=0," & _
                                        "OverPrice=" & SqlNumber(OverPrice)
                            EventType &= ",PercentDiscount=0,DiscountAmount=0"
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelRedeem Then
                            ' In redeem mode OverPrice is forced to 0 and AmountType is the code
                            ' from PromotionAmountType; for example RadioPage9_3 with
                            ' RadioPage9_1_1 and RadioPage9_2_2 stores 11.
                            RedeemType = PromotionAmountType(RadioPage9_1, RadioPage9_2, RadioPage9_3, RadioPage9_4, _
                                                             RadioPage9_1_1, RadioPage9_1_2, _
                                                             RadioPage9_2_1, RadioPage9_2_2)
                            EventType = " TypeID=" & TypeID.ToString & _
                                        ",OverPrice=0,AmountType=" & RedeemType.ToString

                            ' Radios 1 and 2 put EveryN or MorethanN into ProductAmount and zero
                            ' PriceAmount, while radios 3 and 4 put EveryB or MorethanB into
                            ' PriceAmount. With none of the four set, neither column appears in
                            ' the SET clause and the stored values are kept.
                            If RadioPage9_1 Or RadioPage9_2 Then
                                Dim PromoAmt As String
                                If RadioPage9_1 Then
                                    PromoAmt = EveryN
                                Else
                                    PromoAmt = MorethanN
                                End If
                                EventType &= ",PriceAmount=0,ProductAmount=" & SqlNumber(PromoAmt)
                            ElseIf RadioPage9_3 Or RadioPage9_4 Then
                                Dim PromoAmt As String
                                If RadioPage9_3 Then
                                    PromoAmt = EveryB
                                Else
                                    PromoAmt = MorethanB
                                End If
                                EventType &= ",ProductAmount=0,PriceAmount=" & SqlNumber(PromoAmt)
                            End If

                            ' RadioPage9_2_1 stores a direct discount, zeroes the three bonus
                            ' columns and removes the bonus product rows. RadioPage9_2_2 stores
                            ' the bonus amount and bonus discount, leaves DeleteSQL empty and so
                            ' keeps those rows.
                            If RadioPage9_2_1 Then
                                EventType &= ",BonusProductAmount=0,BonusProductDiscountAmount=0,BonusProductDiscountPercent=0"
                                ' A selected unit value of 1 sends Page9Discount to
                                ' PercentDiscount, and any other value sends the same number to
                                ' DiscountAmount; NDiscount follows the same rule below.
                                If PercentUnit.SelectedItem.Value = 1 Then
                                    EventType &= ",DiscountAmount=0,PercentDiscount=" & SqlNumber(Page9Discount)
                                Else
                                    EventType &= ",PercentDiscount=0,DiscountAmount=" & SqlNumber(Page9Discount)
                                End If
                                DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                            ElseIf RadioPage9_2_2 Then
                                EventType &= ",DiscountAmount=0,PercentDiscount=0,BonusProductAmount=" & SqlNumber(NAmount)
                                If PercentUnitN.SelectedItem.Value = 1 Then
                                    EventType &= ",BonusProductDiscountAmount=0,BonusProductDiscountPercent=" & SqlNumber(NDiscount)
                                Else
                                    EventType &= ",BonusProductDiscountPercent=0,BonusProductDiscountAmount=" & SqlNumber(NDiscount)
                                End If
                            End If
                        Else
                            ' No mode flag set gives an empty clause, so ActionSQL stays empty and
                            ' the database is not touched.
                            EventType = ""
                        End If
                        If EventType <> "" Then
                            ActionSQL = "update PromotionPriceGroup SET " & EventType & " WHERE PriceGroupID=" & PriceGroupID.ToString
                        Else
                            ActionSQL = ""
                        End If
                    ' Type 2 never rebuilds PromotionLink. Its AmountType prefix is 100 when
                    ' SelEach is set and 0 otherwise, and is written before the mode is examined.
                    Case 2
                        Universal = False
                        Dim RadStatus As String
                        If SelEach Then
                            RadStatus = "100"
                        Else
                            RadStatus = "0"
                        End If
                        Dim EventType As String = " TypeID=2,AmountType=" & RadStatus & _
                                    ",ProductAmount=0,PriceAmount=0," & _
                                    "OverPrice=" & SqlNumber(OverPrice)
                        If SelPercent Then
                            EventType &= ",DiscountAmount=0,PercentDiscount=" & SqlNumber(PercentDiscount)
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelAmount Then
                            EventType &= ",PercentDiscount=0,DiscountAmount=" & SqlNumber(DiscountAmount)
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelEach Then
                            EventType &= ",PercentDiscount=0,DiscountAmount=0"
                            DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                        ElseIf SelRedeem Then
                            RedeemType = PromotionAmountType(RadioPage9_1, RadioPage9_2, RadioPage9_3, RadioPage9_4, _
                                                             RadioPage9_1_1, RadioPage9_1_2, _
                                                             RadioPage9_2_1, RadioPage9_2_2)
                            EventType = " TypeID=" & TypeID.ToString & _
                                        ",OverPrice=0,AmountType=" & RedeemType.ToString

                            If RadioPage9_1 Or RadioPage9_2 Then
                                Dim PromoAmt As String
                                If RadioPage9_1 Then
                                    PromoAmt = EveryN
                                Else
                                    PromoAmt = MorethanN
                                End If
                                EventType &= ",PriceAmount=0,ProductAmount=" & SqlNumber(PromoAmt)
                            ElseIf RadioPage9_3 Or RadioPage9_4 Then
                                Dim PromoAmt As String
                                If RadioPage9_3 Then
                                    PromoAmt = EveryB
                                Else
                                    PromoAmt = MorethanB
                                End If
                                EventType &= ",ProductAmount=0,PriceAmount=" & SqlNumber(PromoAmt)
                            End If
                            If RadioPage9_2_1 Then
                                EventType &= ",BonusProductAmount=0,BonusProductDiscountAmount=0,BonusProductDiscountPercent=0"
                                If PercentUnit.SelectedItem.Value = 1 Then
                                    EventType &= ",DiscountAmount=0,PercentDiscount=" & SqlNumber(Page9Discount)
                                Else
                                    EventType &= ",PercentDiscount=0,DiscountAmount=" & SqlNumber(Page9Discount)
                                End If
                                DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                            ElseIf RadioPage9_2_2 Then
                                EventType &= ",DiscountAmount=0,PercentDiscount=0,BonusProductAmount=" & SqlNumber(NAmount)
                                If PercentUnitN.SelectedItem.Value = 1 Then
                                    EventType &= ",BonusProductDiscountAmount=0,BonusProductDiscountPercent=" & SqlNumber(NDiscount)
                                Else
                                    EventType &= ",BonusProductDiscountPercent=0,BonusProductDiscountAmount=" & SqlNumber(NDiscount)
                                End If
                            End If
                        Else
                            EventType = ""
                        End If
                        If EventType <> "" Then
                            ActionSQL = "update PromotionPriceGroup SET " & EventType & " WHERE PriceGroupID=" & PriceGroupID.ToString
                        Else
                            ActionSQL = ""
                        End If
                    ' Type 5 looks only at SelEach. SelPercent, SelAmount and SelRedeem play no
                    ' part here, and the bonus product rows are always deleted.
                    Case 5
                        Dim EventType As String
                        If SelEach Then
                            AmountType = "100"
                        Else
                            AmountType = "0"
                        End If
                        EventType = " TypeID=" & TypeID.ToString & _
                                ",AmountType=" & AmountType & _
                                ",ProductAmount=0,PriceAmount=0," & _
                                "OverPrice=" & SqlNumber(OverPrice)

                        ' With TypeID fixed at 5 in this case, the non-each path writes
                        ' DiscountAmount_V into DiscountAmount and zeroes PercentDiscount, and the
                        ' each path zeroes both.
                        If SelEach Then
                            EventType &= ",DiscountAmount=0,PercentDiscount=0"
                        Else
                            If TypeID = 4 Then
                                EventType &= ",DiscountAmount=0,PercentDiscount=" & SqlNumber(PercentDiscount)
                            ElseIf TypeID = 5 Then
                                EventType &= ",PercentDiscount=0,DiscountAmount=" & SqlNumber(DiscountAmount_V)
                            End If
                        End If
                        If EventType <> "" Then
                            ActionSQL = "update PromotionPriceGroup SET " & EventType & " WHERE PriceGroupID=" & PriceGroupID.ToString
                        Else
                            ActionSQL = ""
                        End If
                        DeleteSQL = "delete from PromotionBonusProduct where PriceGroupID=" & PriceGroupID.ToString
                End Select
            Catch ex As FormatException
                Return False
            End Try
        End If

        ' BeginTransaction is outside the Try, so a failure to start the transaction reaches the
        ' caller instead of returning False. Inside, the update runs first, then the bonus delete,
        ' the detail clear and the links, and any exception rolls all of them back together.
        If ActionSQL <> "" Then
            Dim objTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try
                objDB.sqlExecute(ActionSQL, objCnn, objTrans)
                If DeleteSQL <> "" Then
                    objDB.sqlExecute(DeleteSQL, objCnn, objTrans)
                End If

                ' The each mode clears the group's promotiondiscount rows, and every other mode
                ' clears its promotionproducts rows. Either way the caller must write the matching
                ' detail rows afresh.
                If SelEach Then
                    objDB.sqlExecute("delete from promotiondiscount where PriceGroupID=" & PriceGroupID.ToString, objCnn, objTrans)
                Else
                    objDB.sqlExecute("delete from promotionproducts where PriceGroupID=" & PriceGroupID.ToString, objCnn, objTrans)
                End If

                ' The old links are deleted and recreated from the selected items of the list
                ' matching TypeID: 1 uses MemberGroup, 3 StaffGroup, 4 CouponGroup and 5
                ' VoucherGroup. An item Value that is not numeric makes SqlNumber throw inside the
                ' transaction, which the general Catch rolls back before returning False.
                If Universal Then
                    objDB.sqlExecute("delete from PromotionLink where PriceGroupID=" & PriceGroupID.ToString, objCnn, objTrans)
                    Select Case TypeID
                        Case 1
                            For i = 0 To MemberGroup.Items.Count - 1
                                If MemberGroup.Items(i).Selected = True Then
                                    objDB.sqlExecute("insert into PromotionLink (PriceGroupID,LinkID) values (" + PriceGroupID.ToString + "," + SqlNumber(MemberGroup.Items(i).Value) + ")", objCnn, objTrans)
                                End If
                            Next
                        Case 3
                            For i = 0 To StaffGroup.Items.Count - 1
                                If StaffGroup.Items(i).Selected = True Then
                                    objDB.sqlExecute("insert into PromotionLink (PriceGroupID,LinkID) values (" + PriceGroupID.ToString + "," + SqlNumber(StaffGroup.Items(i).Value) + ")", objCnn, objTrans)
                                End If
                            Next
                        Case 4
                            For i = 0 To CouponGroup.Items.Count - 1
                                If CouponGroup.Items(i).Selected = True Then
                                    objDB.sqlExecute("insert into PromotionLink (PriceGroupID,LinkID) values (" + PriceGroupID.ToString + "," + SqlNumber(CouponGroup.Items(i).Value) + ")", objCnn, objTrans)
                                End If
                            Next
                        Case 5
                            For i = 0 To VoucherGroup.Items.Count - 1
                                If VoucherGroup.Items(i).Selected = True Then
                                    objDB.sqlExecute("insert into PromotionLink (PriceGroupID,LinkID) values (" + PriceGroupID.ToString + "," + SqlNumber(VoucherGroup.Items(i).Value) + ")", objCnn, objTrans)
                                End If
                            Next
                    End Select
                End If
                ' ReturnSuccess becomes True only when the commit has gone through.
                objTrans.Commit()
                ReturnSuccess = True
            Catch ex As Exception
                objTrans.Rollback()
                ReturnSuccess = False
            End Try
        Else
            Return False
        End If
        PromoPriceUpdate = ReturnSuccess
    End Function

    ''' <summary>
    ''' Parses the text with invariant culture and Float styles, which allow surrounding spaces, a
    ''' leading sign, a decimal point and an exponent. It writes the result back as invariant
    ''' decimal text, so only a plain number goes into the SQL: " 12.50 " becomes "12.50" and "1e2"
    ''' becomes "100". Empty text, Nothing, letters or a thousands separator such as "1,000" throw
    ''' FormatException.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal Value As String) As String
        Dim Number As Decimal
        If Not Decimal.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then
            Throw New FormatException("Value is not a number.")
        End If
        Return Number.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Maps three radio choices to a stored code from 1 to 16: the threshold radio (1 to 4, tested
    ''' in that order, first set wins), the sub-choice RadioPage9_1_1 or RadioPage9_1_2, and
    ''' RadioPage9_2_1 or RadioPage9_2_2. A missing sub-choice gives 0, and so does having no
    ''' threshold radio set. For example RadioPage9_2 with RadioPage9_1_2 and RadioPage9_2_1 returns
    ''' 8.
    ''' </summary>
    Public Function PromotionAmountType(ByVal RadioPage9_1 As Boolean, ByVal RadioPage9_2 As Boolean, _
                                        ByVal RadioPage9_3 As Boolean, ByVal RadioPage9_4 As Boolean, _
                                        ByVal RadioPage9_1_1 As Boolean, ByVal RadioPage9_1_2 As Boolean, _
                                        ByVal RadioPage9_2_1 As Boolean, ByVal RadioPage9_2_2 As Boolean) As Integer
        If RadioPage9_1 Then
            If RadioPage9_1_1 Then
                If RadioPage9_2_1 Then
                    Return 1
                ElseIf RadioPage9_2_2 Then
                    Return 3
                Else
                    Return 0
                End If
            ElseIf RadioPage9_1_2 Then
                If RadioPage9_2_1 Then
                    Return 7
                ElseIf RadioPage9_2_2 Then
                    Return 9
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If

        If RadioPage9_2 Then
            If RadioPage9_1_1 Then
                If RadioPage9_2_1 Then
                    Return 2
                ElseIf RadioPage9_2_2 Then
                    Return 4
                Else
                    Return 0
                End If
            ElseIf RadioPage9_1_2 Then
                If RadioPage9_2_1 Then
                    Return 8
                ElseIf RadioPage9_2_2 Then
                    Return 10
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
        ' Radio 3 yields 5, 11, 13 and 15 and radio 4 yields 6, 12, 14 and 16, so the codes are
        ' not a simple formula of the three choices. A new combination needs a value distinct from
        ' all sixteen.
        If RadioPage9_3 Then
            If RadioPage9_1_1 Then
                If RadioPage9_2_1 Then
                    Return 5
                ElseIf RadioPage9_2_2 Then
                    Return 11
                Else
                    Return 0
                End If
            ElseIf RadioPage9_1_2 Then
                If RadioPage9_2_1 Then
                    Return 13
                ElseIf RadioPage9_2_2 Then
                    Return 15
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
        If RadioPage9_4 Then
            If RadioPage9_1_1 Then
                If RadioPage9_2_1 Then
                    Return 6
                ElseIf RadioPage9_2_2 Then
                    Return 12
                Else
                    Return 0
                End If
            ElseIf RadioPage9_1_2 Then
                If RadioPage9_2_1 Then
                    Return 14
                ElseIf RadioPage9_2_2 Then
                    Return 16
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If

        ' Reached only when none of the four threshold radios is set.
        PromotionAmountType = 0
    End Function

    ''' <summary>
    ''' Returns the VoucherDetail rows that are not deleted and are activated, for TypeID 4 or 5
    ''' only, ordered by VoucherTypeName. Any other TypeID appends 0=1, giving an empty table that
    ''' still carries the columns.
    ''' </summary>
    Public Function CVDataPromo(ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim BindTypeID As String = ""
        If TypeID = 4 Then
            BindTypeID = " AND TypeID=4"
        ElseIf TypeID = 5 Then
            BindTypeID = " AND TypeID=5"
        Else
            BindTypeID = " AND 0=1"
        End If
        Dim StrSQL As String = "SELECT * FROM VoucherDetail WHERE Deleted=0 AND Activated=1 " & BindTypeID & " Order By VoucherTypeName"
        CVDataPromo = New DataTable
        CVDataPromo = objDB.List(StrSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the PromotionLink rows of one price group, the same rows PromoPriceUpdate deletes
    ''' and reinserts. A PriceGroupID of 0 or less appends 0=1 and yields no rows instead of every
    ''' link.
    ''' </summary>
    Public Function GetSelGroup(ByVal PriceGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim BindPriceGroupID As String = ""
        If PriceGroupID > 0 Then
            BindPriceGroupID = " AND PriceGroupID=" & PriceGroupID.ToString
        Else
            BindPriceGroupID = " AND 0=1"
        End If
        Dim StrSQL As String = "SELECT * FROM PromotionLink WHERE 0=0 " & BindPriceGroupID
        GetSelGroup = New DataTable
        GetSelGroup = objDB.List(StrSQL, objCnn)
    End Function
    ''' <summary>
    ''' Each filter is added only when its argument is 0 or more, so passing -1 drops that
    ''' condition. IsNumeric is always true for an Integer, so the &gt;= 0 test alone decides. For
    ''' example (-1, 1, any, "") lists all activated commissions ordered by CommissionID. A
    ''' non-blank StringParam is placed as it stands after ORDER BY.
    ''' </summary>
    Public Function GetCommissionInfo(ByVal CommissionID As Integer, ByVal Activated As Integer, ByVal CommType As Integer, _
                                      ByVal StringParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim BindCriteria As String = ""
        Dim ColumnName As String
        If Trim(StringParam) = "" Then
            ColumnName = " CommissionID"
        Else
            ColumnName = " " & StringParam
        End If

        If IsNumeric(CommissionID) And CommissionID >= 0 Then
            BindCriteria &= " AND CommissionID=" & CommissionID.ToString
        End If
        If IsNumeric(Activated) And Activated >= 0 Then
            BindCriteria &= " AND Activated=" & Activated.ToString
        End If
        Dim StrSQL As String = "SELECT * FROM Commission WHERE 0=0" & BindCriteria & " ORDER BY " & ColumnName
        GetCommissionInfo = objDB.List(StrSQL, objCnn)
    End Function

    ''' <summary>
    ''' Deletes one commission inside a serializable transaction and returns "Success" after the
    ''' commit. On an exception it rolls back and returns the exception text instead of throwing, so
    ''' callers must compare the returned string.
    ''' </summary>
    Public Function DelCommission(ByVal CommissionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim StrSQL As String = "DELETE FROM Commission WHERE CommissionID=" & CommissionID.ToString
        Dim objTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            objDB.sqlExecute(StrSQL, objCnn, objTrans)
            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback()
            Return ex.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Writes Activation into Activated without a transaction or range check, so any integer is
    ''' stored; GetCommissionInfo filters on that same column. It returns "Success" or the exception
    ''' text.
    ''' </summary>
    Public Function ActivateCommission(ByVal CommissionID As Integer, ByVal Activation As Integer, _
                                       ByVal objCnn As MySqlConnection) As String
        Dim StrSQL As String = "UPDATE Commission SET Activated=" & Activation.ToString & " WHERE CommissionID=" & CommissionID.ToString
        Try
            objDB.sqlExecute(StrSQL, objCnn)
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "Success"
    End Function


End Class
