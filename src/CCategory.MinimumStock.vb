Imports System.Web.HTTPUtility
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Partial Public Class CCategory

#Region "Minimum Stock"
    ''' <summary>
    ''' A minimumStockGroupID of -1 adds a new group and any other value renames that group. The
    ''' result is whatever objDB.sqlExecute returns for the single statement, not the group ID, so a
    ''' caller that needs the new ID must look it up again.
    ''' </summary>
    Public Function AddUpdateMaterialMinimumStockGroup(ByVal minimumStockGroupID As Integer, ByVal stockGroupName As String, ByVal updateStaffID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim dt, dt2 As DataTable
        Dim newID As Integer
        Dim sql As String
        Dim dateNow As String
        dateNow = pRoMiSeUtil.FormatDateTimeForMySQL(GetServerCurrentDateTime(objDB, objCnn))

        If minimumStockGroupID = -1 Then
            'Add New Minimum Stock Group
            sql = "Select Max(MinimumStockGroupID) as MaxGroupID From MaterialMinimumStockGroup "
            dt = objDB.List(sql, objCnn)
            ' MAX on an empty table still returns one row holding NULL, so the DBNull test is what
            ' starts numbering at 1. With an existing highest ID of 7, the new group gets 8.
            If dt.Rows.Count = 0 Then
                newID = 1
            Else
                If IsDBNull(dt.Rows(0)("MaxGroupID")) Then
                    newID = 1
                Else
                    newID = dt.Rows(0)("MaxGroupID") + 1
                End If
            End If
            minimumStockGroupID = newID
            ' InsertDate and UpdateDate both get the same dateNow, and the inserting staff member
            ' is also recorded as the updater.
            sql = "INSERT INTO MaterialMinimumStockGroup(MinimumStockGroupID, MinimumStockGroupName, InsertStaffID, InsertDate, UpdateStaffID, UpdateDate, Deleted) VALUES(" &
                newID & ", '" & ReplaceSuitableStringForSQL(stockGroupName) & "', " & updateStaffID & ", " & dateNow & ", " & updateStaffID & ", " & dateNow & ", 0 ) "
        Else
            'Update Minimum Stock Group
            sql = "Update MaterialMinimumStockGroup " & _
                  "Set MinimumStockGroupName = '" & ReplaceSuitableStringForSQL(stockGroupName) & "' , " & _
                      "UpdateStaffID = " & updateStaffID & ", " & _
                      "UpdateDate = " & dateNow & " " & _
                  "Where MinimumStockGroupID = " & minimumStockGroupID
        End If
        AddUpdateMaterialMinimumStockGroup = objDB.sqlExecute(sql, objCnn)
    End Function

    ''' <summary>
    ''' The row is only flagged Deleted = 1 and kept. GetMaterialMinimumStockGroup filters on
    ''' Deleted = 0, so the group drops out of its lists while its MaterialMinimumStockTable rows
    ''' stay untouched.
    ''' </summary>
    Public Function DeleteMaterialMinimumStockGroup(ByVal minimumStockGroupID As Integer, ByVal deleteStaffID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim sql As String
        Dim dateNow As String
        dateNow = pRoMiSeUtil.FormatDateTimeForMySQL(GetServerCurrentDateTime(objDB, objCnn))

        sql = "Update MaterialMinimumStockGroup " & _
              "Set Deleted = 1, " & _
                  "UpdateStaffID = " & deleteStaffID & ", " & _
                  "UpdateDate = " & dateNow & " " & _
              "Where MinimumStockGroupID = " & minimumStockGroupID
        DeleteMaterialMinimumStockGroup = objDB.sqlExecute(sql, objCnn)
    End Function

    Public Function GetMaterialMinimumStockGroup(ByVal minimumStockGroupID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sql As String
        sql = "Select * From MaterialMinimumStockGroup Where Deleted = 0 "
        ' An ID of 0 or less adds no filter, so every live group is returned, ordered by ID.
        If minimumStockGroupID > 0 Then sql = sql & " AND MinimumStockGroupID = " & minimumStockGroupID & " "
        sql = sql & " Order By MinimumStockGroupID"
        GetMaterialMinimumStockGroup = objDB.List(sql, objCnn)
    End Function

    Public Function GetMaterialMinimumStock(ByVal minimumStockGroupID As Integer, ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim sql, sqlKeywords As String
        OrderParam = OrderColumnsOrDefault(OrderParam, " a.MaterialCode")

        sqlKeywords = ""
        ' A materialID of 0 or less adds no filter. Keywords match any part of the code or the
        ' name, so "rice" finds both "RICE01" and "Jasmine Rice".
        If materialID > 0 And IsNumeric(materialID) = True Then sqlKeywords = sqlKeywords & " AND a.MaterialID=" & materialID.ToString
        If Trim(Keywords) <> "" Then sqlKeywords = sqlKeywords & " AND (a.MaterialCode LIKE '%" & ReplaceSuitableStringForSQL(Keywords) & "%' OR a.MaterialName LIKE '%" & ReplaceSuitableStringForSQL(Keywords) & "%')"

        If materialGroupID > 0 Then
            sqlKeywords = sqlKeywords & " AND mg.MaterialGroupID=" & materialGroupID.ToString
        End If
        If materialDeptID > 0 Then
            sqlKeywords = sqlKeywords & " AND md.MaterialDeptID=" & materialDeptID.ToString
        End If
        ' The inner joins keep only materials whose dept and group are both live. The left joins
        ' keep materials that have no setting in this group, and their MinimumStockAmount,
        ' SelectUnitLargeID and UnitLargeName come back NULL.
        sql = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MinimumStock as MinimumStockAmount, b.DefaultForRefillStock, b.MaximumForRefillStock, ul.UnitLargeName from materialgroup mg" & _
            " INNER JOIN materialdept md ON mg.materialgroupid=md.materialgroupid " & _
            " INNER JOIN materials a ON md.materialdeptid=a.materialdeptid " & _
            " left outer join MaterialMinimumStockTable b ON a.MaterialID=b.MaterialID AND b.MinimumStockGroupID = " & minimumStockGroupID & _
            " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID " & _
            " where mg.deleted=0 and md.deleted=0 and a.deleted=0 " & sqlKeywords & " order by " & OrderParam

        GetMaterialMinimumStock = objDB.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Reads form keys of the form "MaterialID:&lt;id&gt;", whose value is the minimum amount,
    ''' together with "MaterialUnit:&lt;id&gt;", which holds the chosen UnitLargeID, and
    ''' "MinimumStockGroupIDUpdate". Each material then gets one row in MaterialMinimumStockTable,
    ''' inserted or updated.
    ''' </summary>
    Public Function AddUpdateMaterialMinimumStock(ByVal updateStaffID As Integer, ByVal Request As Object, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim l, i As Integer             'Counter
        Dim sql As String               'Hold SQL statement
        Dim retstr As String            'Return String
        Dim eachRow As String           'Hold each row
        Dim tokens() As String          'Tokens of each row
        Dim txtName As String           'Hold element name of textbox name
        Dim txtValue As String          'Hold element value of textbox
        Dim eleArr() As String          'Array of elements in XML format

        Dim namecol As System.Collections.Specialized.NameValueCollection
        Dim dt2 As DataTable
        Dim dt3 As DataTable
        Dim sqlGetUnitRatio As String


        retstr = "Test Result<br>"

        namecol = Request.Form
        eleArr = namecol.AllKeys

        For i = 0 To eleArr.GetUpperBound(0)
            eachRow = eleArr(i)
            tokens = eachRow.Split(":")
            ' Only keys with exactly one colon are considered, so "MaterialID:15" gives
            ' "MaterialID" and "15". Any other form field is ignored.
            If (tokens.Length = 2) Then
                ' The material ID, the amount and the group ID must all be numeric. If any one is
                ' not, the material is skipped without notice.
                If tokens(0) = "MaterialID" And IsNumeric(tokens(1)) And IsNumeric(Request.Form(eleArr(i))) And IsNumeric(Request.Form("MinimumStockGroupIDUpdate")) Then

                    Dim sqlSearchByMaterial = "Select MaterialID from MaterialMinimumStockTable Where MaterialID=" & tokens(1) & " AND  MinimumStockGroupID=" & Request.Form("MinimumStockGroupIDUpdate").ToString()
                    ' Whether a row already exists for this material and group decides between the
                    ' insert and the update below.
                    dt2 = objDB.List(sqlSearchByMaterial, objCnn)


                    Dim UnitLargeID As String = "MaterialUnit:" & tokens(1)
                    If IsNumeric(Request.Form(UnitLargeID)) Then

                        sqlGetUnitRatio = "SELECT * FROM UnitRatio WHERE UnitLargeID="
                        ' Only the first UnitRatio row for the chosen UnitLargeID is used. Its
                        ' UnitSmallID and UnitSmallRatio are copied into the stock row, so a unit
                        ' with no UnitRatio row fails at Rows(0).
                        dt3 = objDB.List(sqlGetUnitRatio + Request.Form(UnitLargeID), objCnn)

                        If dt2.Rows.Count = 0 Then
                            ' Thousands separators are removed before the amount goes into the
                            ' SQL, so "1,250" is stored as 1250.
                            sql = "Insert into MaterialMinimumStockTable (MinimumStockGroupID,MaterialID,SelectUnitLargeID,MinimumStock,UnitSmallID,UnitSmallRatio) " & _
                            "values (" & Request.Form("MinimumStockGroupIDUpdate").ToString() & "," & tokens(1) & "," & Request.Form(UnitLargeID) & "," & Replace(Request.Form(eleArr(i)), ",", "") + "," + dt3.Rows(0)("UnitSmallID").ToString() + "," & (dt3.Rows(0)("UnitSmallRatio").ToString() + ")")
                        Else
                            sql = "Update MaterialMinimumStockTable set MinimumStock=" & Replace(Request.Form(eleArr(i)), ",", "") & _
                                  ",SelectUnitLargeID=" & Request.Form(UnitLargeID) + ",UnitSmallID=" + dt3.Rows(0)("UnitSmallID").ToString() + ",UnitSmallRatio=" + dt3.Rows(0)("UnitSmallRatio").ToString() & _
                                  " where MaterialID=" & tokens(1) & " AND MinimumStockGroupID=" & Request.Form("MinimumStockGroupIDUpdate").ToString()
                        End If
                        objDB.sqlExecute(sql, objCnn)
                        retstr = retstr & "<br>" & sql
                    End If
                End If
            End If
        Next

        'Update last update date of Material Minimum Stock Group
        If IsNumeric(Request.Form("MinimumStockGroupIDUpdate")) Then
            Dim updateDate As String
            updateDate = DateTimeUtil.CurrentDateTime

            ' The group's UpdateDate and UpdateStaffID are stamped whenever the group ID is
            ' numeric, even when no material row changed.
            sql = "update MaterialMinimumStockGroup set UpdateDate=" & updateDate & _
                    ", UpdateStaffID = " & updateStaffID & _
                    " where MinimumStockGroupID=" & Request.Form("MinimumStockGroupIDUpdate").ToString()

            objDB.sqlExecute(sql, objCnn)

        End If
        ' The empty string is returned in every case, so the caller cannot tell from the result
        ' how many rows were saved.
        Return ""

    End Function
#End Region
End Class
