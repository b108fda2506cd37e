' Runs the take-away group, department and product sync steps for each selected destination shop,
' then marks deleted the products whose department sits under a deleted take-away group for that
' shop. SynTakeAway drives the per-shop order: group, department, product, then verification.
Imports System.Text
Imports MySql.Data.MySqlClient

Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Partial Public Class SynData
    Dim objDB As New CDBUtil
    Dim getDB As New DBInfo
    Dim getInfo As New CCategory
    Dim DateTimeUtil As New MyDateTime
    Dim getProp As New CPreferences


#Region "scripting"
    Public Function SynTakeAway(ByVal DestinationShop As Object, ByVal TakeAwayOption As Integer, ByVal objCnn As MySqlConnection) As String
        Dim curDate As String = DateTimeUtil.CurrentDateTime
        Dim tobreak As Boolean = False
        Dim TakeAwayDept As String = ""
        ' DestinationShop is late-bound, so it needs an Items collection whose entries expose
        ' Selected and Value.
        For index As Integer = 0 To DestinationShop.Items.Count - 1
            If DestinationShop.Items(index).Selected = True Then
                SynTakeAwayProductGroup(tobreak, DestinationShop.Items(index).Value, objCnn)
                SynTakeAwayProductDept(tobreak, DestinationShop.Items(index).Value, objCnn)
                SynTakeAwayProduct(tobreak, TakeAwayDept, DestinationShop.Items(index).Value, TakeAwayOption, objCnn)
                SynTakeAwayProductVerify(DestinationShop.Items(index).Value, objCnn)
                ' The loop stops after finishing the current shop once tobreak is True.
                If tobreak Then
                    Exit For
                End If
            End If
        Next
        ' "Success" is returned whatever the steps did.
        Return "Success"
    End Function

    Public Function SynTakeAwayProductVerify(ByVal DestinationShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim curDate As String = DateTimeUtil.CurrentDateTime
        ' This only matches departments with at least one product, whose group is take-away,
        ' deleted, and at the shop's ProductLevelID.
        Dim dt As DataTable = objDB.List("select distinct(pd.productdeptid) from products p, productdept pd, productgroup pg where p.productdeptid=pd.productdeptid and pg.productgroupid=pd.productgroupid and pg.productgrouptakeaway=1 and pg.deleted=1 and pg.ProductLevelID=" & DestinationShopID.ToString, objCnn)
        Dim build As New StringBuilder
        For index As Integer = 0 To dt.Rows.Count - 1
            build = build.Append("," & dt.Rows(index).Item("productdeptid").ToString)
        Next
        Dim ProductDept As String = build.ToString
        If ProductDept <> "" Then
            ' Each id was appended with a leading comma, so departments 5 and 7 give ",5,7", and
            ' the "0" makes it the valid list "0,5,7".
            ProductDept = "0" & ProductDept
            objDB.sqlExecute("update Products SET Deleted=1, UpdateDate=" & curDate & " where ProductDeptID IN (" & ProductDept & ")", objCnn)
        End If
        Return "Success"
    End Function

#End Region

End Class
