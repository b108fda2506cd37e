' Maintains receipt header and footer lines in the ReceiptHeaderFooter table and reads
' user-defined data definitions, all through objDB with SQL built by string concatenation on a
' caller-supplied MySQL connection. Each receipt line belongs to one ProductLevelID (shop) and has
' a LineType and a LineOrder. Every add or delete is followed by a renumber that rewrites
' LineOrder to 2, 4, 6... per shop, and insertions rely on that even spacing to slot a new line in
' at an odd value or at 0. The GlobalConfig variants apply one edit to a list of shops at once by
' turning the shop array into a comma-separated IN list. The data-class queries return DataTables
' narrowed by optional ID filters.
Imports System.Text

Imports MySql.Data.MySqlClient

Imports pRoMiSeUtil.pRoMiSeUtil

Imports POSMySQL.POSControl


Partial Public Class CPreferences

#Region "Field"

#End Region

#Region "Receipt"


    ''' <summary>
    ''' Deletes, in every listed shop, the line at the same LineType and LineOrder as line ID, then
    ''' renumbers those shops; returns False when ID is not positive or not found.
    ''' </summary>
    Public Function ReceiptDelForGlobalConfig(ByVal lineType As Integer, ByVal ID As Integer, ByVal shopID() As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean

        If (ID <= 0) Then Return False

        Dim SQL As String

        SQL = "Select * From ReceiptHeaderFooter Where ID = " & ID

        Dim objDT As DataTable
        objDT = objDB.List(SQL, objCnn)

        If (objDT.Rows.Count) Then

            Dim i As Integer

            Dim groupOfShopID As String = ""

            ' Builds "a, b, " and then trims it, so shopID {3, 5} gives "3, 5". An empty array
            ' yields "-1" so the IN clause is still valid SQL.
            For i = 0 To shopID.Length - 1

                groupOfShopID = groupOfShopID & shopID(i) & ", "

            Next

            If (groupOfShopID <> "") Then
                groupOfShopID = Mid(groupOfShopID, 1, Len(groupOfShopID) - 2)
            Else
                groupOfShopID = "-1"
            End If


            ' LineType and LineOrder come from the looked-up row, not from the lineType argument,
            ' which is only used for the renumber below.
            SQL = "Delete From ReceiptHeaderFooter Where LineType = " & objDT.rows(0)("LineType") & " AND LineOrder = " & objDT.rows(0)("LineOrder") & " AND " & _
                  " ProductLevelID IN (" & groupOfShopID & ") "

            objDB.sqlExecute(SQL, objCnn)
            ' Closes the gap the delete left, so orders 2, 4, 6 with 4 removed become 2, 4.
            ReceiptReOrderForGlobalConfig(lineType, groupOfShopID, objCnn)


            Return True

        End If


        Return False

    End Function

    ''' <summary>
    ''' Array overload that turns the shops into an IN list the same way as the other GlobalConfig
    ''' methods and hands off to the string overload.
    ''' </summary>
    Public Function ReceiptReOrderForGlobalConfig(ByVal lineType As Integer, ByVal shopID() As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer


        Dim groupOfShopID As String = ""

        For i As Integer = 0 To shopID.Length - 1

            groupOfShopID = groupOfShopID & shopID(i) & ", "

        Next

        If (groupOfShopID <> "") Then
            groupOfShopID = Mid(groupOfShopID, 1, Len(groupOfShopID) - 2)
        Else
            groupOfShopID = "-1"
        End If

        Return Me.ReceiptReOrderForGlobalConfig(lineType, groupOfShopID, objCnn)



    End Function

    ''' <summary>
    ''' groupOfShopID must already be a comma-separated list of integers, because it is pasted into
    ''' the IN clause as is.
    ''' </summary>
    Public Function ReceiptReOrderForGlobalConfig(ByVal lineType As Integer, ByVal groupOfShopID As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer


        Dim i As Integer
        Dim j As Integer
        Dim objDT As New DataTable

        Dim sqlStr As String
        Dim ectrLocal As Integer
        Dim shopID As Integer

        ' Sorting by shop and then LineOrder lets a single pass renumber each shop's lines in
        ' their current order.
        sqlStr = "SELECT * FROM ReceiptHeaderFooter WHERE LineType = " & lineType & " AND ProductLevelID IN (" & groupOfShopID & ")  Order By ProductLevelID, LineOrder "


        Dim strCmd As String

        objDT = objDB.List(sqlStr, objCnn)


        shopID = -1
        ectrLocal = 0

        For i = 0 To objDT.rows.Count - 1

            ' A new ProductLevelID restarts the counter, so each shop is numbered from 2
            ' independently.
            If shopID <> objDT.Rows(i)("ProductLevelID") Then
                ectrLocal = 0
                shopID = objDT.rows(i)("ProductLevelID")

            End If

            ' Gives 2, 4, 6..., so a shop whose lines have orders 0, 2, 3 ends up with 2, 4, 6.
            ' The gaps let an insert use an odd value or 0 without clashing.
            j = (ectrLocal * 2) + 2

            strCmd = "UPDATE ReceiptHeaderFooter SET LineOrder=" & j _
            & " WHERE ID=" & objDT.rows(i)("ID")
            objDB.sqlExecute(strCmd, objCnn)

            ectrLocal = ectrLocal + 1

        Next

        ' Returns 0 whatever number of rows was updated.
        Return 0

    End Function

    ''' <summary>
    ''' AddPosition -1 adds a header at the top, -99 adds a line at the bottom, and any other value
    ''' is the ID of the line the new text goes in front of. One row is inserted per shop, and then
    ''' all listed shops are renumbered.
    ''' </summary>
    Public Function ReceiptAddForGlobalConfig(ByVal AddPosition As Integer, ByVal lineType As Integer, ByVal textInLine As String, ByVal shopID() As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim lineOrder As Integer
        Dim NewID As Integer
        Dim objDR As DataTable
        Dim i As Integer
        Dim SQL As String

        Dim multiValues As StringBuilder = New StringBuilder

        If AddPosition = -1 Then
            lineOrder = 0 'insert header at the beginning of the list
        ElseIf AddPosition = -99 Then  'Add footer
            ' The maximum is taken over every shop for this LineType, so the result is above any
            ' order in the listed shops; a maximum of 10 gives 12.
            SQL = "Select MAX(LineOrder) as MaxLineOrder From ReceiptHeaderFooter Where LineType = " & lineType
            objDR = objDB.List(SQL, objCnn)

            If objDR.Rows.Count = 0 Then
                lineOrder = 2
            Else
                If IsDBNull(objDR.Rows(0)("MaxLineOrder")) Then
                    lineOrder = 2
                Else
                    lineOrder = objDR.Rows(0)("MaxLineOrder") + 2
                End If
            End If
        Else
            SQL = "SELECT * FROM ReceiptHeaderFooter WHERE ID=" & AddPosition
            objDR = objDB.List(SQL, objCnn)

            If objDR.Rows.Count = 0 Then
                lineOrder = 0
            Else
                ' One less than the target's order places the new line just ahead of it. A target
                ' of 6 gives 5, which the renumber turns into 6, pushing the target to 8. If the
                ' ID is not found, the line goes to order 0, the top.
                lineOrder = objDR.Rows(0)("LineOrder") - 1

            End If

        End If



        ' IDs are assigned here rather than by the database; a maximum of 40 with shops {3, 5}
        ' gives IDs 41 and 42.
        SQL = "Select MAX(ID) as MaxID From ReceiptHeaderFooter "

        objDR = objDB.List(SQL, objCnn)

        If objDR.Rows.Count = 0 Then
            NewID = 1
        Else
            If IsDBNull(objDR.Rows(0)("MaxID")) Then
                NewID = 1

            Else
                NewID = objDR.Rows(0)("MaxID") + 1

            End If

        End If

        Dim groupOfShopID As String = ""

        For i = 0 To shopID.Length - 1

            ' Each tuple gets the same text, LineType and LineOrder, and differs only in ID and
            ' shop.
            SQL = "(" & NewID & ", '" & ReplaceSuitableStringForSQL(textInLine) & "', " & lineType & ", " & lineOrder & ", " & shopID(i) & ")"

            multiValues.Append(SQL & ", ")

            groupOfShopID = groupOfShopID & shopID(i) & ", "

            NewID = NewID + 1

        Next

        If (groupOfShopID <> "") Then
            groupOfShopID = Mid(groupOfShopID, 1, Len(groupOfShopID) - 2)
        Else
            groupOfShopID = "-1"
        End If

        SQL = multiValues.ToString

        ' An empty shop array leaves no tuples, so nothing is inserted and False is returned.
        If SQL <> "" Then
            SQL = "INSERT INTO ReceiptHeaderFooter(ID, TextInLine, LineType, LineOrder, ProductLevelID) " & _
                  "VALUES " & Mid(SQL, 1, Len(SQL) - 2)
            objDB.sqlExecute(SQL, objCnn)

            ReceiptReOrderForGlobalConfig(lineType, groupOfShopID, objCnn)
            Return True
        End If


        Return False

    End Function

    ''' <summary>
    ''' Changes the text of the line at the same LineType and LineOrder as line ID in each listed
    ''' shop. LineOrder is untouched, so no renumber is needed.
    ''' </summary>
    Public Function ReceiptUpdateForGlobalConfig(ByVal ID As Integer, ByVal TextInLine As String, ByVal shopID() As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean

        If (ID <= 0) Then Return False

        Dim SQL As String

        Dim groupOfShopID As String = ""

        For i As Integer = 0 To shopID.Length - 1

            groupOfShopID = groupOfShopID & shopID(i) & ", "

        Next

        If (groupOfShopID <> "") Then
            groupOfShopID = Mid(groupOfShopID, 1, Len(groupOfShopID) - 2)
        Else
            groupOfShopID = "-1"
        End If

        SQL = "Select * From ReceiptHeaderFooter Where ID = " & ID

        Dim objDT As DataTable
        objDT = objDB.List(SQL, objCnn)
        ' Rows.Count is converted to Boolean, so any nonzero count enters the block.
        If (objDT.Rows.Count) Then

            SQL = "Update ReceiptHeaderFooter Set TextInLine = '" & ReplaceSuitableStringForSQL(TextInLine) & "' " & _
                  "Where LineType = " & objDT.rows(0)("LineType") & " AND LineOrder = " & objDT.rows(0)("LineOrder") & " AND " & _
                  " ProductLevelID IN (" & groupOfShopID & ") "

            objDB.sqlExecute(SQL, objCnn)


            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Single-shop add with the same AddPosition meanings as the global version: -1 for the top,
    ''' -99 for the bottom, and otherwise in front of the line with that ID. The new line gets ID
    ''' MAX+1, and the shop is renumbered afterwards.
    ''' </summary>
    Public Function ReceiptAdd(ByVal ProductLevelID As Integer, ByVal AddPosition As Integer, ByVal LineType As Integer, ByVal TextInLine As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim objDT As New DataTable
        Dim objDR As New DataTable
        Dim lineOrder, newID As Integer

        objDR = objDB.List("SELECT MAX(ID) AS MAXID FROM ReceiptHeaderFooter", objCnn)
        ' MAX over an empty table returns one row holding NULL, which IsNumeric rejects, so the
        ' first ID is 1.
        If IsNumeric(objDR.Rows(0)("MAXID")) Then
            newID = objDR.Rows(0)("MAXID") + 1
        Else
            newID = 1
        End If
        If AddPosition = -1 Then
            ' The text is trimmed, and its quotes and backslashes escaped, before it goes into the
            ' SQL literal.
            objDB.sqlExecute("INSERT INTO ReceiptHeaderFooter (ID,TextInLine,LineType,LineOrder,ProductLevelID) VALUES (" & newID.ToString & ",'" & ReplaceSuitableStringForSQL(Trim(TextInLine)) & "'," & LineType.ToString & ",0," & ProductLevelID.ToString & ")", objCnn)

            ReceiptReOrder(ProductLevelID, LineType, objCnn)
            Return True
        ElseIf AddPosition = -99 Then
            objDR = objDB.List("SELECT MAX(LineOrder) AS MaxLineOrder FROM ReceiptHeaderFooter WHERE LineType=" & LineType.ToString, objCnn)
            If IsNumeric(objDR.Rows(0)("MaxLineOrder")) Then
                lineOrder = objDR.Rows(0)("MaxLineOrder") + 2
            Else
                lineOrder = 2
            End If
            objDB.sqlExecute("INSERT INTO ReceiptHeaderFooter (ID,TextInLine,LineType,LineOrder,ProductLevelID) VALUES (" & newID.ToString & ",'" & ReplaceSuitableStringForSQL(Trim(TextInLine)) & "'," & LineType.ToString & "," & lineOrder.ToString & "," & ProductLevelID.ToString & ")", objCnn)
            ReceiptReOrder(ProductLevelID, LineType, objCnn)
            Return True
        Else
            objDR = objDB.List("SELECT * FROM ReceiptHeaderFooter WHERE ID=" & AddPosition.ToString, objCnn)
            ' An unknown target ID inserts nothing, and the method returns False.
            If objDR.Rows.Count > 0 Then
                lineOrder = objDR.Rows(0)("LineOrder") - 1

                objDB.sqlExecute("INSERT INTO ReceiptHeaderFooter (ID,TextInLine,LineType,LineOrder,ProductLevelID) VALUES (" & newID.ToString & ",'" & ReplaceSuitableStringForSQL(Trim(TextInLine)) & "'," & LineType.ToString & "," & lineOrder.ToString & "," & ProductLevelID.ToString & ")", objCnn)

                ReceiptReOrder(ProductLevelID, LineType, objCnn)

                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Convenience overload that runs the renumber on a connection obtained from
    ''' objDB.EstablishConnection.
    ''' </summary>
    Public Function ReceiptReOrder(ByVal ProductLevelID As Integer, ByVal LineType As Integer) As Integer
        Return ReceiptReOrder(ProductLevelID, LineType, objDB.EstablishConnection())
    End Function

    ' Renumbers on the caller's connection, so the lines of the caller's database are the ones renumbered.
    Public Function ReceiptReOrder(ByVal ProductLevelID As Integer, ByVal LineType As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim objDT As New DataTable
        Dim i, j As Integer
        Dim sqlStr As String

        sqlStr = "SELECT * FROM ReceiptHeaderFooter WHERE LineType=" & LineType.ToString & " AND ProductLevelID=" & ProductLevelID.ToString & " Order By LineOrder"
        objDT = objDB.List(sqlStr, objCnn)
        For i = 0 To objDT.Rows.Count - 1
            ' Positions i = 0, 1, 2 become 2, 4, 6. The function has no Return statement, so it
            ' yields Integer's default of 0.
            j = (i * 2) + 2

            sqlStr = "UPDATE ReceiptHeaderFooter SET LineOrder=" & j.ToString & " WHERE ID=" & objDT.Rows(i)("ID").ToString
            objDB.sqlExecute(sqlStr, objCnn)
        Next

    End Function

#End Region

#Region "Data Class"

    ''' <summary>
    ''' Returns non-deleted UserDefineData rows joined to their type and property rows, ordered by
    ''' UDDID. A UDDID of 0 and a MemberOrStaff of 0 or below each drop that filter, so passing both
    ''' as zero lists every row.
    ''' </summary>
    Public Function UserDefineData( _
    ByVal UDDID As Integer, _
    ByVal MemberOrStaff As Integer, _
    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim strSQL, strTemp As String
        strSQL = ""
        strTemp = ""
        ' Each active filter is collected as " AND ..." and attached after the fixed deleted=0
        ' condition.
        If UDDID <> 0 And IsNumeric(UDDID) Then
            strSQL = strSQL & " AND a.UDDID=" & UDDID.ToString
        End If
        If MemberOrStaff > 0 Then
            strSQL = strSQL & " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If

        ' The LEFT OUTER joins keep data rows whose type or property row is missing, and SELECT *
        ' returns columns from all three tables.
        strSQL = "SELECT * FROM UserDefineData a " & _
                 "LEFT OUTER JOIN UDDType b ON a.UDDTypeID=b.UDDTypeID " & _
                 "LEFT OUTER JOIN UDDProp c ON a.UDDPropID=c.UDDPropID " & _
                 "WHERE a.deleted=0 " & strSQL & " ORDER BY a.UDDID"

        UserDefineData = objDB.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Same query as the overload above with an extra UDDGID filter, which is again skipped when
    ''' the value is 0.
    ''' </summary>
    Public Function UserDefineData( _
    ByVal UDDGID As Integer, _
    ByVal UDDID As Integer, _
    ByVal MemberOrStaff As Integer, _
    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable



        Dim strSQL As String


        strSQL = ""
        If UDDID <> 0 And IsNumeric(UDDID) Then
            strSQL = strSQL & " AND a.UDDID=" & UDDID.ToString
        End If

        If MemberOrStaff > 0 Then
            strSQL = strSQL & " AND a.MemberOrStaff=" & MemberOrStaff.ToString
        End If

        If UDDGID <> 0 And IsNumeric(UDDGID) Then
            strSQL = strSQL & " AND a.UDDGID=" & UDDGID.ToString
        End If

        strSQL = "SELECT * FROM UserDefineData a " & _
                 "LEFT OUTER JOIN UDDType b ON a.UDDTypeID=b.UDDTypeID " & _
                 "LEFT OUTER JOIN UDDProp c ON a.UDDPropID=c.UDDPropID " & _
                 "WHERE a.deleted=0 " & strSQL & " ORDER BY a.UDDID"

        UserDefineData = objDB.List(strSQL, objCnn)

    End Function

    Public Function UDDType(ByVal UDDTypeID As Integer, _
    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim strSQL, strTemp As String
        strSQL = ""
        strTemp = ""
        If UDDTypeID <> 0 And IsNumeric(UDDTypeID) Then
            strSQL = strSQL & " AND UDDTypeID=" & UDDTypeID.ToString
        End If
        ' "0=0" gives the WHERE clause a true start so the optional " AND" clause can be appended
        ' or left out; a UDDTypeID of 0 returns every type.
        strSQL = "SELECT * FROM UDDType WHERE 0=0 " & strSQL & " ORDER BY UDDTypeID"

        UDDType = objDB.List(strSQL, objCnn)

    End Function

    Public Function UDDProp(ByVal UDDPropID As Integer, _
    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim strSQL, strTemp As String
        strSQL = ""
        strTemp = ""
        If UDDPropID <> 0 And IsNumeric(UDDPropID) Then
            strSQL = strSQL & " AND UDDPropID=" & UDDPropID.ToString
        End If
        ' Same pattern as above: a UDDPropID of 0 returns every property row.
        strSQL = "SELECT * FROM UDDProp WHERE 0=0 " & strSQL & " ORDER BY UDDPropID"

        UDDProp = objDB.List(strSQL, objCnn)

    End Function

    Public Function UDDOption(ByVal UDDID As Integer, _
    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strSQL, strTemp As String
        strSQL = ""
        strTemp = ""
        ' Unlike the other filters, only a positive UDDID narrows the result; 0 or a negative
        ' value returns all options, sorted by name.
        If UDDID > 0 Then
            strSQL = strSQL & " AND UDDID=" & UDDID.ToString
        End If

        strSQL = "SELECT * FROM UserDefineOption WHERE 0=0 " & strSQL & " ORDER BY OptionName"

        UDDOption = objDB.List(strSQL, objCnn)

    End Function

#End Region

End Class
