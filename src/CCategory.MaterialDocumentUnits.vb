' Saves and reads, for each material, which units each document type may use and which unit is its
' default, all held in materialdocumenttypeunitsetting. MaterialDocUnit_Update takes posted form
' fields, rebuilds the shared setting group 1 and its shop list, and then replaces the material's
' setting rows. UpdateUnitSetting removes those rows once none of them matches the material's
' current UnitSmallID. The other methods read the rows back. Most of them turn a UnitLevel into a
' UnitLargeID by its position in the list that GetUnitInfo(2, UnitSmallID) returns, and
' MaterialDocUnit_Update loops over that same list. Statements here are built by string
' concatenation and run through objDB on the connection the caller passes in.
Imports POSMySQL
Imports MySql.Data.MySqlClient
Partial Public Class CCategory
    ''' <summary>
    ''' Reads the form this way: a field UnitLargeID_{doc}_{unitLargeID} equal to 1 selects that
    ''' unit for that document type, and UnitDefault_{doc} holds the UnitLargeID that becomes the
    ''' default. Request is late-bound, so the form values are compared with numbers through VB
    ''' conversion.
    ''' </summary>
    Function MaterialDocUnit_Update(ByVal SettingGroupID As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As DataTable
        Dim SqlIsDefault As String = ""
        Dim j As Integer
        Dim dtShops As DataTable
        Dim strSql As String = ""
        Dim strSqlHis As String = ""

        'Update Material Document UnitSetting
        Dim dtMaterialInfo As DataTable = GetMaterialInfo(0, Request.Form("MaterialID"), objCnn)
        Dim dtUnits As New DataTable()
        ' Only the UnitLargeID/UnitSmallID pairs in dtUnits can be inserted, whatever other unit
        ' fields the form posts.
        dtUnits = GetUnitInfo(2, dtMaterialInfo.Rows(0)("UnitSmallID"), objCnn)

        'ให้ UnitSetting ใช้ Group ID=1 สำหรับทุกสาขา (ลบข้อมูลเก่าออกทั้งหมด)
        objDB.sqlExecute("delete from materialdocumenttypeunitsettinggroup where SettingGroupID=1", objCnn)
        ' The header for ID 1 is deleted just before it is inserted, so each save leaves one
        ' header row for ID 1.
        strSql = "insert into materialdocumenttypeunitsettinggroup (SettingGroupID,SettingGroupName,SettingGroupNote) values (1,'Setting Unit For All Shops','')"
        objDB.sqlExecute(strSql, objCnn)
        '--รวมสาขา
        objDB.sqlExecute("delete from MaterialDocumentTypeUnitSettingShop where SettingGroupID=1", objCnn)
        ' Only shops with Deleted=0 and IsInv=1 are linked. A shop that later stops matching drops
        ' out at the next save, because the whole list was deleted above.
        dtShops = objDB.List("select * from ProductLevel where Deleted=0 AND IsInv=1 Order By ProductLevelID", objCnn)
        For j = 0 To dtShops.Rows.Count - 1
            objDB.sqlExecute("insert into MaterialDocumentTypeUnitSettingShop (SettingGroupID,ProductLevelID) values (1," & dtShops.Rows(j)("ProductLevelID").ToString & ")", objCnn)
        Next

        'ลบเฉพาะที่เกี่ยวกับวัสดุนี้
        strSql = "delete from materialdocumenttypeunitsetting where MaterialID=" & CInt(Request.Form("MaterialID")).ToString
        objDB.sqlExecute(strSql, objCnn)
        strSqlHis = strSqlHis & "<br>" & strSql
        '---------------------------
        For j = 0 To dtUnits.Rows.Count - 1
            If Request.Form("UnitLargeID_1_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 1=ใบรับสินค้าเข้า
                If Request.Form("UnitDefault_1") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If
                ' These rows use the caller's SettingGroupID, while the shop mapping above always
                ' uses group 1.
                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",1,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If
            If Request.Form("UnitLargeID_7_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 7=โอนของ
                If Request.Form("UnitDefault_7") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If
                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",7,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

            If Request.Form("UnitLargeID_3_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 3=สั่งของ
                If Request.Form("UnitDefault_3") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If

                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",3,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

            If Request.Form("UnitLargeID_17_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 17=ใบส่งของ
                If Request.Form("UnitDefault_17") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If

                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",17,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

            If Request.Form("UnitLargeID_39_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 39=Separate Stock
                If Request.Form("UnitDefault_39") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If

                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",39,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

            If Request.Form("UnitLargeID_0_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 0=สต๊อกของ
                If Request.Form("UnitDefault_0") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If

                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",0,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

            ' Types 26 and 3 carry the same label in the comments, but they are different
            ' DocumentTypeID values and are saved as separate rows.
            If Request.Form("UnitLargeID_26_" & dtUnits.Rows(j)("UnitLargeID").ToString) = 1 Then
                ' 26=สั่งของ
                If Request.Form("UnitDefault_26") = dtUnits.Rows(j)("UnitLargeID") Then
                    SqlIsDefault = "1"
                Else
                    SqlIsDefault = "0"
                End If

                strSql = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",26,"
                strSql = strSql & CInt(Request.Form("MaterialID")).ToString & ","
                strSql = strSql & dtUnits.Rows(j)("UnitLargeID").ToString & "," & dtUnits.Rows(j)("UnitSmallID").ToString & "," & SqlIsDefault & ")"
                objDB.sqlExecute(strSql, objCnn)
                strSqlHis = strSqlHis & "<br>" & strSql
            End If

        Next
        ' Always a new empty table, so the caller learns nothing about how many rows were
        ' inserted.
        Return New DataTable
    End Function
    ''' <summary>
    ''' Clears a material's settings only when none of its setting rows uses its current UnitSmallID, for
    ''' example after its small unit was changed. A MaterialID of zero or less, or an unknown one,
    ''' does nothing.
    ''' </summary>
    Public Function UpdateUnitSetting(ByVal MaterialID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As DataTable
        Dim dtUnitSetting As DataTable

        If MaterialID > 0 Then
            dt = objDB.List("SELECT * FROM Materials WHERE MaterialID=" & MaterialID.ToString, objCnn)
            If dt.Rows.Count > 0 Then
                ' dt.Rows(0) holds the material's current small unit, so rows saved under an
                ' earlier UnitSmallID do not match this filter.
                dtUnitSetting = objDB.List("select * from materialdocumenttypeunitsetting where MaterialID=" & MaterialID.ToString & " AND UnitSmallID=" & dt.Rows(0)("UnitSmallID").ToString, objCnn)
                If dtUnitSetting.Rows.Count = 0 Then
                    ' Removes the material's rows in every SettingGroupID.
                    objDB.sqlExecute("delete from materialdocumenttypeunitsetting where MaterialID=" & MaterialID.ToString, objCnn)
                End If
            End If
        End If
        ' Returns True on every path, including when nothing was deleted.
        Return True
    End Function

    ''' <summary>
    ''' Finds the default row for DocumentTypeID 7 for one material and small unit, joined to
    ''' UnitRatio and UnitLarge so the ratio and large-unit columns come back in the same row. The
    ''' comma joins behave as inner joins, so a setting whose unit pair has no UnitRatio or
    ''' UnitLarge row is not returned.
    ''' </summary>
    Public Function GetUnitSetting(ByVal MaterialID As Integer, ByVal UnitSmallID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL As String

        SQL = "select * from materialdocumenttypeunitsetting a, UnitRatio b, UnitLarge c where a.SelectUnitLargeID=b.UnitLargeID AND b.UnitLargeID=c.UnitLargeID"
        SQL = SQL & " AND a.IsDefault=1 AND a.DocumentTypeID=7 AND a.UnitSmallID=b.UnitSmallID AND b.UnitSmallID=" & UnitSmallID.ToString
        SQL = SQL & " AND a.MaterialID=" & MaterialID.ToString
        Return objDB.List(SQL, objCnn)
    End Function
    Public Function MaterialInvenUnitName(ByVal MaterialID As Integer, ByVal UnitLevel As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim dtUnits As DataTable = New DataTable()
        Dim i As Integer
        dt = objDB.List("select * from Materials where MaterialID=" & MaterialID.ToString, objCnn)
        ' A missing material still gets a label instead of an exception: level 0 gives "Small
        ' Unit" and level 2 gives "Large 2".
        If dt.Rows.Count = 0 Then
            If UnitLevel = 0 Then
                Return "Small Unit"
            Else
                Return "Large " & UnitLevel.ToString
            End If
        End If
        dtUnits = GetUnitInfo(2, dt.Rows(0)("UnitSmallID"), objCnn)
        ' The level is a position in dtUnits. With three rows, UnitLevel 1 returns the second
        ' row's UnitLargeName, while 3 or a negative level falls through to the fallback label.
        For i = 0 To dtUnits.Rows.Count - 1
            If i = UnitLevel Then
                Return dtUnits.Rows(i)("UnitLargeName")
            End If
        Next
        Return "Large " & UnitLevel.ToString 'ถ้าไม่เจอ i = UnitLevel แต่ถ้าไม่ ให้ return ตัวนี้ออกไป
    End Function

    ''' <summary>
    ''' Returns two tables. The return value holds the material's setting rows for one group, and
    ''' dtMaterialUnit receives the unit ratios that can be chosen.
    ''' </summary>
    Public Function GetMaterialAllInvenUnitAndUnitInfo(ByVal objCnn As MySqlConnection, ByVal settingGroupID As Integer,
                                                       ByVal materialID As Integer, ByRef dtMaterialUnit As DataTable) As DataTable
        Dim sSql As String
        ' Only ratios with Deleted=0 are included, smallest UnitSmallRatio first. The comma joins
        ' drop any ratio whose UnitSmall or UnitLarge row is missing.
        sSql = "Select m.MaterialID, m.MaterialCode, m.MaterialName, " & _
               "ur.UnitLargeID, ur.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, " & _
               " ur.UnitLargeRatio, ur.UnitSmallRatio " & _
               "From Materials m, UnitSmall us, UnitRatio ur, UnitLarge ul " & _
               "Where m.MaterialID = " & materialID & " AND us.UnitSmallID = m.UnitSmallID " & _
               "AND us.UnitSmallID = ur.UnitSmallID AND  ur.UnitLargeID = ul.UnitLargeID " & _
               "AND ur.Deleted = 0 " & _
               "Order By ur.UnitSmallRatio "
        ' The ByRef argument is replaced by a new table; the caller's old table is not filled.
        dtMaterialUnit = objDB.List(sSql, objCnn)

        ' Ordered by DocumentTypeID, then SelectUnitLargeID, so each document type's rows sit
        ' together in the same order each time.
        sSql = "Select * From MaterialDocumentTypeUnitSetting Where SettingGroupID = " & settingGroupID & _
               " AND MaterialID = " & materialID & " Order By DocumentTypeID, SelectUnitLargeID "
        Return objDB.List(sSql, objCnn)
    End Function


    ''' <summary>
    ''' Returns the setting rows for one group, document type and material whose large unit sits at
    ''' UnitLevel in the material's unit list. IsDefault can narrow this to default or non-default
    ''' rows.
    ''' </summary>
    Public Function MaterialInvenUnit(ByVal SettingGroupID As Integer, ByVal DocumentTypeID As Integer, ByVal MaterialID As Integer, _
                                      ByVal UnitLevel As Integer, ByVal IsDefault As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SqlAdd As String = ""
        Dim dt As DataTable
        Dim SQL As String
        Dim dtUnits As DataTable = New DataTable()
        Dim i As Integer
        Dim UnitLargeID As Integer
        ' A MaterialID of 0 returns an empty table without any query.
        If MaterialID = 0 Then 'กรณีวัสดุ Temp
            Return New DataTable
        End If
        ' Any other unknown MaterialID leaves dt empty, and dt.Rows(0) on the lines below throws.
        dt = objDB.List("select * from Materials where MaterialID=" & MaterialID.ToString, objCnn)

        dtUnits = GetUnitInfo(2, dt.Rows(0)("UnitSmallID"), objCnn)
        UnitLargeID = 0
        ' UnitLevel 1 picks the second unit row. An out-of-range level leaves UnitLargeID at 0, so
        ' the query matches only rows whose SelectUnitLargeID is 0.
        For i = 0 To dtUnits.Rows.Count - 1
            If i = UnitLevel Then
                UnitLargeID = dtUnits.Rows(i)("UnitLargeID")
                Exit For
            End If
        Next

        ' A negative IsDefault adds no filter, so both default and non-default rows come back. 0
        ' or 1 keeps only rows with that flag.
        If IsDefault >= 0 Then SqlAdd = SqlAdd & " AND IsDefault=" & IsDefault.ToString

        ' Filtering on the material's current UnitSmallID hides rows saved under an earlier small
        ' unit.
        SQL = "select * from materialdocumenttypeunitsetting Where SettingGroupID = " & SettingGroupID.ToString & " AND DocumentTypeID = " & DocumentTypeID.ToString & _
            " AND  MaterialID = " & MaterialID.ToString & " AND SelectUnitLargeID = " & UnitLargeID.ToString & " AND  UnitSmallID=" & dt.Rows(0)("UnitSmallID").ToString & SqlAdd

        Return objDB.List(SQL, objCnn)
    End Function
End Class
