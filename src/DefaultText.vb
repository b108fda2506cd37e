' Reads display text and lookup names from MySQL through CDBUtil, one query per call, each
' returned as a DataTable. Text rows are fetched by category and language ID in their parameter
' order; provinces and staff roles are fetched by their IDs.
Imports BackOfficeClass
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Public Class DefaultText

    Private objDB As New CDBUtil

    Public Function GetText(ByVal PageID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' The page ID is matched against TextParamCategory.TextParamCatID; rows come back in
        ' TextParamOrder.
        Return objDB.List("select TextParamName,TextParamValue from TextParamCategory a, TextParam b, TextParamValue c where a.TextParamCatID=b.TextParamCatID AND b.TextParamID=c.TextParamID AND a.TextParamCatID = " & PageID.ToString & " AND LangID=" & LangID.ToString & " order by a.TextParamCatID,TextParamOrder", objCnn)
    End Function

    Public Function GetDefaultText(ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Same query as GetText, with the category fixed at 9999999 in place of a page ID.
        Return objDB.List("select TextParamName,TextParamValue from TextParamCategory a, TextParam b, TextParamValue c where a.TextParamCatID=b.TextParamCatID AND b.TextParamID=c.TextParamID AND a.TextParamCatID=9999999 AND LangID=" & LangID.ToString & " order by a.TextParamCatID,TextParamOrder", objCnn)
    End Function
    Public Function GetProvinceName(ByVal ProvinceID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim objDT As DataTable
        Dim SQL As String = ""
        ' Filters on both ID and language, so it returns no rows when there is no entry for that
        ' language.
        SQL = "select * from Provinces where ProvinceID=" & ProvinceID.ToString & " AND LangID=" & LangID.ToString
        objDT = objDB.List(SQL, objCnn)
        Return objDT
    End Function
    Public Function GetStaffRoleName(ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim objDT As DataTable
        Dim SQL As String = ""
        SQL = "select * from StaffRole where StaffRoleID=" & StaffRoleID.ToString
        objDT = objDB.List(SQL, objCnn)
        Return objDT
    End Function
End Class
