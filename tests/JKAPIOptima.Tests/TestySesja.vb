Imports Xunit

' J01, J02, J05, J07, J08, J14: the login, the session key and reading the company.
<Collection("Usluga")>
Public Class TestySesja
    ''' <summary>
    ''' The shared service fixture of the "Usluga" collection. xUnit creates it once and hands the
    ''' same instance to each test, so every test here calls one running service and one database.
    ''' </summary>
    Private ReadOnly U As Usluga

    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    <Fact>
    Public Sub J01_logowanie_daje_klucz_a_zle_haslo_blad()
        ' A successful login returns results.key as exactly 64 lowercase hex characters. The JSON
        ' login variant below must give a key of the same shape.
        Dim odp = U.Zaloguj("Firma_Demo", "ADMIN", "admin")
        Assert.True(odp("success"))
        Assert.Matches("^[0-9a-f]{64}$", odp("results")("key"))
        Dim json = U.Wywolaj("JK_JSON_Login", "_Baza", "Firma_Demo", "_User", "ADMIN", "_Pass", "admin")
        Assert.Matches("^[0-9a-f]{64}$", json("results")("key"))
        ' A wrong password still answers with JSON, with success false and the message under
        ' results.error, rather than with an HTTP failure.
        Dim zle = U.Zaloguj("Firma_Demo", "ADMIN", "zle")
        Assert.False(zle("success"))
        Assert.Contains("BŁĄD logowania do Optimy!", zle("results")("error"))
        ' An unknown company name must fail too, here through the JSON login variant.
        Dim zleJson = U.Wywolaj("JK_JSON_Login", "_Baza", "Firma_Nieznana", "_User", "ADMIN", "_Pass", "admin")
        Assert.False(zleJson("success"))
    End Sub

    <Fact>
    Public Sub J02_wylogowany_klucz_wygasa()
        ' The steps run in this order so the key is first shown to work. The expired-session text
        ' after the logout then comes from the logout itself, not from a bad key.
        Dim klucz = U.Klucz()
        Assert.True(U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("success"))
        Assert.True(U.Wywolaj("JK_Logout", "_API_KEY", klucz)("success"))
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub Klucz_wygasa_po_czasie_a_uzycie_przedluza_go()
        ' Two logins in one second give the same key; only the live (not archived) row counts.
        Dim klucz = U.Klucz()
        ' Times are stored as fixed-width yyyy-MM-dd HH:mm:ss strings, so the plain string
        ' comparison below orders them the same way as the times.
        Dim zaChwile As String = Format(Now.AddMinutes(1), "yyyy-MM-dd HH:mm:ss")
        ' JK_Session_Time holds the moment the session runs out. Moving it one minute ahead keeps
        ' the key valid, so the next call succeeds.
        U.SQL("KNF_Konfiguracja", "UPDATE JK_Session SET JK_Session_Time = '" & zaChwile & "' WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'")
        Assert.True(U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("success"))
        Dim czas As String = U.SQL("KNF_Konfiguracja", "SELECT JK_Session_Time FROM JK_Session WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'").Rows(0)(0)
        ' The call must have pushed the expiry to about 30 minutes ahead. For example, a call at
        ' 12:00:00 must leave a value later than 12:29:00.
        Assert.True(czas > Format(Now.AddMinutes(29), "yyyy-MM-dd HH:mm:ss"))
        ' Once the expiry is one minute in the past, the same key must get the expired-session
        ' answer.
        U.SQL("KNF_Konfiguracja", "UPDATE JK_Session SET JK_Session_Time = '" & Format(Now.AddMinutes(-1), "yyyy-MM-dd HH:mm:ss") & "' WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'")
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J05_lista_baz_kopii_i_wzorow()
        Dim klucz = U.Klucz()
        Dim bazy = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "BazyDanych", "_KEY", klucz)
        Assert.Contains("Firma_Demo", Wartosci(bazy))
        ' Removing the pattern file leaves the Wzory folder with nothing to list, and the service
        ' reports that as an error instead of an empty list.
        IO.File.Delete(IO.Path.Combine(Usluga.Dom, "Wzory", "Wzor_testowy.bac"))
        Assert.Equal("Brak Plików.", U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "WzoryBaz", "_KEY", klucz)("results")("error"))
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Wzory", "Wzor_testowy.bac"), "")
        ' Both backups are created, but only the one whose name begins with the logged-in
        ' company's name may be listed.
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Kopie", "Firma_Demo_2026_12_01.bac"), "")
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Kopie", "Inna_2026_12_01.bac"), "")
        Dim wzory = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "WzoryBaz", "_KEY", klucz)
        Assert.Equal({"Wzor_testowy.bac"}, Wartosci(wzory))
        Dim kopie = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "KopieBaz", "_KEY", klucz)
        Assert.Equal({"Firma_Demo_2026_12_01.bac"}, Wartosci(kopie))
    End Sub

    ' Two companies' keys at once: each request decodes its own JSON and reads and writes its own company.
    <Fact>
    Public Sub Rownolegle_zadania_dwoch_firm_nie_mieszaja_sie()
        ' A second active company is inserted straight into the configuration database so that it
        ' can be logged into.
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.Bazy (Baz_Nazwa, Baz_NazwaBazy, Baz_Nieaktywna) VALUES ('Firma_Druga', 'CDN_Firma_Druga', 0)")
        ' There is one key per company. Request i uses klucze(i Mod 2), so even requests go to
        ' Firma_Demo and odd ones to Firma_Druga.
        Dim klucze = {"Firma_Demo", "Firma_Druga"}.Select(Function(f) CStr(U.Zaloguj(f, "ADMIN", "admin")("results")("key"))).ToArray()
        ' 24 inserts run 8 at a time, each with its own code RW<i> and description "Opis RW<i>". A
        ' mixed-up request would show up as a wrong company or a wrong description.
        Dim dodane = Enumerable.Range(0, 24).AsParallel().WithDegreeOfParallelism(8).Select(
            Function(i) U.Wywolaj("JK_dodaj_kategorie", "_JSON", "{""Kat_KodSzczegol"":""RW" & i & """,""Kat_Opis"":""Opis RW" & i & """}", "_KEY", klucze(i Mod 2))).ToArray()
        Assert.All(dodane, Sub(o) Assert.True(o("success")))
        ' Here _Od 0 with _Ile 0 returns the whole filtered list, as the expected count of 12
        ' shows.
        Dim listy = Enumerable.Range(0, 24).AsParallel().WithDegreeOfParallelism(8).Select(
            Function(i) Tuple.Create(i, U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "Kat_KodSzczegol, Kat_Opis", "_Warunek", "Kat_KodSzczegol like 'RW%'",
                                                  "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucze(i Mod 2)))).ToArray()
        For Each l In listy
            Dim kategorie = CType(l.Item2("results"), Object())
            ' Each company got 12 of the 24 inserts; for example, Firma_Demo holds RW0, RW2 and so
            ' on up to RW22.
            Assert.Equal(12, kategorie.Length)
            Assert.All(kategorie, Sub(k) Assert.Equal("Opis " & k("Kat_KodSzczegol"), k("Kat_Opis")))
            ' The number after "RW" must have the same parity as the request index. A read made
            ' with Firma_Druga's key may therefore see only odd codes such as RW1 or RW23.
            Assert.All(kategorie, Sub(k) Assert.Equal(l.Item1 Mod 2, CInt(CStr(k("Kat_KodSzczegol")).Substring(2)) Mod 2))
        Next
    End Sub

    ' The SQL server restarts between two requests: the service opens its broken connections again.
    <Fact>
    Public Sub Po_restarcie_serwera_SQL_uslugi_odpowiadaja()
        ' A login writes its session row, which the next job reads.
        Dim pieczatka = Function() U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", U.Klucz())
        Assert.True(pieczatka()("success"))
        Dim plikPid = IO.Path.Combine(Usluga.Dom, "sql.pid"), plikLog = IO.Path.Combine(Usluga.Dom, "sql.log")
        ' sql.pid holds the SQL server's process id. Its command line is read from /proc, where
        ' the arguments are separated by NUL characters, so the server can be restarted with the
        ' same arguments.
        Dim stary = Diagnostics.Process.GetProcessById(CInt(IO.File.ReadAllText(plikPid)))
        Dim polecenie = IO.File.ReadAllText("/proc/" & stary.Id & "/cmdline").TrimEnd(ChrW(0)).Replace(ChrW(0), " ")
        ' The old process must exit before the new one takes its port. The old log is deleted so
        ' the "ready" wait cannot match text from the previous run.
        stary.Kill() : stary.WaitForExit()
        IO.File.Delete(plikLog)
        ' exec makes bash replace itself with the server, so nowy.Id is the server's own pid, and
        ' that pid is written back to sql.pid.
        Dim nowy = Diagnostics.Process.Start("bash", "-c ""exec " & polecenie & " > " & plikLog & " 2>&1""")
        IO.File.WriteAllText(plikPid, nowy.Id.ToString())
        ' Polls every 100 ms until the new server's log mentions "ready".
        While Not (IO.File.Exists(plikLog) AndAlso IO.File.ReadAllText(plikLog).Contains("ready"))
            Threading.Thread.Sleep(100)
        End While
        Try
            ' Each connection the service held fails once; then every request answers.
            Dim udane = 0
            ' Allows up to 60 tries 200 ms apart. Any failure resets the count to 0, so the test
            ' needs 10 successes in a row, not 10 in total.
            For i = 1 To 60
                udane = If(pieczatka()("success"), udane + 1, 0)
                If udane = 10 Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.Equal(10, udane)
        Finally
            ' The tests after this one get a service, and test connections, that are not broken.
            Usluga.Start("")
            ' Pooled SqlConnection objects from before the restart would otherwise be handed out
            ' again to Usluga.SQL.
            SqlClient.SqlConnection.ClearAllPools()
        End Try
    End Sub

    ''' <summary>
    ''' Reads results[0].Lista_Baz[0] as one dictionary and returns only its values as strings; its
    ''' keys are not compared.
    ''' </summary>
    Private Shared Function Wartosci(odp As Object) As String()
        Return CType(odp("results")(0)("Lista_Baz")(0), Dictionary(Of String, Object)).Values.Select(Function(w) CStr(w)).ToArray()
    End Function

    <Fact>
    Public Sub J07_J08_zmieniona_pieczatka_wraca_przy_odczycie()
        Dim klucz = U.Klucz()
        ' The edit sends a JSON object keyed by "1156". The read below returns an array of
        ' objects, and one of them must carry that key with the new text.
        Dim odp = U.Wywolaj("JK_edytuj_pieczatke_firmy", "_JSON", "{""1156"":""Nowa Nazwa Sp. z o.o.""}", "_KEY", klucz)
        Assert.True(odp("success"))
        Dim pieczatka = U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)
        Assert.True(pieczatka("success"))
        Assert.Contains(CType(pieczatka("results"), Object()), Function(p) p.ContainsKey("1156") AndAlso p("1156") = "Nowa Nazwa Sp. z o.o.")
        ' An unknown key gets the same expired-session answer as a key that was logged out.
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_edytuj_pieczatke_firmy", "_JSON", "{""1156"":""X""}", "_KEY", "zly")("results")("error"))
    End Sub

    <Fact>
    Public Sub J14_lista_kategorii_stronicowana_z_filtrem()
        Dim klucz = U.Klucz()
        For Each kod In {"KAT_A", "KAT_B", "KAT_C"}
            Assert.True(U.Wywolaj("JK_dodaj_kategorie", "_JSON", "{""Kat_KodSzczegol"":""" & kod & """,""Kat_Opis"":""Opis " & kod & """,""Kat_Typ"":""1""}", "_KEY", klucz)("success"))
        Next
        ' Sorted descending, the three codes are KAT_C, KAT_B, KAT_A. _Od 1 with _Ile 1 skips one
        ' row and takes one, giving KAT_B, while totalcount still counts all 3 matches.
        Dim strona = U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "Kat_KodSzczegol, Kat_Opis", "_Warunek", "Kat_KodSzczegol like 'KAT%'",
                               "_Sortowanie", "Kat_KodSzczegol DESC", "_Od", "1", "_Ile", "1", "_KEY", klucz)
        Assert.True(strona("success"))
        Assert.Equal(3, strona("totalcount"))
        Assert.Equal("KAT_B", strona("results")(0)("Kat_KodSzczegol"))
        Assert.Equal(1, strona("results").Length)
        ' With _Od 0 the same order starts at KAT_C.
        Dim pierwsza = U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "Kat_KodSzczegol", "_Warunek", "Kat_KodSzczegol like 'KAT%'",
                                 "_Sortowanie", "Kat_KodSzczegol DESC", "_Od", "0", "_Ile", "1", "_KEY", klucz)
        Assert.Equal({"KAT_C"}, CType(pierwsza("results"), Object()).Select(Function(w) CStr(w("Kat_KodSzczegol"))).ToArray())
        ' With empty columns, the JSON variant still returns Kat_KodSzczegol. The filter 'opis
        ' kat_c' must match "Opis KAT_C" even though the case differs.
        Dim json = U.Wywolaj("JK_JSON_pobierz_liste_kategorii_pagination", "_Kolumny", "", "_Warunek", "Kat_Opis = 'opis kat_c'",
                             "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)
        Assert.Equal("KAT_C", json("results")(0)("Kat_KodSzczegol"))
        ' A non-numeric _Od gives an error that quotes both paging values, in the form checked
        ' below.
        Dim zle = U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "x", "_Ile", "1", "_KEY", klucz)
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false", zle("results")("error"))
    End Sub
End Class
