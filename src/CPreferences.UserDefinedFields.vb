' Saves and reads the values of user-defined fields for member and staff records. AddUpdateUDD
' walks the posted form keys that name a field type and a field ID. For each one it writes the
' current value row (HistoryGroupID 0) in UserDefineValue, using an insert-or-update chosen per
' field type, and free text goes through ExecuteWithText as a bound parameter. UDDValue and
' UDDValue1 read stored values back joined to their options, while GetUDDGInfo and GetUDDGInfo1
' list the field groups. Every method runs on the caller's MySqlConnection and narrows its query
' by appending optional AND clauses.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.HttpContext
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports DynamicProperty.CDynamic
Imports CostingClass.ClsPreferences
Imports pRoMiSeUtil.UtilText
Partial Public Class CPreferences
#Region "User Define Field"
    ''' <summary>
    ''' Returns an empty string and writes nothing when MemberOrStaff is not numeric, otherwise
    ''' returns "Success" after processing every field key in the form.
    ''' </summary>
    Public Function AddUpdateUDD(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        AddUpdateUDD = ""
        Dim dt As New DataTable
        Dim objValue() As String
        Dim objValue1() As String
        Dim key As String
        Dim i As Integer
        Dim ArrLen As Integer
        Dim ID As String
        Dim arrIDValue() As String
        Dim MemberStaffID As Integer
        Dim SqlValue As String = ""
        Dim qrList As DataTable
        If Not IsNumeric(Request.Form("MemberOrStaff")) Then
            Exit Function
        End If
        Dim MemberOrStaffValue As String = SqlNumber(Request.Form("MemberOrStaff").ToString)
        ' An ID of 0 means a record that was just created. For a member (MemberOrStaff 1) it is
        ' taken as the highest MemberID below 100000, and for a staff record as the highest StaffID.
        If Request.Form("MemberStaffID") = 0 Then
            qrList = objDB.List(If(Request.Form("MemberOrStaff") = 1, "SELECT MAX(MemberID) AS MaxID FROM Members WHERE MemberID < 100000", "SELECT MAX(StaffID) AS MaxID FROM Staffs"), objCnn)
            MemberStaffID = qrList.Rows(0)("MaxID")
        Else
            MemberStaffID = CInt(Request.Form("MemberStaffID"))
        End If

        Dim nvc As System.Collections.Specialized.NameValueCollection = Request.Form
        objValue = nvc.AllKeys
        ArrLen = objValue.GetUpperBound(0)
        For i = 0 To ArrLen
            ' Only keys containing _ID are field inputs. A key such as x_ID:1:7 splits on colons
            ' into the field type (1) and the UDDID (7), and keys whose third part is not numeric
            ' are skipped.
            If objValue(i).IndexOf("_ID") <> -1 Then
                arrIDValue = objValue(i).Split(":")
                ID = arrIDValue(2)
                If Not IsNumeric(ID) Then Continue For
                ID = SqlNumber(ID)
                SqlValue &= "<br>ID=" & ID & ":: Value=" & Request.Form(objValue(i)).ToString & ":: Type=" & arrIDValue(1)
                Select Case arrIDValue(1)
                    Case CStr(1) 'text
                        ' A blank text value leaves any stored row untouched rather than clearing
                        ' it. The count decides between insert and update, so each record keeps
                        ' one current row per field.
                        If Trim(Request.Form(objValue(i)).ToString) <> "" Then
                            dt = objDB.List("SELECT count(*) AS totalRecord FROM UserDefineValue WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                            If dt.Rows(0)("totalRecord") = 0 Then
                                ExecuteWithText("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVText) values (" & MemberStaffID.ToString & "," & MemberOrStaffValue & "," & ID & ",@UDVText)", Trim(Request.Form(objValue(i)).ToString), objCnn)
                            Else
                                ' The update resets the numeric, option and date columns, so the
                                ' row holds only the text value.
                                ExecuteWithText("UPDATE UserDefineValue SET UDVText=@UDVText,UDVValue=0,OptionID=0,UDVDate=NULL WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, Trim(Request.Form(objValue(i)).ToString), objCnn)
                            End If
                        End If
                    Case CStr(2) 'Numeric
                        ' A non-numeric entry leaves the stored value as it is; a numeric one
                        ' replaces it and clears the text, option and date columns.
                        If IsNumeric(Request.Form(objValue(i)).ToString) Then
                            Dim NumValue As String = SqlNumber(Request.Form(objValue(i)).ToString)
                            dt = objDB.List("SELECT count(*) AS totalRecord FROM UserDefineValue WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                            If dt.Rows(0)("totalRecord") = 0 Then
                                objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVValue) values (" & MemberStaffID.ToString & "," & MemberOrStaffValue & "," & ID & "," & NumValue & ")", objCnn)
                            Else
                                objDB.sqlExecute("UPDATE UserDefineValue SET UDVValue=" & NumValue & ",UDVText=NULL,OptionID=0,UDVDate=NULL WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                            End If
                        End If
                    Case CStr(3), CStr(4) 'checkbox, option button
                        Dim SplitOptionID() As String = Request.Form(objValue(i)).Split(","c)
                        ' Options are replaced, not merged. All option rows for this field are
                        ' deleted, then one row is inserted per non-zero ID in the comma-separated
                        ' value, so a posted 3,0,8 leaves rows for options 3 and 8. The OptionID
                        ' <> 0 condition spares rows that hold no option.
                        objDB.sqlExecute("DELETE FROM UserDefineValue WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID & " AND OptionID <> 0 ", objCnn)
                        Dim J As Integer
                        For J = 0 To SplitOptionID.Length - 1
                            If CDbl(SplitOptionID(J)) <> 0 Then
                                objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,OptionID) values (" & MemberStaffID.ToString & "," & MemberOrStaffValue & "," & ID & "," & SqlNumber(SplitOptionID(J)) & ")", objCnn)
                            End If
                        Next
                    Case CStr(5) 'Date Time
                        ' The day, month and year inputs share the type and field ID in their
                        ' keys, so the date is handled once, on the dd_ID key. The mm_ID and yy_ID
                        ' keys also reach this case but do nothing.
                        If objValue(i).IndexOf("dd_ID") <> -1 Then
                            Dim DateID As String = "dd_ID:" & arrIDValue(1) & ":" & arrIDValue(2)
                            Dim MonthID As String = "mm_ID:" & arrIDValue(1) & ":" & arrIDValue(2)
                            Dim YearID As String = "yy_ID:" & arrIDValue(1) & ":" & arrIDValue(2)
                            Dim qr As DataTable = PropertyInfo(1, objCnn)
                            Dim cyear As Integer
                            ' A non-numeric year leaves cyear at 0. When the property's
                            ' YearSetting is 1, 543 is subtracted from the entered year, so an
                            ' entry of 2600 becomes 2057.
                            If IsNumeric(Request.Form(YearID)) Then
                                If qr.Rows(0)("YearSetting") = 1 Then
                                    cyear = Request.Form(YearID) - 543
                                Else
                                    cyear = CInt(Request.Form(YearID))
                                End If
                            End If

                            Dim datet As String = GlobalFunction.FormatDate((Request.Form(DateID)), Request.Form(MonthID), cyear.ToString)
                            ' datet is placed into the SQL unquoted, so the statement succeeds
                            ' only if FormatDate returns a usable SQL value. An InvalidDate or
                            ' empty result instead deletes the stored row for this field.
                            If Trim(datet) <> "InvalidDate" And Trim(datet) <> "" Then
                                dt = objDB.List("SELECT count(*) AS totalRecord FROM UserDefineValue WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                                If dt.Rows(0)("totalRecord") = 0 Then
                                    objDB.sqlExecute("INSERT INTO UserDefineValue (MemberStaffID,MemberOrStaff,UDDID,UDVDate) values (" & MemberStaffID.ToString & "," & MemberOrStaffValue & "," & ID & "," & datet & ")", objCnn)
                                Else
                                    objDB.sqlExecute("UPDATE UserDefineValue SET UDVDate=" & datet & ",UDVText=NULL,UDVValue=0,OptionID=0 WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                                End If
                            Else
                                objDB.sqlExecute("DELETE FROM UserDefineValue WHERE HistoryGroupID=0 AND MemberOrStaff = " & MemberOrStaffValue & " AND MemberStaffID = " & MemberStaffID.ToString & " AND UDDID=" & ID, objCnn)
                            End If
                        End If
                End Select
            End If
        Next
        Return "Success"
    End Function

    Private Sub ExecuteWithText(ByVal Sql As String, ByVal TextValue As String, ByVal objCnn As MySqlConnection)
        If objCnn.State <> ConnectionState.Open Then objCnn.Open()
        Using cmd As New MySqlCommand(Sql, objCnn)
            cmd.Parameters.AddWithValue("@UDVText", TextValue)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' UDDID, MemberOrStaff and HistoryGroupID filter only when greater than 0. MemberStaffID also
    ''' filters at 0, so pass a negative number to get all records. With HistoryGroupID 0 no history
    ''' filter applies, so both current and historical rows come back.
    ''' </summary>
    Public Function UDDValue(ByVal MemberStaffID As Integer, ByVal MemberOrStaff As Integer, ByVal UDDID As Integer, ByVal HistoryGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String = ""
        Dim SqlFind As String = ""
        If UDDID > 0 Then
            SqlFind &= " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberStaffID >= 0 Then
            SqlFind &= " AND MemberStaffID=" & MemberStaffID.ToString
        End If
        If MemberOrStaff > 0 Then
            SqlFind &= " AND MemberOrStaff=" & MemberOrStaff.ToString
        End If
        If HistoryGroupID > 0 Then
            SqlFind &= " AND HistoryGroupID=" & HistoryGroupID.ToString
        End If
        ' WHERE 0=0 lets each optional filter begin with AND. The left join keeps text, number and
        ' date rows whose OptionID matches no option.
        Sql = "SELECT * FROM UserDefineValue a LEFT OUTER JOIN UserDefineOption b ON a.OptionID=b.OptionID WHERE 0=0 " & SqlFind & " Order By MemberStaffID,a.UDDID"
        Return objDB.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Starts from the field definitions, so a field with no stored value still appears with NULL
    ''' value columns. The MemberStaffID and b.MemberOrStaff filters compare those NULL columns and
    ''' so drop such fields. Unlike UDDValue, a MemberStaffID of 0 means no filter here.
    ''' </summary>
    Public Function UDDValue1(ByVal MemberStaffID As Integer, ByVal MemberOrStaff As Integer, ByVal UDDID As Integer, ByVal HistoryGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String = ""
        Dim SqlFind As String = ""
        If UDDID > 0 Then
            SqlFind &= " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberStaffID > 0 Then
            SqlFind &= " AND MemberStaffID=" & MemberStaffID.ToString
        End If
        If MemberOrStaff > 0 Then
            SqlFind &= " AND b.MemberOrStaff=" & MemberOrStaff.ToString
        End If
        If HistoryGroupID > 0 Then
            SqlFind &= " AND HistoryGroupID=" & HistoryGroupID.ToString
        End If
        Sql = "SELECT a.*,b.*,c.OptionID,c.OptionName FROM UserDefineData a LEFT OUTER JOIN UserDefineValue b ON a.UDDID=b.UDDID LEFT OUTER JOIN UserDefineOption c ON b.OptionID=c.OptionID WHERE 0=0 " & SqlFind & " Order By MemberStaffID,a.UDDID"
        Return objDB.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Lists non-deleted field groups, optionally narrowed to one group or to member or staff
    ''' groups, ordered by UDDGOrder then name.
    ''' </summary>
    Public Function GetUDDGInfo(ByVal UDDGID As Integer, ByVal MemberOrStaff As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String = ""
        Dim SqlFind As String = ""
        If UDDGID > 0 Then
            SqlFind &= " AND UDDGID=" & UDDGID.ToString
        End If
        If MemberOrStaff > 0 Then
            SqlFind &= " AND MemberOrStaff=" & MemberOrStaff.ToString
        End If
        Sql = "SELECT * FROM UserDefineDataGroup WHERE deleted=0 " & SqlFind & " Order By UDDGOrder,UDDGName"
        GetUDDGInfo = New DataTable
        GetUDDGInfo = objDB.List(Sql, objCnn)
    End Function

    ''' <summary>
    ''' Counts non-deleted fields per non-deleted group. TypeID 1 keeps fields whose UDDPropID is 1
    ''' or 3, TypeID 2 keeps those with 2 or 3, and any other TypeID keeps all. So a group holding
    ''' one field each of property 1, 2 and 3 reports a total of 2 for either TypeID.
    ''' </summary>
    Public Function GetUDDGInfo1(ByVal TypeID As Integer, ByVal UDDGID As Integer, ByVal MemberOrStaff As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String = ""
        Dim SqlFind As String = ""
        If TypeID = 1 Then
            SqlFind &= " AND b.UDDPropID IN (1,3)"
        ElseIf TypeID = 2 Then
            SqlFind &= " AND b.UDDPropID IN (2,3)"
        End If
        If UDDGID > 0 Then
            SqlFind &= " AND a.UDDGID=" & UDDGID.ToString
        End If
        If MemberOrStaff > 0 Then
            SqlFind &= " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If
        ' The inner join and GROUP BY omit any group with no matching field, so an empty group
        ' never appears with a total of 0.
        Sql = "SELECT a.UDDGID,a.UDDGName,count(*) AS total FROM UserDefineDataGroup a, UserDefineData b WHERE a.deleted=0 AND b.deleted=0 AND a.UDDGID=b.UDDGID " & SqlFind & " GROUP By a.UDDGID,a.UDDGName Order By UDDGOrder,UDDGName"
        GetUDDGInfo1 = New DataTable
        GetUDDGInfo1 = objDB.List(Sql, objCnn)
    End Function

#End Region

End Class
