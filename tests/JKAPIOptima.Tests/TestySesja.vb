Imports Xunit

' J01, J02, J05, J07, J08, J14: the login, the session key and reading the company.
<Collection("Usluga")>
Public Class TestySesja
    Private ReadOnly U As Usluga

    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    <Fact>
    Public Sub J01_logowanie_daje_klucz_a_zle_haslo_blad()
        Dim odp = U.Zaloguj("Firma_Demo", "ADMIN", "admin")
        Assert.True(odp("success"))
        Assert.Matches("^[0-9a-f]{64}$", odp("results")("key"))
        Dim json = U.Wywolaj("JK_JSON_Login", "_Baza", "Firma_Demo", "_User", "ADMIN", "_Pass", "admin")
        Assert.Matches("^[0-9a-f]{64}$", json("results")("key"))
        Dim zle = U.Zaloguj("Firma_Demo", "ADMIN", "zle")
        Assert.False(zle("success"))
        Assert.Contains("BŁĄD logowania do Optimy!", zle("results")("error"))
        Dim zleJson = U.Wywolaj("JK_JSON_Login", "_Baza", "Firma_Nieznana", "_User", "ADMIN", "_Pass", "admin")
        Assert.False(zleJson("success"))
    End Sub

    <Fact>
    Public Sub J02_wylogowany_klucz_wygasa()
        Dim klucz = U.Klucz()
        Assert.True(U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("success"))
        Assert.True(U.Wywolaj("JK_Logout", "_API_KEY", klucz)("success"))
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub Klucz_wygasa_po_czasie_a_uzycie_przedluza_go()
        ' Two logins in one second give the same key; only the live (not archived) row counts.
        Dim klucz = U.Klucz()
        Dim zaChwile As String = Format(Now.AddMinutes(1), "yyyy-MM-dd HH:mm:ss")
        U.SQL("KNF_Konfiguracja", "UPDATE JK_Session SET JK_Session_Time = '" & zaChwile & "' WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'")
        Assert.True(U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("success"))
        Dim czas As String = U.SQL("KNF_Konfiguracja", "SELECT JK_Session_Time FROM JK_Session WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'").Rows(0)(0)
        Assert.True(czas > Format(Now.AddMinutes(29), "yyyy-MM-dd HH:mm:ss"))
        U.SQL("KNF_Konfiguracja", "UPDATE JK_Session SET JK_Session_Time = '" & Format(Now.AddMinutes(-1), "yyyy-MM-dd HH:mm:ss") & "' WHERE JK_Session_Arch = 0 AND JK_Session_KEY = '" & klucz & "'")
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J05_lista_baz_kopii_i_wzorow()
        Dim klucz = U.Klucz()
        Dim bazy = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "BazyDanych", "_KEY", klucz)
        Assert.Contains("Firma_Demo", Wartosci(bazy))
        IO.File.Delete(IO.Path.Combine(Usluga.Dom, "Wzory", "Wzor_testowy.bac"))
        Assert.Equal("Brak Plików.", U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "WzoryBaz", "_KEY", klucz)("results")("error"))
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Wzory", "Wzor_testowy.bac"), "")
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Kopie", "Firma_Demo_2026_12_01.bac"), "")
        IO.File.WriteAllText(IO.Path.Combine(Usluga.Dom, "Kopie", "Inna_2026_12_01.bac"), "")
        Dim wzory = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "WzoryBaz", "_KEY", klucz)
        Assert.Equal({"Wzor_testowy.bac"}, Wartosci(wzory))
        Dim kopie = U.Wywolaj("JK_pobierz_liste_baz", "_Co_Oddac", "KopieBaz", "_KEY", klucz)
        Assert.Equal({"Firma_Demo_2026_12_01.bac"}, Wartosci(kopie))
    End Sub

    Private Shared Function Wartosci(odp As Object) As String()
        Return CType(odp("results")(0)("Lista_Baz")(0), Dictionary(Of String, Object)).Values.Select(Function(w) CStr(w)).ToArray()
    End Function

    <Fact>
    Public Sub J07_J08_zmieniona_pieczatka_wraca_przy_odczycie()
        Dim klucz = U.Klucz()
        Dim odp = U.Wywolaj("JK_edytuj_pieczatke_firmy", "_JSON", "{""1156"":""Nowa Nazwa Sp. z o.o.""}", "_KEY", klucz)
        Assert.True(odp("success"))
        Dim pieczatka = U.Wywolaj("JK_pobierz_pieczatke_firmy", "_KEY", klucz)
        Assert.True(pieczatka("success"))
        Assert.Contains(CType(pieczatka("results"), Object()), Function(p) p.ContainsKey("1156") AndAlso p("1156") = "Nowa Nazwa Sp. z o.o.")
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_edytuj_pieczatke_firmy", "_JSON", "{""1156"":""X""}", "_KEY", "zly")("results")("error"))
    End Sub

    <Fact>
    Public Sub J14_lista_kategorii_stronicowana_z_filtrem()
        Dim klucz = U.Klucz()
        For Each kod In {"KAT_A", "KAT_B", "KAT_C"}
            Assert.True(U.Wywolaj("JK_dodaj_kategorie", "_JSON", "{""Kat_KodSzczegol"":""" & kod & """,""Kat_Opis"":""Opis " & kod & """,""Kat_Typ"":""1""}", "_KEY", klucz)("success"))
        Next
        Dim strona = U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "Kat_KodSzczegol, Kat_Opis", "_Warunek", "Kat_KodSzczegol like 'KAT%'",
                               "_Sortowanie", "Kat_KodSzczegol DESC", "_Od", "1", "_Ile", "1", "_KEY", klucz)
        Assert.True(strona("success"))
        Assert.Equal(3, strona("totalcount"))
        Assert.Equal("KAT_B", strona("results")(0)("Kat_KodSzczegol"))
        Assert.Equal(1, strona("results").Length)
        Dim json = U.Wywolaj("JK_JSON_pobierz_liste_kategorii_pagination", "_Kolumny", "", "_Warunek", "Kat_Opis = 'opis kat_c'",
                             "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)
        Assert.Equal("KAT_C", json("results")(0)("Kat_KodSzczegol"))
        Dim zle = U.Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "x", "_Ile", "1", "_KEY", klucz)
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false", zle("results")("error"))
    End Sub
End Class
