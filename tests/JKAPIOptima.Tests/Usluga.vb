Imports System.Diagnostics
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Xml.Linq
Imports Xunit

' Starts the service with the README's start command on ports and a home folder of the tests' own (JK_TEST_PORT, default
' 18080, and the two ports after it), and calls its web methods as a client does: POST /JK_API_Optima.asmx/<method>
' with form fields, answer <string>{json}</string>.
Public Class Usluga
    Implements IDisposable

    Public Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("JK_TEST_PORT"), "18080"))
    Public Shared ReadOnly PortSQL As Integer = Port + 2
    Public Shared ReadOnly Dom As String = IO.Path.Combine(IO.Path.GetTempPath(), "jk_api_optima_testy_" & Port)
    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromMinutes(3)}
    Public Sub New()
        If IO.Directory.Exists(Dom) Then Start("stop") : IO.Directory.Delete(Dom, True)
        Start("")
    End Sub

    Public Shared Sub Start(argument As String)
        Dim katalog As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(katalog, "start.sh"))
            katalog = IO.Path.GetDirectoryName(katalog.TrimEnd("/"c))
        End While
        Dim info As New ProcessStartInfo("bash", "start.sh " & argument) With {.WorkingDirectory = katalog, .UseShellExecute = False}
        info.EnvironmentVariables("JK_HOME") = Dom
        info.EnvironmentVariables("JK_HTTP_PORT") = Port.ToString()
        info.EnvironmentVariables("JK_FCGI_PORT") = (Port + 1).ToString()
        info.EnvironmentVariables("JK_SQL_PORT") = PortSQL.ToString()
        info.EnvironmentVariables("JK_NO_BUILD") = "1"
        Process.Start(info).WaitForExit()
    End Sub

    ' A new key of the seeded operator (a login archives that operator's earlier keys).
    Public Function Klucz() As String
        Return Zaloguj("Firma_Demo", "ADMIN", "admin")("results")("key")
    End Function

    Public Function Zaloguj(baza As String, user As String, pass As String) As Object
        Return Wywolaj("JK_Login", "_Baza", baza, "_User", user, "_Pass", pass)
    End Function

    ' Calls a web method; the fields come as name, value pairs. Answers the JSON as nested dictionaries and arrays.
    Public Function Wywolaj(metoda As String, ParamArray pola() As String) As Object
        Return New JavaScriptSerializer().DeserializeObject(Tekst(metoda, pola))
    End Function

    Public Function Tekst(metoda As String, ParamArray pola() As String) As String
        Dim dane As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To pola.Length - 1 Step 2
            dane.Add(New KeyValuePair(Of String, String)(pola(i), pola(i + 1)))
        Next
        Dim odp = Http.PostAsync("http://127.0.0.1:" & Port & "/JK_API_Optima.asmx/" & metoda, New FormUrlEncodedContent(dane)).Result
        Dim tresc As String = odp.Content.ReadAsStringAsync().Result
        If tresc.StartsWith("<?xml") Then Return XDocument.Parse(tresc).Root.Value
        Return tresc
    End Function

    ' Runs SQL straight on the SQL Server stand-in, for test data the service has no job to write.
    Public Function SQL(katalog As String, polecenie As String) As DataTable
        Using pol As New SqlClient.SqlConnection("Data Source=127.0.0.1," & PortSQL & ";Initial Catalog=" & katalog & ";user id=sa;password=JkApi.2026")
            Dim tabela As New DataTable
            pol.Open()
            Using cmd As New SqlClient.SqlCommand(polecenie, pol)
                tabela.Load(cmd.ExecuteReader())
            End Using
            Return tabela
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Start("stop")
    End Sub
End Class

<CollectionDefinition("Usluga")>
Public Class KolekcjaUslugi
    Implements ICollectionFixture(Of Usluga)
End Class
