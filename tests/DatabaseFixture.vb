Imports System.IO

''' <summary>
''' Creates a fresh database on the server that POSBO_TEST_CONNECTION names (by default this
''' machine's), loads db/schema.sql into it and hands the tests its open connection.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public Const DefaultConnection As String = "Server=localhost;User ID=posbo;Password=posbo;SslMode=None;Allow User Variables=true"

    Public ReadOnly Connection As MySqlConnection
    Public ReadOnly DatabaseName As String = "posbo_test_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Public ReadOnly RootPath As String
    Private ReadOnly tableNames As New List(Of String)

    Public Sub New()
        Dim cs As String = Environment.GetEnvironmentVariable("POSBO_TEST_CONNECTION")
        If String.IsNullOrEmpty(cs) Then cs = DefaultConnection
        RootPath = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(RootPath, "db", "schema.sql"))
            RootPath = Path.GetDirectoryName(RootPath.TrimEnd(Path.DirectorySeparatorChar))
        End While

        Connection = New MySqlConnection(cs)
        Connection.Open()
        Execute("CREATE DATABASE " & DatabaseName)
        Connection.ChangeDatabase(DatabaseName)
        Dim lines = File.ReadAllLines(Path.Combine(RootPath, "db", "schema.sql")).Where(Function(l) Not l.StartsWith("--"))
        For Each statement As String In String.Join(ControlChars.Lf, lines).Split(";"c)
            Dim sql As String = statement.Trim()
            If sql = "" Then Continue For
            Execute(sql)
            tableNames.Add(sql.Split(" "c, "("c)(2))
        Next
    End Sub

    ''' <summary>The back office's folder: the one that holds Resources\Language09.xml.</summary>
    Public ReadOnly Property BackOfficePath As String
        Get
            Return Path.Combine(RootPath, "src")
        End Get
    End Property

    Public ReadOnly Property LangPath As String
        Get
            Return Path.Combine(BackOfficePath, "Resources", "Language09.xml")
        End Get
    End Property

    ''' <summary>Empties every table, so that each test sees only the rows it saves.</summary>
    Public Sub Reset()
        For Each name As String In tableNames
            Execute("DELETE FROM " & name)
        Next
    End Sub

    Public Sub Execute(ByVal sql As String)
        Using cmd As New MySqlCommand(sql, Connection)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(ByVal sql As String) As Object
        Using cmd As New MySqlCommand(sql, Connection)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Saves one row: Insert("Staffs", "StaffID", 1, "StaffCode", "S1").</summary>
    Public Sub Insert(ByVal table As String, ByVal ParamArray columnsAndValues() As Object)
        Dim names As New List(Of String)
        Using cmd As New MySqlCommand()
            cmd.Connection = Connection
            For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
                names.Add(CStr(columnsAndValues(i)))
                cmd.Parameters.AddWithValue("@p" & i, columnsAndValues(i + 1))
            Next
            cmd.CommandText = "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & _
                String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(n) "@p" & (n * 2))) & ")"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Execute("DROP DATABASE " & DatabaseName)
        Finally
            Connection.Close()
        End Try
    End Sub

End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

''' <summary>
''' The base of the test classes: each test starts on empty tables.
''' </summary>
<Collection("Database")>
Public MustInherit Class DatabaseTest
    Protected ReadOnly Db As DatabaseFixture
    Protected ReadOnly DbUtil As New CDBUtil()

    Protected Sub New(ByVal fixture As DatabaseFixture)
        Db = fixture
        Db.Reset()
    End Sub

    Protected ReadOnly Property Cnn As MySqlConnection
        Get
            Return Db.Connection
        End Get
    End Property
End Class

Public Module ReportCells
    ''' <summary>The texts of a report's cells, each closed by "|" (empty cells give "||").</summary>
    Public Function Cells(ByVal html As String) As String
        Dim text As String = System.Text.RegularExpressions.Regex.Replace(html, "</t[dh]>", "|")
        text = System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", "")
        Return "|" & System.Net.WebUtility.HtmlDecode(text).Replace("  ", " ")
    End Function

    ''' <summary>The texts of a report's cells, trimmed, each after a "|": "|P11 : Coffee|50.00|3".</summary>
    Public Function CellTexts(ByVal html As String) As String
        Dim rx = Function(input As String, pattern As String, replacement As String) System.Text.RegularExpressions.Regex.Replace(input, pattern, replacement)
        Return rx(rx(rx(html, "<t[dh][^>]*>", "|"), "<[^>]*>", ""), "\s*\|\s*", "|")
    End Function
End Module
