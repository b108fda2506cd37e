' Reads and maintains point-of-sale setup data in MySQL: table zones and tables, computers,
' per-computer document headers, pay and discount types, computer-to-product-level access and
' receipt header/footer lines. Most methods build a SQL string, narrow it with optional ID
' filters, and pass it to the shared objDB helper, which returns a DataTable for reads or runs the
' statement for writes; two write methods instead run parameterized MySqlCommand objects directly
' on the passed connection. Filter arguments share a convention: a positive ID adds a WHERE
' condition, and a sentinel such as -1 or -99 appends "AND 0=1" so the query returns an empty
' table with the right columns. Zones, tables and computers are deleted by setting Deleted=1, and
' their list queries keep only Deleted=0 rows. Overloads taking a MySqlTransaction hand it to
' objDB so their statements join the caller's transaction, which the caller must commit or roll
' back.
Option Strict Off
Option Explicit On

Imports pRoMiSeLanguage.CLanguage
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class CPreferences

    ''' <summary>
    ''' Shared database helper used by every method here for both reads (List) and writes
    ''' (sqlExecute); each call receives the caller's open connection, so the class keeps no
    ''' connection state of its own.
    ''' </summary>
    Dim objDB As New POSControl.CDBUtil
    Dim GlobalFunction As New GlobalFunctions.MyDateTime

    Public Function PropertyInfo(ByVal ID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Sql = "SELECT * FROM Property WHERE ID=1"
        PropertyInfo = objDB.List(Sql, objCnn)
    End Function

    Public Function PropertyValue(ByVal ProgramTypeID As Integer, ByVal PropertyID As Integer, ByVal KeyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        ' Each key is converted with ToString and concatenated, so the three IDs must together
        ' identify the wanted ProgramPropertyValue rows; any combination that matches nothing
        ' yields an empty table.
        Sql = "select * from ProgramPropertyValue" _
        & " where ProgramTypeID=" & ProgramTypeID.ToString _
        & " AND PropertyID=" & PropertyID.ToString _
        & " AND KeyID=" & KeyID.ToString
        PropertyValue = objDB.List(Sql, objCnn)
    End Function
    '--------------------Table ================================
    Public Function TableInfo(ByVal Type As Integer, ByVal ShopID As Integer, ByVal ZoneID As Integer, ByVal TableID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim Sql As String
        Dim Sql1 As String = ""
        ' Type 1 lists zones only; any other value joins each zone to its tables, and both sides
        ' must be undeleted for a table to appear.
        If Type = 1 Then
            Sql = "SELECT * FROM TableZone a WHERE a.Deleted=0"
            Sql1 = " Order By a.ZoneName"
        Else
            Sql = "SELECT * FROM TableZone a,TableNo b WHERE a.ZoneID=b.ZoneID AND a.Deleted=0 AND b.Deleted=0"
            Sql1 = " Order By b.TableNumber,b.TableName"
        End If

        ' ZoneID and ShopID follow the same rule: positive filters, -1 forces an empty result, and
        ' 0 or any other negative leaves that filter off. For example ShopID=3 with ZoneID=0
        ' returns every live zone or table of shop 3.
        If ZoneID > 0 Then
            Sql = Sql & " AND a.ZoneID=" & ZoneID.ToString
        ElseIf ZoneID = -1 Then
            Sql = Sql & " AND 0=1"
        End If

        If ShopID > 0 Then
            Sql = Sql & " AND a.ShopID=" & ShopID.ToString
        ElseIf ShopID = -1 Then
            Sql = Sql & " AND 0=1"
        End If

        ' The TableID condition is written against alias b, the TableNo side of the joined query
        ' used when Type is not 1.
        If TableID > 0 Then
            Sql = Sql & " AND b.TableID=" & TableID.ToString
        End If
        ' The ORDER BY part is held in Sql1 and appended last so the optional AND conditions can
        ' be added to Sql first.
        TableInfo = objDB.List(Sql & Sql1, objCnn)
    End Function

    Public Function DelTableInfo(ByVal Type As Integer, ByVal ID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Type 1 marks the zone and every table in it as deleted in two separate statements; any
        ' other Type marks only the single table with that TableID. Returns False without touching
        ' the database when ID is zero or negative, and True otherwise even if no row matched.
        If IsNumeric(ID) And ID > 0 Then
            If Type = 1 Then
                objDB.sqlExecute("UPDATE TableZone SET Deleted=1 WHERE ZoneID=" & ID.ToString, objCnn)
                objDB.sqlExecute("UPDATE TableNo SET Deleted=1 WHERE ZoneID=" & ID.ToString, objCnn)
            Else
                objDB.sqlExecute("UPDATE TableNo SET Deleted=1 WHERE TableID=" & ID.ToString, objCnn)
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Public Function DelComputerInfo(ByVal ID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Soft delete: the computer row stays but ComputerInfo, ComputerAccessInfo and
        ' ComputerStockInfo skip it because they filter on Deleted=0. Returns True for any
        ' positive ID whether or not a row existed.
        If IsNumeric(ID) And ID > 0 Then
            objDB.sqlExecute("UPDATE ComputerName SET Deleted=1 WHERE ComputerID=" & ID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    '--------------------Computer ================================
    Public Function ComputerInfo(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Dim Sql1 As String = ""
        ' The LEFT OUTER JOIN keeps computers that have no matching ProductLevel row; their
        ' ProductLevel columns come back as DBNull.
        Sql = "SELECT * FROM ComputerName a LEFT OUTER JOIN ProductLevel b ON a.ProductLevelID=b.ProductLevelID WHERE a.Deleted=0"
        Sql1 = " Order By a.ComputerID"

        ' The ShopID argument is matched against the computer's ProductLevelID column; -1 returns
        ' no rows and 0 returns computers of every product level.
        If ShopID > 0 Then
            Sql = Sql & " AND a.ProductLevelID=" & ShopID.ToString
        ElseIf ShopID = -1 Then
            Sql = Sql & " AND 0=1"
        End If

        If ComputerID > 0 Then
            Sql = Sql & " AND a.ComputerID=" & ComputerID.ToString
        End If
        ComputerInfo = objDB.List(Sql & Sql1, objCnn)
    End Function

    Public Function UpdateComputerReceipt(ByVal ComputerID As Integer, ByVal DocumentTypeHeader As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim tblLgList As DataTable
        Dim tblList As New DataTable
        Dim Sql, DocHeader As String
        Dim i As Integer
        ' Every language row is visited, so one call writes a Receipt header row for this computer
        ' in each language listed in the Language table.
        tblLgList = objDB.List("SELECT * FROM Language", objCnn)
        DocHeader = "NULL"
        ' A blank or all-space header is stored as SQL NULL; otherwise the trimmed text goes
        ' through ReplaceSuitableStringForSQL and is wrapped in single quotes before being spliced
        ' into the statement.
        If Trim(DocumentTypeHeader) <> "" Then
            DocHeader = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeader)) & "'"
        Else
            DocHeader = "NULL"
        End If
        For i = 0 To tblLgList.Rows.Count - 1
            ' Upsert by hand: the select decides whether a DocumentTypeID 8 row already exists for
            ' this computer and language, then either updates its header or inserts a new row
            ' named 'Receipt' with ShowOnSearch 0.
            tblList = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=8 AND ComputerID=" & ComputerID.ToString & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString, objCnn)
            If tblList.Rows.Count > 0 Then
                Sql = "UPDATE DocumentType SET DocumentTypeHeader = " & DocHeader & " WHERE DocumentTypeID=8" _
                    & " AND ComputerID=" & ComputerID.ToString _
                    & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString
            Else
                Sql = "INSERT INTO DocumentType (DocumentTypeID,LangID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch)" _
                    & " VALUES (8," & tblLgList.Rows(i).Item("LangID").ToString & "," & ComputerID.ToString & "," & DocHeader & ",'Receipt',0)"
            End If
            objDB.sqlExecute(Sql, objCnn)
        Next

        Return True
    End Function
    ''' <summary>
    ''' Same per-language select-then-update-or-insert pattern as the single-header overload,
    ''' repeated for three document types: 8 'Receipt' gets DocumentTypeHeader, 11 'Full Tax
    ''' Invoice' gets DocumentTypeHeaderFT and 33 'Credit Money Receipt' gets DocumentTypeHeaderCM.
    ''' Each header is turned into NULL or a quoted literal once, before the loop.
    ''' </summary>
    Public Function UpdateComputerReceipt(ByVal ComputerID As Integer, ByVal DocumentTypeHeader As String, ByVal DocumentTypeHeaderFT As String, ByVal DocumentTypeHeaderCM As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        Dim tblLgList As DataTable
        Dim tblList As New DataTable
        Dim Sql, DocHeader, DocHeaderFT, DocHeaderCM As String
        Dim i As Integer
        tblLgList = objDB.List("SELECT * FROM Language", objCnn)
        DocHeader = "NULL"
        DocHeaderFT = "NULL"
        DocHeaderCM = "NULL"
        If Trim(DocumentTypeHeader) <> "" Then
            DocHeader = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeader)) & "'"
        Else
            DocHeader = "NULL"
        End If
        If Trim(DocumentTypeHeaderFT) <> "" Then
            DocHeaderFT = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeaderFT)) & "'"
        Else
            DocHeaderFT = "NULL"
        End If
        If Trim(DocumentTypeHeaderCM) <> "" Then
            DocHeaderCM = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeaderCM)) & "'"
        Else
            DocHeaderCM = "NULL"
        End If
        For i = 0 To tblLgList.Rows.Count - 1
            tblList = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=8 AND ComputerID=" & ComputerID.ToString & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString, objCnn)
            If tblList.Rows.Count > 0 Then
                Sql = "UPDATE DocumentType SET DocumentTypeHeader = " & DocHeader & " WHERE DocumentTypeID=8" _
                    & " AND ComputerID=" & ComputerID.ToString _
                    & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString
            Else
                Sql = "INSERT INTO DocumentType (DocumentTypeID,LangID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch)" _
                    & " VALUES (8," & tblLgList.Rows(i).Item("LangID").ToString & "," & ComputerID.ToString & "," & DocHeader & ",'Receipt',0)"
            End If
            objDB.sqlExecute(Sql, objCnn)
            ' The three document types are handled one after another within the same language
            ' iteration, each with its own existence check, so a computer missing only one type
            ' gets an insert for that one and updates for the others.
            tblList = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=11 AND ComputerID=" & ComputerID.ToString & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString, objCnn)
            If tblList.Rows.Count > 0 Then
                Sql = "UPDATE DocumentType SET DocumentTypeHeader = " & DocHeaderFT & " WHERE DocumentTypeID=11" _
                    & " AND ComputerID=" & ComputerID.ToString _
                    & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString
            Else
                Sql = "INSERT INTO DocumentType (DocumentTypeID,LangID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch)" _
                    & " VALUES (11," & tblLgList.Rows(i).Item("LangID").ToString & "," & ComputerID.ToString & "," & DocHeaderFT & ",'Full Tax Invoice',0)"
            End If
            objDB.sqlExecute(Sql, objCnn)
            tblList = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=33 AND ComputerID=" & ComputerID.ToString & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString, objCnn)
            If tblList.Rows.Count > 0 Then
                Sql = "UPDATE DocumentType SET DocumentTypeHeader = " & DocHeaderCM & " WHERE DocumentTypeID=33" _
                    & " AND ComputerID=" & ComputerID.ToString _
                    & " AND LangID=" & tblLgList.Rows(i).Item("LangID").ToString
            Else
                Sql = "INSERT INTO DocumentType (DocumentTypeID,LangID,ComputerID,DocumentTypeHeader,DocumentTypeName,ShowOnSearch)" _
                    & " VALUES (33," & tblLgList.Rows(i).Item("LangID").ToString & "," & ComputerID.ToString & "," & DocHeaderCM & ",'Credit Money Receipt',0)"
            End If
            objDB.sqlExecute(Sql, objCnn)
        Next

        Return True
    End Function
    ''' <summary>
    ''' Rebuilds rather than upserts: all rows of types 8, 4, 11, 33 and 61 for this computer are
    ''' removed, then one multi-row INSERT writes all five types for every language, with every
    ''' statement sent through objTrans so the caller can commit or roll back the whole set.
    ''' </summary>
    Public Function UpdateComputerReceipt(ByVal ComputerID As Integer, ByVal DocumentTypeHeader As String, ByVal DocumentTypeHeaderFT As String, ByVal DocumentTypeHeaderCM As String, ByVal DocumentTypeHeaderDP As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection, objTrans As MySqlTransaction) As Boolean
        Dim tblLgList As DataTable
        Dim tblList As DataTable

        Dim DocHeader As String = "NULL"
        Dim DocHeaderFT As String = "NULL"
        Dim DocHeaderCM As String = "NULL"
        Dim DocHeaderDP As String = "NULL"
        Dim DocHeaderRPV As String = "NULL"

        Dim i As Integer
        Dim Sql As String

        Sql = "SELECT * FROM Language"
        tblLgList = objDB.List(Sql, objCnn, objTrans)

        If Trim(DocumentTypeHeader) <> "" Then
            DocHeader = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeader)) & "'"
            ' Type 4 reuses the receipt header with a letter B appended inside the quotes, so a
            ' header of ABC is stored as 'ABCB'; a blank header leaves type 4 as NULL too.
            DocHeaderRPV = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeader)) & "B'"
        Else
            DocHeader = "NULL"
            DocHeaderRPV = "NULL"
        End If
        If Trim(DocumentTypeHeaderFT) <> "" Then
            DocHeaderFT = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeaderFT)) & "'"
        Else
            DocHeaderFT = "NULL"
        End If
        If Trim(DocumentTypeHeaderCM) <> "" Then
            DocHeaderCM = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeaderCM)) & "'"
        Else
            DocHeaderCM = "NULL"
        End If
        If Trim(DocumentTypeHeaderDP) <> "" Then
            DocHeaderDP = "'" & pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(DocumentTypeHeaderDP)) & "'"
        Else
            DocHeaderDP = "NULL"
        End If

        ' Deleting across every language first means the insert below cannot collide with existing
        ' rows for this computer and these five types.
        Sql = "Delete FROM DocumentType WHERE DocumentTypeID IN (8,4,11,33,61) AND ComputerID=" & ComputerID.ToString
        tblList = objDB.List(Sql, objCnn, objTrans)
        Dim tSql As New StringBuilder
        ' Each language contributes five value tuples, each ending in ", ". With two languages the
        ' builder holds ten tuples, and ShopID is written as 0 in all of them.
        For i = 0 To tblLgList.Rows.Count - 1
            Sql = "(8, " & tblLgList.Rows(i).Item("LangID") & ", " & ComputerID & ", " & DocHeader & ", 'Receipt', 0, 0), "
            tSql.Append(Sql)
            Sql = "(4, " & tblLgList.Rows(i).Item("LangID") & ", " & ComputerID & ", " & DocHeaderRPV & ", 'Receipt', 0, 0), "
            tSql.Append(Sql)
            Sql = "(11, " & tblLgList.Rows(i).Item("LangID") & ", " & ComputerID & ", " & DocHeaderFT & ", 'Full Tax Invoice', 0, 0), "
            tSql.Append(Sql)
            Sql = "(33, " & tblLgList.Rows(i).Item("LangID") & ", " & ComputerID & ", " & DocHeaderCM & ", 'Credit Money Receipt', 0, 0), "
            tSql.Append(Sql)
            Sql = "(61, " & tblLgList.Rows(i).Item("LangID") & ", " & ComputerID & ", " & DocHeaderDP & ", 'Deposit Receipt', 0, 0), "
            tSql.Append(Sql)
        Next i
        Sql = tSql.ToString
        ' An empty Language table leaves the builder empty, so no INSERT is run and the computer
        ' ends with no rows for these five types. Otherwise Mid drops the last two characters, the
        ' trailing ", " left by the final tuple.
        If Sql <> "" Then
            Sql = "INSERT INTO DocumentType (DocumentTypeID,LangID, ComputerID, DocumentTypeHeader, DocumentTypeName, ShowOnSearch, ShopID) VALUES " & Mid(Sql, 1, Len(Sql) - 2)
            objDB.sqlExecute(Sql, objCnn, objTrans)
        End If
        Return True
    End Function

    Public Function ComputerReceipt(ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Sql = "SELECT * FROM DocumentType WHERE 0=0"
        ' ComputerID may be 0 but LangID must be positive; otherwise "AND 0=1" returns an empty
        ' table. The leading "WHERE 0=0" lets every condition start with AND.
        If ComputerID >= 0 And LangID > 0 Then
            Sql = Sql & " AND DocumentTypeID=8 AND ComputerID=" & ComputerID.ToString & " AND LangID=" & LangID.ToString
        Else
            Sql = Sql & " AND 0=1"
        End If
        ComputerReceipt = objDB.List(Sql, objCnn)
    End Function

    Public Function ComputerReceipt(ByVal ComputerID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Sql = "SELECT * FROM DocumentType WHERE 0=0"
        ' Same shape as the receipt-only overload, but the document type is chosen by the caller
        ' and must also be positive for any rows to come back.
        If ComputerID >= 0 And LangID > 0 And DocumentTypeID > 0 Then
            Sql = Sql & " AND DocumentTypeID=" & DocumentTypeID.ToString & " AND ComputerID=" & ComputerID.ToString & " AND LangID=" & LangID.ToString
        Else
            Sql = Sql & " AND 0=1"
        End If
        ComputerReceipt = objDB.List(Sql, objCnn)
    End Function
    Public Function PayTypeInfo(ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Dim Sql1 As String = ""
        Sql = "SELECT * FROM PayType WHERE Deleted=0"

        Sql1 = " Order By PayType"

        ' A positive TypeID narrows to that one pay type; 0 or a negative value lists all
        ' undeleted pay types ordered by the PayType column.
        If TypeID > 0 Then
            Sql = Sql & " AND TypeID=" & TypeID.ToString
        End If

        PayTypeInfo = objDB.List(Sql & Sql1, objCnn)
    End Function

    Public Function DiscountTypeInfo(ByVal TypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Dim Sql1 As String = ""
        Sql = "SELECT * FROM DiscountType WHERE Deleted=0"

        Sql1 = " Order By TypeID"

        ' A positive TypeID narrows to one discount type; otherwise all undeleted discount types
        ' are returned in TypeID order.
        If TypeID > 0 Then
            Sql = Sql & " AND TypeID=" & TypeID.ToString
        End If

        DiscountTypeInfo = objDB.List(Sql & Sql1, objCnn)
    End Function

    Public Function ComputerAccessInfo(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        ' Comma joins act as inner joins, so an access row appears only when both its computer and
        ' its product level exist and the computer is not deleted. Either filter is skipped when
        ' its argument is 0 or negative.
        Sql = "SELECT a.*,b.ComputerName,c.ProductLevelName FROM ComputerAccess a, ComputerName b, ProductLevel c WHERE a.ComputerID=b.ComputerID AND a.ProductLevelID=c.ProductLevelID AND b.Deleted=0"
        If ComputerID > 0 Then
            Sql = Sql & " AND b.ComputerID=" & ComputerID.ToString
        End If
        If ProductLevelID > 0 Then
            Sql = Sql & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        ComputerAccessInfo = objDB.List(Sql, objCnn)
    End Function

    Public Function ComputerStockInfo(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        ' The second, outer join to ProductLevel (alias d) resolves StockToInvID to a name
        ' returned as StockName; when no product level matches, StockName is DBNull while the row
        ' is still returned.
        Sql = "SELECT a.*,b.ComputerName,c.ProductLevelName,d.ProductLevelName AS StockName" _
            & " FROM ComputerAccess a inner join ComputerName b ON a.ComputerID=b.ComputerID" _
            & " inner join ProductLevel c ON a.ProductLevelID=c.ProductLevelID " _
            & " left outer join ProductLevel d ON a.StockToInvID=d.ProductLevelID" _
            & " WHERE b.Deleted=0"
        If ComputerID > 0 Then
            Sql = Sql & " AND b.ComputerID=" & ComputerID.ToString
        End If
        If ProductLevelID > 0 Then
            Sql = Sql & " AND a.ProductLevelID=" & ProductLevelID.ToString
        End If

        ComputerStockInfo = objDB.List(Sql & " order by a.ComputerID,c.ProductLevelID", objCnn)
    End Function

    Public Function UpdateComputerAccess(ByVal ComputerID As Integer, ByVal StockToInvID As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim Sql As String
        Dim fields1() As String
        ' StockToInvID carries two values separated by a comma: element 0 is the ProductLevelID
        ' that selects the access row and element 1 is the new StockToInvID. For example "3, 7"
        ' updates the row with ProductLevelID 3 to StockToInvID 7. The string must contain at
        ' least one comma for fields1(1) to exist.
        fields1 = StockToInvID.Split(",")
        If ComputerID > 0 Then
            ' This update runs as a parameterized command directly on objCnn rather than through
            ' objDB, so the trimmed parts are sent as parameter values instead of being
            ' concatenated into the SQL.
            Sql = "UPDATE ComputerAccess SET StockToInvID=@StockToInvID WHERE ComputerID=@ComputerID AND ProductLevelID=@ProductLevelID"
            Using objCmd As New MySqlCommand(Sql, objCnn)
                objCmd.Parameters.AddWithValue("@StockToInvID", Trim(fields1(1)))
                objCmd.Parameters.AddWithValue("@ComputerID", ComputerID)
                objCmd.Parameters.AddWithValue("@ProductLevelID", Trim(fields1(0)))
                objCmd.ExecuteNonQuery()
            End Using
            Return True
        Else
            Return False
        End If
    End Function

    Public Function DelComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Physically removes the access row rather than flagging it; both IDs must be positive or
        ' nothing is run and False is returned.
        If ComputerID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("DELETE FROM ComputerAccess WHERE ComputerID=" & ComputerID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Transactional twin of the overload above; the delete joins objTrans and becomes permanent
    ''' only when the caller commits.
    ''' </summary>
    Public Function DelComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Boolean
        If ComputerID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("DELETE FROM ComputerAccess WHERE ComputerID=" & ComputerID.ToString & " AND ProductLevelID=" & ProductLevelID.ToString, objCnn, objTrans)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Without an explicit stock target, StockToInvID is set to the same ProductLevelID, so the
    ''' product level initially stocks to itself.
    ''' </summary>
    Public Function AddComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        If ComputerID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("INSERT INTO ComputerAccess (ComputerID,ProductLevelID,StockToInvID) VALUES (" _
                             & ComputerID.ToString & "," & ProductLevelID.ToString & "," & ProductLevelID.ToString & ")", objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The caller supplies StockToInvID, and it is not range-checked; only ComputerID and
    ''' ProductLevelID must be positive.
    ''' </summary>
    Public Function AddComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal StockToInvID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        If ComputerID > 0 And ProductLevelID > 0 Then
            objDB.sqlExecute("INSERT INTO ComputerAccess (ComputerID,ProductLevelID,StockToInvID) VALUES (" _
                             & ComputerID.ToString & "," & ProductLevelID.ToString & "," & StockToInvID.ToString & ")", objCnn)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same insert as the two-ID overload that defaults StockToInvID to ProductLevelID, but run
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function AddComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Boolean
        If ComputerID > 0 And ProductLevelID > 0 Then
            Dim sql As String
            sql = "INSERT INTO ComputerAccess (ComputerID,ProductLevelID,StockToInvID) VALUES (" _
                             & ComputerID.ToString & "," & ProductLevelID.ToString & "," & ProductLevelID.ToString & ")"

            objDB.sqlExecute(sql, objCnn, objTrans)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Insert with an explicit StockToInvID inside the caller's transaction; returns False without
    ''' running anything when either ID is not positive.
    ''' </summary>
    Public Function AddComputerAccess(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal StockToInvID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Boolean
        If ComputerID > 0 And ProductLevelID > 0 Then
            Dim sql As String

            sql = "INSERT INTO ComputerAccess (ComputerID,ProductLevelID,StockToInvID) VALUES (" _
                             & ComputerID.ToString & "," & ProductLevelID.ToString & "," & StockToInvID.ToString & ")"

            objDB.sqlExecute(sql, objCnn, objTrans)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ReceiptInfo(ByVal ProductLevelID As Integer, ByVal LineType As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim Sql As String
        Dim bHaveColumn As Boolean
        ' The ALTER and UPDATE statements below run only when CheckTableColumn returns True. Any
        ' exception they raise is caught and ignored, so the header/footer select still runs
        ' afterwards.
        bHaveColumn = CheckTableColumn("receiptheaderfooterdescription", "HeaderOrFooter", objCnn)
        Try
            If bHaveColumn Then
                objDB.sqlExecute("ALTER TABLE receiptheaderfooterdescription ADD HeaderOrFooter tinyint NOT NULL DEFAULT '0' AFTER Description", objCnn)
                objDB.sqlExecute("ALTER TABLE receiptheaderfooterdescription ADD AutoGen tinyint NOT NULL DEFAULT '1' AFTER HeaderOrFooter", objCnn)
                objDB.sqlExecute("ALTER TABLE receiptheaderfooterdescription ADD GlobalConfig tinyint NOT NULL DEFAULT '0' AFTER AutoGen", objCnn)
                objDB.sqlExecute("ALTER TABLE receiptheaderfooterdescription ADD Deleted tinyint NOT NULL DEFAULT '0' AFTER GlobalConfig", objCnn)
                ' Flag values are set by fixed lists of LineType codes: HeaderOrFooter becomes 1
                ' for the first list, GlobalConfig is reset to 0 for all rows and then set to 1
                ' for every LineType outside 0, 1, 4 and 5.
                objDB.sqlExecute("UPDATE receiptheaderfooterdescription SET HeaderOrFooter=1 WHERE LineType IN (0,2,3,4,8,9,11,13,15,17)", objCnn)
                objDB.sqlExecute("UPDATE receiptheaderfooterdescription SET GlobalConfig=0", objCnn)
                objDB.sqlExecute("UPDATE receiptheaderfooterdescription SET GlobalConfig=1 WHERE LineType NOT IN (0,1,4,5)", objCnn)

            End If
        Catch ex As Exception

        End Try

        Sql = "SELECT * FROM ReceiptHeaderFooter WHERE 0=0 "

        ' LineType 0 or above filters to that type, -99 forces an empty result, and any other
        ' negative value returns all line types.
        If LineType >= 0 Then
            Sql = Sql & " AND LineType=" & LineType.ToString
        ElseIf LineType = -99 Then
            Sql = Sql & " AND 0=1"
        End If

        ' ProductLevelID must be positive; 0 or a negative value always yields an empty table,
        ' whatever LineType says.
        If ProductLevelID > 0 Then
            Sql = Sql & " AND ProductLevelID=" & ProductLevelID.ToString
        Else
            Sql = Sql & " AND 0=1"
        End If

        ' Rows come back grouped by LineType and, within each type, in LineOrder sequence.
        ReceiptInfo = objDB.List(Sql & " ORDER BY LineType,LineOrder ", objCnn)

    End Function

    Public Function ReceiptUpdate(ByVal ProductLevelID As Integer, ByVal ID As Integer, ByVal TextInLine As String, ByVal objCnn As MySqlConnection) As Boolean
        ' A zero or negative ID changes nothing and returns False; a positive ID returns True even
        ' if no row has that ID.
        If ID > 0 Then
            ' Blank text clears the line to NULL. Otherwise the text is trimmed and passed as a
            ' query parameter.
            If Trim(TextInLine) = "" Then
                objDB.sqlExecute("UPDATE ReceiptHeaderFooter SET TextInLine=NULL WHERE ID=" & ID.ToString, objCnn)
            Else
                Using objCmd As New MySqlCommand("UPDATE ReceiptHeaderFooter SET TextInLine=@TextInLine WHERE ID=@ID", objCnn)
                    objCmd.Parameters.AddWithValue("@TextInLine", Trim(TextInLine))
                    objCmd.Parameters.AddWithValue("@ID", ID)
                    objCmd.ExecuteNonQuery()
                End Using
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ReceiptDel(ByVal ProductLevelID As Integer, ByVal LineType As Integer, ByVal ID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        If ID > 0 Then
            ' After the row is removed, ReceiptReOrder is called with the same ProductLevelID and
            ' LineType so the remaining lines of that group are reordered; the delete and the
            ' reorder are separate calls with no shared transaction.
            objDB.sqlExecute("DELETE FROM ReceiptHeaderFooter WHERE ID=" & ID.ToString, objCnn)
            Call ReceiptReOrder(ProductLevelID, LineType, objCnn)

            Return True
        Else
            Return False
        End If
    End Function

End Class
