' Rebuilds the per-document-type unit settings of one material from the fields of a posted form.
' It first settles which material is meant: a MaterialID of 0 means the newest material, taken as
' the highest ID in the branch's UnitSmall ID range, or in the whole table when the branch has no
' such range. It then loads that material's small unit and the unit rows that go with it. Next it
' recreates setting group 1 and its shop list, and deletes the material's existing unit settings.
' Last, it inserts one row for each ticked unit and document type.
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports pRoMiSe.SharedClass
Imports POSMySQL.POSControl

Partial Public Class CCategory

    ''' <summary>
    ''' Request is late-bound, so its Form fields are compared with numbers through implicit
    ''' conversion. The result is always a new, empty DataTable.
    ''' </summary>
    Public Function MaterialInvenUnit_Update(ByVal SettingGroupID As Integer, _
                                             ByVal Request As Object, _
                                             ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim IsDefault As String = ""
        Dim i As Integer
        Dim objIDR As DataTable
        Dim IDRangeUnitSmallID As Integer
        Dim objm As DataTable
        Dim MaterialID As Integer
        Dim objtb As DataTable
        Dim strSQL As String = ""
        Dim ErrorInfo As String = ""

        MaterialID = Request.Form("MaterialID")
        Dim ProductLevelID As Integer = 0
        ' When AddingFromBranch is missing or not numeric, ProductLevelID stays 0, and the ID
        ' range lookup below then uses product level 0.
        If Not Request.Form("AddingFromBranch") Is Nothing Then
            If IsNumeric(Request.Form("AddingFromBranch")) = True Then
                ProductLevelID = CInt(Request.Form("AddingFromBranch"))
            End If
        End If
        IDRangeUnitSmallID = 0
        ' When no IDRangeType row is described as UnitSmall, the type ID stays 0, and the IDRange
        ' query uses type 0.
        objm = objDB.List("select * from IDRangeType WHERE Description='UnitSmall'", objCnn)
        If objm.Rows.Count > 0 Then
            IDRangeUnitSmallID = objm.Rows(0).Item("IDRangeTypeID")
        End If
        objIDR = objDB.List("select * from IDRange WHERE ProductLevelID=" & ProductLevelID.ToString & " AND IDRangeTypeID=" & IDRangeUnitSmallID.ToString, objCnn)
        ' With a range of MinID 1000 and MaxID 1999, the new material's ID is the largest
        ' MaterialID between 1000 and 1999. This assumes the material was inserted just before
        ' this call.
        If Request.Form("MaterialID") = 0 Then
            Dim strsql2 As String
            If objIDR.Rows.Count > 0 Then
                strsql2 = "select MAX(MaterialID) AS MaxID from Materials WHERE MaterialID between " & objIDR.Rows(0).Item("MinID").ToString & " AND " & objIDR.Rows(0).Item("MaxID").ToString
            Else
                strsql2 = "select MAX(MaterialID) As MaxID from Materials"
            End If
            objtb = objDB.List(strsql2, objCnn)
            MaterialID = objtb.Rows(0).Item("MaxID")
        Else
            MaterialID = Request.Form("MaterialID")
        End If
        Dim objM1 As DataTable
        ' Only the first row of the material info is read. Its UnitSmallID picks the unit rows,
        ' and the row positions 0, 1, 2 and so on are the index i used in the form field names
        ' below.
        objM1 = GetMaterialInfo(0, MaterialID, objCnn)
        Dim UnitInfo As New DataTable
        UnitInfo = GetUnitInfo(2, objM1.Rows(0).Item("UnitSmallID"), objCnn)
        ' Group 1 is hard-coded and is rewritten on every call with a fixed name. The unit rows
        ' inserted later use the SettingGroupID argument instead.
        objDB.sqlExecute("delete from materialdocumenttypeunitsettinggroup where SettingGroupID=1", objCnn)
        strSQL = "insert into materialdocumenttypeunitsettinggroup (SettingGroupID,SettingGroupName,SettingGroupNote) values (1,'Setting Unit For All Shops','')"
        objDB.sqlExecute(strSQL, objCnn)
        objDB.sqlExecute("delete from MaterialDocumentTypeUnitSettingShop where SettingGroupID=1", objCnn)
        ' The shop list becomes every ProductLevel with Deleted=0 and IsInv=1, in ascending ID
        ' order, so branches added or removed since the last save are picked up.
        Dim objP As DataTable = objDB.List("select * from ProductLevel where Deleted=0 AND IsInv=1 Order By ProductLevelID", objCnn)
        For i = 0 To objP.Rows.Count - 1
            objDB.sqlExecute("insert into MaterialDocumentTypeUnitSettingShop (SettingGroupID,ProductLevelID) values (1," & objP.Rows(i).Item("ProductLevelID").ToString & ")", objCnn)
        Next
        ' All settings for this material are removed, whatever their group or document type, so
        ' the inserts below become its complete set.
        strSQL = "delete from materialdocumenttypeunitsetting where MaterialID=" & MaterialID.ToString
        objDB.sqlExecute(strSQL, objCnn)
        ErrorInfo &= "<br>" & strSQL

        Dim objP1 As DataTable = getProp.PropertyValue(2, 1, 1, objCnn)
        If objP1.Rows.Count = 1 Then
            If objP1.Rows(0).Item("PropertyValue") = 0 Then
            End If
        End If
        '############################ Unit Setting ############################
        For i = 0 To UnitInfo.Rows.Count - 1
            If Request.Form("UnitLargeID_1_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_1") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                ' SelectUnitLargeID and UnitSmallID come from unit row i, and the document type is
                ' the literal 1.
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",1," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If


            ' Same rule for document type 7, with its own default field UnitDefault_7.
            If Request.Form("UnitLargeID_7_" & i.ToString) = 1 Then

                If Request.Form("UnitDefault_7") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",7," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

            ' Same rule for document type 3.
            If Request.Form("UnitLargeID_3_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_3") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",3," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

            ' Same rule for document type 17.
            If Request.Form("UnitLargeID_17_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_17") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",17," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

            ' Same rule for document type 39.
            If Request.Form("UnitLargeID_39_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_39") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",39," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

            ' Document type 0 is handled like the others. Its fields are UnitLargeID_0_<i> and
            ' UnitDefault_0.
            If Request.Form("UnitLargeID_0_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_0") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",0," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

            ' Same rule for document type 26, the last type checked for each unit row.
            If Request.Form("UnitLargeID_26_" & i.ToString) = 1 Then
                If Request.Form("UnitDefault_26") = i Then
                    IsDefault = "1"
                Else
                    IsDefault = "0"
                End If
                strSQL = "insert into materialdocumenttypeunitsetting (SettingGroupID,DocumentTypeID,MaterialID,SelectUnitLargeID,UnitSmallID,IsDefault) values (" & SettingGroupID.ToString & ",26," & MaterialID.ToString & "," & UnitInfo.Rows(i).Item("UnitLargeID").ToString & "," & UnitInfo.Rows(i).Item("UnitSmallID").ToString & "," & IsDefault & ")"
                objDB.sqlExecute(strSQL, objCnn)
                ErrorInfo &= "<br>" & strSQL
            End If

        Next
        ' Callers get no rows back. Everything this method produces is in the database.
        Return New DataTable

    End Function


End Class
