Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports POSMySQL.POSControl
Imports BackOfficeClass.DisplayCls
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.CDisplay
Imports POSDBSQLFront.POSDBSQLInsert
Imports POSDBSQLFront.POSDB

Partial Public Class CPreferences

    ''' <summary>
    ''' Splits the live shops (ProductLevel rows not deleted, IsShop=1, ID above 1) into two groups.
    ''' The test is whether every non-deleted computer at the shop lists PayTypeID in its
    ''' PayTypeAvailable string. Both groups come back through the ByRef tables, and the return
    ''' value is always "Ok".
    ''' </summary>
    Public Function ShopPayType(ByRef ColData As System.Data.DataTable, ByRef SelColData As System.Data.DataTable, ByVal PayTypeID As Integer, ByVal objCnn As MySqlConnection) As String
        ShopPayType = ""
        Dim DBList As String
        Dim Tbl1 As DataTable
        Dim Tbl2 As DataTable
        Dim Tbl3 As DataTable
        Dim i As Integer
        Dim SelList As String = ""

        DBList = "select * from ProductLevel where Deleted=0 AND IsShop=1 AND ProductLevelID > 1"
        Tbl1 = objDB.List(DBList, objCnn)

        SelList = ""

        ' Each shop gets two counts: all its live computers, and those whose PayTypeAvailable
        ' contains ",PayTypeID,". Example: shop 5 has 3 computers and all 3 hold ",2,", so for
        ' PayTypeID=2 shop 5 is added. A shop with no computers gives 0 = 0 and is added as well.
        For i = 0 To Tbl1.Rows.Count - 1
            Tbl2 = objDB.List("select count(*) AS totalComputer from computerName where deleted=0 AND ProductLevelID=" & Tbl1.Rows(i)("ProductLevelID").ToString, objCnn)
            ' The LIKE pattern needs PayTypeAvailable stored with a leading and a trailing comma,
            ' as SaveAsComputer writes it. That way ",1," cannot match inside ",11,".
            Tbl3 = objDB.List("select count(*) AS totalComputerPayType from ComputerName where deleted=0 AND ProductLevelID=" & Tbl1.Rows(i)("ProductLevelID").ToString & " AND PayTypeAvailable LIKE '%," & PayTypeID.ToString & ",%'", objCnn)

            If IsNumeric(Tbl2.Rows(0)("totalComputer")) And IsNumeric(Tbl3.Rows(0)("totalComputerPayType")) Then
                ' Equal counts mean every computer at this shop accepts the pay type. The two
                ' count values are compared late-bound, as read from their columns.
                If Tbl2.Rows(0)("totalComputer") = Tbl3.Rows(0)("totalComputerPayType") Then
                    SelList = SelList & "," & Tbl1.Rows(i)("ProductLevelID").ToString
                End If
            End If
        Next
        ' The "0" prefix keeps the IN list valid when nothing was selected. ID 0 never matches,
        ' because both queries also require ProductLevelID > 1. Example: shops 3 and 7 selected
        ' give "0,3,7"; none selected gives "0".
        If SelList <> "" Then
            SelList = "0" & SelList
        Else
            SelList = "0"
        End If
        Dim SQL As String
        SQL = "select ProductLevelID,ProductLevelName from ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND ProductLevelID IN (" & SelList & ")"

        ' SelColData gets the fully supporting shops and ColData the rest. Both queries share the
        ' same base filter, so together they cover every live shop exactly once.
        SelColData = objDB.List(SQL, objCnn)
        SQL = "select ProductLevelID,ProductLevelName from ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 AND ProductLevelID NOT IN (" & SelList & ")"
        ColData = objDB.List(SQL, objCnn)

        Return "Ok"
    End Function

    ''' <summary>
    ''' Clones an existing computer, named by the ComputerID form field, once for each non-blank
    ''' ComputerName1..ComputerNameN field. Each clone copies every ComputerName column outside
    ''' ColDefaultName from the source, then its access row, receipt headers, program properties,
    ''' checker printers and product groups. All writes share one serializable transaction. Any
    ''' exception rolls them all back and returns a message naming the step held in CriName.
    ''' </summary>
    Public Function SaveAsComputer(ByVal Request As Object, ByVal TotalInput As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String

        '----------------------------------------------------
        '       STEP1 : Add Computer Name with Non Key Data 
        '----------------------------------------------------
        SaveAsComputer = "Success"

        Dim CCatStk As New CCategory

        Dim FieldUpdate As String
        Dim InsertList As String
        Dim ProgramList As String
        Dim SQL As String
        Dim Tbl As DataTable
        Dim i As Integer
        Dim MaxID As Integer

        Dim TotalField As String
        Dim Fieldx As String
        ' These columns are filled from form values or a generated ID rather than copied. Each
        ' name is wrapped in commas so IndexOf only matches whole column names.
        Dim ColDefaultName As String = ",ComputerID,ComputerName,RegistrationNumber,IPAddress,PayTypeAvailable,DiscountTypeAvailable,PayTypeDefault,ProductLevelID,"
        Dim DBInsert As String
        Dim DBUpdate As String
        Dim FormFieldName As String
        ' The column list is read from the live schema, so any column later added to ComputerName
        ' is copied without changing this method. This DESCRIBE runs before the transaction
        ' begins.
        SQL = "DESCRIBE ComputerName"
        Dim ColNameList As DataTable = objDB.List(SQL, objCnn)
        Dim CriName As String = ""

        Dim objTrans As MySqlTransaction
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try

            FieldUpdate = ""
            ' Builds FieldUpdate as ",ColA,ColB" from every schema column not found in
            ' ColDefaultName.
            For i = 0 To ColNameList.Rows.Count - 1
                Fieldx = "," & ColNameList.Rows(i)("Field") & ","
                If ColDefaultName.IndexOf(Fieldx) = -1 Then
                    FieldUpdate = FieldUpdate + ("," + ColNameList.Rows(i)("Field"))
                End If
            Next

            ' InsertList becomes the default names without their trailing comma, followed by the
            ' copied names; the leading comma is then dropped. Example:
            ' ",ComputerID,...,ProductLevelID," plus ",ColA" gives
            ' "ComputerID,...,ProductLevelID,ColA". FieldUpdate likewise becomes "ColA", the
            ' select list for copied columns. If no extra column existed, Right would receive
            ' length -1 and throw, rolling back.
            InsertList = Left(ColDefaultName, Len(ColDefaultName) - 1) & FieldUpdate
            InsertList = Right(InsertList, Len(InsertList) - 1)
            FieldUpdate = Right(FieldUpdate, Len(FieldUpdate) - 1)

            CriName = "Get Max ComputerID "
            ' The first new ID is MAX+1, read inside the transaction. An empty table yields NULL,
            ' which falls back to 1.
            SQL = "Select MAX(ComputerID)+1 AS MaxID from ComputerName"
            Tbl = objDB.List(SQL, objCnn, objTrans)
            If Tbl.Rows.Count = 0 Then
                MaxID = 1
            ElseIf IsDBNull(Tbl.Rows(0)("MaxID")) Then
                MaxID = 1
            Else
                MaxID = Tbl.Rows(0)("MaxID")
            End If

            ' Form rows are numbered from 1 to TotalInput. Blank names are skipped and do not use
            ' up an ID.
            For i = 1 To TotalInput
                FormFieldName = "ComputerName" & i.ToString
                If Trim(Request.Form(FormFieldName)) <> "" Then

                    ' INSERT ... SELECT takes the form values as constants and the remaining
                    ' columns from the source computer's row. If ComputerID matches no row,
                    ' nothing is inserted. Pay and discount lists are wrapped in commas to suit
                    ' the LIKE search in ShopPayType. A non-numeric value in a CInt field throws
                    ' and rolls everything back.
                    DBInsert = "Insert into ComputerName (" & InsertList & ") Select " & MaxID.ToString & ",'" & Replace(Request.Form(FormFieldName), "'", "''") & "','" & Replace(Request.Form("RegistrationNumber" & i.ToString), "'", "''") & "','" & Replace(Request.Form("IPAddress" & i.ToString), "'", "''") & "','," & Replace(Request.Form("PayTypeList"), "'", "''") & ",','," & Replace(Request.Form("DiscountTypeList"), "'", "''") & ",'," & CInt(Request.Form("PayTypeDefault")).ToString & "," & CInt(Request.Form("ProductLevelID")).ToString & "," & FieldUpdate & " From ComputerName where ComputerID=" & CInt(Request.Form("ComputerID").ToString).ToString

                    ' Each new computer gets one ComputerAccess row, with the shop and
                    ' StockToInvID taken from the shared form fields.
                    DBUpdate = "Insert into ComputerAccess (ComputerID,ProductLevelID,StockToInvID) Values (" & MaxID.ToString & "," & CInt(Request.Form("ProductLevelID").ToString).ToString & "," & CInt(Request.Form("StockToInvID").ToString).ToString & ")"

                    objDB.sqlExecute(DBInsert, objCnn, objTrans)
                    objDB.sqlExecute(DBUpdate, objCnn, objTrans)

                    CriName = "Update Computer Receipt"
                    ' Receipt headers come from this row's numbered form fields and are written in
                    ' the same transaction.
                    Call UpdateComputerReceipt(MaxID, Trim(Request.Form("DocumentTypeHeader" & i.ToString)), Trim(Request.Form("DocumentTypeHeaderFT" & i.ToString)), Trim(Request.Form("DocumentTypeHeaderCM" & i.ToString)), "", LangID, objCnn, objTrans)

                    CriName = "Add Computer ProgramPropertyValue"
                    ' Copies the source computer's ProgramPropertyValue rows under program type 3
                    ' to the new ID, inside the transaction.
                    Call CCatStk.CopyProgramPropertyValueToNewKeyID(objCnn, objTrans, 3, CInt(Request.Form("ComputerID").ToString), MaxID)

                    CriName = "Add CheckerAccessPrinter"

                    ' Existing rows for the new ID are cleared before copying, so the copy cannot
                    ' add duplicates. Product groups below follow the same pattern.
                    SQL = "DELETE FROM CheckerAccessPrinter WHERE ComputerID=" & MaxID.ToString
                    objDB.sqlExecute(SQL, objCnn, objTrans)

                    SQL = "INSERT INTO CheckerAccessPrinter (ComputerID,PrinterID) Select " & MaxID.ToString & ",PrinterID From CheckerAccessPrinter where ComputerID=" & CInt(Request.Form("ComputerID").ToString).ToString
                    objDB.sqlExecute(SQL, objCnn, objTrans)

                    CriName = "Add ProductGroupByComputer"
                    SQL = "DELETE FROM ProductGroupByComputer WHERE ComputerID=" & MaxID.ToString
                    objDB.sqlExecute(SQL, objCnn, objTrans)

                    SQL = "INSERT INTO ProductGroupByComputer (ComputerID,ProductGroupCode) Select " & MaxID.ToString & ",ProductGroupCode From ProductGroupByComputer where ComputerID=" & CInt(Request.Form("ComputerID").ToString).ToString
                    objDB.sqlExecute(SQL, objCnn, objTrans)

                    ' The ID only advances after a row was saved, so saved computers get
                    ' consecutive IDs.
                    MaxID = MaxID + 1

                End If
            Next

            ' A single commit covers all computers. The return value stays the "Success" set at
            ' the start.
            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback()
            ' The message carries the last step name reached and the full exception text.
            Return "Falied : " & CriName & " : " & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Replaces a computer's checker printers with the comma-separated PrinterIDList. Old rows are
    ''' deleted first, so a blank list clears them all. Only numeric entries above zero are
    ''' inserted; for example "3,,x,0,5" inserts printers 3 and 5. A non-positive ComputerID returns
    ''' False without touching data. The statements run without a transaction.
    ''' </summary>
    Public Function CheckerPrinter_Add(ByVal TypeID As Integer, ByVal ComputerID As Integer, ByVal PrinterIDList As String, ByVal objCnn As MySqlConnection) As Boolean
        If ComputerID > 0 Then
            objDB.sqlExecute("DELETE FROM CheckerAccessPrinter WHERE ComputerID=" & ComputerID.ToString, objCnn)
            If Trim(PrinterIDList) <> "" Then
                Dim TmpList() As String
                Dim i As Integer
                Dim ItemCode As String
                TmpList = PrinterIDList.Split(",")
                For i = 0 To TmpList.Length - 1
                    If IsNumeric(TmpList(i)) Then
                        ' After the IsNumeric check, the string entry is compared with 0
                        ' numerically through late binding.
                        If TmpList(i) > 0 Then
                            objDB.sqlExecute("INSERT INTO CheckerAccessPrinter (ComputerID,PrinterID) values (" & ComputerID.ToString & "," & TmpList(i).ToString & ")", objCnn)
                        End If
                    End If
                Next
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns this computer's PrinterID values from objDB.GetDBList, wrapped in commas. Callers
    ''' can then test membership with ",ID,".
    ''' </summary>
    Public Function CheckerPrinterDataList(ByVal TypeID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Dim DBList As String
        SQL = "select * from CheckerAccessPrinter where ComputerID=" & ComputerID.ToString
        DBList = objDB.GetDBList(SQL, "PrinterID", objCnn)
        Return "," & DBList & ","
    End Function

    ''' <summary>
    ''' Lists non-deleted printers with ID above 1, optionally just one printer. OrderBy is used
    ''' only when IsPrinterOrderBy accepts it; otherwise it falls back to PrinterID.
    ''' </summary>
    Public Function CheckerPrinterData(ByVal PrinterID As Integer, ByVal OrderBy As String, ByVal objCnn As MySqlConnection) As System.Data.DataTable
        Dim SQL As String
        Dim CriStkLabel As String = " AND PrinterID>1 "
        If PrinterID > 0 Then
            CriStkLabel = CriStkLabel & " AND PrinterID=" & PrinterID.ToString
        End If
        If Trim(OrderBy) = "" OrElse Not IsPrinterOrderBy(OrderBy, objCnn) Then
            OrderBy = "PrinterID"
        End If
        SQL = "SELECT * FROM Printers WHERE Deleted=0 " & CriStkLabel & " ORDER BY " & OrderBy
        Return objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' Accepts a comma-separated ORDER BY only if each term is one or two words. The first word
    ''' must be a Printers column, optionally prefixed "Printers." and matched case-insensitively;
    ''' the second, if present, must be ASC or DESC. Example: "PrinterName desc, PrinterID" passes,
    ''' but "PrinterName, 1" fails. Empty terms, as from a trailing comma, also fail.
    ''' </summary>
    Private Function IsPrinterOrderBy(ByVal OrderBy As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim ColNameList As DataTable = objDB.List("DESCRIBE Printers", objCnn)
        Dim Term As String
        For Each Term In OrderBy.Split(","c)
            Dim Parts() As String = Trim(Term).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length = 0 OrElse Parts.Length > 2 Then
                Return False
            End If
            If Parts.Length = 2 AndAlso String.Compare(Parts(1), "ASC", True) <> 0 AndAlso String.Compare(Parts(1), "DESC", True) <> 0 Then
                Return False
            End If
            Dim ColName As String = Parts(0)
            If ColName.StartsWith("Printers.", StringComparison.OrdinalIgnoreCase) Then
                ' 9 is the length of "Printers.", so only the bare column name is compared.
                ColName = ColName.Substring(9)
            End If
            Dim Found As Boolean = False
            Dim i As Integer
            For i = 0 To ColNameList.Rows.Count - 1
                If String.Compare(ColNameList.Rows(i)("Field").ToString, ColName, True) = 0 Then
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns True when ColumnName equals a Field value from the table's DESCRIBE, and False
    ''' otherwise, including for a table with no rows.
    ''' </summary>
    Public Function TableColCheck(ByVal TableName As String, ByVal ColumnName As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim Tbl As DataTable
        Dim DBString As String
        Dim index As Integer
        DBString = "describe " & TableName
        Tbl = objDB.List(DBString, objCnn)
        TableColCheck = False
        For index = 0 To Tbl.Rows.Count - 1
            If Tbl.Rows(index)("Field") = ColumnName Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the zone's name, or "" when no row matches or ZoneName is NULL. When IDs repeat,
    ''' only the first row is used.
    ''' </summary>
    Public Function GetTableZoneName(ByVal zoneID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Dim Tbl As DataTable
        SQL = "Select * From TableZone Where ZoneID = " & zoneID
        Tbl = objDB.List(SQL, objCnn)
        If Tbl.Rows.Count = 0 Then
            Return ""
        End If
        If IsDBNull(Tbl.Rows(0)("ZoneName")) Then
            Return ""
        End If

        Return Tbl.Rows(0)("ZoneName")
    End Function

    ''' <summary>
    ''' Returns the name rows for one permission item in one language. The result may be empty, and
    ''' callers must handle that.
    ''' </summary>
    Public Function PermissionName(ByVal PermissionItemID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL As String = "SELECT * FROM PermissionItemName where PermissionItemID=" & PermissionItemID.ToString & " AND LangID=" & LangID.ToString
        PermissionName = objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' When PropertyInfo's first row has SystemEditionID 1, rebuilds ExpenseMaterial and
    ''' ExpenseProduct so expense group 1 links every material group and every product group code.
    ''' Other editions leave both tables untouched. The method always returns an empty DataTable and
    ''' expects PropertyInfo to return at least one row.
    ''' </summary>
    Public Function ExpenseMaterialProduct(ByVal objCnn As MySqlConnection) As DataTable
        Dim TblProperty As DataTable = PropertyInfo(1, objCnn)
        Dim TblMater As DataTable = objDB.List("select MaterialGroupID from MaterialGroup", objCnn)
        ' GROUP BY yields each ProductGroupCode once, even when the code appears at several
        ' product levels.
        Dim TblProd As DataTable = objDB.List("select count(*),ProductGroupCode from ProductGroup group by ProductGroupCode", objCnn)

        If TblProperty.Rows(0)("SystemEditionID") = 1 Then
            ' Both tables are emptied before inserting, so no earlier links remain afterwards.
            ' These statements run without a transaction.
            objDB.sqlExecute("delete from ExpenseMaterial", objCnn)
            objDB.sqlExecute("delete from ExpenseProduct", objCnn)
            Dim i As Integer
            For i = 0 To TblMater.Rows.Count - 1
                objDB.sqlExecute("insert into ExpenseMaterial (PMGroupID,PMMaterialGroupID) values (1," & TblMater.Rows(i)("MaterialGroupID").ToString & ")", objCnn)
            Next

            For i = 0 To TblProd.Rows.Count - 1
                objDB.sqlExecute("insert into ExpenseProduct (PMGroupID,PMProductGroupCode) values (1,'" & Replace(TblProd.Rows(i)("ProductGroupCode"), "'", "''") & "')", objCnn)
            Next
        End If

        Return New DataTable

    End Function

    ''' <summary>
    ''' Returns True only when the ProgramPropertyValue row for type 2, property 5, key 1 exists and
    ''' its value equals 1. A missing row gives False.
    ''' </summary>
    Public Function ChkMySQL5Report(ByVal objCnn As MySqlConnection) As Boolean
        Dim Tbl As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=5 AND KeyID=1", objCnn)
        If Tbl.Rows.Count > 0 Then
            If Tbl.Rows(0)("PropertyValue") = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Follows the same replace pattern as CheckerPrinter_Add, but for product group codes stored
    ''' as quoted strings. Blank entries are skipped and quotes are doubled. Entries are not
    ''' trimmed, so " A" keeps its leading space.
    ''' </summary>
    Public Function ComputerProductGroup_Add(ByVal TypeID As Integer, ByVal ComputerID As Integer, ByVal SelProductGroupList As String, ByVal objCnn As MySqlConnection) As Boolean
        If ComputerID > 0 Then
            objDB.sqlExecute("DELETE FROM ProductGroupByComputer WHERE ComputerID=" & ComputerID.ToString, objCnn)
            If Trim(SelProductGroupList) <> "" Then
                Dim TmpList() As String
                Dim i As Integer
                Dim ItemCode As String
                TmpList = SelProductGroupList.Split(",")
                For i = 0 To TmpList.Length - 1
                    If Trim(TmpList(i)) <> "" Then
                        objDB.sqlExecute("INSERT INTO ProductGroupByComputer (ComputerID,ProductGroupCode) values (" & ComputerID.ToString & ",'" & Replace(TmpList(i).ToString, "'", "''") & "')", objCnn)
                    End If
                Next
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the computer's product group codes wrapped in commas, for ",code," membership tests.
    ''' </summary>
    Public Function ComputerProductGroupDataList(ByVal TypeID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim SQL As String
        Dim DBList As String
        SQL = "select * from ProductGroupByComputer where ComputerID=" & ComputerID.ToString
        DBList = objDB.GetDBList(SQL, "ProductGroupCode", objCnn)
        Return "," & DBList & ","
    End Function

    ''' <summary>
    ''' Lists the product groups open to a computer. It gathers every ProductLevelID from the
    ''' computer's ComputerAccess rows, then returns non-deleted, non-comment groups in those
    ''' levels, one row per code and name pair. With no access rows, it runs an always-false query.
    ''' The caller then gets an empty DataTable carrying ComputerName's columns.
    ''' </summary>
    Public Function ComputerProductGroup(ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As System.Data.DataTable
        Dim SQL As String
        Dim CriStk As String = ""
        If ComputerID > 0 Then
            CriStk = CriStk & " AND ComputerID=" & ComputerID.ToString
        End If

        Dim OrderBy As String = "ProductGroupCode"
        Dim Tbl As DataTable
        Tbl = objDB.List("select * from ComputerAccess where ComputerID=" & ComputerID.ToString, objCnn)
        If Tbl.Rows.Count > 0 Then
            Dim ProductLevel As String = ""
            Dim j As Integer
            For j = 0 To Tbl.Rows.Count - 1
                ProductLevel = ProductLevel & "," & Tbl.Rows(j)("ProductLevelID").ToString
            Next
            ' The "0" prefix starts the IN list; for example levels 3 and 4 give "0,3,4".
            ProductLevel = "0" & ProductLevel
            SQL = "SELECT count(*),ProductGroupCode,ProductGroupName FROM ProductGroup WHERE Deleted=0 AND IsComment=0 AND ProductLevelID IN (" & ProductLevel & ") GROUP BY ProductGroupCode,ProductGroupName ORDER BY " & OrderBy
        Else
            SQL = "SELECT * FROM ComputerName WHERE 0=1"
        End If

        Return objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' The meaning is inverted: True means the column is absent, and False means it was found.
    ''' </summary>
    Public Function CheckTableColumn(ByVal TableName As String, ByVal ColumnName As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim Tbl As DataTable
        Dim DBString As String

        DBString = "describe " & TableName
        Dim i As Integer
        Tbl = objDB.List(DBString, objCnn)
        CheckTableColumn = True
        For i = 0 To Tbl.Rows.Count - 1
            If Tbl.Rows(i)("Field") = ColumnName Then
                CheckTableColumn = False
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns True as soon as a Field equals ColumnName; otherwise it stays False.
    ''' </summary>
    Public Function CheckColumnExist(ByVal TableName As String, ByVal ColumnName As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim Tbl As DataTable
        Dim DBString As String

        DBString = "describe " & TableName
        Dim i As Integer
        Tbl = objDB.List(DBString, objCnn)
        CheckColumnExist = False
        For i = 0 To Tbl.Rows.Count - 1
            If Tbl.Rows(i)("Field") = ColumnName Then
                CheckColumnExist = True
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' MySQL's SHOW TABLES LIKE treats % and _ as wildcards. A name containing an underscore can
    ''' therefore also match other table names.
    ''' </summary>
    Public Function CheckTableExist(ByVal TableName As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim Tbl As DataTable
        Dim DBString As String
        DBString = "show tables like '" & Replace(TableName, "'", "''") & "'"
        Tbl = objDB.List(DBString, objCnn)
        CheckTableExist = False
        If Tbl.Rows.Count > 0 Then
            CheckTableExist = True
            Exit Function
        End If
    End Function

End Class
