' Loads product data for back-office screens, filtered by optional level, group, department and
' product ID lists, and hands the results back through ByRef parameters. Each ID filter passes
' through ToSafeIDList, which keeps only whole-number entries, before it is concatenated into SQL.
' ProductByBranch finds the level's MasterShop, loads every shop tied to it, then loads the
' ProductShopOverwrite rows for those shops and the filtered products. MultiProductData loads the
' filtered products, a per-department count and the sale-mode-1 prices valid today. WriteLogInfo
' appends timestamped lines to a daily log file.
#Region "Imports"
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports MySql.Data.MySqlClient
Imports System.Web

#End Region

Partial Public Class CCategory
#Region "Variables"
#End Region

    ''' <summary>
    ''' Builds the log path from HttpContext.Current, so it only works while a web request is being
    ''' served. The file name comes from the yyyyMMdd of Now, giving one file per day. Any write
    ''' error is swallowed, so logging never stops the caller.
    ''' </summary>
    Private Sub WriteLogInfo(ByVal strMsg As String)
        Dim logDir As String = System.Web.HttpContext.Current.Request.PhysicalApplicationPath + "\Log"
        If Not System.IO.Directory.Exists(logDir) Then
            System.IO.Directory.CreateDirectory(logDir)
        End If
        Dim logFilePath As String = logDir + "\BackOfficeUpdateLog" + Format(Now, "yyyyMMdd") + ".log"

        'Create The log file
        Try
            ' Opening with append set to True adds to the day's file instead of replacing it.
            Dim sw As New System.IO.StreamWriter(logFilePath, True)
            sw.Write(Now.ToString("dd MM yyyy HH:mm:ss:fff") + " : ")
            sw.WriteLine(strMsg)
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

    'Keep only the numeric IDs of a comma separated list
    Private Function ToSafeIDList(ByVal IDList As String) As String
        ' Keeps the entries that parse as Long and rejoins them with commas. For example, " 12,
        ' abc,7 ," becomes "12,7". An empty string gives "". Nothing is returned as Nothing, and
        ' Trim then turns it into "", so the caller skips that filter.
        If IDList Is Nothing Then
            Return IDList
        End If
        Dim safeIDs As New List(Of String)
        Dim id As Long
        For Each part As String In IDList.Split(","c)
            If Long.TryParse(Trim(part), id) Then
                safeIDs.Add(id.ToString())
            End If
        Next
        Return String.Join(",", safeIDs)
    End Function

    Function ProductByBranch(ByRef ShopData As DataTable, ByRef ProductData As DataTable, ByRef ProductShopData As DataTable, ByRef ShopIDL As String, ByRef PIDList As String, ByVal ProductLevelID As String, ByVal ProductGroupID As String, ByVal ProductDeptID As String, ByVal ProductID As String, ByVal objCnn As MySqlConnection) As String
        Dim sSQL, sWhere As String
        Dim MasterShop, i As Integer
        sWhere = ""

        ' All four inputs are cleaned before any SQL is built. Only ProductID goes into an IN
        ' list; the other three are compared with =.
        ProductLevelID = ToSafeIDList(ProductLevelID)
        ProductGroupID = ToSafeIDList(ProductGroupID)
        ProductDeptID = ToSafeIDList(ProductDeptID)
        ProductID = ToSafeIDList(ProductID)

        If Trim(ProductLevelID) <> "" Then
            sWhere = sWhere + " AND pg.ProductLevelID=" + ProductLevelID
        End If

        If Trim(ProductGroupID) <> "" Then
            sWhere = sWhere + " AND pg.ProductGroupID=" + ProductGroupID
        End If

        If Trim(ProductDeptID) <> "" Then
            sWhere = sWhere + " AND pd.ProductDeptID=" + ProductDeptID
        End If

        If Trim(ProductID) <> "" Then
            sWhere = sWhere + " AND p.ProductID IN (" + ProductID + ")"
        End If

        Dim ds As DataTable
        ' With no level given, the query asks for level 0. If no row comes back, MasterShop stays
        ' 0.
        ds = objDB.List("select MasterShop from ProductLevel where ProductLevelID=" + If(Trim(ProductLevelID) = "", "0", ProductLevelID), objCnn)
        ' Stays 0 when the level row is not found or no level is given.
        MasterShop = 0
        If ds.Rows.Count > 0 Then
            MasterShop = ds.Rows(0).Item("MasterShop")
        End If

        ProductData = objDB.List("select * from Products p, ProductDept pd, ProductGroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 " & sWhere & " order by ProductOrdering,p.ProductCode", objCnn)

        'Get the ShopData for Display
        ShopData = objDB.List("select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShop=" & MasterShop.ToString & " UNION select ProductLevelID,ProductLevelCode,ProductLevelName,ProductLevelOrder,ProductLevelCode As ShopName from ProductLevel where Deleted=0 AND MasterShopLink=" & MasterShop.ToString & " order by ProductLevelOrder, ProductLevelCode", objCnn)

        'Create The Shop List and Product List
        Dim PIDListB, ShopIDListB As New System.Text.StringBuilder()

        'Get the Shop List
        For i = 0 To ShopData.Rows.Count - 1
            ' The first ID is written without a leading comma, giving lists such as "3,5,8". An
            ' empty table gives "".
            If i = 0 Then
                ShopIDListB = ShopIDListB.Append(ShopData.Rows(i).Item("ProductLevelID").ToString())
            Else
                ShopIDListB = ShopIDListB.Append("," & ShopData.Rows(i).Item("ProductLevelID").ToString())
            End If

        Next
        Dim sShopIDList As String = ""
        sShopIDList = ShopIDListB.ToString()

        'Get the Product List
        For i = 0 To ProductData.Rows.Count - 1
            If i = 0 Then
                PIDListB = PIDListB.Append(ProductData.Rows(i).Item("ProductID").ToString())
            Else
                PIDListB = PIDListB.Append("," & ProductData.Rows(i).Item("ProductID").ToString())
            End If

        Next
        Dim sPIDList As String = ""
        sPIDList = PIDListB.ToString()


        'Get the ProductPrice for each Shop
        sSQL = "select * from ProductShopOverwrite where Deleted=0 AND ProductLevelID IN (" & sShopIDList & ") AND ProductID IN (" & If(sPIDList = "", "0", sPIDList) & ")"
        ProductShopData = objDB.List(sSQL, objCnn)
        ' Callers receive the same comma lists that were used in the overwrite query.
        ShopIDL = sShopIDList
        PIDList = sPIDList
        Return "Success"
    End Function

    Function MultiProductData(ByRef ProductData As DataTable, ByRef ProductDeptData As DataTable, ByRef ProductPriceData As DataTable, ByRef PIDList As String, ByVal ProductLevelID As String, ByVal ProductGroupID As String, ByVal ProductDeptID As String, ByVal ProductID As String, ByVal objCnn As MySqlConnection) As String
        Dim sWhere As String
        Dim i As Integer
        Dim CurDate As String
        sWhere = ""

        'New. 01/02/2008 - To speed up the Web Performance
        'Get Current Date For Checking the date list

        CurDate = DateTimeUtil.CurrentDate

        ProductLevelID = ToSafeIDList(ProductLevelID)
        ProductGroupID = ToSafeIDList(ProductGroupID)
        ProductDeptID = ToSafeIDList(ProductDeptID)
        ProductID = ToSafeIDList(ProductID)

        If Trim(ProductLevelID) <> "" Then
            sWhere = sWhere + " AND pg.ProductLevelID=" + ProductLevelID
        End If

        ' In this method, "-1" for group or department means no filter. ToSafeIDList keeps "-1"
        ' because it parses as a Long, so this check is what drops it.
        If Trim(ProductGroupID) <> "" And Trim(ProductGroupID) <> "-1" Then
            sWhere = sWhere + " AND pg.ProductGroupID=" + ProductGroupID
        End If

        If Trim(ProductDeptID) <> "" And Trim(ProductDeptID) <> "-1" Then
            sWhere = sWhere + " AND pd.ProductDeptID=" + ProductDeptID
        End If

        If Trim(ProductID) <> "" Then
            sWhere = sWhere + " AND p.ProductID IN (" + ProductID + ")"
        End If


        ' Rows are ordered by department first, so products from the same department sit together.
        ProductData = objDB.List("select * from Products p, ProductDept pd, ProductGroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 " & sWhere & " order by ProductDeptOrdering, ProductDeptCode,ProductOrdering,p.ProductCode", objCnn)

        'Get the dataset for Product Department By group.
        ProductDeptData = objDB.List("select count(*),pd.ProductDeptID,pd.ProductDeptCode,pd.ProductDeptName from Products p, ProductDept pd, ProductGroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 " & sWhere & " group by pd.ProductDeptID,pd.ProductDeptCode,pd.ProductDeptName order by ProductDeptOrdering,ProductDeptCode", objCnn)

        'New. 01/02/2008 - To speed up the Web Performance
        'Get the latest price based on the FromDate To Date
        ProductPriceData = objDB.List("select * from Products p, ProductDept pd, ProductGroup pg, ProductPrice pp where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND p.ProductID=pp.ProductID AND pp.SaleMode=1 AND pp.FromDate<=" & CurDate & " AND pp.ToDate >= " & CurDate & " AND p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0 " & sWhere, objCnn)

        'Create The List
        Dim PIDListB As New System.Text.StringBuilder()

        'Get the Product List
        For i = 0 To ProductData.Rows.Count - 1
            If i = 0 Then
                PIDListB = PIDListB.Append(ProductData.Rows(i).Item("ProductID").ToString())
            Else
                PIDListB = PIDListB.Append("," & ProductData.Rows(i).Item("ProductID").ToString())
            End If

        Next
        Dim sPIDList As String = ""
        sPIDList = PIDListB.ToString()
        ' The list follows the ProductData row order, grouped by department.
        PIDList = sPIDList
        Return "Success"
    End Function


End Class
