' The tests run one at a time: run in parallel under Mono 6.8, MySqlConnectionStringBuilder's type initializer sometimes failed ("Method has zero rva"), and every test with it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A fresh database made from src/schema.sql on the server that the BACKOFFICE_DB setting names; dropped at the end.
Public Class TestDatabase
    Implements IDisposable

    Private Shared counter As Integer
    Public ReadOnly Connection As MySqlConnection
    Private ReadOnly name As String

    Public Sub New()
        name = "backoffice_test_" & Diagnostics.Process.GetCurrentProcess().Id.ToString & "_" & Threading.Interlocked.Increment(counter).ToString
        Dim settings As New MySqlConnectionStringBuilder(POSMySQL.POSControl.CDBUtil.ConnectionString) With {.Database = ""}
        Using admin As New MySqlConnection(settings.ConnectionString)
            admin.Open()
            Call New MySqlCommand("CREATE DATABASE " & name, admin).ExecuteNonQuery()
        End Using
        settings.Database = name
        Connection = New MySqlConnection(settings.ConnectionString)
        Connection.Open()
        Dim schema As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        Call New MySqlScript(Connection, schema).Execute()
    End Sub

    ' Runs a statement of the test's own, with its values as parameters @p0, @p1, ...
    Public Sub Execute(ByVal sql As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand(sql, Connection)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i.ToString, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(ByVal sql As String) As DataTable
        Dim table As New DataTable
        Using adapter As New MySqlDataAdapter(sql, Connection)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Call New MySqlCommand("DROP DATABASE " & name, Connection).ExecuteNonQuery()
        Connection.Close()
    End Sub
End Class

' What the library reads of the page's Request: Form, QueryString and PhysicalApplicationPath.
Public Class FakeRequest
    Public ReadOnly Form As New NameValueCollection
    Public ReadOnly QueryString As New NameValueCollection
    Public PhysicalApplicationPath As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ParamArray fields() As String)
        For i As Integer = 0 To fields.Length - 2 Step 2
            Form(fields(i)) = fields(i + 1)
        Next
    End Sub
End Class

Public Module TableText
    ' Each row's named columns as text, joined with ":" (with one name, just that column's values).
    Public Function Column(ByVal table As DataTable, ParamArray names() As String) As String()
        Return table.AsEnumerable().Select(Function(r) String.Join(":", names.Select(Function(n) r(n).ToString()))).ToArray()
    End Function
End Module
