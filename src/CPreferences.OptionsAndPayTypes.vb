' Reads and writes back-office configuration through the shared objDB helper on a connection the
' caller supplies. It covers user-defined member or staff fields and their options, image folder
' numbers, display lists, system type and edition lookups, payment type groups and payment types.
' Most queries add " AND column=value" filters to a fixed WHERE clause, and a filter is skipped
' when its argument sits below a per-method threshold, so callers pass 0 or -1 to mean "any". New
' group and pay type IDs are the current maximum plus one, and string inputs to the pay type
' writers pass through EscapeSqlText before being quoted. Deletes set Deleted=1, except options
' and pay type groups, whose rows are removed.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class CPreferences

    '****************
    'Member Define   '
    '****************

    'Get Value Group of Member
    Public Function UDDValueGroup(ByVal UDDGID As Integer, ByVal MemberStaffID As Integer, ByVal MemberOrStaff As Integer, ByVal UDDID As Integer, ByVal HistoryGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' UDDID, MemberStaffID and UDDGID filter only when above 0, while MemberOrStaff and
        ' HistoryGroupID filter from 0 upward, so -1 turns those two off and 0 is a real value.
        ' For example, UDDID=0, MemberStaffID=15, MemberOrStaff=-1, HistoryGroupID=0, UDDGID=3
        ' gives " AND MemberStaffID=15 AND HistoryGroupID=0 AND a.UDDGID=3".
        Dim strSQL As String
        Dim strSqlPro As String = ""

        If UDDID > 0 Then
            strSqlPro = strSqlPro + " AND a.UDDID=" + UDDID.ToString
        End If

        'Add newly
        If MemberStaffID > 0 Then
            strSqlPro = strSqlPro + " AND MemberStaffID=" + MemberStaffID.ToString
        End If

        If MemberOrStaff >= 0 Then
            strSqlPro = strSqlPro + " AND b.MemberOrStaff=" + MemberOrStaff.ToString
        End If

        If HistoryGroupID >= 0 Then
            strSqlPro = strSqlPro + " AND HistoryGroupID=" + HistoryGroupID.ToString
        End If

        If UDDGID > 0 Then
            strSqlPro = strSqlPro + " AND a.UDDGID=" + UDDGID.ToString
        End If
        'End add newly

        strSQL = "SELECT a.*,b.*,c.OptionID,c.OptionName FROM UserDefineData a" +
       " LEFT OUTER JOIN UserDefineValue b ON a.UDDID=b.UDDID" +
       " LEFT OUTER JOIN UserDefineOption c ON b.OptionID=c.OptionID" +
       " WHERE a.Deleted=0 " + strSqlPro + " Order By MemberStaffID,a.UDDID"
        ' Both joins are LEFT OUTER, so a definition with no stored value still returns one row
        ' whose b and c columns are null. A filter on b.MemberOrStaff drops such rows, because a
        ' null never equals the given number. Rows come grouped by MemberStaffID, then by
        ' definition.
        UDDValueGroup = objDB.List(strSQL, objCnn)
    End Function

    Public Function DelUDD(ByVal DelType As Integer, ByVal DelID As Integer,
                           ByVal objCnn As MySqlConnection) As String
        ' DelType 1 marks one definition deleted by UDDID. DelType 2 marks every definition of the
        ' group deleted and then the group row. Any other DelType, or a DelID of 0 or less, writes
        ' nothing, yet the method still returns "Success" because no outcome is checked.
        Dim strSql As String = ""
        '1 is Del UDD
        '2 is Del UDD Group

        If DelType = 1 Then
            If DelID > 0 Then
                strSql = "UPDATE UserDefineData SET deleted=1" + _
                " WHERE UDDID=" + DelID.ToString
                Call objDB.sqlExecute(strSql, objCnn)
            End If
        ElseIf DelType = 2 Then
            If DelID > 0 Then
                Dim strSql1 As String
                strSql = "UPDATE UserDefineData SET deleted=1" + _
                               " WHERE UDDGID=" + DelID.ToString
                strSql1 = "UPDATE UserDefineDataGroup SET deleted=1" + _
                              " WHERE UDDGID=" + DelID.ToString
                Call objDB.sqlExecute(strSql, objCnn)
                Call objDB.sqlExecute(strSql1, objCnn)
            End If
        End If
        Return "Success"
    End Function

    Public Function GetFolder(ByVal TableName As String, ByVal TableKey As String, ByVal IDValue As Integer,
                              ByVal objCnn As MySqlConnection) As Integer
        ' Returns the stored ImageFolder of the row when it is non-zero, otherwise one more than
        ' the highest ImageFolder in the table. IFNULL turns an empty table's null maximum into 0,
        ' so the first folder is 1. TableName and TableKey go into the SQL text as identifiers, so
        ' they must name a table with an ImageFolder column and its key column.
        Dim dt, dtMax As DataTable
        dtMax = objDB.List("SELECT IFNULL(MAX(ImageFolder),0) AS MaxFolderID FROM " + TableName, objCnn)
        If IDValue = 0 Then
            ' IDValue 0 stands for a row not yet saved, so it always gets a fresh number. Example:
            ' with highest folder 7 this returns 8.
            GetFolder = dtMax.Rows(0)("MaxFolderID") + 1

        Else
            dt = objDB.List("SELECT ImageFolder FROM " + TableName + " WHERE " + TableKey + "=" + IDValue.ToString, objCnn)
            If dt.Rows.Count > 0 Then
                ' A row that exists but has no folder yet (0) also gets the next number. With
                ' highest 7, a row holding 0 gets 8 and a row holding 5 keeps 5.
                If dt.Rows(0)("ImageFolder") = 0 Then
                    GetFolder = dtMax.Rows(0)("MaxFolderID") + 1
                Else
                    GetFolder = CInt(dt.Rows(0)("ImageFolder"))
                End If
            Else
                ' An ID with no matching row is treated the same as a new row.
                GetFolder = dtMax.Rows(0)("MaxFolderID") + 1
            End If
        End If
    End Function

    Public Function GetOptionInfo(ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Lists the options of one user-defined field in OptionID order. A field with no options
        ' gives an empty table.
        GetOptionInfo = objDB.List("SELECT * FROM UserDefineOption where UDDID=" + UDDID.ToString + " Order by OptionID", objCnn)
    End Function

    Public Function DeleteOption(ByVal OptionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable

        ' An option is removed only when no UserDefineValue row refers to it. Otherwise nothing
        ' changes and the returned text explains why, so callers tell the outcomes apart by
        ' comparing the result with "Success".
        dt = objDB.List("SELECT count(*) As totalRecord FROM UserDefineValue WHERE OptionID=" + OptionID.ToString, objCnn)
        If dt.Rows(0)("totalRecord") = 0 Then
            Call objDB.sqlExecute("DELETE FROM UserDefineOption WHERE OptionID=" + OptionID.ToString, objCnn)
            DeleteOption = "Success"
        Else
            DeleteOption = "Cannot be deleted because this option has been linked to member data"
        End If
    End Function

    Public Function DisplayListMember(ByVal DisplayID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSqlPro As String = ""

        ' The filter applies for any DisplayID of -1 or more, so -1 selects rows whose DisplayID
        ' is -1. Only values below -1, such as -2, return the whole table. "WHERE 0=0" lets each
        ' added filter begin with AND.
        If DisplayID >= -1 Then
            strSqlPro = strSqlPro + " AND DisplayID=" + DisplayID.ToString
        End If

        Dim strSql As String
        strSql = "SELECT * FROM DisplayListMemberDescription WHERE 0=0 " + strSqlPro + " ORDER BY DisplayID"
        DisplayListMember = objDB.List(strSql, objCnn)

    End Function

    Public Function GetSystemType(ByVal objCnn As MySqlConnection) As DataTable
        ' Both lookups return the whole table, unfiltered and ordered by their ID column.
        GetSystemType = objDB.List("select * from SystemType Order By SystemTypeID", objCnn)
    End Function

    Public Function GetSystemEdition(ByVal objCnn As MySqlConnection) As DataTable
        GetSystemEdition = objDB.List("select * from SystemEdition Order By SystemEditionID", objCnn)
    End Function

    Public Function DelPayTypeGroup(ByVal PayTypeGroupID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As DataTable
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        ' Removes every language row of the group at once, since AddUpdatePayTypeGroup stores one
        ' row per LangID under the same PayTypeGroupID. PayType rows are not touched here, and the
        ' result is always True.
        strSql = "delete from PayTypeGroup where PayTypeGroupID= " + PayTypeGroupID.ToString
        objDB.sqlExecute(strSql, objCnn)
        Return True
    End Function

    Public Function PaymentGroup(ByVal PayTypeGroupID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim strSql, strSqlPro, strSqlPro1 As String
        strSqlPro = ""
        strSqlPro1 = ""

        ' A PayTypeGroupID of 0 or more filters both the count query (strSqlPro1) and the final
        ' select (strSqlPro). LangID applies only to the final select over PayTypeGroup, so counts
        ' are taken over all pay types of the group.
        If PayTypeGroupID >= 0 Then
            strSqlPro = strSqlPro + " AND a.PayTypeGroupID=" + PayTypeGroupID.ToString
            strSqlPro1 = strSqlPro1 + " AND PayTypeGroupID=" + PayTypeGroupID.ToString
        End If

        If LangID > 0 Then
            strSqlPro = strSqlPro + " AND LangID=" + LangID.ToString
        End If

        ' Counts non-deleted pay types per group. Example: if group 1 has three live pay types and
        ' group 2 has none, this yields only the row (1,3), with no row at all for group 2.
        strSql = "select PayTypeGroupID,count(*) as totalRecord from PayType where Deleted=0 " + strSqlPro1 + " group by PayTypeGroupID"
        ' Per-group counts are staged in a temporary table of this connection. It is dropped first so that a leftover copy
        ' cannot make the CREATE fail.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyPayTypeGroup", objCnn)
        ' A temporary table belongs to the session that made it, so the insert and the later join
        ' must run on this same objCnn.
        objDB.sqlExecute("create temporary table DummyPayTypeGroup (PayTypeGroupID int, totalRecord int)", objCnn)
        objDB.sqlExecute("insert into DummyPayTypeGroup " + strSql, objCnn)

        ' The left join keeps groups that have no counted pay types, and the IF turns their null
        ' count into 0, so group 2 above is listed with totalRecord 0. Each group appears once per
        ' language row unless LangID narrows it.
        strSql = "select a.*,IF(b.totalRecord is NULL,0,b.totalRecord) AS totalRecord from PayTypeGroup a left outer join DummyPayTypeGroup b ON a.PayTypeGroupID=b.PayTypeGroupID where 0=0 " + strSqlPro + " order by PayTypeGroupID"
        dt = objDB.List(strSql, objCnn)
        ' dt is already filled at this point, so dropping the staging table does not affect the
        ' returned rows.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayTypeGroup", objCnn)
        Return dt
    End Function

    Public Function AddUpdatePayTypeGroup(ByVal PayTypeGroupID As Integer, ByVal PayTypeGroupNameEng As String,
                                          ByVal PayTypeGroupNameThai As String, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        ' Both names must be non-blank after trimming; otherwise nothing is written and "Success"
        ' is still returned. PayTypeGroupNameEng is stored under LangID 1 and PayTypeGroupNameThai
        ' under LangID 2, in two rows that share one PayTypeGroupID.
        If Trim(PayTypeGroupNameEng) <> "" And Trim(PayTypeGroupNameThai) <> "" Then

            ' -1 means create, and any other ID updates. The new ID is the highest PayTypeGroupID
            ' plus one. On an empty table MAX returns DBNull, which fails IsNumeric, so the first
            ' group gets 1. Groups 1 to 4 give 5.
            If PayTypeGroupID = -1 Then
                dt = objDB.List("select Max(PayTypeGroupID) AS MaxID from PayTypeGroup", objCnn)
                If IsNumeric(dt.Rows(0)("MaxID")) Then
                    I = dt.Rows(0)("MaxID") + 1
                Else
                    I = 1
                End If

                objDB.sqlExecute("insert into PayTypeGroup (PayTypeGroupID,LangID,PayTypeGroupName)" + _
                                " values (" + I.ToString + ",1,'" + EscapeSqlText(PayTypeGroupNameEng) + "')", objCnn)
                objDB.sqlExecute("insert into PayTypeGroup (PayTypeGroupID,LangID,PayTypeGroupName)" + _
                                " values (" + I.ToString + ",2,'" + EscapeSqlText(PayTypeGroupNameThai) + "')", objCnn)

            Else
                ' Each update matches both PayTypeGroupID and LangID, so if one language row is
                ' missing, that name is not stored and no row is created for it.
                objDB.sqlExecute("update PayTypeGroup set PayTypeGroupName='" + EscapeSqlText(PayTypeGroupNameEng) + "'" + _
                                 " where PayTypeGroupID=" + PayTypeGroupID.ToString + " AND LangID=1", objCnn)
                objDB.sqlExecute("update PayTypeGroup set PayTypeGroupName='" + EscapeSqlText(PayTypeGroupNameThai) + "'" + _
                                " where PayTypeGroupID=" + PayTypeGroupID.ToString + " AND LangID=2", objCnn)
            End If

        End If
        Return "Success"
    End Function

    Public Function DelPayType(ByVal PayTypeID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt, dt1 As DataTable
        Dim strSql, strSqlPro As String
        strSqlPro = ""
        ' The delete statement is built first but runs last, after any linked document types have
        ' been marked deleted.
        strSql = "update PayType set Deleted=1 where TypeID= " + PayTypeID.ToString

        'check delete OtherReceiptDocType
        dt = objDB.List("select * from PayType where TypeID=" + PayTypeID.ToString, objCnn)
        ' Takes Rows(0) without a count check, so PayTypeID must match an existing pay type.
        If dt.Rows(0)("IsOtherReceipt") = 1 Then
            dt1 = objDB.List("select * from PaymentTypeMaterialDocument where PayTypeID=" + PayTypeID.ToString, objCnn)
            If dt1.Rows.Count > 0 Then
                ' For an other-receipt pay type, the sale and void document types in its first
                ' link row are marked deleted by one IN list. For example, IDs 21 and 22 give "IN
                ' (21,22)".
                objDB.sqlExecute("update DocumentType SET Deleted=1 where DocumentTypeID IN (" + dt1.Rows(0)("SaleDocumentTypeID").ToString + "," + dt1.Rows(0)("VoidDocumentTypeID").ToString + ")", objCnn)
            End If
        End If

        objDB.sqlExecute(strSql, objCnn)
        Return True
    End Function

    Public Function PayTypeData(ByVal PayTypeGroupID As Integer, ByVal PayTypeID As Integer,
                                ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As DataTable
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        ' Each filter applies only above 0, so 0 means all. The comma join is an inner join: pay
        ' types whose group has no row are left out. Without LangID, each pay type appears once
        ' per language row of its group, for example twice for a group with LangID 1 and 2.
        If PayTypeGroupID > 0 Then
            strSqlPro = strSqlPro + " AND a.PayTypeGroupID=" + PayTypeGroupID.ToString
        End If

        If PayTypeID > 0 Then
            strSqlPro = strSqlPro + " AND a.TypeID=" + PayTypeID.ToString
        End If

        If LangID > 0 Then
            strSqlPro = strSqlPro + " AND b.LangID=" + LangID.ToString
        End If

        strSql = "select a.*,b.PayTypeGroupName from PayType a, PayTypeGroup b " + _
                    " where a.PayTypeGroupID=b.PayTypeGroupID AND a.Deleted=0 " + strSqlPro + " order by a.PayTypeGroupID,a.TypeID"
        dt = objDB.List(strSql, objCnn)

        Return dt
    End Function

    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String,
                                     ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String,
                                     ByVal IsVAT As Integer, ByVal IsRequire As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        ' PayTypeID 0 creates and any other value updates that TypeID. The new TypeID is the
        ' highest existing one plus one, or 1 for an empty table. IsSale is set to 1, Deleted to
        ' 0, and PayTypeCode to "c" plus the new ID, so TypeID 12 gets "c12".
        If PayTypeID = 0 Then
            dt = objDB.List("select Max(TypeID) AS MaxID from PayType", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                I = dt.Rows(0)("MaxID") + 1
            Else
                I = 1
            End If

            ' This overload has no IsOtherReceipt argument and runs outside a transaction, so that
            ' column takes the table's default.
            objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent," +
            "IsVAT,IsRequire,IsSale,Deleted,PayTypeCode) values (" +
                            I.ToString + ",'" + EscapeSqlText(PayType) + "'," +
                            PayTypeGroupID.ToString + ",'" + EscapeSqlText(DisplayName) + "','" +
                            EscapeSqlText(PrepaidDiscountPercent) + "'," + IsVAT.ToString + "," +
                            IsRequire.ToString + ",1,0,'c" + I.ToString + "')", objCnn)
        Else
            ' The update leaves IsSale, Deleted and PayTypeCode as they are, so a deleted pay type
            ' stays deleted.
            objDB.sqlExecute("update PayType set PayType='" + EscapeSqlText(PayType) + "',PayTypeGroupID=" + PayTypeGroupID.ToString + "," +
                            "DisplayName='" + EscapeSqlText(DisplayName) + "',PrepaidDiscountPercent='" + EscapeSqlText(PrepaidDiscountPercent) + "'," +
                            "IsVAT=" + IsVAT.ToString + ",IsRequire=" + IsRequire.ToString + " where TypeID=" + PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String,
                                 ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String,
                                 ByVal IsVAT As Integer, ByVal IsRequire As Integer,
                                 ByVal IsOtherReceipt As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        ' Uses the same ID and code rule as the shortest overload. When IsOtherReceipt is 1, the
        ' insert and AddOtherReceiptDocType are both given one serializable transaction on objCnn.
        If PayTypeID = 0 Then
            dt = objDB.List("select Max(TypeID) AS MaxID from PayType", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                I = dt.Rows(0)("MaxID") + 1
            Else
                I = 1
            End If


            Dim tr As MySqlTransaction
            tr = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try

                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent," + _
                            "IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt) values (" +
                            I.ToString + ",'" + EscapeSqlText(PayType) + "'," + _
                            PayTypeGroupID.ToString + ",'" + EscapeSqlText(DisplayName) + "','" + _
                            EscapeSqlText(PrepaidDiscountPercent) + "'," + IsVAT.ToString + "," + _
                            IsRequire.ToString + ",1,0,'c" + I.ToString + "'," + IsOtherReceipt.ToString + ")", objCnn, tr)

                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(I, DisplayName, objCnn, tr)
                End If

                ' Commit happens only after the insert and any document type work have returned
                ' without an exception.
                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                ' After rolling back, a bare Throw rethrows the original exception with its stack
                ' trace, so the caller sees the failure instead of "Success".
                Throw
            End Try
        Else
            ' The update path writes neither IsOtherReceipt nor any document type, so that flag
            ' cannot be changed on an existing pay type here.
            objDB.sqlExecute("update PayType set PayType='" + EscapeSqlText(PayType) + "',PayTypeGroupID=" + PayTypeGroupID.ToString + "," + _
                            "DisplayName='" + EscapeSqlText(DisplayName) + "',PrepaidDiscountPercent='" + EscapeSqlText(PrepaidDiscountPercent) + "'," + _
                            "IsVAT=" + IsVAT.ToString + ",IsRequire=" + IsRequire.ToString + " where TypeID=" + PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String,
                                     ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String,
                                     ByVal IsVAT As Integer, ByVal IsRequire As Integer,
                                     ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String,
                                     ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        If PayTypeID = 0 Then
            ' Only TypeIDs up to 1000 count toward the maximum, so higher IDs do not raise new
            ' numbers. Existing IDs 5, 6 and 1001 give 7.
            dt = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                I = dt.Rows(0)("MaxID") + 1
            Else
                I = 1
            End If

            Dim tr As MySqlTransaction
            tr = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try

                ' Besides the fields of the shorter overload, the insert also writes
                ' PayTypeOrdering as quoted, escaped text.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent," + _
                            "IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering) values (" +
                            I.ToString + ",'" + EscapeSqlText(PayType) + "'," + _
                            PayTypeGroupID.ToString + ",'" + EscapeSqlText(DisplayName) + "','" + _
                            EscapeSqlText(PrepaidDiscountPercent) + "'," + IsVAT.ToString + "," + _
                            IsRequire.ToString + ",1,0,'c" + I.ToString + "'," + IsOtherReceipt.ToString + _
                            ",'" + EscapeSqlText(PayTypeOrdering) + "')", objCnn, tr)

                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(I, DisplayName, objCnn, tr)
                End If

                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                Throw
            End Try
        Else
            ' Unlike the two shorter overloads, this update also rewrites PayTypeOrdering.
            objDB.sqlExecute("update PayType set PayType='" + EscapeSqlText(PayType) + "',PayTypeGroupID=" + PayTypeGroupID.ToString + "," + _
                            "DisplayName='" + EscapeSqlText(DisplayName) + "',PrepaidDiscountPercent='" + EscapeSqlText(PrepaidDiscountPercent) + "'," + _
                            "IsVAT=" + IsVAT.ToString + ",IsRequire=" + IsRequire.ToString + "," + _
                            "PayTypeOrdering='" + EscapeSqlText(PayTypeOrdering) + "' where TypeID=" + PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String,
                                    ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String,
                                    ByVal IsVAT As Integer, ByVal IsRequire As Integer,
                                    ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String,
                                    ByVal IsOpenDrawer As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        If PayTypeID = 0 Then
            ' Uses the same TypeID <= 1000 range and the same transaction handling as the previous
            ' overload, and adds IsOpenDrawer.
            dt = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                I = dt.Rows(0)("MaxID") + 1
            Else
                I = 1
            End If

            Dim tr As MySqlTransaction
            tr = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try

                ' IsOpenDrawer is written as a bare integer after PayTypeOrdering, matching the
                ' order of the column list.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent," + _
                            "IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer) values (" +
                            I.ToString + ",'" + EscapeSqlText(PayType) + "'," + _
                            PayTypeGroupID.ToString + ",'" + EscapeSqlText(DisplayName) + "','" + _
                            EscapeSqlText(PrepaidDiscountPercent) + "'," + IsVAT.ToString + "," + _
                            IsRequire.ToString + ",1,0,'c" + I.ToString + "'," + IsOtherReceipt.ToString + _
                            ",'" + EscapeSqlText(PayTypeOrdering) + "'," + IsOpenDrawer.ToString + ")", objCnn, tr)

                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(I, DisplayName, objCnn, tr)
                End If

                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                Throw
            End Try
        Else
            ' The update also sets IsOpenDrawer, so this overload overwrites every column the
            ' insert writes except IsOtherReceipt and the fixed IsSale, Deleted and PayTypeCode
            ' values.
            objDB.sqlExecute("update PayType set PayType='" + EscapeSqlText(PayType) + "',PayTypeGroupID=" + PayTypeGroupID.ToString + "," + _
                            "DisplayName='" + EscapeSqlText(DisplayName) + "',PrepaidDiscountPercent='" + EscapeSqlText(PrepaidDiscountPercent) + "'," + _
                            "IsVAT=" + IsVAT.ToString + ",IsRequire=" + IsRequire.ToString + "," + _
                            "PayTypeOrdering='" + EscapeSqlText(PayTypeOrdering) + "'," + _
                            "IsOpenDrawer=" + IsOpenDrawer.ToString + _
                            " where TypeID=" + PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    Public Function AddUpdatePayType(ByVal PayTypeID As Integer, ByVal PayTypeGroupID As Integer, ByVal PayType As String,
                                ByVal DisplayName As String, ByVal PrepaidDiscountPercent As String,
                                ByVal IsVAT As Integer, ByVal IsRequire As Integer,
                                ByVal IsOtherReceipt As Integer, ByVal PayTypeOrdering As String,
                                ByVal IsOpenDrawer As Integer, ByVal ConvertPayTypeTo As Integer,
                                ByVal IsDisplayNameByOriginalPayType As Integer, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable
        Dim I As Integer
        Dim strSql, strSqlPro As String
        strSqlPro = ""

        If PayTypeID = 0 Then
            ' This is the widest form. It keeps the TypeID <= 1000 range and the transaction, and
            ' adds ConvertPayTypeTo and IsDisplayNameByOriginalPayType.
            dt = objDB.List("select Max(TypeID) AS MaxID from PayType where TypeID <= 1000", objCnn)
            If IsNumeric(dt.Rows(0)("MaxID")) Then
                I = dt.Rows(0)("MaxID") + 1
            Else
                I = 1
            End If

            Dim tr As MySqlTransaction
            tr = objCnn.BeginTransaction(IsolationLevel.Serializable)
            Try

                ' The two added values go in as bare integers at the end of both the column list
                ' and the values list, so their order there must stay the same.
                objDB.sqlExecute("insert into PayType (TypeID,PayType,PayTypeGroupID,DisplayName,PrepaidDiscountPercent," + _
                            "IsVAT,IsRequire,IsSale,Deleted,PayTypeCode,IsOtherReceipt,PayTypeOrdering,IsOpenDrawer," + _
                            "ConvertPayTypeTo,IsDisplayNameByOriginalPayType) values (" +
                            I.ToString + ",'" + EscapeSqlText(PayType) + "'," + _
                            PayTypeGroupID.ToString + ",'" + EscapeSqlText(DisplayName) + "','" + _
                            EscapeSqlText(PrepaidDiscountPercent) + "'," + IsVAT.ToString + "," + _
                            IsRequire.ToString + ",1,0,'c" + I.ToString + "'," + IsOtherReceipt.ToString + _
                            ",'" + EscapeSqlText(PayTypeOrdering) + "'," + IsOpenDrawer.ToString + "," + ConvertPayTypeTo.ToString + _
                            "," + IsDisplayNameByOriginalPayType.ToString + ")", objCnn, tr)

                If IsOtherReceipt = 1 Then
                    AddOtherReceiptDocType(I, DisplayName, objCnn, tr)
                End If

                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                Throw
            End Try
        Else
            ' The update rewrites both added columns too, so a caller editing a pay type must pass
            ' their current values to keep them.
            objDB.sqlExecute("update PayType set PayType='" + EscapeSqlText(PayType) + "',PayTypeGroupID=" + PayTypeGroupID.ToString + "," + _
                            "DisplayName='" + EscapeSqlText(DisplayName) + "',PrepaidDiscountPercent='" + EscapeSqlText(PrepaidDiscountPercent) + "'," + _
                            "IsVAT=" + IsVAT.ToString + ",IsRequire=" + IsRequire.ToString + "," + _
                            "PayTypeOrdering='" + EscapeSqlText(PayTypeOrdering) + "'," + _
                            "IsOpenDrawer=" + IsOpenDrawer.ToString + "," + _
                            "ConvertPayTypeTo=" + ConvertPayTypeTo.ToString + "," + _
                            "IsDisplayNameByOriginalPayType=" + IsDisplayNameByOriginalPayType.ToString + _
                            " where TypeID=" + PayTypeID.ToString, objCnn)
        End If
        Return "Success"
    End Function

    Private Shared Function EscapeSqlText(ByVal Value As String) As String
        ' Nothing becomes an empty string, so a missing argument is stored as '' instead of
        ' failing on the call below.
        If Value Is Nothing Then
            Return ""
        End If
        ' MySqlHelper.EscapeString escapes quotes and backslashes, so the value stays inside the
        ' single quotes the callers place around it.
        Return MySqlHelper.EscapeString(Value)
    End Function
End Class
