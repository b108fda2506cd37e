' Adds, updates and deletes the material rows that make up a product (per product group and sale
' mode), and the material-to-material rows, by building SQL text and running it through objDB on
' the caller's MySQL connection. The short AUDComponent overload forwards to the full one, which
' builds one final statement, runs it inside a Try and then, for products whose ProductSet is 7,
' syncs flexible pricing, Ordering and PComponentGroup rows. Some statements run before that Try,
' so their exceptions reach the caller; failures inside it come back as exception text instead of
' "Success". GetMaterialComponent reads MaterialComponent rows, and AUDMaterialComponent inserts,
' updates or deletes one of them, converting a large-unit amount to small units through UnitRatio.
Imports System.Web
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports pRoMiSeLanguage.CLanguage
Imports MySql.Data.MySqlClient

Partial Public Class CCategory

#Region "Component"

    ''' <summary>
    ''' Passes -1 as flexOrdering, so the full overload appends the component after the highest
    ''' existing Ordering instead of placing it at a given position.
    ''' </summary>
    Public Function AUDComponent(ByVal Action As String, ByVal PComponentID As String, ByVal ProductID As Integer, _
                                ByVal MaterialID As Integer, ByVal MaterialAmount As Decimal, ByVal UnitSmallID As Integer, ByVal ShowOnOrder As Boolean, _
                                ByVal PGroupID As Integer, ByVal SaleMode As Integer, ByVal FlexibleIncludePrice As Boolean, ByVal FlexibleProductPrice As Double, ByVal CopyAll As Integer, ByVal objCnn As MySqlConnection) As String
        Return AUDComponent(Action, PComponentID, ProductID _
                  , MaterialID, MaterialAmount, UnitSmallID, ShowOnOrder _
                  , PGroupID, SaleMode, FlexibleIncludePrice, FlexibleProductPrice, -1, CopyAll, objCnn)
    End Function

    ''' <summary>
    ''' PComponentID matters only for Update and Delete, where it must have at least four
    ''' colon-separated parts, PGroupID:ProductID:SaleMode:MaterialID, for example "3:15:2:40". Add
    ''' ignores it and uses the separate arguments. The result is "Success", exception text from the
    ''' Try block, or "Invalid Param" for any other Action.
    ''' </summary>
    Public Function AUDComponent(ByVal Action As String, ByVal PComponentID As String, ByVal ProductID As Integer, _
                                ByVal MaterialID As Integer, ByVal MaterialAmount As Decimal, ByVal UnitSmallID As Integer, ByVal ShowOnOrder As Boolean, _
                                ByVal PGroupID As Integer, ByVal SaleMode As Integer, ByVal FlexibleIncludePrice As Boolean, ByVal FlexibleProductPrice As Double, ByVal flexOrdering As Integer _
                                , ByVal CopyAll As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL As String
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim I As Integer
        Dim IntShow As Integer = 0
        ' ShowOnOrder is written as 0 or 1 because the SQL text stores the flag as an integer.
        If ShowOnOrder = True Then IntShow = 1
        Dim MySelfPComponentID() As String = PComponentID.Split(":")

        SQL = ""
        Dim StrMaterialID As String
        Dim strDate As String = DateTimeUtil.CurrentDateTime
        ' MaxID is set for each sale mode. A sale mode with no existing components starts
        ' at 1, both in the loop and in the main insert below.
        Dim MaxID As Integer = 1
        If Action = "Add" Or Action = "Update" Or Action = "Delete" Then
            If Action = "Add" Then
                ' With CopyAll = 1, the same component is first written to every non-deleted sale
                ' mode other than SaleMode. The current sale mode is left out of the loop because
                ' the main insert below handles it.
                If CopyAll = 1 Then
                    SQL = "select * from SaleMode where Deleted=0 AND SaleModeID<>" & SaleMode.ToString & " Order By SaleModeID"
                    dt1 = objDB.List(SQL, objCnn)

                    For I = 0 To dt1.Rows.Count - 1
                        ' Any existing row for the same product, material and group in that sale
                        ' mode is removed first, so a copy replaces the row rather than adding a
                        ' second one.
                        SQL = "delete from ProductComponent Where ProductID=" & ProductID.ToString & " AND MaterialID=" & MaterialID.ToString & " AND PGroupID=" & PGroupID.ToString & " AND  SaleMode=" & dt1.Rows(I).Item("SaleModeID").ToString
                        objDB.sqlExecute(SQL, objCnn)

                        ' -1 means append: the new component gets the highest Ordering for
                        ' this product, sale mode and group plus one. A maximum of 4 gives 5.
                        ' With no rows, MAX is NULL and MaxID is 1.
                        If flexOrdering = -1 Then
                            SQL = "select MAX(Ordering) As MaxID from ProductComponent WHERE ProductID=" & ProductID.ToString & " AND SaleMode=" & dt1.Rows(I).Item("SaleModeID").ToString & " AND PGroupID=" & PGroupID.ToString
                            dt = objDB.List(SQL, objCnn)
                            If Not IsDBNull(dt.Rows(0).Item("MaxID")) Then
                                MaxID = dt.Rows(0).Item("MaxID") + 1
                            Else
                                MaxID = 1
                            End If
                        Else
                            ' An explicit position is used as is in each copied sale mode. The
                            ' shifting of other rows further down filters on SaleMode, so it does
                            ' not apply to these copies.
                            MaxID = flexOrdering
                        End If

                        SQL = "INSERT INTO ProductComponent " & _
                              "(ProductID,MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,PGroupID,SaleMode,Ordering) " & _
                               "values (" & _
                               ProductID.ToString & "," & _
                               MaterialID.ToString & "," & _
                               MaterialAmount.ToString & "," & _
                               UnitSmallID.ToString & "," & _
                               IntShow.ToString & "," & _
                               PGroupID.ToString & "," & _
                               dt1.Rows(I).Item("SaleModeID").ToString & "," & _
                                MaxID & ")"
                        objDB.sqlExecute(SQL, objCnn)
                    Next
                End If

                ' The same append rule as in the loop, applied only to SaleMode.
                If flexOrdering = -1 Then
                    SQL = "select MAX(Ordering) As MaxID from ProductComponent WHERE ProductID=" & ProductID.ToString & " AND  SaleMode=" & SaleMode.ToString & " AND PGroupID=" & PGroupID.ToString
                    dt = objDB.List(SQL, objCnn)
                    If Not IsDBNull(dt.Rows(0).Item("MaxID")) Then
                        MaxID = dt.Rows(0).Item("MaxID") + 1
                    Else
                        MaxID = 1
                    End If
                Else
                    MaxID = flexOrdering
                End If


                ' The statement is only built here; it runs at the Try below, together with the
                ' Update and Delete statements.
                SQL = "INSERT INTO ProductComponent " & _
                      "(ProductID,MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,PGroupID,SaleMode,Ordering) " & _
                       "Values (" & _
                       ProductID.ToString & "," & _
                       MaterialID.ToString & "," & _
                       MaterialAmount.ToString & "," & _
                       UnitSmallID.ToString & "," & _
                       IntShow.ToString & "," & _
                       PGroupID.ToString & "," & _
                       SaleMode.ToString & "," & _
                       MaxID & ")"
            ElseIf Action = "Update" And MySelfPComponentID.Length >= 4 Then
                ' Holds an optional extra SET clause. With flexOrdering 5 it becomes " , Ordering
                ' = 5 "; with -1 it stays a single space and Ordering is left unchanged.
                StrMaterialID = " "
                If flexOrdering <> -1 Then
                    StrMaterialID = StrMaterialID & ", Ordering = " & flexOrdering & " "
                End If

                ' The row's identity comes from PComponentID and overrides the PGroupID, ProductID
                ' and SaleMode arguments. These reassigned values are also what the ProductSet 7
                ' steps use. A non-numeric part fails this implicit conversion before the Try, so
                ' the caller gets an exception instead of a string.
                PGroupID = MySelfPComponentID(0)
                ProductID = MySelfPComponentID(1)
                SaleMode = MySelfPComponentID(2)
                Dim MySelfMaterialID As Integer = MySelfPComponentID(3)

                ' The override row is updated right away, while the ProductComponent update built
                ' next runs inside the Try. SET may change MaterialID, but WHERE matches the old
                ' material from PComponentID.
                SQL = "UPDATE ProductComponentOverWrite SET " & _
                      "ProductID=" & ProductID.ToString & "," & _
                      "MaterialID=" & MaterialID.ToString & "," & _
                      "MaterialAmount=" & MaterialAmount.ToString & "," & _
                      "UnitSmallID=" & UnitSmallID.ToString & "," & _
                      "ShowOnOrder=" & IntShow.ToString & "," & _
                      "PGroupID=" & PGroupID.ToString & "," & _
                      "SaleMode=" & SaleMode.ToString & StrMaterialID & " WHERE PGroupID=" & PGroupID & " AND ProductID=" & ProductID & " AND SaleMode=" & SaleMode & " AND MaterialID=" & MySelfMaterialID
                objDB.sqlExecute(SQL, objCnn)

                SQL = "UPDATE ProductComponent SET " & _
                      "ProductID=" & ProductID.ToString & "," & _
                      "MaterialID=" & MaterialID.ToString & "," & _
                      "MaterialAmount=" & MaterialAmount.ToString & "," & _
                      "UnitSmallID=" & UnitSmallID.ToString & "," & _
                      "ShowOnOrder=" & IntShow.ToString & "," & _
                      "PGroupID=" & PGroupID.ToString & "," & _
                      "SaleMode=" & SaleMode.ToString & StrMaterialID & " WHERE PGroupID=" & PGroupID & " AND ProductID=" & ProductID & " AND SaleMode=" & SaleMode & " AND MaterialID=" & MySelfMaterialID

            ElseIf Action = "Delete" And MySelfPComponentID.Length >= 4 Then
                PGroupID = MySelfPComponentID(0)
                ProductID = MySelfPComponentID(1)
                SaleMode = MySelfPComponentID(2)
                Dim MySelfMaterialID As Integer = 0
                ' Only the material part goes through TryParse, so a non-numeric fourth part
                ' becomes 0. The first three parts are still converted implicitly.
                Integer.TryParse(MySelfPComponentID(3), MySelfMaterialID)

                ' The WHERE clause uses the raw string parts of PComponentID, not the converted
                ' integers.
                SQL = "DELETE FROM ProductComponentOverWrite WHERE PGroupID=" & MySelfPComponentID(0) & " AND ProductID=" & MySelfPComponentID(1) & " AND SaleMode=" & MySelfPComponentID(2) & " AND MaterialID=" & MySelfMaterialID
                objDB.sqlExecute(SQL, objCnn)

                SQL = "DELETE FROM ProductComponent WHERE PGroupID=" & MySelfPComponentID(0) & " AND ProductID=" & MySelfPComponentID(1) & " AND SaleMode=" & MySelfPComponentID(2) & " AND MaterialID=" & MySelfMaterialID
            End If
            Try
                objDB.sqlExecute(SQL, objCnn)

                ' The follow-up steps run only when the product row exists and its ProductSet
                ' equals 7. On Update and Delete, ProductID here is the one taken from
                ' PComponentID.
                Dim objData As DataTable = objDB.List("select * from Products where ProductID=" & ProductID.ToString, objCnn)
                If objData.Rows.Count > 0 Then
                    If objData.Rows(0).Item("ProductSet") = 7 Then

                        Dim SelFlexibleIncludePrice As Integer = 0
                        If FlexibleIncludePrice = True Then SelFlexibleIncludePrice = 1
                        Select Case Action
                            Case "Add", "Update"
                                ' The flexible price fields are set on the row just written,
                                ' matched by the new MaterialID. They are not part of the insert
                                ' or update above.
                                SQL = "UPDATE ProductComponent SET " & _
                                      "FlexibleProductIncludePrice=" & SelFlexibleIncludePrice & "," & _
                                      "FlexibleProductPrice=" & FlexibleProductPrice.ToString & " WHERE PGroupID=" & PGroupID.ToString & " AND ProductID=" & ProductID.ToString & " AND SaleMode=" & SaleMode.ToString & " AND  MaterialID=" & MaterialID.ToString
                                objDB.sqlExecute(SQL, objCnn)

                                ' When the include-price flag is off, the override row for this
                                ' component is removed.
                                If SelFlexibleIncludePrice = 0 Then
                                    SQL = "Delete From ProductComponentOverWrite  WHERE PGroupID=" & PGroupID.ToString & " AND ProductID=" & ProductID.ToString & " AND  SaleMode=" & SaleMode.ToString & " AND MaterialID=" & MaterialID.ToString
                                    objDB.sqlExecute(SQL, objCnn)
                                End If

                                ' When another material in the same product, group and sale mode
                                ' already has the requested Ordering, every other material at or
                                ' above it moves up by one in both tables. For example, rows at 1,
                                ' 2 and 3 with the new one given 2 become 1, 3 and 4, leaving 2 to
                                ' the new row alone. Nothing shifts when the position is free.
                                If flexOrdering <> -1 Then
                                    SQL = "Select * From ProductComponent  WHERE PGroupID=" & PGroupID.ToString & " AND ProductID=" & ProductID.ToString & " AND  SaleMode=" & SaleMode.ToString & " AND MaterialID <> " & MaterialID & " AND Ordering = " & flexOrdering
                                    Dim objCheckDup As DataTable = objDB.List(SQL, objCnn)
                                    If objCheckDup.Rows.Count <> 0 Then
                                        SQL = "Update ProductComponent Set Ordering = Ordering + 1  WHERE PGroupID=" & PGroupID & " AND ProductID=" & ProductID & " AND  SaleMode=" & SaleMode & " AND  MaterialID <> " & MaterialID & " AND Ordering >= " & flexOrdering
                                        objDB.sqlExecute(SQL, objCnn)

                                        SQL = "Update ProductComponentOverWrite Set Ordering = Ordering + 1  WHERE PGroupID=" & PGroupID & " AND ProductID=" & ProductID & " AND  SaleMode=" & SaleMode & " AND  MaterialID <> " & MaterialID & " AND Ordering >= " & flexOrdering
                                        objDB.sqlExecute(SQL, objCnn)
                                    End If
                                End If
                        End Select

                        ' For sale modes other than 1, an open group row (EndDate IS NULL) must
                        ' exist. If none exists, the insert copies sale mode 1's open row with
                        ' SaleMode replaced. If sale mode 1 has no open row, nothing is copied.
                        If SaleMode <> 1 Then
                            Select Case Action
                                Case "Add", "Update"
                                    SQL = "Select * From PComponentGroup Where PGroupID = " & PGroupID & " AND ProductID = " & ProductID & " AND SaleMode = " & SaleMode & " AND  EndDate IS NULL "
                                    Dim objCheckDup As DataTable = objDB.List(SQL, objCnn)
                                    If objCheckDup.Rows.Count = 0 Then
                                        SQL = "INSERT INTO PComponentGroup(SaleMode, PGroupID, ProductID, StartDate, EndDate, SetGroupNo, SetGroupName, RequireAddAmountForProduct, RequireAddMinimumAmountForProduct) " & _
                                        "Select " & SaleMode & ", PGroupID, ProductID, StartDate, EndDate, SetGroupNo, SetGroupName, RequireAddAmountForProduct, RequireAddMinimumAmountForProduct From PComponentGroup Where PGroupID = " & PGroupID & " AND ProductID = " & ProductID & " AND SaleMode = " & 1 & " AND  EndDate IS NULL "
                                        objDB.sqlExecute(SQL, objCnn)
                                    End If
                                ' After a delete, the group rows for this sale mode are removed
                                ' only once no component rows remain in it.
                                Case "Delete"
                                    SQL = "Select * From ProductComponent Where PGroupID = " & PGroupID & " AND ProductID = " & ProductID & " AND SaleMode = " & SaleMode
                                    Dim objCheckDup As DataTable = objDB.List(SQL, objCnn)
                                    If objCheckDup.Rows.Count = 0 Then
                                        SQL = "Delete From PComponentGroup Where PGroupID = " & PGroupID & " AND ProductID = " & ProductID & " AND SaleMode = " & SaleMode
                                        objDB.sqlExecute(SQL, objCnn)
                                    End If
                            End Select
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Failures inside the Try are returned as text rather than thrown, so callers must
                ' compare the result with "Success".
                Return ex.ToString
            End Try
            Return "Success"
        End If
        ' Reached when Action is none of "Add", "Update" or "Delete"; no statement is run.
        Return "Invalid Param"
    End Function

    ''' <summary>
    ''' An older overload keyed by a numeric PComponentID column. It has no sale mode, Ordering or
    ''' ProductSet 7 steps. IsNumeric on an Integer is always true, so Update and Delete depend only
    ''' on Action.
    ''' </summary>
    <Obsolete("Uses a column ProductComponent.PComponentID; the PComponentID is computed elsewhere.")> _
    Public Function AUDComponent(ByVal Action As String, ByVal PComponentID As Integer, ByVal ProductID As Integer, _
                                ByVal MaterialID As Integer, ByVal MaterialAmount As Decimal, ByVal UnitSmallID As Integer, ByVal ShowOnOrder As Boolean, _
                                ByVal PGroupID As Integer, ByVal objCnn As MySqlConnection) As String

        Dim SQL As String
        Dim IntShow As Integer = 0
        If ShowOnOrder = True Then IntShow = 1

        SQL = ""
        If Action = "Add" Or Action = "Update" Or Action = "Delete" Then
            If Action = "Add" Then
                SQL = "INSERT INTO ProductComponent " & _
                      "(ProductID,MaterialID,MaterialAmount,UnitSmallID,ShowOnOrder,PGroupID) " & _
                       "values (" & _
                       ProductID.ToString & "," & _
                       MaterialID.ToString & "," & _
                       MaterialAmount.ToString & "," & _
                       UnitSmallID.ToString & "," & _
                       IntShow.ToString & "," & _
                       PGroupID.ToString & ")"
            ElseIf Action = "Update" And IsNumeric(PComponentID) Then
                SQL = "UPDATE ProductComponent SET " & _
                      "ProductID=" & ProductID.ToString & "," & _
                      "MaterialID=" & MaterialID.ToString & "," & _
                      "MaterialAmount=" & MaterialAmount.ToString & "," & _
                      "UnitSmallID=" & UnitSmallID.ToString & "," & _
                      "ShowOnOrder=" & IntShow.ToString & "," & _
                      "PGroupID=" & PGroupID.ToString & " WHERE PComponentID=" & PComponentID.ToString
            ElseIf Action = "Delete" And IsNumeric(PComponentID) Then
                SQL = "DELETE FROM ProductComponent WHERE PComponentID=" & PComponentID.ToString
            End If
            ' Only this single statement is executed, and any exception it raises is returned as
            ' text.
            Try
                objDB.sqlExecute(SQL, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
            Return "Success"
        End If
        Return "Invalid Param"
    End Function

    ''' <summary>
    ''' Returns MaterialComponent rows joined to the selected material and its large unit,
    ''' optionally filtered by either ID.
    ''' </summary>
    Public Function GetMaterialComponent(ByVal MaterialID As Integer, ByVal SelMaterialID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlAnd As String = ""
        Dim SQL As String

        ' IsNumeric on an Integer is always true, so only the > 0 test decides. Passing 0 or a
        ' negative value for both IDs returns every row.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            sqlAnd = sqlAnd & " AND a.MaterialID=" & MaterialID.ToString
        End If
        If SelMaterialID > 0 And IsNumeric(SelMaterialID) Then
            sqlAnd = sqlAnd & " AND a.SelMaterialID=" & SelMaterialID.ToString
        End If

        ' WHERE 0=0 lets each optional filter start with AND. The left joins keep component rows
        ' whose selected material or unit row is missing.
        SQL = "SELECT * FROM MaterialComponent a LEFT OUTER JOIN Materials b ON a.SelMaterialID=b.MaterialID LEFT OUTER JOIN UnitLarge c ON a.SelMaterialUnitLargeID=c.UnitLargeID WHERE 0=0 " & sqlAnd
        Return (objDB.List(SQL, objCnn))
    End Function

    ''' <summary>
    ''' "AddUpdate" inserts or updates the row keyed by MaterialID and SelMaterialID; "Delete"
    ''' removes it. Any other Action returns "Invalid Param".
    ''' </summary>
    Public Function AUDMaterialComponent(ByVal Action As String, ByVal MaterialID As Integer, ByVal SelMaterialID As Integer, ByVal PrefinishLargeAmount As Decimal, ByVal PrefinishUnitLargeID As Integer, ByVal SelMaterialLargeAmount As Decimal, ByVal SelMaterialUnitLargeID As Integer, ByVal IsAutoReduceStock As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        SQL = ""
        If Action = "AddUpdate" Or Action = "Delete" Then
            If Action = "AddUpdate" Then
                SQL = "SELECT * FROM MaterialComponent WHERE MaterialID=" & MaterialID.ToString & " AND SelMaterialID=" & SelMaterialID.ToString
                Dim objDTCheck As DataTable = objDB.List(SQL, objCnn)

                ' Reads the selected material to get its small unit. If no such material exists,
                ' Rows(0) throws before the Try.
                SQL = "select * from Materials where MaterialID=" & SelMaterialID.ToString
                Dim dtPro As DataTable = objDB.List(SQL, objCnn)
                Dim dt2 As DataTable
                ' With no large unit given, the UnitRatio row with the smallest UnitSmallRatio for
                ' the material's small unit is chosen, and its UnitLargeID is what gets stored. If
                ' no ratio exists, the ID stays 0.
                If SelMaterialUnitLargeID = 0 Then
                    SQL = "select * from UnitRatio where UnitSmallID=" & dtPro.Rows(0).Item("UnitSmallID").ToString & " AND Deleted = 0  Order By UnitSmallRatio "
                    dt2 = objDB.List(SQL, objCnn)
                    If dt2.Rows.Count <> 0 Then
                        SelMaterialUnitLargeID = CInt(dt2.Rows(0).Item("UnitLargeID"))
                    End If
                Else
                    SQL = "select * from UnitRatio where UnitSmallID=" & dtPro.Rows(0).Item("UnitSmallID").ToString & " AND UnitLargeID=" & SelMaterialUnitLargeID.ToString
                    dt2 = objDB.List(SQL, objCnn)
                End If
                ' The stored amount is in small units: ratio times large amount. A ratio of 12 and
                ' an amount of 2.5 give 30. With no matching ratio row, the large amount is stored
                ' unchanged.
                Dim MaterialAmount As Double = 0
                If dt2.Rows.Count > 0 Then
                    MaterialAmount = dt2.Rows(0).Item("UnitSmallRatio") * SelMaterialLargeAmount
                Else
                    MaterialAmount = Convert.ToDouble(SelMaterialLargeAmount)
                End If

                If objDTCheck.Rows.Count = 0 Then
                    SQL = "INSERT INTO MaterialComponent " & _
                          "(MaterialID,SelMaterialID,MaterialAmount,PrefinishLargeAmount,PrefinishUnitLargeID, " & _
                          " SelMaterialLargeAmount,SelMaterialUnitLargeID,IsAutoReduceStock) " & _
                           "values (" & _
                           MaterialID.ToString & "," & _
                           SelMaterialID.ToString & "," & _
                           MaterialAmount.ToString & "," & _
                           PrefinishLargeAmount.ToString & "," & _
                           PrefinishUnitLargeID.ToString & "," & _
                           SelMaterialLargeAmount.ToString & "," & _
                           SelMaterialUnitLargeID.ToString & "," & _
                           IsAutoReduceStock.ToString & ")"
                Else
                    SQL = "UPDATE MaterialComponent SET " & _
                          "MaterialID=" & MaterialID.ToString & "," & _
                          "SelMaterialID=" & SelMaterialID.ToString & "," & _
                          "MaterialAmount=" & MaterialAmount.ToString & "," & _
                          "PrefinishLargeAmount=" & PrefinishLargeAmount.ToString & "," & _
                          "PrefinishUnitLargeID=" & PrefinishUnitLargeID.ToString & "," & _
                          "SelMaterialLargeAmount=" & SelMaterialLargeAmount.ToString & "," & _
                          "SelMaterialUnitLargeID=" & SelMaterialUnitLargeID.ToString & "," & _
                          "IsAutoReduceStock=" & IsAutoReduceStock.ToString & " WHERE MaterialID=" & MaterialID.ToString & " AND SelMaterialID=" & SelMaterialID.ToString
                End If
                ' The prefinish values are applied to every component row of this MaterialID and
                ' run immediately. The insert or update built above runs afterwards in the Try, so
                ' a new row gets the values from its own INSERT.
                objDB.sqlExecute("UPDATE MaterialComponent SET PrefinishLargeAmount=" & PrefinishLargeAmount.ToString & ",PrefinishUnitLargeID=" & PrefinishUnitLargeID.ToString & " where MaterialID=" & MaterialID.ToString, objCnn)
            ElseIf Action = "Delete" And IsNumeric(SelMaterialID) And IsNumeric(MaterialID) Then
                ' IsNumeric on Integers is always true, so a Delete always builds this statement.
                SQL = "DELETE FROM MaterialComponent  WHERE MaterialID=" & MaterialID.ToString & " AND SelMaterialID=" & SelMaterialID.ToString
            End If
            Try
                objDB.sqlExecute(SQL, objCnn)
            Catch ex As Exception
                Return ex.ToString
            End Try
            Return "Success"
        End If
        Return "Invalid Param"
    End Function

#End Region

End Class
