Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

' The tests share the database's settings rows, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Speaks HTTP to the site that start.sh serves, as the desk's browser does, and SQL to its database.
Public Class Site
    ' Stamped on every row a test adds, so that no earlier run's rows match.
    Public Shared ReadOnly Run As String = "T" & DateTime.UtcNow.Ticks.ToString()
    Private Shared ReadOnly Database As String = ConnectionString()
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public Shared Function SignedIn(Optional HoCode As String = "H1") As Site
        Dim s As New Site
        s.Call("SignIn.axd?UserCode=TESTER&HoCode=" & HoCode).EnsureSuccessStatusCode()
        Return s
    End Function

    Public Function [Call](query As String) As HttpResponseMessage
        Return Client.GetAsync(query).Result
    End Function

    ' The page's answer to ?ReqType=...; it must not be an error.
    Public Function Ask(query As String) As String
        Dim answer = [Call]("MRD/MRDAjaxRequest.aspx?ReqType=" & query)
        answer.EnsureSuccessStatusCode()
        Return answer.Content.ReadAsStringAsync().Result
    End Function

    ' The first value that each <li> of an answer hands to its Insert... call, in order.
    Public Shared Function Codes(answer As String) As String()
        Return Regex.Matches(answer, "Insert\w+\('([^']*)'").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Shared Sub Sql(command As String, ParamArray values() As Object)
        Using con As New NpgsqlConnection(Database)
            con.Open()
            Using cmd As New NpgsqlCommand(command, con)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function ConnectionString() As String
        Dim folder = New IO.DirectoryInfo(AppContext.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(folder.FullName, "src", "web.config"))
            folder = folder.Parent
        Loop
        Return XDocument.Load(IO.Path.Combine(folder.FullName, "src", "web.config")).Descendants("add").First(Function(e) e.@name = "MRD").@connectionString
    End Function
End Class
