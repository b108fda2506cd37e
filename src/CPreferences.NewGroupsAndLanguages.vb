Imports Microsoft.VisualBasic
Imports System.Web
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

Partial Public Class CPreferences

#Region "Products"
    ''' <summary>
    ''' Returns at most one row that joins ProductDeptCode's department to its product group. A
    ''' blank or whitespace-only code adds no filter, so the first joined row of any department is
    ''' returned. An unknown code yields an empty table.
    ''' </summary>
    Public Function GetProductDeptByCode(ByVal ProductDeptCode As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlGet, tmpWhere As String
        Dim dt As DataTable

        tmpWhere = ""

        If Trim(ProductDeptCode) <> "" Then
            ' Backslashes and single quotes are doubled so the code stays inside the MySQL string
            ' literal.
            tmpWhere = tmpWhere & " AND b.ProductDeptCode='" & Replace(Replace(ProductDeptCode, "\", "\\"), "'", "''") & "'"
        End If

        sqlGet = "select * from ProductGroup a, ProductDept b where a.ProductGroupID=b.ProductGroupID " & tmpWhere & " limit 0,1"
        dt = objDB.List(sqlGet, objCnn)

        Return dt
    End Function

#End Region

#Region "Product New Group"
    ''' <summary>
    ''' Rebuilds department-to-group mappings from the posted form. Every existing mapping for the
    ''' groups of ProductNewGroupType is deleted first. Then one row is inserted for each posted
    ''' department whose value is a positive group ID. A type of 0 or less selects every group.
    ''' </summary>
    Public Function AddUpdateProductNewGroup(ByVal ProductNewGroupType As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim sqlGet, sqlExec As String
        Dim dt As New DataTable
        Dim FormKeys() As String

        Dim objCol As Specialized.NameValueCollection = Request.Form

        FormKeys = objCol.AllKeys

        sqlGet = "select * from ProductNewGroup "
        If ProductNewGroupType > 0 Then
            sqlGet &= " where ProductNewGroupType = " & ProductNewGroupType.ToString
        End If
        Dim dtProductNewGroup As DataTable = objDB.List(sqlGet, objCnn)

        Dim tmpFormKeys() As String
        Dim fValue As String
        fValue = ""
        Dim sqlUpdate As String = ""

        Dim i As Integer

        sqlExec = ""

        Dim comboID As String = ""
        For i = 0 To dtProductNewGroup.Rows.Count - 1
            comboID = comboID & "," & dtProductNewGroup.Rows(i).Item("ProductNewGroupID").ToString
        Next
        ' The leading "0" keeps the IN list valid when no group matched; with groups 3 and 7 the
        ' list becomes "0,3,7".
        comboID = "0" & comboID
        objDB.sqlExecute("delete from ProductNewGroupMapping where ProductNewGroupID IN (" & comboID & ")", objCnn)

        For i = 0 To FormKeys.GetUpperBound(0)
            ' Keys look like "ProductDeptCode:<code>" with the chosen group ID as the value. For
            ' example, key "ProductDeptCode:A1" with value "5" inserts (5,'A1'), while a value of
            ' "0" or a non-number leaves A1 unmapped. Only the text after the first colon is used
            ' as the code.
            tmpFormKeys = FormKeys(i).Split(":"c)

            If tmpFormKeys.Length >= 2 Then
                fValue = tmpFormKeys(1)

                If tmpFormKeys(0) = "ProductDeptCode" Then
                    If IsNumeric(Request.Form(FormKeys(i))) Then
                        If Request.Form(FormKeys(i)) > 0 Then
                            sqlExec = "insert into ProductNewGroupMapping (ProductNewGroupID,ProductDeptCode) values (" + Request.Form(FormKeys(i)) + ",'" + Replace(Replace(fValue, "\", "\\"), "'", "''") + "')"
                            sqlUpdate = sqlExec
                            objDB.sqlExecute(sqlUpdate, objCnn)
                        End If
                    End If
                End If
            End If
        Next

        Return "Success"
    End Function

#End Region

#Region "LANGAUGE"

    ''' <summary>
    ''' Loads the text entries for PageID, TextType and TextID from Resources\Language01.xml under
    ''' the application root. It also fills two ByRef outputs: LangListData with the available
    ''' languages in LangID order, and LangListText with HTML flag links.
    ''' </summary>
    Public Function GetLang(ByRef LangListText As String, ByRef LangListData As DataTable, ByVal ASPXPage As String, ByVal PageID As Integer, ByVal TextType As Integer, ByVal TextID As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As DataTable
        Dim dt As New DataTable
        Dim argFileName As String
        Dim argMapPath As String

        argFileName = "Language01.xml"

        argMapPath = Request.PhysicalApplicationPath
        argMapPath = argMapPath & "\Resources\"
        argMapPath = argMapPath & argFileName

        dt = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PageID, TextType, TextID, argMapPath)

        LangListText = ""
        ' LangFileName is "flag_<LangFileLetter>.png", or empty when the letter is NULL, so
        ' languages without a letter get no flag link.
        LangListData = objDB.List("select *,IF(LangFileLetter is NULL,'',CONCAT('flag_',LangFileLetter,'.png')) As LangFileName from Language where IsAvailable=1 order by LangID", objCnn)
        ' Links are built only when more than one language is available; with a single language
        ' LangListText stays empty.
        If LangListData.Rows.Count > 1 Then
            For i As Integer = 0 To LangListData.Rows.Count - 1
                If LangListData.Rows(i).Item("LangFileName") <> "" Then
                    ' ASPXPage must already carry a query string, because "&ToLangID=" is appended
                    ' directly; for LangID 2 the link ends in "&ToLangID=2".
                    LangListText += "&nbsp;<a href=""" + ASPXPage + "&ToLangID=" + LangListData.Rows(i).Item("LangID").ToString + """><img src=""../images/backoffice/" + LangListData.Rows(i).Item("LangFileName") + """ border=""0"" title=""" + LangListData.Rows(i).Item("LangName") + """></a>"
                End If
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Does the same XML text lookup as GetLang, without building the language list or querying the
    ''' database.
    ''' </summary>
    Public Function GetLangData(ByVal PageID As Integer, ByVal TextType As Integer, ByVal TextID As Integer, ByVal Request As Object) As DataTable
        Dim dt As New DataTable
        Dim argFileName As String
        Dim argMapPath As String

        argFileName = "Language01.xml"

        argMapPath = Request.PhysicalApplicationPath & "\Resources\"
        argMapPath = argMapPath & argFileName

        dt = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PageID, TextType, TextID, argMapPath)

        Return dt
    End Function
#End Region
End Class
