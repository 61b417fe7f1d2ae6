Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Linq
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Pozycja
Imports JK_Bibliotekax_4.JK_FTP
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Licencja

Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography

Imports System.Net.Json

''' <summary>
''' Backs a JSON web interface over a SQL Server database. It provides session keys, generic table
''' and file listings, a job queue, a JSON flattener, request logging and a daily licence check. The
''' listing, queue and logout functions first check the caller's key through Czy_Sessja_Aktywna or a
''' JK_Session lookup, then query through the imported Tabela_* helpers. Results leave as a
''' {success, results, totalcount} envelope built by the Return_* functions, each of which also
''' writes that response to the daily log. Success is signalled by string equality with _Odp_OK, and
''' the per-thread _Last_Error carries the latest outcome between helper calls. dekoduj_dane
''' flattens request JSON into a per-thread list, which _Oddaj_z_pom_dane_z_JSON then searches by
''' name.
''' </summary>
Module Module1


    ''' <summary>
    ''' Writer for the daily log file, reopened for each line by _writeFileLOG and used only inside
    ''' the Blokada_LOG lock.
    ''' </summary>
    Public writeFileLOG As TextWriter
    ''' <summary>
    ''' Lock object that serialises log file writes across requests.
    ''' </summary>
    Private ReadOnly Blokada_LOG As New Object

    ''' <summary>
    ''' Untyped; the Return_* functions pass it to _writeFileLOG as the form from which the client
    ''' address is read.
    ''' </summary>
    Public _JK_API_Optima

    ''' <summary>
    ''' Success envelope; the helpers below treat a result as success only when it equals this exact
    ''' text.
    ''' </summary>
    Public _Odp_OK As String = "{""success"":true,""results"":{""error"":""""},""totalcount"":0}"

    ' The last result on the request's own thread.
    <ThreadStatic> Public _Last_Error As String = _Odp_OK

    ''' <summary>
    ''' Time of the last successful licence refresh; starting at 1900 makes the first call refresh.
    ''' </summary>
    Public Osatnio_Pobrano_Licencje As Date = "1900-01-01"

    ''' <summary>
    ''' Per-thread list filled by dekoduj_dane; each call replaces it with a new list.
    ''' </summary>
    <ThreadStatic> Private pom_tbl As Object

    ''' <summary>
    ''' Refreshes the licence at most once per calendar day, or whenever wymus_pobranie_licencji is
    ''' True. The yyyy-MM-dd strings are fixed width, so comparing them as text orders them as
    ''' dates. Whatever happens inside, the caller gets the plain OK envelope; the outcome only
    ''' shows in Osatnio_Pobrano_Licencje and the _Licencja_* values.
    ''' </summary>
    Public Function Odczytaj_Licencje(wymus_pobranie_licencji As Boolean) As String
        If Format(Osatnio_Pobrano_Licencje, "yyyy-MM-dd") < Format(Now(), "yyyy-MM-dd") Or wymus_pobranie_licencji Then

            ' Connection values are reloaded from the application settings on each refresh, which
            ' also resets _Serwer_Baza to the configured database even if a session had switched
            ' it.
            _Serwer = My.Settings.WS_Serwer
            _Serwer_Integrated_Security = My.Settings.WS_Serwer_Integrated_Security
            _Serwer_User = My.Settings.WS_Serwer_User
            _Serwer_Haslo = My.Settings.WS_Serwer_Haslo
            _Serwer_Baza = My.Settings.WS_Serwer_Baza
            _Serwer_Baza_Akronim = My.Settings.WS_Serwer_Baza

            'Sprawdzamy czy mamy właściwą licencję
            Dim SqlSelect As String = ""

            SqlSelect = "SELECT Fir_Wartosc FROM CDN.Firma WHERE (Fir_Numer = 1101)"

            Try

                ' Windows authentication when _Serwer_Integrated_Security is True, otherwise the
                ' user id and password from settings.
                Dim VarConnection As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" &
                      IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                Dim SQL_MySQLConnection As New SqlConnection(VarConnection)

                SQL_MySQLConnection.Open()

                Dim Sqlcmd As New SqlClient.SqlCommand
                Sqlcmd.Connection = SQL_MySQLConnection
                Sqlcmd.CommandTimeout = 15
                Sqlcmd.CommandType = CommandType.Text


                Dim dataadapter As New SqlClient.SqlDataAdapter(SqlSelect, SQL_MySQLConnection)
                Dim tabelaSQL As New DataTable()
                ' Fills the single value used as the licence key; if no row comes back, Rows(0)
                ' below throws and the catch path runs.
                dataadapter.Fill(tabelaSQL)

                _Bledy_Ostatni_Komunikat = ""
                _Czy_Pokazano_Informacje_O_NowychLepszych_Wersjach = True

                ' Licence fields start at DEMO, so unless FTP_Licencja_Bez_Okien overwrites them,
                ' the rest of the method sees a demo licence.
                _Licencja_Wersja = "DEMO"
                _Licencja_WersjaNr = 0
                _Licencja_Text = "DEMO"
                _Licencja_Data_Licencji = "DEMO"
                _Licencja_Asysta = "DEMO"

                ' Dashes and spaces are stripped from the stored value before it is passed on.
                FTP_Licencja_Bez_Okien(tabelaSQL.Rows(0)("Fir_Wartosc").ToString.Trim.Replace("-", "").Replace(" ", ""), "JK_API_Optima", False)

                ' Usage report as semicolon-separated fields: assembly name, version, computer
                ' name, OS name, user name, timestamp, then the company values read below, then 0
                ' and the public IP.
                Dim Komunikat As String = ""

                Komunikat += My.Application.Info.AssemblyName.Trim & ";"
                Komunikat += My.Application.Info.Version.ToString.Trim & ";"

                Komunikat += My.Computer.Name.ToString.Trim & ";"
                Komunikat += My.Computer.Info.OSFullName.ToString.Trim & ";"

                Komunikat += My.User.Name.Trim & ";"

                Komunikat += Format(Now(), "yyyy-MM-dd HH:mm:ss") & ";"

                Dim TabelaX_Local As DataTable

                ' Rows come back ordered by Fir_Numer, so row 0 is 1101 and rows 1 and 2 are 1156
                ' and 1157. Fewer than three rows makes Rows(1) or Rows(2) throw and sends the
                ' method to the catch path.
                TabelaX_Local = Tabela_Select_Local("Fir_Wartosc", "CDN.Firma", "Fir_Numer=1101 or Fir_Numer=1156 or Fir_Numer=1157", "Fir_Numer", False, 0, 0)

                If Not IsNothing(TabelaX_Local) Then
                    If TabelaX_Local.Rows.Count > 0 Then
                        Komunikat = Komunikat & TabelaX_Local.Rows(0)("Fir_Wartosc") & ";"
                        ' _Licencja_NIP keeps the first value with spaces and dashes removed,
                        ' while the report gets it unchanged.
                        _Licencja_NIP = TabelaX_Local.Rows(0)("Fir_Wartosc").ToString.Replace(" ", "").Replace("-", "")

                        Komunikat += (TabelaX_Local.Rows(1)("Fir_Wartosc").ToString.Trim & " " & TabelaX_Local.Rows(2)("Fir_Wartosc")).ToString.Trim & ";"
                    End If

                End If

                TabelaX_Local = Tabela_Select_Local("Fir_Wartosc", "CDN.Firma", "Fir_Numer=2222", "", False, 0, 0)

                If Not IsNothing(TabelaX_Local) Then
                    If TabelaX_Local.Rows.Count > 0 Then

                    End If

                End If


                ' Upload file name: assembly name, version and a timestamp joined by underscores,
                ' with .log added at the call.
                Dim NazwaPlikuLOG As String = ""
                NazwaPlikuLOG += My.Application.Info.AssemblyName.Trim & "_"
                NazwaPlikuLOG += My.Application.Info.Version.ToString.Trim & "_"
                NazwaPlikuLOG += Format(Now(), "yyyy-MM-dd_HH.mm.ss")

                ' JK_LastChar puts exactly one separator before each appended field, so a report
                ' already ending in ";" does not gain an empty field.
                Komunikat = JK_LastChar(Komunikat, ";") & 0 & ";"
                Komunikat = JK_LastChar(Komunikat, ";") & Pobrany_Publiczny_Adres_IP & ";"

                FTP_Update_Uzycie_Aplikacji(Komunikat, NazwaPlikuLOG & ".log")

                ' A non-empty, non-DEMO assistance value, as left by the licence call, triggers
                ' reading the production date from the assembly file.
                If _Licencja_Asysta.Trim <> "" And _Licencja_Asysta.Trim <> "DEMO" Then

                    _Licencja_Data_Produkcji = Data_Produkcji_Local()
                Else
                    oo()
                End If


                ' The time is stamped only after every step succeeded, and it is this stamp that
                ' stops further refreshes today.
                Osatnio_Pobrano_Licencje = Now()


            Catch ex As Exception

                oo()

                ' Resetting to 1900 makes the next call retry, since any current date compares
                ' greater.
                Osatnio_Pobrano_Licencje = "1900-01-01"

            End Try

        End If

        Return Return_OK()

    End Function

    ''' <summary>
    ''' Reads the first 2 KB of this assembly's .dll from the application folder and takes the
    ''' 32-bit value at byte 60 as an offset. It then reads a second 32-bit value 8 bytes past that
    ''' offset as seconds since 1970. The date is shifted by the local offset and returned as text
    ''' through the String return type.
    ''' </summary>
    Private Function Data_Produkcji_Local() As String
        Const HDRSIZE As Integer = 2048 ' = 2kb
        Dim headers(0 To HDRSIZE - 1) As Byte
        Dim str As IO.Stream = Nothing
        Try
            ' A backslash is added only when DirectoryPath does not already end with one.
            str = New IO.FileStream((My.Application.Info.DirectoryPath & IIf(Right(My.Application.Info.DirectoryPath, 1) = "\", "", "\") & My.Application.Info.AssemblyName & ".dll").ToString, IO.FileMode.Open, IO.FileAccess.Read)
            str.Read(headers, 0, HDRSIZE)
        Finally
            If Not str Is Nothing Then _
                str.Close()
        End Try
        Dim i As Integer = BitConverter.ToInt32(headers, 60)
        Dim SecondsSince1970 As Integer = BitConverter.ToInt32(headers, i + 8)
        Dim dt As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        dt = dt.AddSeconds(SecondsSince1970)
        ' Only the whole-hour part of the UTC offset is added, so a +5:30 zone adds 5 hours. The
        ' offset is taken for that date, so daylight saving applies.
        dt = dt.AddHours(TimeZone.CurrentTimeZone.GetUtcOffset(dt).Hours)
        Return dt
    End Function

    ''' <summary>
    ''' Queues a job for a live session: looks the session up by key, inserts a JK_Cron row tied to
    ''' its ID, and returns OK with the new JK_Cron_ID, or an error envelope. Unlike
    ''' Czy_Sessja_Aktywna, this lookup does not extend the session's expiry.
    ''' </summary>
    Public Function Dodaj_Do_Cron(xJSON As String, _Dzialanie As String, _KEY As String) As String

        Try

            Dim TabelaX_Local As DataTable

            ' A session counts as live when it is not archived and its JK_Session_Time, the
            ' expiry, is still at or after now.
            TabelaX_Local = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)

            If TabelaX_Local.Rows.Count > 0 Then

                Dim SqlInsert As String

                ' Values in column order: session ID, action, start time, empty finish and result,
                ' the two zero flags, and a Unicode text joining payload, action and key with "#".
                ' Single quotes are doubled inside each quoted value.
                SqlInsert = TabelaX_Local.Rows(0)("JK_Session_ID") & ",'" & Replace(_Dzialanie, "'", "''") & "','" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "','',''," & "0,0" & ",N'" & Replace(xJSON & "#" & _Dzialanie & "#" & _KEY, "'", "''") & "'"


                ' Tabela_Insert_Local's result is placed unquoted as the value of JK_Cron_ID
                ' inside the results object.
                _Last_Error = Return_OK_Tekst("{""JK_Cron_ID"":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", SqlInsert, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                _Last_Error = Return_Blad("Sesja wygasła.")
            End If


        Catch ex As Exception

            _Last_Error = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)

        End Try

        Return _Last_Error

    End Function

    ''' <summary>
    ''' Appends one line "address ; timestamp ; text" to a daily file in the WS_LOGI folder. form is
    ''' late bound and the client address is read from form.context.Request. Any failure there, such
    ''' as an object without a request context, is swallowed and leaves the address empty.
    ''' </summary>
    Sub _writeFileLOG(_par As String, form As Object)

        Dim ip As String = ""
        Dim ipList As String

        Try
            ipList = CStr(form.context.Request.ServerVariables("HTTP_X_FORWARDED_FOR"))
            If (String.IsNullOrEmpty(ipList)) Then
                ip = CStr(form.context.Request.ServerVariables("REMOTE_ADDR"))
            Else
                ' Each address in the X-Forwarded-For list is trimmed and followed by " # ", so
                ' "A, B" is logged as "A # B # ".
                Dim ipArray() As String = ipList.Split(New [Char]() {","c})
                For Each vipAddress As String In ipArray
                    ip += vipAddress.Trim & " # "
                Next
            End If

        Catch ex As Exception

        End Try

        ' One request at a time writes the log file.
        SyncLock Blokada_LOG
            ' The writer is opened in append mode and closed after each line, so the file is not
            ' held open between requests.
            writeFileLOG = New StreamWriter(My.Settings.WS_LOGI & "\" & Format(Now(), "yyyy_MM_dd") & ".log", True)
            writeFileLOG.WriteLine(ip & " ; " & Format(Now(), "yyyy-MM-dd HH:mm:ss:fff") & " ; " & _par)
            writeFileLOG.Flush()
            writeFileLOG.Close()
        End SyncLock

    End Sub


    Private Function Kodowanie_UTF8_WIN1250(ByVal _String As String) As String

        Dim utf8 As Encoding = Encoding.GetEncoding("utf-8")
        Dim win1250 As System.Text.Encoding = Encoding.GetEncoding("windows-1250")

        Dim utf8Bytes() As Byte = utf8.GetBytes(_String)
        Dim win1250Bytes() As Byte = Encoding.Convert(utf8, win1250, utf8Bytes)

        Dim win1250Chars(utf8.GetCharCount(win1250Bytes, 0, _String.Length - 1)) As Char
        utf8.GetChars(win1250Bytes, 0, win1250Bytes.Length, win1250Chars, 0)
        Dim win1250String As New String(win1250Chars)
        Return win1250String

    End Function

    Private Function Kodowanie_WIN1250_UTF8(ByVal _String As String) As String

        Dim win1250 As Encoding = Encoding.GetEncoding("windows-1250")

        Dim utf8 As Encoding = Encoding.GetEncoding("utf-8")


        Dim win1250Bytes() As Byte = win1250.GetBytes(_String)
        Dim utf8Bytes() As Byte = Encoding.Convert(win1250, utf8, win1250Bytes)

        ' Return the new UTF8 string.
        Dim utf8Chars(win1250.GetCharCount(utf8Bytes, 0, _String.Length - 1)) As Char

        win1250.GetChars(utf8Bytes, 0, utf8Bytes.Length, utf8Chars, 0)
        Dim utf8String As New String(utf8Chars)
        Return utf8String

    End Function

    ''' <summary>
    ''' Returns the OK envelope when _par holds a whole number; otherwise it logs and returns an
    ''' error naming _Funkcja_Wolajaca and the value.
    ''' </summary>
    Function _Czy_Integer(_Funkcja_Wolajaca As String, _par As String, _form As Object) As String

        'Sprawdza czy para może być typu liczbowego
        If _par.Trim = "" Then
            ' A blank value becomes "empty", which is not numeric, so blank input fails with a
            ' message showing "empty".
            _par = "empty"
        End If

        ' Spaces are removed and dots become commas, so under a culture with a comma decimal
        ' separator "12.5" is read as 12,5.
        Dim _parX As String = _par.Replace(" ", "").Replace(".", ",")

        If IsNumeric(_parX) Then
            ' A whole number survives CInt unchanged: "12" gives 12 - 12 = 0 and passes, while
            ' "12,5" gives 12 - 12.5, not zero, and fails. A value outside the Int32 range makes
            ' CInt throw, and nothing here catches it.
            If CInt(_parX) - CDbl(_parX) = 0 Then


                Return _Odp_OK
            Else
                _writeFileLOG(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer", _form)

                Return (Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer"))
            End If
        Else
            _writeFileLOG(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer", _form)

            Return (Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer"))
        End If

    End Function


    ''' <summary>
    ''' Returns _par2 in place of a database null, otherwise _par unchanged.
    ''' </summary>
    Function JK_DBNull(_par, _par2)
        If IsDBNull(_par) Then
            Return _par2
        Else
            Return _par
        End If
    End Function

    ''' <summary>
    ''' Generic paged listing. It checks the session, counts matching rows for totalcount, then
    ''' fetches the page starting at _Od with _Ile rows. Each row is returned as an object whose
    ''' values are all JSON strings.
    ''' </summary>
    Public Function Pobierz_Liste(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _opis_tablicy As String, _opis_elementu As String, _Konfiguracja As Boolean, _Baza As String, _Kolumny As String, _Warunek As String, _Sortowanie As String, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String

        ' Parameters are logged before the session check, with \' and \" turned back into plain
        ' quotes.
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kolumny = " & _Kolumny & " ; " & " _Warunek = " & _Warunek.Replace("\'", "'").Replace("\""", """") & " ; " & "_Sortowanie = " & _Sortowanie.Replace("\'", "'").Replace("\""", """") & " ; " & "_Od = " & _Od & " ; _Ile = " & _Ile & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then

            Try

                ' Predefiniowane_Kolumny rewrites the condition, the columns and the sort; the
                ' flag is True only for the column list.
                _Warunek = Predefiniowane_Kolumny(_Warunek.Replace("\'", "'").Replace("\""", """"), False)

                ' The count uses the same condition without paging, so totalcount covers all
                ' matches, not just this page.
                Dim Tab2 As DataTable = Tabela_Select_Local(" count( * ) ", _Baza.Trim, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), "", _Konfiguracja, 0, 0)
                ' Tabela_Select_Local's outcome is read from the per-thread _Last_Error; anything
                ' other than the OK envelope is returned unchanged.
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If

                _Kolumny = Predefiniowane_Kolumny(_Kolumny, True)
                _Sortowanie = Predefiniowane_Kolumny(_Sortowanie.Replace("\'", "'").Replace("\""", """"), False)

                ' A blank column list selects "*".
                Dim Tab As DataTable = Tabela_Select_Local(IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim), _Baza.Trim, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), _Sortowanie.Trim.Replace("\'", "'").Replace("\""", """"), _Konfiguracja, _Od, _Ile)
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If

                If Tab.Rows.Count > 0 Then

                    Dim Pozycje As String = ""

                    For Each wiersz As DataRow In Tab.Rows

                        If Pozycje.Trim <> "" Then
                            Pozycje += ","
                        End If

                        Dim Kolumny As String = ""

                        For Each Kolumna As DataColumn In Tab.Columns

                            If Kolumny.Trim <> "" Then
                                Kolumny += ","
                            End If

                            ' Each column becomes "name":"value". Nulls become an empty string and
                            ' JSON_Tekst escapes the value, so numbers and dates also arrive as
                            ' strings.
                            Kolumny = Kolumny & """" & Kolumna.ColumnName & """:""" & JSON_Tekst(JK_DBNull(wiersz(Kolumna.ColumnName), "").ToString) & """"

                        Next

                        Pozycje = Pozycje & "{" & Kolumny & "}"

                    Next

                    ' For example, two rows of column A give results [{"A":"1"},{"A":"2"}], with
                    ' totalcount from the count query.
                    Return Return_OK_tablica(Pozycje, Tab2.Rows(0)(0))

                Else
                    ' No rows is reported as an error naming the columns and the condition, with
                    ' "empty" for a blank condition.
                    Return Return_Blad("Brak rekordów (kolumny: " & IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim) & " oraz warunek: " & IIf(_Warunek.Trim.Replace("\'", "'").Replace("\""", """") = "", "empty", _Warunek.Trim.Replace("\'", "'").Replace("\""", """")) & ")")
                End If

            Catch ex As Exception

                Return Return_Blad(ex.Message)

            End Try

        Else

            Return Return_Blad("Sesja wygasła.")
        End If


    End Function


    ''' <summary>
    ''' Returns the company stamp values: rows of _Baza whose Fir_Numer is in the fixed list below.
    ''' Each row becomes an object with one member keyed by its Fir_Numer, such as {"1145":"value"}.
    ''' </summary>
    Public Function pobierz_pieczatke_firmy(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _opis_tablicy As String, _opis_elementu As String, _Baza As String) As String

        _writeFileLOG(_Funkcja_Wolajaca, _form)

        If Czy_Sessja_Aktywna(_KEY) Then

            Try

                ' The list is placed verbatim in an IN clause for both the count and the select.
                Dim NumeryPodmiotow As String = " (2221, 1166, 1165, 1174, 1173, 1172, 1171, 1156, 1157, 2166, 1158, 1148, 1168, 1169, 1153, 1145, 1152, 1150, 1151, 1154, 1147, 1155, 1149, 1146) "

                Dim Tab2 As DataTable = Tabela_Select_Local(" count( * ) ", _Baza.Trim, " Fir_Numer in " & NumeryPodmiotow, "", False, 0, 0)
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If

                Dim Tab As DataTable = Tabela_Select_Local("*", _Baza.Trim, " Fir_Numer in " & NumeryPodmiotow, "", False, 0, 0)
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If

                If Tab.Rows.Count > 0 Then

                    Dim Pozycje As String = ""

                    For Each wiersz As DataRow In Tab.Rows

                        If Pozycje.Trim <> "" Then
                            Pozycje += ","
                        End If

                        Dim Kolumny As String = ""

                        If Kolumny.Trim <> "" Then
                            Kolumny += ","
                        End If

                        Kolumny = Kolumny & """" & wiersz("Fir_Numer") & """:""" & JSON_Tekst(JK_DBNull(wiersz("Fir_Wartosc"), "").ToString) & """"

                        Pozycje = Pozycje & "{" & Kolumny & "}"

                    Next

                    Return Return_OK_tablica(Pozycje, Tab2.Rows(0)(0))

                Else
                    Return Return_Blad("Brak rekordów.")
                End If

            Catch ex As Exception

                Return Return_Blad(ex.Message)

            End Try

        Else

            Return Return_Blad("Sesja wygasła.")
        End If


    End Function

    ''' <summary>
    ''' Lists files according to _Co_Oddac. "WzoryBaz" gives the .bac files in the templates folder,
    ''' and "KopieBaz" gives the .bac files in the copies folder whose names start with the
    ''' session's database. "BazyDanych" gives the CDN_*.mdf files in the databases folder, with
    ''' prefix and extension removed.
    ''' </summary>
    Public Function pobierz_liste_baz(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _opis_tablicy As String, _opis_elementu As String, _Co_Oddac As String) As String

        _writeFileLOG(_Funkcja_Wolajaca, _form)

        If Czy_Sessja_Aktywna(_KEY) Then

            Try
                Dim lista As DirectoryInfo
                Dim fileList() As FileInfo

                Select Case _Co_Oddac
                    Case "WzoryBaz"
                        lista = New DirectoryInfo(My.Settings.Sciezka_do_wzorow_baz_Optimy)
                        fileList = lista.GetFiles("*.bac")
                    Case "KopieBaz"
                        lista = New DirectoryInfo(My.Settings.Sciezka_do_kopii_baz_Optimy)
                        Dim Tab As DataTable
                        ' The newest session row for the key, by highest ID, names the database;
                        ' this lookup checks neither expiry nor the archive flag.
                        Tab = Tabela_Select_Local("TOP (1) JK_Session_Baza", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "'", "JK_Session_ID DESC", True, 0, 0)
                        If Tab.Rows.Count > 0 Then
                            fileList = lista.GetFiles(Tab.Rows(0)("JK_Session_Baza") & "*.bac")
                        Else
                            Return Return_Blad("Sesja wygasła.")
                        End If

                    Case "BazyDanych"
                        lista = New DirectoryInfo(My.Settings.Sciezka_do_baz_Optimy)
                        fileList = lista.GetFiles("CDN_*.mdf")
                End Select


                ' Any other _Co_Oddac leaves fileList unset, so reading Length throws and the
                ' catch returns that message as an error.
                If fileList.Length > 0 Then

                    Dim Pozycje As String = ""

                    Dim ii As Integer = 0

                    For Each fFile As FileInfo In fileList

                        If Pozycje.Trim <> "" Then
                            Pozycje += ","
                        End If

                        ii += 1

                        ' Entries are numbered from 1, so CDN_ABC.mdf and CDN_XYZ.mdf give
                        ' "Baza_1":"ABC","Baza_2":"XYZ" inside one object.
                        Pozycje = Pozycje & """" & "Baza_" & ii & """" & ":""" & IIf(_Co_Oddac = "BazyDanych", fFile.Name.Replace("CDN_", "").Replace(".mdf", ""), fFile.Name) & """"
                    Next

                    ' The whole list is a single result,
                    ' {"Zwracana_lista":...,"Lista_Baz":[{...}]}, while totalcount is the number
                    ' of files.
                    Pozycje = "{""Zwracana_lista"":""" & _Co_Oddac & """,""Lista_Baz"":[{" & Pozycje & "}]}"

                    Return Return_OK_tablica(Pozycje, fileList.Length)

                Else
                    Return Return_Blad("Brak Plików.")
                End If

            Catch ex As Exception

                Return Return_Blad(ex.Message)

            End Try

        Else

            Return Return_Blad("Sesja wygasła.")
        End If


    End Function


    ''' <summary>
    ''' Works like Pobierz_Liste but without paging, sorting or Predefiniowane_Kolumny. All matching
    ''' rows are wrapped as {"&lt;_opis_elementu&gt;":[...]}, so results holds a single object.
    ''' StringBuilder keeps the cost linear in the number of rows.
    ''' </summary>
    Public Function Pobierz_Pozycje(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _opis_elementu As String, _Konfiguracja As Boolean, _Baza As String, _Kolumny As String, _Warunek As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " (_Kolumny = " & _Kolumny & " ; " & " _Warunek = " & _Warunek.Replace("\'", "'").Replace("\""", """") & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then

            Try

                Dim Tab2 As DataTable = Tabela_Select_Local(" count( * ) ", _Baza.Trim, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), "", _Konfiguracja, 0, 0)
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If


                Dim Tab As DataTable = Tabela_Select_Local(IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim), _Baza, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), "", _Konfiguracja, 0, 0)
                If Not _Last_Error = _Odp_OK Then
                    Return _Last_Error
                End If

                If Tab.Rows.Count > 0 Then


                    Dim Pozycje As New StringBuilder()
                    Dim Kolumny As New StringBuilder()

                    For Each wiersz As DataRow In Tab.Rows

                        If Pozycje.Length > 0 Then
                            Pozycje.Append(",")
                        End If

                        Kolumny = New StringBuilder

                        For Each Kolumna As DataColumn In Tab.Columns

                            If Kolumny.Length > 0 Then
                                Kolumny.Append(",")
                            End If

                            Kolumny.Append("""")
                            Kolumny.Append(Kolumna.ColumnName)
                            Kolumny.Append(""":""")
                            ' Appending an empty string turns each field value into text before
                            ' escaping, so every value is sent as a JSON string.
                            Kolumny.Append(JSON_Tekst((wiersz(Kolumna.ColumnName) & "").ToString))
                            Kolumny.Append("""")

                        Next

                        Pozycje.Append("{")
                        Pozycje.Append(Kolumny)
                        Pozycje.Append("}")

                    Next

                    Return Return_OK_tablica("{""" & _opis_elementu & """:[" & Pozycje.ToString & "]}", Tab2.Rows(0)(0))

                Else
                    Return Return_Blad("Brak rekordów (kolumny: " & IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim) & " oraz warunek: " & IIf(_Warunek.Trim.Replace("\'", "'").Replace("\""", """") = "", "empty", _Warunek.Trim.Replace("\'", "'").Replace("\""", """")) & ")")
                End If

            Catch ex As Exception

                Return Return_Blad(ex.Message)

            End Try

        Else

            Return Return_Blad("Sesja wygasła.")
        End If


    End Function

    ''' <summary>
    ''' Returns _Par ending in _Char: "a;b" gives "a;b;" and "a;b;" stays as is. An empty string
    ''' stays empty, since InStrRev finds nothing (0) and the length is also 0.
    ''' </summary>
    Public Function JK_LastChar(_Par As String, _Char As String) As String
        JK_LastChar = _Par
        If Not InStrRev(_Par, _Char) = _Par.Length Then
            JK_LastChar = _Par & _Char
        End If
    End Function

    ''' <summary>
    ''' Logs out by archiving every row with this key. Czy_Sessja_Aktywna runs first, so an expired
    ''' key gets "Sesja wygasła.", and zero affected rows gets "Brak aktywnej sesji.".
    ''' </summary>
    Public Function WyLogowanie(_KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) Then
            If Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Arch = 1 where JK_Session_KEY = '" & Replace(_KEY, "'", "''") & "'", True) = 0 Then
                Return Return_Blad("Brak aktywnej sesji.")
            Else
                Return Return_OK()
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Validates a key and makes it current. A live row gets its expiry moved to 30 minutes from
    ''' now, so each call slides the session window.
    ''' </summary>
    Public Function Czy_Sessja_Aktywna(_KEY As String) As Boolean
        Dim TabelaX_Local As DataTable

        TabelaX_Local = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch = 0 and JK_Session_Time >= '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)

        ' Nothing when the configuration database did not answer.
        If Not IsNothing(TabelaX_Local) AndAlso TabelaX_Local.Rows.Count > 0 Then

            Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Time = '" & Format(Now().AddMinutes(30), "yyyy-MM-dd HH:mm:ss") & "' where JK_Session_ID= " & TabelaX_Local.Rows(0)("JK_Session_ID"), True)

            ' When the session's database, stored without the CDN_ prefix, differs from the
            ' current _Serwer_Baza, the connection is switched to "CDN_" plus that name. The key
            ' then counts as valid only if the reconnect returns the OK envelope.
            If Replace(_Serwer_Baza, "CDN_", "") <> TabelaX_Local.Rows(0)("JK_Session_Baza") Then
                _Serwer_Baza = "CDN_" & TabelaX_Local.Rows(0)("JK_Session_Baza")
                If UstalConnection_Local(False) = _Odp_OK Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If

        Else

            Return False

        End If


    End Function

    ''' <summary>
    ''' Creates a session and returns its key: the lowercase SHA-256 hex of user, expiry, database,
    ''' creation time and password. The times use the yyyy-MMdd-HHmm-ss format and sit inside
    ''' braces, so the key differs from one second to the next for the same input.
    ''' </summary>
    Public Function encodePassword(_User As String, _Pass As String, _Baza As String) As String

        Dim myDate = Now()
        Dim myDateXT = myDate.AddMinutes(30)

        Dim p = _User & "{" & Format(myDateXT, "yyyy-MMdd-HHmm-ss") & "}" & "{" & _Baza & "}" & "{" & Format(myDate, "yyyy-MMdd-HHmm-ss") & "}" & _Pass
        Dim KEY = CalculateSHA256Hash(p).ToLower

        ' Earlier sessions of the same user and database are archived first, so their older keys
        ' stop passing Czy_Sessja_Aktywna.
        Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Arch = 1 where JK_Session_User = '" & Replace(_User, "'", "''") & "' and JK_Session_Baza = '" & Replace(_Baza, "'", "''") & "'", True)

        ' Row values in column order; the expiry is 30 minutes after creation and the row starts
        ' unarchived.
        Dim SQLInsert = "'" & Replace(_User.Trim, "'", "''") & "','" & Replace(_Baza.Trim, "'", "''") & "','" & Replace(_Pass.Trim, "'", "''") & "','" & KEY.Trim & "','" & Format(myDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(myDateXT, "yyyy-MM-dd HH:mm:ss") & "',0"
        Tabela_Insert_Local("JK_Session", "JK_Session_User, JK_Session_Baza, JK_Session_Pass, JK_Session_KEY, JK_Session_Date, JK_Session_Time, JK_Session_Arch", SQLInsert, "JK_Session_ID", "JK_Session_ID", True)

        Return KEY

    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes with SHA-256 and returns 64 uppercase hex characters, two per byte.
    ''' </summary>
    Private Function CalculateSHA256Hash(ByVal input As String) As String
        ' Step 1, calculate SHA256 hash from input
        Dim SHA256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        Dim inputBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(input)
        Dim hash() As Byte = SHA256.ComputeHash(inputBytes)
        ' step 2, convert byte array to hex string
        Dim sb As New StringBuilder()
        Dim i As Short
        For i = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Error envelope with totalcount 0; the text is logged raw but returned escaped by JSON_Tekst.
    ''' </summary>
    Public Function Return_Blad(_Tekst As String) As String
        ' Whatever _JK_API_Optima holds is passed as the form; without a request context the log
        ' line's address stays empty.
        _writeFileLOG("{""success"":false,""results"":{""error"":""" & _Tekst & """},""totalcount"":0}", _JK_API_Optima)
        Return "{""success"":false,""results"":{""error"":""" & JSON_Tekst(_Tekst) & """},""totalcount"":0}"
    End Function

    ' A text as the inside of a JSON string.
    Public Function JSON_Tekst(_Tekst As String) As String
        ' Backslashes are escaped first so the backslashes added for quotes and control characters
        ' are not doubled: a"b\ becomes a\"b\\.
        Return _Tekst.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

    ''' <summary>
    ''' Success envelope with _JSON wrapped in an array as results and totalcount as given.
    ''' </summary>
    Public Function Return_OK_tablica(_JSON As String, _Ile_rekordow As Integer) As String
        ' The log line carries the literal text _JSON in place of the records, so only the count
        ' is logged.
        _writeFileLOG("{""success"":true,""results"":[_JSON],""totalcount"":" & _Ile_rekordow & "}", _JK_API_Optima)
        Return "{""success"":true,""results"":[" & _JSON & "],""totalcount"":" & _Ile_rekordow & "}"

    End Function

    Public Function Return_OK() As String
        _writeFileLOG(_Odp_OK, _JK_API_Optima)
        Return _Odp_OK
    End Function

    ''' <summary>
    ''' Success envelope with _JSON placed as results unchanged, so it must already be valid JSON;
    ''' totalcount is 0.
    ''' </summary>
    Public Function Return_OK_Tekst(_JSON As String) As String
        _writeFileLOG("{""success"":true,""results"":" & _JSON & ",""totalcount"":0}", _JK_API_Optima)
        Return "{""success"":true,""results"":" & _JSON & ",""totalcount"":0}"
    End Function

    ''' <summary>
    ''' Waits until the application-wide flag LicencjaPobrana is not "Pobrana", then sets it; a flag
    ''' never set reads as "" and counts as free. Zwolnij_LicencjeOPT must follow, or every later
    ''' caller waits indefinitely.
    ''' </summary>
    Public Sub Zablokuj_LicencjeOPT(_form As Object)

        ' The check and the take happen under the application lock, so two requests never take it together.
        _form.Application.Lock()
        Dim x As String = _form.Application("LicencjaPobrana") & ""

        ' The lock is released during each 250 ms sleep so Zwolnij_LicencjeOPT can get in and free
        ' the flag.
        While x = "Pobrana"
            _form.Application.UnLock()
            System.Threading.Thread.Sleep(250)
            _form.Application.Lock()
            x = _form.Application("LicencjaPobrana") & ""
        End While

        _form.Application("LicencjaPobrana") = "Pobrana"
        _form.Application.UnLock()

    End Sub

    ''' <summary>
    ''' Polls a separate flag, LicencjaPobranaWydruk, every 250 ms, so a holder of the other flag
    ''' does not block it; release it with Zwolnij_LicencjeOPT_Wydruk.
    ''' </summary>
    Public Sub Zablokuj_LicencjeOPT_Wydruk(_form As Object)

        Dim x As String = _form.Application("LicencjaPobranaWydruk") & ""

        While x = "Pobrana"
            System.Threading.Thread.Sleep(250)
            x = _form.Application("LicencjaPobranaWydruk") & ""
        End While

        _form.Application.Lock()
        _form.Application("LicencjaPobranaWydruk") = "Pobrana"
        _form.Application.UnLock()

    End Sub

    ''' <summary>
    ''' Marks the flag free; any value other than "Pobrana" lets a waiter proceed.
    ''' </summary>
    Public Sub Zwolnij_LicencjeOPT(_form As Object)

        _form.Application.Lock()
        _form.Application("LicencjaPobrana") = "Wolna"
        _form.Application.UnLock()

    End Sub

    Public Sub Zwolnij_LicencjeOPT_Wydruk(_form As Object)

        _form.Application.Lock()
        _form.Application("LicencjaPobranaWydruk") = "Wolna"
        _form.Application.UnLock()

    End Sub


    ''' <summary>
    ''' Flattens a JSON text into pom_tbl, a new per-thread ArrayList of {level, name, value}
    ''' arrays, and returns that list. A blank text returns Nothing, and a parse or walk failure
    ''' returns an error envelope string, so callers must check the returned type.
    ''' </summary>
    Public Function dekoduj_dane(jsonText As String)

        pom_tbl = New ArrayList()
        dekoduj_dane = Nothing

        If jsonText.Trim <> "" Then

            Try

                ' Create a new instance of JsonTextParser.
                Dim parser As JsonTextParser = New JsonTextParser()
                ' Parse the JSON string.
                Dim obj As JsonObject
                obj = parser.Parse(jsonText)

                ' Create a new instance of JsonObjectCollection.
                Dim collection As JsonObjectCollection = New JsonObjectCollection()

                ' Add the JsonObject to the collection.
                collection.Add(obj)

                Dim korzen_JSON As Object = collection(0)

                ' A root array gives each element a six-digit prefix: [{"k":1},{"k":2}] yields
                ' {0,"000001__k",1} and {0,"000002__k",2}, with elements walked at level 0.
                If korzen_JSON.GetType.Name = "JsonArrayCollection" Then

                    Dim ii As Integer = 0

                    For Each X In korzen_JSON
                        ii += 1

                        _Last_Error = dekoduj_dane2(X, Format(ii, "000000") & "__", 0)
                        If Not _Last_Error = _Odp_OK Then
                            Return _Last_Error
                        End If

                    Next


                Else


                    _Last_Error = dekoduj_dane2(korzen_JSON, "", 0)
                    If Not _Last_Error = _Odp_OK Then
                        Return _Last_Error
                    End If


                End If

                Return pom_tbl

            Catch ex As Exception

                Return Return_Blad(ex.Message)

            End Try

        End If

    End Function


    ''' <summary>
    ''' Walks one object or array. Plain values are appended with _name as their prefix, and nested
    ''' objects and arrays recurse one level deeper with their name and "_" added. Any other node
    ''' type stops the walk with an error naming that type.
    ''' </summary>
    Private Function dekoduj_dane2(kolekcja_JSON As Object, _name As String, _poziom As Integer) As String

        Dim poprzednia_nazwa_tablicy As String
        Dim poprzednia_nazwa_obiektu As String

        Try

            Dim r = 0
            For r = 0 To kolekcja_JSON.count - 1
                If kolekcja_JSON(r).GetType.Name = "JsonStringValue" Then
                    ' For example, {"a":{"b":"x"}} gives the entry {1,"a_b","x"}.
                    pom_tbl.Add({_poziom, _name & kolekcja_JSON(r).name, kolekcja_JSON(r).value})

                ElseIf kolekcja_JSON(r).GetType.Name = "JsonBooleanValue" Then
                    pom_tbl.Add({_poziom, _name & kolekcja_JSON(r).name, IIf(IsNothing(kolekcja_JSON(r).value), "", kolekcja_JSON(r).value)})

                ElseIf kolekcja_JSON(r).GetType.Name = "JsonNumericValue" Then
                    pom_tbl.Add({_poziom, _name & kolekcja_JSON(r).name, kolekcja_JSON(r).value})


                ElseIf kolekcja_JSON(r).GetType.Name = "JsonArrayCollection" Then

                    ' An empty array adds nothing, and its name leaves no trace.
                    If kolekcja_JSON(r).count > 0 Then

                        poprzednia_nazwa_tablicy = _name
                        _name = _name & kolekcja_JSON(r).name
                        If Not _name.Trim = "" Then
                            _name = _name & "_"
                        End If
                        _Last_Error = dekoduj_dane2(kolekcja_JSON(r), _name, _poziom + 1)
                        If Not _Last_Error = _Odp_OK Then
                            Return _Last_Error
                        End If
                        ' The prefix is restored after the recursion so later siblings keep the
                        ' parent's prefix.
                        _name = poprzednia_nazwa_tablicy

                    End If

                ElseIf kolekcja_JSON(r).GetType.Name = "JsonObjectCollection" Then

                    poprzednia_nazwa_obiektu = _name
                    _name = _name & kolekcja_JSON(r).name
                    If Not _name.Trim = "" Then
                        _name = _name & "_"
                    End If
                    _Last_Error = dekoduj_dane2(kolekcja_JSON(r), _name, _poziom + 1)
                    If Not _Last_Error = _Odp_OK Then
                        Return _Last_Error
                    End If
                    _name = poprzednia_nazwa_obiektu

                Else
                    Return Return_Blad("Nie obsługiwany typ danych: " & kolekcja_JSON(r).GetType.Name)
                End If


            Next

            Return _Odp_OK

        Catch ex As Exception

            Return Return_Blad(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the value of the first entry whose name matches _Szukane, ignoring case and
    ''' surrounding spaces. A missing name returns an error envelope text, which the caller receives
    ''' in place of the value.
    ''' </summary>
    Public Function _Oddaj_z_pom_dane_z_JSON(_Szukane As String, pom_dane_z_JSON As ArrayList) As String

        _Oddaj_z_pom_dane_z_JSON = ""

        Try

            For Each x In pom_dane_z_JSON
                If _Szukane.Trim.ToUpper = x(1).ToString.Trim.ToUpper Then
                    _Oddaj_z_pom_dane_z_JSON = x(2)
                    Exit Function
                End If
            Next

            Return Return_Blad("Brak pola: " & _Szukane & " w JSON.")

        Catch ex As Exception
            Return Return_Blad(ex.Message)
        End Try

    End Function

End Module
