' Builds filtered, ordered SQL listings of products and materials for export and cost entry, and
' saves material costs posted from a form. Each listing method builds an extra WHERE fragment from
' its optional filters. It appends that fragment to a fixed join, passes the ORDER BY through
' OrderColumnsOrDefault and returns the result of objDB.List. NumericIDList reduces comma lists to
' integers before they reach IN clauses. ClearCostingTemp drops a fixed set of working tables, and
' UpdateMaterialCost turns form fields into MaterialCostTable writes. Every statement runs through
' objDB on the connection the caller supplies.
Imports System.Web
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports System.Web.HttpContext
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeLicenseLib.License
Partial Public Class CCategory

    ''' <summary>
    ''' Accepts the caller's ORDER BY text only when it is one or more comma-separated column names
    ''' (word characters, dots, backticks), each optionally followed by ASC or DESC in any case.
    ''' Otherwise it returns DefaultOrder untouched. For example, "p.ProductCode desc,
    ''' p.ProductName" passes, while "p.ProductCode; x" fails on the semicolon and yields the
    ''' default.
    ''' </summary>
    Friend Shared Function OrderColumnsOrDefault(ByVal OrderParam As String, ByVal DefaultOrder As String) As String
        Const pattern As String = "^\s*[`\w.]+(\s+(ASC|DESC))?(\s*,\s*[`\w.]+(\s+(ASC|DESC))?)*\s*$"
        ' Blank or whitespace-only input goes straight to the default without running the regex.
        If Trim(OrderParam) = "" OrElse Not Regex.IsMatch(OrderParam, pattern, RegexOptions.IgnoreCase) Then
            Return DefaultOrder
        End If
        Return OrderParam
    End Function

    ''' <summary>
    ''' Keeps only the comma-separated entries that parse as Long after trimming, then rejoins their
    ''' canonical form. For example, " 3, x,007 ,-2" becomes "3,7,-2". An empty string yields ""
    ''' because its single empty item fails to parse.
    ''' </summary>
    Private Shared Function NumericIDList(ByVal value As String) As String
        Dim items As New Collections.Generic.List(Of String)
        For Each item As String In value.Split(","c)
            Dim n As Long
            If Long.TryParse(Trim(item), n) Then items.Add(n.ToString)
        Next
        Return String.Join(",", items)
    End Function
#Region "Exports Data"

    ''' <summary>
    ''' Each drop uses IF EXISTS, so tables that are already gone are not errors. If any drop
    ''' throws, the remaining drops are skipped and the exception message is returned instead of
    ''' "Success".
    ''' </summary>
    Public Function ClearCostingTemp(ByVal objCnn As MySqlConnection) As String
        Try
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts1_Costing_Temp", objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialCost_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialPrice_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialUse_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialUse1_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialUse2_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialUse3_Costing_Temp", objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialFormularUse_Costing_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialRealUse_Costing_Temp", objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts_1", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyFlexibleProducts_2", objCnn)
            Return "Success"
        Catch ex As Exception
            Return ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Passes an empty exclusion list, so no ProductSet filter is applied.
    ''' </summary>
    Public Function ExportProductData(ByVal ProductLevelID As String, ByVal ProductGroupID As Integer, ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keywords As String, ByVal StartWith As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Return ExportProductData(ProductLevelID, ProductGroupID, ProductDeptID, ProductID, Keywords, StartWith, OrderParam, "", objCnn)
    End Function

    ''' <summary>
    ''' Level, group, department and product are inner-joined through the WHERE clause, so a product
    ''' is listed only when its whole chain exists and none of group, department or product is
    ''' marked deleted.
    ''' </summary>
    Public Function ExportProductData(ByVal ProductLevelID As String, ByVal ProductGroupID As Integer, ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keywords As String, ByVal StartWith As String, ByVal OrderParam As String, ByVal notIncludeProductSet As String, ByVal objCnn As MySqlConnection) As DataTable
        OrderParam = OrderColumnsOrDefault(OrderParam, " pl.ProductLevelName,pg.ProductGroupName,pd.ProductDeptName,p.ProductCode")
        Dim strAns As String = ""
        ' A zero or negative ProductID means "any product".
        If ProductID > 0 And IsNumeric(ProductID) Then
            strAns &= " AND p.ProductID=" & ProductID.ToString
        End If
        ' Single quotes are doubled so the keyword stays inside the SQL literal. The keyword
        ' matches when it appears anywhere in the code or the name, and % or _ typed by the user
        ' still act as LIKE wildcards.
        If Trim(Keywords) <> "" Then
            strAns &= " AND (p.ProductCode LIKE '%" & Replace(Keywords, "'", "''") & "%' OR p.ProductName LIKE '%" & Replace(Keywords, "'", "''") & "%')"
        End If
        ' Val reads only the leading number, so "3,5" gives 3 and passes the gate, while "0,5"
        ' gives 0 and skips the level filter entirely.
        If Val(ProductLevelID) > 0 Then
            Dim levelList As String = NumericIDList(ProductLevelID)
            ' If no entry survives NumericIDList, the filter is left out rather than emitting an
            ' empty IN ().
            If levelList <> "" Then
                strAns &= " AND pg.ProductLevelID IN (" & levelList & ")"
            End If
        End If
        If ProductGroupID > 0 Then
            strAns &= " AND pg.ProductGroupID=" & ProductGroupID.ToString
        End If
        If ProductDeptID > 0 Then
            strAns &= " AND pd.ProductDeptID=" & ProductDeptID.ToString
        End If
        ' StartWith is a prefix match on ProductCode only.
        If Trim(StartWith) <> "" Then
            strAns &= " AND p.ProductCode LIKE '" & Replace(StartWith, "'", "''") & "%'"
        End If
        ' Products whose ProductSet is in this list are excluded. The list is cleaned the same way
        ' as the level list.
        If notIncludeProductSet <> "" Then
            Dim setList As String = NumericIDList(notIncludeProductSet)
            If setList <> "" Then
                strAns &= " AND p.ProductSet NOT IN (" & setList & ") "
            End If
        End If
        ' The LEFT JOINs bind to products p, the last comma-joined table, which is why their ON
        ' clauses refer only to p. A product with no main price (MainPrice=1) or no type still
        ' appears, with null columns for those parts.
        Dim strSQL As String = "select pl.ProductLevelID,pl.ProductLevelName,pg.*,pd.*,p.*,pp.*,pt.* from productlevel pl, productgroup pg, productdept pd, products p " & _
        " left outer join ProductPrice pp ON p.ProductID=pp.ProductID AND pp.MainPrice=1 " & _
        " left outer join ProductType pt ON p.ProductSet=pt.ProductTypeID where pl.ProductLevelID=pg.ProductLevelID AND pg.ProductGroupID=pd.ProductGroupID AND pd.ProductDeptID=p.ProductDeptID AND pg.Deleted=0 AND  pd.Deleted=0 AND p.Deleted=0 " & strAns & " order by " & OrderParam
        Return objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Follows the same filter scheme as ExportProductData but without a level filter. The LangID
    ''' test sits inside the MaterialType ON clause, so a material with no type in that language is
    ''' still returned with null type columns. A material with several MaterialPrice rows appears
    ''' once per row.
    ''' </summary>
    Public Function ExportMaterialData(ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal StartWith As String, ByVal OrderParam As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        OrderParam = OrderColumnsOrDefault(OrderParam, "mg.MaterialGroupName,md.MaterialDeptName,m.MaterialName")
        Dim strAns As String = ""
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strAns &= " AND m.MaterialID=" & MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            strAns &= " AND (m.MaterialCode LIKE '%" & Replace(Keywords, "'", "''") & "%' OR m.MaterialName LIKE '%" & Replace(Keywords, "'", "''") & "%')"
        End If
        If MaterialGroupID > 0 Then
            strAns &= " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then
            strAns &= " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        If Trim(StartWith) <> "" Then
            strAns &= " AND m.MaterialCode LIKE '" & Replace(StartWith, "'", "''") & "%'"
        End If
        Dim strSQL As String = "select * from Materialgroup mg, Materialdept md, Materials m left outer join MaterialPrice mp ON m.MaterialID=mp.MaterialID left outer join MaterialType mt ON m.MaterialTypeID=mt.MaterialTypeID AND LangID=" & LangID.ToString & "  left outer join UnitSmall us ON m.UnitSmallID=us.UnitSmallID where  mg.MaterialGroupID=md.MaterialGroupID AND md.MaterialDeptID=m.MaterialDeptID AND mg.Deleted=0 AND md.Deleted=0 AND m.Deleted=0 " & strAns & " order by " & OrderParam


        Return objDB.List(strSQL, objCnn)
    End Function
#End Region
    ''' <summary>
    ''' Lists undeleted materials alongside their saved cost row and its large-unit name. Materials
    ''' that have no cost row yet come back with null SelectUnitLargeID and MaterialPrice, which is
    ''' the state UpdateMaterialCost later fills.
    ''' </summary>
    Public Function SetMaterialCost(ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strAns As String = ""
        OrderParam = OrderColumnsOrDefault(OrderParam, " a.MaterialCode")

        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strAns &= " AND a.MaterialID=" & MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            strAns &= " AND (a.MaterialCode LIKE '%" & Replace(Keywords, "'", "''") & "%' OR a.MaterialName LIKE '%" & Replace(Keywords, "'", "''") & "%')"
        End If
        If MaterialGroupID > 0 Then
            strAns &= " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then
            strAns &= " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If

        Dim strSQL As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg, materialdept md, materials a left outer join materialcosttable b ON a.MaterialID=b.MaterialID left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.materialgroupid=md.materialgroupid and md.materialdeptid=a.materialdeptid and mg.deleted=0 and md.deleted=0 and a.deleted=0 " & strAns & " order by " & OrderParam
        Return objDB.List(strSQL, objCnn)
    End Function


    ''' <summary>
    ''' Here the chain is written as LEFT JOINs starting from the group. Because the WHERE tests
    ''' md.deleted=0 and a.deleted=0, and null never equals 0, groups without departments or
    ''' materials still drop out.
    ''' </summary>
    Public Function SetMaterialCost(ByVal MaterialGroupType As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        OrderParam = OrderColumnsOrDefault(OrderParam, " a.MaterialCode")

        Dim strAns As String = ""
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strAns &= " AND a.MaterialID=" & MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            strAns &= " AND (a.MaterialCode LIKE '%" & Replace(Keywords, "'", "''") & "%' OR a.MaterialName LIKE '%" & Replace(Keywords, "'", "''") & "%')"
        End If

        ' The test uses >= rather than >, so 0 filters to group type 0 and only a negative value
        ' means "any type".
        If MaterialGroupType >= 0 Then
            strAns &= " AND mg.MaterialGroupType=" & MaterialGroupType.ToString
        End If


        If MaterialGroupID > 0 Then
            strAns &= " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then
            strAns &= " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If

        Dim strSQL As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg left outer join materialdept md ON mg.materialgroupid=md.materialgroupid left outer join materials a ON md.materialdeptid=a.materialdeptid left outer join materialcosttable b ON a.MaterialID=b.MaterialID left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.deleted=0 and md.deleted=0 and a.deleted=0 " & strAns & " order by " & OrderParam
        Return objDB.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Walks every posted field. A key "MaterialID:&lt;id&gt;" with a numeric id and a numeric
    ''' value is a price, and its companion field "MaterialUnit:&lt;id&gt;" names the chosen
    ''' UnitLargeID. Pairs whose unit is missing or non-numeric are skipped.
    ''' </summary>
    Public Function UpdateMaterialCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim strKey As String()
        Dim strKey1 As String()
        Dim dt As DataTable
        Dim nvcKey As Collections.Specialized.NameValueCollection = Request.Form
        strKey = nvcKey.AllKeys

        Dim i As Integer
        Dim dt1 As DataTable
        Dim strSQL As String

        Dim strAns As String = "Test Result<br>"
        For i = 0 To strKey.GetUpperBound(0)
            ' "MaterialID:12" splits into ["MaterialID","12"]. Keys without exactly one colon fail
            ' the length test and are ignored.
            strKey1 = strKey(i).Split(":")
            If strKey1.Length = 2 Then
                If strKey1(0) = "MaterialID" And IsNumeric(strKey1(1)) And IsNumeric(Request.Form(strKey(i))) Then
                    ' Any row found here decides between UPDATE and INSERT for this material.
                    dt = objDB.List("select MaterialID from MaterialCostTable where MaterialID=" & strKey1(1), objCnn)
                    Dim strName As String = "MaterialUnit:" & strKey1(1)
                    If IsNumeric(Request.Form(strName)) Then
                        ' Only the first UnitRatio row for the unit is used. If no row exists,
                        ' Rows(0) throws, and with no Try here that abandons the loop, leaving
                        ' materials already written in place.
                        dt1 = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" & Request.Form(strName), objCnn)
                        If dt.Rows.Count = 0 Then
                            ' Commas are stripped from the price before writing, so a posted
                            ' "1,250.50" is stored as 1250.50. The small unit and ratio are copied
                            ' from UnitRatio at save time.
                            strSQL = "insert into MaterialCostTable (MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) values (" & strKey1(1) & "," & Request.Form(strName) & "," & Replace(Request.Form(strKey(i)), ",", "") & "," & dt1.Rows(0).Item("UnitSmallID").ToString & "," & dt1.Rows(0).Item("UnitSmallRatio").ToString & ")"
                            objDB.sqlExecute(strSQL, objCnn)
                        Else
                            strSQL = "update MaterialCostTable set MaterialPrice=" & Replace(Request.Form(strKey(i)), ",", "") & ",SelectUnitLargeID=" & Request.Form(strName) & ",UnitSmallID=" & dt1.Rows(0).Item("UnitSmallID").ToString & ",UnitSmallRatio=" & dt1.Rows(0).Item("UnitSmallRatio").ToString & " where MaterialID=" & strKey1(1)
                            objDB.sqlExecute(strSQL, objCnn)
                        End If
                        strAns &= "<br>" & strSQL
                    End If
                End If
            End If
        Next
        Return "Success"
    End Function


End Class
