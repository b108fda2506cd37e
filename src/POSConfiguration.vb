Imports System.Data
Imports System.Data.SqlClient
Imports System.Array
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

Public Class POSConfiguration

    Private objDB As New CDBUtil
    Private getDB As New DBInfo

    ''' <summary>
    ''' Gives the text in escaped form so it can sit inside single-quoted SQL literals, and turns
    ''' Nothing into an empty string; integer arguments elsewhere are joined into the SQL without
    ''' it.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

    Public Function GetPrinters(ByVal PrinterID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStatus As String
        Dim sqlWhere As String
        sqlWhere = ""
        ' Any negative PrinterID lists every printer not marked deleted, and zero or more filters
        ' to one ID; for example, 3 adds " AND PrinterID=3" before the ORDER BY.
        If PrinterID > -1 Then
            sqlWhere = sqlWhere & " AND PrinterID=" & PrinterID.ToString
        End If
        sqlStatus = "SELECT * FROM Printers WHERE Deleted=0 " & _
                    sqlWhere & _
                    " ORDER BY PrinterID"
        Return objDB.List(sqlStatus, objCnn)
    End Function

    ''' <summary>
    ''' Generic lister: TableName, TableKey and OrderBy are placed into the statement word for word.
    ''' The table must therefore have a Deleted column, and the key must be a numeric column.
    ''' </summary>
    Public Function GetData(ByVal TableName As String, ByVal TableKey As String, ByVal OrderBy As String, ByVal ID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStatus As String
        Dim sqlWhere As String
        Dim sqlOrderBy As String
        sqlWhere = ""
        sqlOrderBy = ""
        ' A blank or whitespace-only OrderBy leaves the rows in the order the server returns them.
        If Trim(OrderBy) <> "" Then
            sqlOrderBy = " Order By " & OrderBy
        End If
        If ID > -1 Then
            sqlWhere = sqlWhere & " AND " & TableKey & "=" & ID.ToString
        End If
        sqlStatus = "SELECT * FROM " & TableName & " WHERE Deleted=0 " & _
                    sqlWhere & _
                    sqlOrderBy
        Return objDB.List(sqlStatus, objCnn)
    End Function

    Public Function PrinterTypeInfo( _
                                ByVal PrinterTypeID As Integer, _
                                ByVal objCnn As MySqlConnection) As DataTable

        Dim sqlStatus As String
        Dim sqlWhere As String
        sqlWhere = ""

        ' Only a positive ID narrows the list, so 0 or a negative value returns all printer type
        ' descriptions.
        If PrinterTypeID > 0 And IsNumeric(PrinterTypeID) Then
            sqlWhere = sqlWhere & " AND PrinterTypeID=" & PrinterTypeID.ToString
        End If

        ' The always-true "0 = 0" lets the optional " AND ..." clause be appended without checking
        ' whether a WHERE already exists.
        sqlStatus = "SELECT * FROM PrinterTypeDescription WHERE 0 = 0 " & _
                           sqlWhere & _
                    " ORDER BY PrinterTypeID"
        Return objDB.List(sqlStatus, objCnn)
    End Function
    
    Public Function GetPrinterByTableZone(ByVal zoneID As String, ByVal printerID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStatus As String
        sqlStatus = "Select pt.*, pz.ZoneID, pz.PrinterDeviceName as ZonePrinterDeviceName, pz.PrinterProperty as ZonePrinterProperty, pz.IsOPOSPrinter as ZoneOPOSPrinter "
        ' The zone test sits in the ON clause, not in WHERE, so every printer row stays in the
        ' result. Printers with no entry for this zone come back with the Zone* columns set to
        ' null.
        sqlStatus &= " From Printers pt LEFT OUTER JOIN PrinterByTableZone pz ON pt.PrinterID = pz.PrinterID AND pz.ZoneID = '" & SqlText(zoneID) & "'"
        ' Printer IDs below 2 are left out of the zone list.
        sqlStatus &= " Where pt.PrinterID >=2 AND pt.Deleted = 0 "

        If printerID > 0 Then
            sqlStatus &= " AND pt.PrinterID = " & printerID
        End If
        sqlStatus &= " Order By pt.PrinterID "
        Return objDB.List(sqlStatus, objCnn)
    End Function

    Public Function AddUpdatePrinterByTableZone(ByVal zoneID As String, ByVal printerID As Integer, ByVal printerName As String, ByVal printerDeviceName As String, ByVal isOPOS As Integer, ByVal printerProperty As String, ByVal objCnn As MySqlConnection) As String
        Dim sqlStatus As String
        ' Upsert: reads any existing row for the zone and printer pair, then inserts when none is
        ' found or updates it otherwise. Both branches set PrinterStatus to 1.
        sqlStatus = "Select * From PrinterByTableZone Where ZoneID = '" & SqlText(zoneID) & "' AND PrinterID = " & printerID
        Dim dt As DataTable = objDB.List(sqlStatus, objCnn)
        If dt.Rows.Count = 0 Then
            sqlStatus = "Insert INTO PrinterByTableZone(ZoneID, PrinterID, PrinterName, PrinterDeviceName, IsOPOSPrinter, PrinterProperty, PrinterStatus) VALUES ('" & SqlText(zoneID) & "', " & printerID & ", '" & SqlText(printerName) & "', '" & SqlText(printerDeviceName) & "', " & isOPOS & ", '" & SqlText(printerProperty) & "', 1) "
        Else
            sqlStatus = "Update PrinterByTableZone Set PrinterName = '" & SqlText(printerName) & "', PrinterDeviceName = '" & SqlText(printerDeviceName) & "', IsOPOSPrinter = " & isOPOS & ", PrinterProperty = '" & SqlText(printerProperty) & "', PrinterStatus = 1 "
            sqlStatus &= "Where ZoneID = '" & SqlText(zoneID) & "' AND PrinterID = " & printerID
        End If
        objDB.sqlExecute(sqlStatus, objCnn)
        ' Callers get the same text whether the insert or the update ran.
        Return "Success"
    End Function

    Public Function DeletePrinterByTableZone(ByVal zoneID As String, ByVal printerID As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim sqlStatus As String
        ' Removing the pair's row means GetPrinterByTableZone again reports null zone columns for
        ' that printer in this zone.
        sqlStatus = "Delete From PrinterByTableZone Where ZoneID = '" & SqlText(zoneID) & "' AND PrinterID = " & printerID
        Return objDB.sqlExecute(sqlStatus, objCnn)
    End Function
End Class
