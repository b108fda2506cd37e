' The caller's part: open the connection from the BACKOFFICE_DB setting, call a few jobs, print what they return.
Module Program
    ' The page's Request as the library reads it (late-bound Form and QueryString).
    Public Class PageRequest
        ''' <summary>
        ''' Main fills only Form, so QueryString stays empty for every call made here.
        ''' </summary>
        Public ReadOnly Form As New Collections.Specialized.NameValueCollection
        Public ReadOnly QueryString As New Collections.Specialized.NameValueCollection
    End Class

    Sub Main()
        ' One connection is opened here and passed to every library call. Using closes it when
        ' Main leaves, including on an exception.
        Using cnn As New MySqlConnection(POSMySQL.POSControl.CDBUtil.ConnectionString)
            cnn.Open()
            Dim prefs As New CPreferences
            ' Each call returns a string, which is printed as it comes back, so a failure message
            ' shows in the same place as a success result.
            Console.WriteLine("Add pay type Cash: " & prefs.AddUpdatePayType(0, 1, "Cash", "Cash", "0", 0, 0, cnn))
            Console.WriteLine("Add pay type Card: " & prefs.AddUpdatePayType(0, 1, "Card", "Credit card", "2.5", 1, 0, cnn))
            ' Rows are read by column name, so the returned table must carry TypeID, PayType and
            ' DisplayName.
            For Each row As DataRow In prefs.PayTypeInfo(0, cnn).Rows
                Console.WriteLine("  pay type " & row("TypeID").ToString & ": " & row("PayType").ToString & " (" & row("DisplayName").ToString & ")")
            Next

            Dim category As New CCategory
            Dim request As New PageRequest
            ' The form holds the posted product-group fields, while the table and key column names
            ' reach AddUpdateCategory as separate arguments.
            request.Form("ProductGroupID") = "0"
            request.Form("ProductGroupCode") = "DRINK"
            request.Form("ProductGroupName") = "Drinks"
            Console.WriteLine("Add product group Drinks: " & category.AddUpdateCategory(request, New String() {"", ""}, "ProductGroup", "ProductGroupID", cnn))
            For Each row As DataRow In category.FirstLevel("ProductGroup", "ProductGroupID", -1, "ProductGroupCode", cnn).Rows
                Console.WriteLine("  product group " & row("ProductGroupID").ToString & ": " & row("ProductGroupCode").ToString & " " & row("ProductGroupName").ToString)
            Next
        End Using
    End Sub
End Module
