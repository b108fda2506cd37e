' Keeps a material's units of measure in line with posted form fields, and makes sure ID ranges
' exist for a shop. UpdateUnitSetting picks the material, stages the posted small unit and up to
' five large units in a temporary table, then either edits the existing UnitSmall, UnitLarge and
' UnitRatio rows in place or calls AddNewUnitData, which builds a new unit set from the staged
' rows and links the material to it. New keys throughout are the current table maximum plus one.
' GetCurrentShopID resolves a shop ID, and the two UpdateExtraShopInfo overloads add any missing
' IDRange rows for level 0 and for that shop, one of them inside a caller's transaction.
Imports System.Data.OleDb
Imports POSMySQL.POSControl.CDBUtil
Imports System.Math
Imports System.Web.HttpContext

Partial Public Class CCategory

    ''' <summary>
    ''' Request is late bound and read only through Form(...). The method returns True whenever it
    ''' finishes without an exception, so the caller cannot use the result to tell which path was
    ''' taken.
    ''' </summary>
    Public Function UpdateUnitSetting(ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim Sql As String = ""
        Dim sRecUnitSmall As String, sNewUnitSmallID As String = ""
        Dim i As Integer = 0
        ' i holds the product level only until the staging loop below reuses it as a counter, so
        ' the level must be consumed before that loop.
        If Not Request.Form("AddingFromBranch") Is Nothing Then
            If IsNumeric(Request.Form("AddingFromBranch")) Then i = CInt(Request.Form("AddingFromBranch"))
        End If
        Dim rsCheck As DataTable
        Dim rsMaterial, rsUnitSmall, rsUnitLarge As DataTable
        Dim rsMaterialRS, rsUnitRatio, rsUnitID, rsRange, rsMaterialID, rsCheck2 As DataTable
        Dim MinID, MaxID, UpperBound As Integer

        'Find Current Part
        Dim NewMaterialID, MinIDUnitSmall, MinIDUnitRatio As Integer
        ' If no IDRangeType is described as 'UnitSmall', MinIDUnitSmall stays 0 and the IDRange
        ' lookup is made with IDRangeTypeID 0.
        rsCheck2 = objDB.List("select * from IDRangeType WHERE Description='UnitSmall'", objCnn)
        If rsCheck2.Rows.Count > 0 Then MinIDUnitSmall = rsCheck2.Rows(0)("IDRangeTypeID")
        rsCheck = objDB.List("select * from IDRange WHERE ProductLevelID=" & i.ToString & " AND IDRangeTypeID=" & MinIDUnitSmall.ToString, objCnn)
        ' A MaterialID of 0 stands for a material that was just inserted, so the newest MaterialID
        ' is taken instead; with a range of 100001 to 200000, only IDs in that block count.
        If Request.Form("MaterialID") = 0 Then
            Dim QueryInsert As String
            If rsCheck.Rows.Count > 0 Then
                QueryInsert = "select MAX(MaterialID) AS MaxID from Materials WHERE MaterialID between " & rsCheck.Rows(0)("MinID").ToString & " AND " & rsCheck.Rows(0)("MaxID").ToString
            Else
                ' With no IDRange row for this level, the highest MaterialID in the whole table is
                ' used.
                QueryInsert = "select MAX(MaterialID) As MaxID from Materials"
            End If

            rsMaterialID = objDB.List(QueryInsert, objCnn)
            NewMaterialID = rsMaterialID.Rows(0)("MaxID")
        Else
            NewMaterialID = Request.Form("MaterialID")
        End If


        ' DummyMaterialUnit is a temporary table private to this connection, rebuilt on every call and dropped at the end.
        ' AddNewUnitData reads it, so it must be filled before that call.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMaterialUnit", objCnn)
        ' The staged units give AddNewUnitData and the comparison branch a single list sorted by
        ' ratio.
        objDB.sqlExecute("create temporary table DummyMaterialUnit (ID int, MaterialID int, UnitName varchar(100), UnitRatio decimal(18,4), UnitBarCode varchar(50))", objCnn)
        ' The small unit is staged as ID 0 with ratio 1. Large units are staged only when a small
        ' unit name was posted, so a blank small unit leaves the table empty and no unit rows are
        ' written.
        If Trim(Request.Form("USmall")) <> "" Then
            ExecuteWithParameters("insert into DummyMaterialUnit (ID,MaterialID,UnitName,UnitRatio,UnitBarCode) values (0," & NewMaterialID.ToString & ",@p0,1,@p1)", objCnn, Request.Form("USmall"), Request.Form("BarcodeUnitSmall"))
            For i = 1 To 5
                Dim UnitLarge As String = "ULarge" & i.ToString
                Dim UnitRatio As String = "URatio" & i.ToString
                Dim BarcodeUnitLarge As String = "BarcodeUnitLarge" & i.ToString
                ' A large unit needs both a non-blank name and a numeric ratio; for example
                ' ULarge2 "Box" with URatio2 "12" stages (2, material, "Box", 12, barcode), while
                ' a blank URatio2 skips slot 2.
                If Trim(Request.Form(UnitLarge)) <> "" And IsNumeric(Request.Form(UnitRatio)) Then
                    ExecuteWithParameters("insert into DummyMaterialUnit (ID,MaterialID,UnitName,UnitRatio,UnitBarCode) values (" & i.ToString & "," & NewMaterialID.ToString & ",@p0,@p1,@p2)", objCnn, Request.Form(UnitLarge), CDec(Request.Form(UnitRatio)), Request.Form(BarcodeUnitLarge))
                End If
            Next
        End If

        rsMaterialRS = objDB.List("select * from Materials where MaterialID=" & NewMaterialID.ToString, objCnn)


        ' Counts materials sharing this UnitSmallID. Exactly one means the unit set belongs only
        ' to this material and may be edited in place; zero or several send the code to
        ' AddNewUnitData, so units shared with other materials are not changed.
        rsUnitSmall = objDB.List("select * from Materials where UnitSmallID=" & rsMaterialRS.Rows(0)("UnitSmallID").ToString, objCnn)
        rsUnitLarge = objDB.List("select * from UnitRatio where Deleted=0 AND UnitSmallID=" & rsMaterialRS.Rows(0)("UnitSmallID").ToString & " Order By UnitSmallRatio", objCnn)

        ' check if existing data only has only 1 records

        If rsUnitSmall.Rows.Count = 1 Then 'if only 1 record, then it either new data or existing data problem
            ' A UnitSmallID of 0 or no undeleted ratio rows means there is nothing to edit, so a
            ' fresh unit set is created instead.
            If rsMaterialRS.Rows(0)("UnitSmallID") = 0 Or rsUnitLarge.Rows.Count = 0 Then 'Existing Data Problem (no UnitSmall ID attach to record)
                'use Unit setting that passed from form to update existing data (but no UnitSmallId) (there are 2 scenarios on this part, an existing data problem &  Add from branch function)
                Call AddNewUnitData(Request, NewMaterialID, objCnn)
            Else ' Let's see whether we still need to update this one
                ' Staged rows and the active ratio rows are both ordered by ratio so that row i of
                ' each can be paired.
                rsMaterial = objDB.List("select * from DummyMaterialUnit order by UnitRatio", objCnn)
                'use Unit setting that passed from form to update existing unit setting (compare Database setting with Unit Setting from form for UnitSmall & UnitLarge part)
                If rsMaterial.Rows.Count > 0 Then
                    'Update UnitSmall
                    ExecuteWithParameters("UPDATE UnitSmall SET UnitSmallName=@p0 WHERE UnitSmallID=" & rsMaterialRS.Rows(0)("UnitSmallID").ToString, objCnn, rsMaterial.Rows(0)("UnitName"))

                    ' Ratio row 0, the one with the lowest UnitSmallRatio, is paired with the
                    ' staged small unit: it takes that name and barcode, but its ratio is left
                    ' unchanged.
                    ExecuteWithParameters("UPDATE UnitLarge SET UnitLargeName=@p0 WHERE UnitLargeID=" & rsUnitLarge.Rows(0)("UnitLargeID").ToString, objCnn, rsMaterial.Rows(0)("UnitName"))
                    ExecuteWithParameters("UPDATE UnitRatio SET MaterialUnitRatioCode=@p0 WHERE UnitID=" & rsUnitLarge.Rows(0)("UnitID").ToString, objCnn, rsMaterial.Rows(0)("UnitBarCode"))

                    ' Condition UnitLargeName 1 = UnitLargeName 1
                    If rsUnitLarge.Rows.Count = rsMaterial.Rows.Count Then
                        For i = 1 To (rsUnitLarge.Rows.Count - 1)
                            ExecuteWithParameters("UPDATE UnitLarge SET UnitLargeName=@p0 WHERE UnitLargeID=" & rsUnitLarge.Rows(i)("UnitLargeID").ToString, objCnn, rsMaterial.Rows(i)("UnitName"))
                            ' The ratio is written into the SQL as text, while the name and
                            ' barcode go in as parameters.
                            ExecuteWithParameters("UPDATE UnitRatio SET UnitSmallRatio=" & rsMaterial.Rows(i)("UnitRatio").ToString & ",MaterialUnitRatioCode=@p0 WHERE UnitID=" & rsUnitLarge.Rows(i)("UnitID").ToString, objCnn, rsMaterial.Rows(i)("UnitBarCode"))
                        Next
                    ElseIf rsUnitLarge.Rows.Count > rsMaterial.Rows.Count Then 'Condition UnitLargeName database > UnitLargeName Current
                        ' Stored rows beyond the staged count are not removed but flagged
                        ' Deleted=1; for example, with four stored and two staged, row 1 is
                        ' updated and rows 2 and 3 are flagged, and their UnitLarge rows remain.
                        For i = 1 To (rsMaterial.Rows.Count - 1)
                            ExecuteWithParameters("UPDATE UnitLarge SET UnitLargeName=@p0 WHERE UnitLargeID=" & rsUnitLarge.Rows(i)("UnitLargeID").ToString, objCnn, rsMaterial.Rows(i)("UnitName"))
                            ExecuteWithParameters("UPDATE UnitRatio SET UnitSmallRatio=" & rsMaterial.Rows(i)("UnitRatio").ToString & ",MaterialUnitRatioCode=@p0 WHERE UnitID=" & rsUnitLarge.Rows(i)("UnitID").ToString, objCnn, rsMaterial.Rows(i)("UnitBarCode"))
                        Next
                        For i = rsMaterial.Rows.Count To (rsUnitLarge.Rows.Count - 1)
                            objDB.sqlExecute("UPDATE UnitRatio SET Deleted=1 WHERE UnitID=" & rsUnitLarge.Rows(i)("UnitID").ToString, objCnn)
                        Next
                    ElseIf rsUnitLarge.Rows.Count < rsMaterial.Rows.Count Then 'Add new UnitLargeName.....()
                        ' With more staged than stored rows, the stored ones are updated first and
                        ' the extra staged rows are inserted below.
                        For i = 1 To (rsUnitLarge.Rows.Count - 1)
                            ExecuteWithParameters("UPDATE UnitLarge SET UnitLargeName=@p0 WHERE UnitLargeID=" & rsUnitLarge.Rows(i)("UnitLargeID").ToString, objCnn, rsMaterial.Rows(i)("UnitName"))
                            ExecuteWithParameters("UPDATE UnitRatio SET UnitSmallRatio=" & rsMaterial.Rows(i)("UnitRatio").ToString & ",MaterialUnitRatioCode=@p0 WHERE UnitID=" & rsUnitLarge.Rows(i)("UnitID").ToString, objCnn, rsMaterial.Rows(i)("UnitBarCode"))
                        Next

                        ' Next free keys are read once as maximum plus one and then advanced
                        ' locally, one UnitLarge and one UnitRatio per extra unit; with two stored
                        ' rows and four staged, staged rows 2 and 3 are inserted.
                        rsUnitID = objDB.List("select MAX(UnitLargeID) As MaxID from UnitLarge", objCnn)
                        If IsNumeric(rsUnitID.Rows(0)("MaxID")) Then
                            MinID = rsUnitID.Rows(0)("MaxID") + 1
                        Else
                            MinID = 1
                        End If
                        rsUnitID = objDB.List("select MAX(UnitID) As MaxID from UnitRatio", objCnn)
                        If IsNumeric(rsUnitID.Rows(0)("MaxID")) Then
                            MaxID = rsUnitID.Rows(0)("MaxID") + 1
                        Else
                            MaxID = 1
                        End If

                        For i = rsUnitLarge.Rows.Count To (rsMaterial.Rows.Count - 1)
                            ExecuteWithParameters("insert into UnitLarge (UnitLargeID,UnitLargeName) values (" & MinID.ToString & ",@p0)", objCnn, rsMaterial.Rows(i)("UnitName"))
                            ' The new ratio row reuses the material's existing UnitSmallID and
                            ' fixes UnitLargeRatio at 1, so UnitSmallRatio alone carries the
                            ' conversion.
                            ExecuteWithParameters("insert into UnitRatio (UnitID,UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio,MaterialUnitRatioCode) values (" & MaxID.ToString & "," & MinID.ToString & "," & rsMaterialRS.Rows(0)("UnitSmallID").ToString & ",1," & rsMaterial.Rows(i)("UnitRatio").ToString & ",@p0)", objCnn, rsMaterial.Rows(i)("UnitBarCode"))
                            MinID = MinID + 1
                            MaxID = MaxID + 1
                        Next
                    End If
                End If
            End If
        Else
            'use Unit setting that passed from form to update existing unit setting (no need to do comparison of between database & Unit setting That passed from form) (Happen when we add new product in branch when we print the new product into barcode [Formerly first time add the product in branch to get ProductID number as filename] )    
            Call AddNewUnitData(Request, NewMaterialID, objCnn)
        End If

        'Drop the temporary DummyMaterialUnit table
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyMaterialUnit", objCnn)
        Return True
    End Function

    Private Sub ExecuteWithParameters(ByVal Sql As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal ParamArray Values() As Object)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(Sql, objCnn)
            For n As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & n.ToString, If(Values(n), ""))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a whole new unit set from the staged table and does nothing if it is empty. For
    ''' staged Piece(1) and Box(12), with current maxima of 10, 20 and 30, it creates UnitSmall 11
    ''' "Piece", UnitLarge 21 "Piece" with UnitRatio 31 at ratio 1, and UnitLarge 22 "Box" with
    ''' UnitRatio 32 at ratio 12.
    ''' </summary>
    Public Function AddNewUnitData(ByVal Request As Object, ByVal MaterialID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim rsUnit As DataTable
        Dim i, MinUnitSmallID, MinUnitLargeID, MaxUnitRatioID As Integer
        Dim rsCheck As DataTable
        rsCheck = objDB.List("select * from DummyMaterialUnit order by UnitRatio", objCnn)
        If rsCheck.Rows.Count > 0 Then
            rsUnit = objDB.List("select MAX(UnitSmallID) As MaxID from UnitSmall", objCnn)
            If IsNumeric(rsUnit.Rows(0)("MaxID")) Then
                MinUnitSmallID = rsUnit.Rows(0)("MaxID") + 1
            Else
                MinUnitSmallID = 1
            End If

            rsUnit = objDB.List("select MAX(UnitLargeID) As MaxID from UnitLarge", objCnn)
            If IsNumeric(rsUnit.Rows(0)("MaxID")) Then
                MinUnitLargeID = rsUnit.Rows(0)("MaxID") + 1
            Else
                MinUnitLargeID = 1
            End If

            rsUnit = objDB.List("select MAX(UnitID) As MaxID from UnitRatio", objCnn)
            If IsNumeric(rsUnit.Rows(0)("MaxID")) Then
                MaxUnitRatioID = rsUnit.Rows(0)("MaxID") + 1
            Else
                MaxUnitRatioID = 1
            End If

            ' Staged row 0 becomes both the UnitSmall name and the first UnitLarge row, so the
            ' base unit also has a ratio-1 entry of its own.
            For i = 0 To rsCheck.Rows.Count - 1
                If i = 0 Then
                    ExecuteWithParameters("insert into UnitSmall (UnitSmallID,UnitSmallName) values (" & MinUnitSmallID.ToString & ",@p0)", objCnn, rsCheck.Rows(i)("UnitName"))
                End If
                ExecuteWithParameters("insert into UnitLarge (UnitLargeID,UnitLargeName) values (" & MinUnitLargeID.ToString & ",@p0)", objCnn, rsCheck.Rows(i)("UnitName"))
                ExecuteWithParameters("insert into UnitRatio (UnitID,UnitLargeID,UnitSmallID,UnitLargeRatio,UnitSmallRatio,MaterialUnitRatioCode) values (" & MaxUnitRatioID.ToString & "," & MinUnitLargeID.ToString & "," & MinUnitSmallID.ToString & ",1," & rsCheck.Rows(i)("UnitRatio").ToString & ",@p0)", objCnn, rsCheck.Rows(i)("UnitBarCode"))
                MinUnitLargeID = MinUnitLargeID + 1
                MaxUnitRatioID = MaxUnitRatioID + 1
            Next

            ' The material is pointed at the new UnitSmallID only after all its ratio rows exist,
            ' and any previous unit set is left in place for other materials.
            objDB.sqlExecute("update Materials SET UnitSmallID=" & MinUnitSmallID.ToString & " WHERE MaterialID=" & MaterialID.ToString, objCnn)
        End If
        Return True

    End Function
    ''' <summary>
    ''' The result is returned through ShopID; the string is always "Success". A ProductLevelID of 0
    ''' stands for the highest ProductLevelID in the table, and any other value is passed through
    ''' unchanged.
    ''' </summary>
    Public Function GetCurrentShopID(ByRef ShopID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        If ProductLevelID = 0 Then
            Dim rsProductLevel As DataTable
            'Get Current ProductLevel
            rsProductLevel = objDB.List("SELECT MAX(ProductLevelID) AS ProductLevelID FROM ProductLevel", objCnn)
            ShopID = rsProductLevel.Rows(0)("ProductLevelID")
        Else
            ShopID = ProductLevelID
        End If
        Return "Success"
    End Function
    Public Function UpdateExtraShopInfo(ByVal ShopID As Integer, ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim rsIDRangeType As DataTable
        Dim SQL, UpdateDate As String
        Dim iProductLevelID, MinID, MaxID, IDIncrement As Integer

        ' Each product level gets its own block of 100000 keys: level 0 gets 1 to 100000, and
        ' level 3 gets 300001 to 400000.
        IDIncrement = 100000


        If IsNumeric(ShopID) Then

            UpdateDate = DateTimeUtil.CurrentDateTime()
            'Check if IDRange empty 

            rsIDRangeType = objDB.List("select * from IDRangeType", objCnn)
            iProductLevelID = 0

            MinID = (iProductLevelID * IDIncrement) + 1
            MaxID = (iProductLevelID + 1) * IDIncrement
            ' The left join with an IS NULL test inserts only those IDRangeType rows that have no
            ' IDRange row for this level yet, so calling it again adds nothing that already
            ' exists.
            SQL = "Insert INTO IDRange(ProductLevelID, IDRangeTypeID, MinID, MaxID, UpdateDate) Select " & iProductLevelID & ", irt.IDRangeTypeID, " & MinID.ToString & "," & MaxID.ToString & "," & UpdateDate & " From IDRangeType irt LEFT OUTER JOIN IDRange ir ON irt.IDRangeTypeID = ir.IDRangeTypeID AND ir.ProductLevelID = " & iProductLevelID & " Where ProductLevelID IS NULL "
            objDB.sqlExecute(SQL, objCnn)

            ' The same insert is repeated for the shop's own level; when ShopID is 0 this second
            ' pass finds every range already present and adds none.
            iProductLevelID = ShopID

            MinID = (iProductLevelID * IDIncrement) + 1
            MaxID = (iProductLevelID + 1) * IDIncrement
            SQL = "Insert INTO IDRange(ProductLevelID, IDRangeTypeID, MinID, MaxID, UpdateDate) Select " & iProductLevelID & ", irt.IDRangeTypeID, " & MinID.ToString & "," & MaxID.ToString & "," & UpdateDate & " From IDRangeType irt LEFT OUTER JOIN IDRange ir ON irt.IDRangeTypeID = ir.IDRangeTypeID AND ir.ProductLevelID = " & iProductLevelID & " Where ProductLevelID IS NULL "
            objDB.sqlExecute(SQL, objCnn)


            Return "Success"
        Else
            Return "no update"
        End If
    End Function
    ''' <summary>
    ''' Does the same steps as the overload above, but passes objTrans to every query so the
    ''' inserted ranges commit or roll back with the caller's transaction.
    ''' </summary>
    Public Function UpdateExtraShopInfo(ByVal ShopID As Integer, ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction) As String
        Dim rsIDRangeType As DataTable
        Dim SQL, UpdateDate As String
        Dim iProductLevelID, MinID, MaxID, IDIncrement As Integer

        IDIncrement = 100000


        If IsNumeric(ShopID) Then

            UpdateDate = DateTimeUtil.CurrentDateTime()
            'Check if IDRange empty 

            rsIDRangeType = objDB.List("select * from IDRangeType", objCnn, objTrans)
            iProductLevelID = 0

            MinID = (iProductLevelID * IDIncrement) + 1
            MaxID = (iProductLevelID + 1) * IDIncrement
            SQL = "Insert INTO IDRange(ProductLevelID, IDRangeTypeID, MinID, MaxID, UpdateDate) Select " & iProductLevelID & ", irt.IDRangeTypeID, " & MinID.ToString & "," & MaxID.ToString & "," & UpdateDate & " From IDRangeType irt LEFT OUTER JOIN IDRange ir ON irt.IDRangeTypeID = ir.IDRangeTypeID AND ir.ProductLevelID = " & iProductLevelID & " Where ProductLevelID IS NULL "
            objDB.sqlExecute(SQL, objCnn, objTrans)


            iProductLevelID = ShopID

            MinID = (iProductLevelID * IDIncrement) + 1
            MaxID = (iProductLevelID + 1) * IDIncrement
            ' The anti-join is evaluated inside the transaction, so ranges inserted earlier in the
            ' same uncommitted transaction count as present.
            SQL = "Insert INTO IDRange(ProductLevelID, IDRangeTypeID, MinID, MaxID, UpdateDate) Select " & iProductLevelID & ", irt.IDRangeTypeID, " & MinID.ToString & "," & MaxID.ToString & "," & UpdateDate & " From IDRangeType irt LEFT OUTER JOIN IDRange ir ON irt.IDRangeTypeID = ir.IDRangeTypeID AND ir.ProductLevelID = " & iProductLevelID & " Where ProductLevelID IS NULL "
            objDB.sqlExecute(SQL, objCnn, objTrans)

            Return "Success"
        Else
            Return "no update"
        End If
    End Function

End Class
