' Clones one computer's setup into a new computer ID and manages document type groups.
' SaveAsComputerFromAddShop copies the ComputerName row and adds a ComputerAccess row. It then
' passes the receipt headers to getProp.UpdateComputerReceipt, calls
' CopyProgramPropertyValueToNewKeyID with key type 3, and copies the checker printer and product
' group links. Every cloning statement runs on the caller's connection and transaction, so the
' caller decides whether to commit or roll back. The document type group methods list, insert or
' update, and delete rows in DocumentTypeGroup on a bare connection, and DelDocumentType flags a
' document type as deleted.
Imports System.data
Imports System.Configuration
Imports System.Text
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports BackOfficeClass.CMaster
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSDBSQLFront
Imports BackOfficeClass.Configuration.CCreditcard
Imports BackOfficeClass.Configuration.CPayment
Imports DynamicProperty
Imports MySql.Data.MySqlClient
Imports CostingClass

Partial Public Class CCategory


    ''' <summary>
    ''' Builds a copy of computer ComputerID under InsertComputerID and returns "Success" whenever
    ''' no statement throws. If the source ComputerName row is missing, that insert copies nothing,
    ''' but the access, property, printer and group steps still run.
    ''' </summary>
    Public Function SaveAsComputerFromAddShop(ByVal InsertComputerID As Integer, ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal DocumentTypeHeader As String, ByVal DocumentTypeHeaderFT As String, ByVal DocumentTypeHeaderCM As String, ByVal DocumentTypeHeaderDP As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As String


        Dim strSql As String
        Dim strCDAField As String
        Dim dsTmp2 As DataTable
        Dim i As Integer
        Dim DefaultLangID As Integer
        Dim getConfigDB As New DynamicProperty.ConfigProperty


        '''''''''''''Comp Name

        Dim strSqlFieldCMN As String
        ' DESCRIBE returns one row per column, and its "Field" column holds the column name, so
        ' the copy adapts to whatever columns ComputerName has.
        strSql = "DESCRIBE ComputerName"
        dsTmp2 = objDB.List(strSql, objCnn, objTrans)


        ' These four columns get new values instead of copied ones. Leading and trailing commas
        ' let the IndexOf check below match whole names only, so a column named "IP" is not
        ' mistaken for IPAddress.
        strSqlFieldCMN = ",ComputerID,RegistrationNumber,IPAddress,ProductLevelID,"

        strCDAField = ""

        For i = 0 To dsTmp2.Rows.Count - 1
            Dim strTMPCDAField As String
            strTMPCDAField = "," & dsTmp2.Rows(i)("Field") & ","
            ' Any column not in the fixed list is copied unchanged from the source row.
            If strSqlFieldCMN.IndexOf(strTMPCDAField) = -1 Then
                strCDAField = strCDAField + "," + dsTmp2.Rows(i)("Field")
            End If
        Next

        Dim strSqlFieldCM As String

        ' For example, with one extra column ComputerName, strCDAField is ",ComputerName". The
        ' column list becomes
        ' "ComputerID,RegistrationNumber,IPAddress,ProductLevelID,ComputerName" and strCDAField
        ' becomes "ComputerName". The table must have at least one column beyond the four,
        ' otherwise Right receives a length of -1 and throws.
        strSqlFieldCM = Left(strSqlFieldCMN, Len(strSqlFieldCMN) - 1) + strCDAField
        strSqlFieldCM = Right(strSqlFieldCM, Len(strSqlFieldCM) - 1)
        strCDAField = Right(strCDAField, Len(strCDAField) - 1)

        ' The select list follows the column list in order: the new ID, an empty registration
        ' number and IP address, the new product level, then the remaining columns read from the
        ' source row.
        strSql = "Insert into ComputerName (" & strSqlFieldCM & ") " & _
                "Select " & InsertComputerID.ToString() & ",'',''," & ProductLevelID.ToString() & "," & strCDAField & _
                " From ComputerName where ComputerID=" & ComputerID.ToString()

        Dim strSqlAccess As String


        ' StockToInvID receives the same ProductLevelID value as ProductLevelID.
        strSqlAccess = "Insert into ComputerAccess (ComputerID,ProductLevelID,StockToInvID) Values (" & _
                        InsertComputerID.ToString() & "," & ProductLevelID.ToString().ToString() & "," & ProductLevelID.ToString().ToString() & _
                        ") "
        ' ComputerName is inserted before the access row and the dependent copies below.
        objDB.sqlExecute(strSql, objCnn, objTrans)
        objDB.sqlExecute(strSqlAccess, objCnn, objTrans)



        getProp.UpdateComputerReceipt(InsertComputerID, DocumentTypeHeader, DocumentTypeHeaderFT, DocumentTypeHeaderCM, DocumentTypeHeaderDP, LangID, objCnn, objTrans)

        ' Key type 3 selects the computer-keyed properties; values stored under the old computer
        ' ID are copied to the new one.
        CopyProgramPropertyValueToNewKeyID(objCnn, objTrans, 3, ComputerID, InsertComputerID)


        ' Deleting first means a repeated run for the same new ID replaces the printer links
        ' rather than duplicating them; the product group copy below follows the same pattern.
        strSql = "DELETE FROM CheckerAccessPrinter WHERE ComputerID=" & InsertComputerID.ToString
        objDB.sqlExecute(strSql, objCnn, objTrans)
        strSql = "INSERT INTO CheckerAccessPrinter (ComputerID,PrinterID) Select " & InsertComputerID.ToString & ",PrinterID from CheckerAccessPrinter where ComputerID=" & ComputerID.ToString
        objDB.sqlExecute(strSql, objCnn, objTrans)

        strSql = "DELETE FROM ProductGroupByComputer WHERE ComputerID=" & InsertComputerID.ToString
        objDB.sqlExecute(strSql, objCnn, objTrans)
        strSql = "INSERT INTO ProductGroupByComputer (ComputerID,ProductGroupCode) Select " & InsertComputerID.ToString & ",ProductGroupCode from ProductGroupByComputer where ComputerID=" & ComputerID.ToString


        objDB.sqlExecute(strSql, objCnn, objTrans)
        Return "Success"

    End Function
    ''' <summary>
    ''' Writes property values for addKeyID, one DELETE plus one multi-row INSERT per batch. A batch
    ''' closes when the program type changes or when it holds more than 500 rows.
    ''' </summary>
    Public Sub CopyProgramPropertyValueToNewKeyID(ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal keyTypeID As Integer, ByVal originalKeyID As Integer, ByVal addKeyID As Integer)


        ' Only keytype 3 which is computer can call this function. Insert record into programpropertyvalue with existing computer property
        ' based on original keyid.
        ' originalkeyID = computerID; addKeyID = new computerID
        Dim dsPP As DataTable
        Dim intStart As Integer
        Dim strSQL As String
        Dim Count As Integer
        Dim sbInsert As StringBuilder
        Dim strBufferInsert As String
        Dim CurProgramTypeID As Integer
        Dim doExecute As Boolean
        Dim propertyList As String
        Dim PropertyDateValue As String
        Dim stringDateTime As String


        ' One server-side timestamp is taken up front and used as UpdateDate for every inserted
        ' row.
        stringDateTime = FormatDateTimeForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn, objTrans))

        ' KeyID is tested in the ON clause, not in WHERE, so properties that have no value for the
        ' original key still return a row (with NULL values). The ORDER BY keeps each program
        ' type's rows together, which the batching depends on.
        strSQL = "Select pp.ProgramTypeID, pp.PropertyID, ppv.KeyID, ppv.PropertyValue, ppv.PropertyTextValue, ppv.PropertyDateValue " _
                & "From ProgramProperty pp LEFT OUTER JOIN ProgramPropertyValue ppv ON pp.ProgramTypeID = ppv.ProgramTypeID AND  pp.PropertyID = ppv.PropertyID" _
                & " AND ppv.KeyID = " & originalKeyID _
                & " Where pp.KeyTypeID = " & keyTypeID & " AND pp.Deleted = 0 " _
                & " Order By ProgramTypeID, PropertyID "

        dsPP = objDB.List(strSQL, objCnn, objTrans)

        sbInsert = New StringBuilder
        CurProgramTypeID = 0
        propertyList = ""
        Count = 0

        ' The loop runs one step past the last row; that extra index only flushes the final batch.
        ' With no rows, index 0 equals Rows.Count and the loop exits without any SQL.
        For intStart = 0 To dsPP.Rows.Count
            If intStart = 0 Then
                doExecute = False
            ElseIf intStart = dsPP.Rows.Count Then
                doExecute = True
            ElseIf Count > 500 Then
                doExecute = True
            ElseIf CurProgramTypeID <> dsPP.Rows(intStart)("ProgramTypeID") Then
                doExecute = True
            Else
                doExecute = False
            End If

            If doExecute Then

                ' propertyList ends with ", ", so Mid drops the last two characters. For example,
                ' "5, 7, " becomes "5, 7".
                If propertyList <> "" Then
                    ' Existing values for the new key are removed first, so the insert does not
                    ' duplicate rows already present for addKeyID.
                    strSQL = "Delete From ProgramPropertyValue" _
                    & " Where ProgramTypeID = " & CurProgramTypeID _
                    & " AND PropertyID IN (" & Mid(propertyList, 1, Len(propertyList) - 2) & ")" _
                    & " AND  KeyID = " & addKeyID

                    objDB.sqlExecute(strSQL, objCnn, objTrans)
                End If
                strBufferInsert = sbInsert.ToString
                If strBufferInsert <> "" Then
                    strBufferInsert = "INSERT INTO ProgramPropertyValue" _
                    & "(ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue, " _
                    & " PropertyDateValue, UpdateDate) VALUES " & Mid(strBufferInsert, 1, Len(strBufferInsert) - 2)
                    objDB.sqlExecute(strBufferInsert, objCnn, objTrans)
                End If
                sbInsert = New StringBuilder
                propertyList = ""
                Count = 0
            End If
            ' No row exists at this index, so the loop stops after the flush above.
            If intStart = dsPP.Rows.Count Then
                Exit For
            End If
            propertyList = propertyList & dsPP.Rows(intStart)("PropertyID") & ", "

            ' NULLs from the outer join become 0 and an empty string in the in-memory table, so
            ' copied values always carry defaults.
            If IsDBNull(dsPP.Rows(intStart)("PropertyValue")) Then dsPP.Rows(intStart)("PropertyValue") = 0
            If IsDBNull(dsPP.Rows(intStart)("PropertyTextValue")) Then dsPP.Rows(intStart)("PropertyTextValue") = ""

            If IsDBNull(dsPP.Rows(intStart)("PropertyDateValue")) Then
                PropertyDateValue = "NULL"
            Else
                PropertyDateValue = FormatDateTimeForMySQL(dsPP.Rows(intStart)("PropertyDateValue"))
            End If


            ' Each tuple ends with ", ", which is trimmed when the batch is flushed. The text
            ' value is passed through ReplaceSuitableStringForSQL, and the date is either the
            ' literal NULL or the formatted value.
            strBufferInsert = "(" & dsPP.Rows(intStart)("ProgramTypeID") & ", " _
                                & dsPP.Rows(intStart)("PropertyID") & ", " _
                                & addKeyID & ", " _
                                & dsPP.Rows(intStart)("PropertyValue") & ", '" _
                                & ReplaceSuitableStringForSQL(dsPP.Rows(intStart)("PropertyTextValue")) & "', " _
                                & PropertyDateValue & ", " & stringDateTime & "), "

            sbInsert.Append(strBufferInsert)
            Count += 1
            ' Remembers this row's program type so the next iteration can detect a type change.
            CurProgramTypeID = dsPP.Rows(intStart)("ProgramTypeID")
        Next
    End Sub


    ''' <summary>
    ''' TypeID 1 keeps rows with positive Ordering, -1 keeps negative Ordering, and any other value
    ''' keeps all rows. A DocumentTypeGroupID above zero narrows the result to that group. "0=0"
    ''' lets every condition be appended with AND.
    ''' </summary>
    Public Function DocumentTypeGroup(ByVal TypeID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim ds As DataTable
        Dim strCond As String = ""
        Dim sql As String
        Dim sql1 As String = ""


        If DocumentTypeGroupID > 0 Then
            strCond &= " AND DocumentTypeGroupID=" & DocumentTypeGroupID.ToString
        End If
        If (TypeID = 1) Then
            strCond &= " AND Ordering > 0"
        ElseIf (TypeID = -1) Then
            strCond &= " AND Ordering < 0"
        End If
        sql = "select * from DocumentTypeGroup where 0=0 " & strCond & " order by Ordering"
        ds = objDB.List(sql, objCnn)
        Return ds


    End Function

    ''' <summary>
    ''' Deletes the group row and then its DocumentTypeGroupValue rows, with no transaction, and
    ''' always returns True.
    ''' </summary>
    Public Function DelDocumentTypeGroup(ByVal DocumentTypeGroupID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim strCond As String = ""
        Dim sql As String
        sql = "delete from DocumentTypeGroup where DocumentTypeGroupID= " & DocumentTypeGroupID.ToString
        Dim sql1 As String
        sql1 = "delete from DocumentTypeGroupValue where DocumentTypeGroupID= " & DocumentTypeGroupID.ToString
        Dim ds As DataTable

        objDB.sqlExecute(sql, objCnn)
        objDB.sqlExecute(sql1, objCnn)

        Return True
    End Function
    ''' <summary>
    ''' If GroupHeader or GroupName is blank, nothing is written but "Success" is still returned. An
    ''' ID of 0 inserts a new group with the next ID above 20. For example, a maximum of 15 gives
    ''' 21, a maximum of 30 gives 31, and an empty table (NULL maximum, so IsNumeric is false) gives
    ''' 21. Any other ID updates that group.
    ''' </summary>
    Public Function AddUpdateDocumentTypeGroup(ByVal DocumentTypeGroupID As Integer, ByVal GroupHeader As String, ByVal GroupName As String, _
                                    ByVal Ordering As Integer, ByVal objCnn As MySqlConnection) As String

        Dim strCond As String = ""
        Dim sql As String



        If Trim(GroupHeader) <> "" And Trim(GroupName) <> "" Then
            Dim ds As DataTable
            Dim MaxID As Integer

            If DocumentTypeGroupID = 0 Then
                ds = objDB.List("select Max(DocumentTypeGroupID) AS MaxID from DocumentTypeGroup", objCnn)

                If IsNumeric(ds.Rows(0)("MaxID")) Then
                    If ds.Rows(0)("MaxID") <= 20 Then
                        MaxID = 21
                    Else
                        MaxID = ds.Rows(0)("MaxID") + 1
                    End If
                Else
                    MaxID = 21
                End If

                Using cmd As New MySqlCommand("insert into DocumentTypeGroup (DocumentTypeGroupID,GroupHeader,GroupName,Ordering) values (" & _
                    "@DocumentTypeGroupID,@GroupHeader,@GroupName,@Ordering)", objCnn)
                    cmd.Parameters.AddWithValue("@DocumentTypeGroupID", MaxID)
                    cmd.Parameters.AddWithValue("@GroupHeader", GroupHeader)
                    cmd.Parameters.AddWithValue("@GroupName", GroupName)
                    cmd.Parameters.AddWithValue("@Ordering", Ordering)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                Using cmd As New MySqlCommand("update DocumentTypeGroup set GroupHeader=@GroupHeader,GroupName=@GroupName," & _
                    "Ordering=@Ordering where DocumentTypeGroupID=@DocumentTypeGroupID", objCnn)
                    cmd.Parameters.AddWithValue("@GroupHeader", GroupHeader)
                    cmd.Parameters.AddWithValue("@GroupName", GroupName)
                    cmd.Parameters.AddWithValue("@Ordering", Ordering)
                    cmd.Parameters.AddWithValue("@DocumentTypeGroupID", DocumentTypeGroupID)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End If


        Return "Success"


    End Function
    ''' <summary>
    ''' Works like the overload above, and also stores GroupProperty on both insert and update.
    ''' </summary>
    Public Function AddUpdateDocumentTypeGroup(ByVal DocumentTypeGroupID As Integer, ByVal GroupHeader As String, ByVal GroupName As String, _
                                    ByVal Ordering As Integer, ByVal GroupProperty As String, ByVal objCnn As MySqlConnection) As String

        Dim strCond As String = ""
        Dim sql As String


        If Trim(GroupHeader) <> "" And Trim(GroupName) <> "" Then
            Dim ds As DataTable
            Dim MaxID As Integer

            If DocumentTypeGroupID = 0 Then
                ds = objDB.List("select Max(DocumentTypeGroupID) AS MaxID from DocumentTypeGroup", objCnn)

                If IsNumeric(ds.Rows(0)("MaxID")) Then
                    If ds.Rows(0)("MaxID") <= 20 Then
                        MaxID = 21
                    Else
                        MaxID = ds.Rows(0)("MaxID") + 1
                    End If
                Else
                    MaxID = 21
                End If

                Using cmd As New MySqlCommand("insert into DocumentTypeGroup (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,Ordering) values (" & _
                    "@DocumentTypeGroupID,@GroupHeader,@GroupName,@GroupProperty,@Ordering)", objCnn)
                    cmd.Parameters.AddWithValue("@DocumentTypeGroupID", MaxID)
                    cmd.Parameters.AddWithValue("@GroupHeader", GroupHeader)
                    cmd.Parameters.AddWithValue("@GroupName", GroupName)
                    cmd.Parameters.AddWithValue("@GroupProperty", GroupProperty)
                    cmd.Parameters.AddWithValue("@Ordering", Ordering)
                    cmd.ExecuteNonQuery()
                End Using

            Else
                Using cmd As New MySqlCommand("update DocumentTypeGroup set GroupHeader=@GroupHeader,GroupName=@GroupName," & _
                    "Ordering=@Ordering,GroupProperty=@GroupProperty where DocumentTypeGroupID=@DocumentTypeGroupID", objCnn)
                    cmd.Parameters.AddWithValue("@GroupHeader", GroupHeader)
                    cmd.Parameters.AddWithValue("@GroupName", GroupName)
                    cmd.Parameters.AddWithValue("@Ordering", Ordering)
                    cmd.Parameters.AddWithValue("@GroupProperty", GroupProperty)
                    cmd.Parameters.AddWithValue("@DocumentTypeGroupID", DocumentTypeGroupID)
                    cmd.ExecuteNonQuery()
                End Using

            End If
        End If


        Return "Success"


    End Function
    ''' <summary>
    ''' Only rows with ComputerID 0 are flagged, so the same DocumentTypeID under another computer
    ''' is left as it is. The result of sqlExecute is returned unchanged.
    ''' </summary>
    Public Function DelDocumentType(ByVal DocumentTypeID As Integer, ByVal objCnn As MySqlConnection) As String
        Return objDB.sqlExecute("UPDATE DocumentType SET Deleted=1 WHERE ComputerID=0 AND DocumentTypeID=" & _
                                  DocumentTypeID.ToString, objCnn)
    End Function


End Class
