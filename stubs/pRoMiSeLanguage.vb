' Stand-in for the language library pRoMiSeLanguage (not in the repository): reads a page's texts from the
' caller's XML file. The file's form: <Texts><Text><PageID/><TextType/><TextID/><LangID/><TextValue/></Text>...</Texts>
Namespace pRoMiSeLanguage
    Public Class pRoMiSeLanguage
        ' The page's rows; TextType and TextID narrow them when above 0.
        Public Shared Function LangInfo(ByVal PageID As Integer, ByVal TextType As Integer, ByVal TextID As Integer, ByVal xmlPath As String) As DataTable
            Dim texts As New DataSet
            texts.ReadXml(xmlPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Dim filter As String = "PageID='" & PageID.ToString & "'"
            If TextType > 0 Then filter &= " AND TextType='" & TextType.ToString & "'"
            If TextID > 0 Then filter &= " AND TextID='" & TextID.ToString & "'"
            Dim view As New DataView(texts.Tables("Text"), filter, "", DataViewRowState.CurrentRows)
            Return view.ToTable()
        End Function
    End Class
End Namespace
