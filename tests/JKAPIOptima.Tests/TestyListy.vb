Imports Xunit

' J06 and the queued jobs (J09-J11, J25, J28, J39, J40, J49, J59, J74, J75, J80), the lists J16-J18 and J79,
' and the predefined columns (P_...) a client can name in a list.
<Collection("Usluga")>
Public Class TestyListy
    Private ReadOnly U As Usluga

    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    ' A queued job answers {"JK_Cron_ID":n}; JK_Sprawdz_Cron shows that row waiting, and the row holds the job's
    ' action and its payload (the values, then the key, joined by "#"). Answers the id.
    Private Function WKolejce(klucz As String, odp As Object, dzialanie As String, dane As String) As Integer
        ' The answer is read late-bound by key. If the call failed, the test stops here before any
        ' id is taken from it.
        Assert.True(odp("success"))
        Dim id As Integer = odp("results")("JK_Cron_ID")
        ' The same klucz serves as both the job key and the session key. J06 shows that a
        ' different _Cron_KEY is rejected.
        Dim stan = U.Wywolaj("JK_Sprawdz_Cron", "_Cron_ID", id.ToString(), "_Cron_KEY", klucz, "_KEY", klucz)
        Assert.Equal(1, stan("totalcount"))
        ' The flag is compared as the text "False". J06 expects "True" for JK_Cron_Poprawnie once
        ' the row is marked done.
        Assert.Equal("False", stan("results")(0)("JK_Cron_Zakonczony"))
        ' The row is read straight from the configuration database to check what was stored.
        ' Because id is an Integer, the concatenation yields a plain numeric literal.
        Dim wiersz = U.SQL("KNF_Konfiguracja", "SELECT JK_Cron_Dzialanie, JK_Cron_JSON FROM JK_Cron WHERE JK_Cron_ID = " & id).Rows(0)
        Assert.Equal(dzialanie, wiersz(0))
        ' In J10, dane "Firma_Demo" with key k must be stored as "Firma_Demo#k". Several callers
        ' put the action name at the end of dane (J09:
        ' "Firma_Nowa#Wzor_testowy.bac#Dodanie_Firmy"), so for them the payload is values, action,
        ' then key.
        Assert.Equal(dane & "#" & klucz, wiersz(1))
        Return id
    End Function

    ''' <summary>
    ''' Asserts that the call failed and returns its error text, so each test can compare the exact
    ''' message.
    ''' </summary>
    Private Function Blad(odp As Object) As String
        Assert.False(odp("success"))
        Return odp("results")("error")
    End Function

    <Fact>
    Public Sub J06_stan_zadania_z_kolejki()
        Dim klucz = U.Klucz()
        Dim id = WKolejce(klucz, U.Wywolaj("JK_wykonaj_kopie_firmy", "_KEY", klucz), "BackUP_Firmy", "Firma_Demo")
        ' Marks the job finished by writing to JK_Cron directly. The next status call must then
        ' return these values.
        U.SQL("KNF_Konfiguracja", "UPDATE JK_Cron SET JK_Cron_Rezultat = 'Kopia gotowa', JK_Cron_Zakonczony = 1, JK_Cron_Poprawnie = 1 WHERE JK_Cron_ID = " & id)
        Dim stan = U.Wywolaj("JK_Sprawdz_Cron", "_Cron_ID", id.ToString(), "_Cron_KEY", klucz, "_KEY", klucz)
        Assert.Equal("Kopia gotowa", stan("results")(0)("JK_Cron_Rezultat"))
        Assert.Equal("True", stan("results")(0)("JK_Cron_Poprawnie"))
        ' The error repeats the filter with its quotes.
        Assert.EndsWith("JK_Session_KEY ='cudzy')", Blad(U.Wywolaj("JK_Sprawdz_Cron", "_Cron_ID", id.ToString(), "_Cron_KEY", "cudzy", "_KEY", klucz)))
        ' A non-numeric _Cron_ID is rejected, and the message carries the method name and the raw
        ' value.
        Assert.Equal("JK_Sprawdz_Cron - Liczba: x nie jest typu Integer", Blad(U.Wywolaj("JK_Sprawdz_Cron", "_Cron_ID", "x", "_Cron_KEY", klucz, "_KEY", klucz)))
        ' A wrong session key gives "Sesja wygasła." even when the id and the job key are valid.
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_Sprawdz_Cron", "_Cron_ID", id.ToString(), "_Cron_KEY", klucz, "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J09_dodanie_firmy_w_kolejce()
        Dim klucz = U.Klucz()
        ' Both names are stored as given, followed by the action name. The full payload is
        ' "Firma_Nowa#Wzor_testowy.bac#Dodanie_Firmy#" plus the key.
        WKolejce(klucz, U.Wywolaj("JK_dodaj_firme", "_NazaBazy", "Firma_Nowa", "_NazaBazyWzoru", "Wzor_testowy.bac", "_KEY", klucz),
                 "Dodanie_Firmy", "Firma_Nowa#Wzor_testowy.bac#Dodanie_Firmy")
        ' With a bad key the session error comes back, whatever the names.
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_dodaj_firme", "_NazaBazy", "X", "_NazaBazyWzoru", "Y", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J10_kopia_firmy_w_kolejce()
        Dim klucz = U.Klucz()
        ' Only the key is passed, yet the expected payload is "Firma_Demo", so the service
        ' supplies that value itself.
        WKolejce(klucz, U.Wywolaj("JK_wykonaj_kopie_firmy", "_KEY", klucz), "BackUP_Firmy", "Firma_Demo")
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_wykonaj_kopie_firmy", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J11_przywrocenie_kopii_w_kolejce()
        Dim klucz = U.Klucz()
        ' The payload here is the backup file name alone, with no action name after it, unlike
        ' J09.
        WKolejce(klucz, U.Wywolaj("JK_przywroc_kopie_firmy", "_NazaBazy", "Firma_Demo_2026_12_01.bac", "_KEY", klucz), "Restore_Firmy", "Firma_Demo_2026_12_01.bac")
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_przywroc_kopie_firmy", "_NazaBazy", "X", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J25_dokument_HA_w_kolejce()
        Dim klucz = U.Klucz()
        ' The JSON arguments are stored verbatim with their quotes. The doubled quotes are VB
        ' escapes, so the stored header is {"TrN_Rodzaj":"302000"}.
        WKolejce(klucz, U.Wywolaj("JK_dodaj_dokumentHA", "_JSON_Nag", "{""TrN_Rodzaj"":""302000""}", "_JSON_Elem", "[{""Ilosc"":""2""}]", "_KEY", klucz),
                 "Dodaj_dokumentHA", "{""TrN_Rodzaj"":""302000""}#[{""Ilosc"":""2""}]#Dodaj_dokumentHA")
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_dodaj_dokumentHA", "_JSON_Nag", "{}", "_JSON_Elem", "[]", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J28_ksiegowanie_dokumentu_do_VAT_w_kolejce()
        Dim klucz = U.Klucz()
        WKolejce(klucz, U.Wywolaj("JK_Ksieguj_dokument_do_VAT", "_TrN_TrNID", "15", "_Rejestr", "SPRZEDAŻ", "_KEY", klucz), "Ksieguj_dokument_do_VAT", "15#SPRZEDAŻ#Ksieguj_dokument_do_VAT")
        ' "FV15" fails the Integer check on the ID, and the message quotes the raw value after the
        ' method name.
        Assert.Equal("JK_Ksieguj_dokument_do_VAT - Liczba: FV15 nie jest typu Integer",
                     Blad(U.Wywolaj("JK_Ksieguj_dokument_do_VAT", "_TrN_TrNID", "FV15", "_Rejestr", "X", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J39_ksiegowanie_VAT_do_KH_w_kolejce()
        Dim klucz = U.Klucz()
        ' The stored action name keeps its JK_ prefix here, unlike Dodanie_Firmy, so dzialanie
        ' must match the stored text exactly. The four values follow in call order.
        WKolejce(klucz, U.Wywolaj("JK_ksieguj_VAT_do_KH", "_rejestr_Z_S", "1", "_DataKs", "2026-03-31", "_VaN_VaNId", "21", "_SKN_SKNID", "4", "_KEY", klucz),
                 "JK_ksieguj_VAT_do_KH", "1#2026-03-31#21#4#JK_ksieguj_VAT_do_KH")
        ' An impossible month and day fail the date check. Unlike the Integer message, this one
        ' has no method-name prefix.
        Assert.Equal("_DataKs nie jest typu DATETIME",
                     Blad(U.Wywolaj("JK_ksieguj_VAT_do_KH", "_rejestr_Z_S", "1", "_DataKs", "2026-13-45", "_VaN_VaNId", "21", "_SKN_SKNID", "4", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J40_ksiegowanie_VAT_do_KPiR_w_kolejce()
        Dim klucz = U.Klucz()
        ' Only _VaN_VaNID is sent, yet the payload starts with "2#", a value the service puts
        ' before the ID.
        WKolejce(klucz, U.Wywolaj("JK_ksieguj_VAT_do_KPiR", "_VaN_VaNID", "22", "_KEY", klucz), "JK_ksieguj_VAT_do_KPiR", "2#22#JK_ksieguj_VAT_do_KPiR")
        ' An empty ID appears as "empty" in the message, not as a blank.
        Assert.Equal("JK_ksieguj_VAT_do_KPiR - Liczba: empty nie jest typu Integer", Blad(U.Wywolaj("JK_ksieguj_VAT_do_KPiR", "_VaN_VaNID", "", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J49_generowanie_deklaracji_w_kolejce()
        Dim klucz = U.Klucz()
        ' Two jobs are queued under one klucz. Each WKolejce call checks its own id, so both rows
        ' must exist separately.
        WKolejce(klucz, U.Wywolaj("JK_generuj_deklaracje", "_DkN_TypDeklar", "1", "_DkN_Wersja", "21", "_DkN_RokMiesiac", "202603", "_KEY", klucz),
                 "JK_generuj_deklaracje", "1#21#202603#JK_generuj_deklaracje")
        WKolejce(klucz, U.Wywolaj("JK_generuj_deklaracje_per_pracownik", "_DkN_TypDeklar", "5", "_DkN_Wersja", "29", "_DkN_RokMiesiac", "202512", "_DkN_PraID", "8", "_KEY", klucz),
                 "JK_generuj_deklaracje_per_pracownik", "5#29#202512#8#JK_generuj_deklaracje_per_pracownik")
        ' The employee ID must be an Integer even when the other three values are valid.
        Assert.Equal("JK_generuj_deklaracje_per_pracownik - Liczba: Nowak nie jest typu Integer",
                     Blad(U.Wywolaj("JK_generuj_deklaracje_per_pracownik", "_DkN_TypDeklar", "5", "_DkN_Wersja", "29", "_DkN_RokMiesiac", "202512", "_DkN_PraID", "Nowak", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J59_ksiegowanie_listy_plac_w_kolejce()
        Dim klucz = U.Klucz()
        ' As in J40, the payload begins with a value ("10#") that the call did not send.
        WKolejce(klucz, U.Wywolaj("JK_ksieguj_liste_plac_do_KPiR", "_LPL_LplId", "57", "_KEY", klucz), "JK_ksieguj_liste_plac_do_KPiR", "10#57#JK_ksieguj_liste_plac_do_KPiR")
        Assert.Equal("JK_ksieguj_liste_plac_do_KPiR - Liczba: L57 nie jest typu Integer", Blad(U.Wywolaj("JK_ksieguj_liste_plac_do_KPiR", "_LPL_LplId", "L57", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J74_amortyzacja_srodka_trwalego_w_kolejce()
        Dim klucz = U.Klucz()
        ' All six values appear in call order, then the action name.
        WKolejce(klucz, U.Wywolaj("JK_generuj_AM_srodek_trwaly", "_SrT_SrTID", "3", "_poczOORok", "2026", "_poczOOMiesiac", "1", "_dlugoscOO", "12", "_rokAM", "2026", "_miesiacAM", "4", "_KEY", klucz),
                 "Generuj_AM_srodek_trwaly", "3#2026#1#12#2026#4#Generuj_AM_srodek_trwaly")
        ' A month written as a word fails the Integer check.
        Assert.Equal("JK_generuj_AM_srodek_trwaly - Liczba: kwiecień nie jest typu Integer",
                     Blad(U.Wywolaj("JK_generuj_AM_srodek_trwaly", "_SrT_SrTID", "3", "_poczOORok", "2026", "_poczOOMiesiac", "1", "_dlugoscOO", "12", "_rokAM", "2026", "_miesiacAM", "kwiecień", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J75_ksiegowanie_amortyzacji_w_kolejce()
        Dim klucz = U.Klucz()
        WKolejce(klucz, U.Wywolaj("JK_Ksieguj_AM_srodek_trwaly_do_KPiR", "_SrH_SrHID", "31", "_KEY", klucz), "Ksieguj_AM_srodek_trwaly_do_KPiR", "31#Ksieguj_AM_srodek_trwaly_do_KPiR")
        Assert.Equal("JK_Ksieguj_AM_srodek_trwaly_do_KPiR - Liczba: x nie jest typu Integer", Blad(U.Wywolaj("JK_Ksieguj_AM_srodek_trwaly_do_KPiR", "_SrH_SrHID", "x", "_KEY", klucz)))
        ' An expired key wins over the ID check.
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_Ksieguj_AM_srodek_trwaly_do_KPiR", "_SrH_SrHID", "x", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J80_wydruk_w_kolejce()
        Dim klucz = U.Klucz()
        ' The filter text and the single quotes in the name are stored unchanged. Unlike the other
        ' jobs, the action name "Wydruk" does not appear in the payload.
        WKolejce(klucz, U.Wywolaj("JK_Wydruk_Generuj", "_Wydruk_Filtr", "TrN_TrNID = 15", "_Wydruk_TYP", "0", "_Wydruk_ID", "7", "_Wydruk_Nazwa", "Faktura 'VAT'", "_KEY", klucz),
                 "Wydruk", "TrN_TrNID = 15#0#7#Faktura 'VAT'")
        ' The message names "PDF", so the type value is reported as the failure even though the
        ' filter is empty.
        Assert.Equal("JK_Wydruk_Generuj - Liczba: PDF nie jest typu Integer",
                     Blad(U.Wywolaj("JK_Wydruk_Generuj", "_Wydruk_Filtr", "", "_Wydruk_TYP", "PDF", "_Wydruk_ID", "7", "_Wydruk_Nazwa", "X", "_KEY", klucz)))
    End Sub

    ' A list page: _Kolumny, _Warunek, _Sortowanie, _Od, _Ile.
    Private Function Lista(metoda As String, klucz As String, kolumny As String, warunek As String, sortowanie As String, od As String, ile As String) As Object
        ' All paging values go as strings in a fixed order, followed by the key. The tests show
        ' that _Od is a zero-based offset and that _Od "0" with _Ile "0" returns every matching
        ' row.
        Return U.Wywolaj(metoda, "_Kolumny", kolumny, "_Warunek", warunek, "_Sortowanie", sortowanie, "_Od", od, "_Ile", ile, "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J16_stawki_VAT_z_katalogu_konfiguracji()
        ' Two rows are added under number 301 and one under 302. The expected total of 2 shows
        ' that the 302 row is left out, even though the warunek also names it.
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.Konfig (Kon_Numer, Kon_Wartosc, Kon_Opis) VALUES (301, '7.25', 'Stawka testowa A'), (301, '12.50', 'Stawka testowa B'), (302, '99.00', 'Stawka testowa C')")
        Dim klucz = U.Klucz()
        ' Sorted by Kon_Opis DESC, the rows are B (12.50) then A (7.25). _Od 1 skips B and _Ile 1
        ' keeps A, while totalcount still counts both.
        Dim strona = Lista("JK_pobierz_liste_stawek_VAT_pagination", klucz, "Kon_Wartosc, Kon_Opis", "Kon_Opis = 'Stawka testowa C' or Kon_Opis like 'Stawka testowa%'", "Kon_Opis DESC", "1", "1")
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal({"7.25"}, CType(strona("results"), Object()).Select(Function(w) CStr(w("Kon_Wartosc"))).ToArray())
        ' The message echoes both raw paging values, so _Od "pierwsza" fails even though _Ile is
        ' numeric.
        Assert.Equal("IsNumeric(_Od:=pierwsza)=false or IsNumeric(_Ile:=1)=false", Blad(Lista("JK_pobierz_liste_stawek_VAT_pagination", klucz, "", "", "", "pierwsza", "1")))
    End Sub

    <Fact>
    Public Sub J17_urzedy_skarbowe()
        ' These rows go into the company database, not the configuration one.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.Urzedy (Urz_Akronim, Urz_Nazwa1, Urz_Miasto) VALUES ('US_T1', 'Urząd Skarbowy Testowy 1', 'Kraków'), ('US_T2', 'Urząd Skarbowy Testowy 2', 'Kraków'), ('US_T3', 'Urząd Skarbowy Testowy 3', 'Gdańsk')")
        Dim klucz = U.Klucz()
        ' The filter keeps US_T1 and US_T2, both in Kraków. Sorted by akronim, offset 1 with page
        ' size 5 returns only US_T2.
        Dim strona = Lista("JK_pobierz_liste_urzedow_pagination", klucz, "Urz_Akronim", "Urz_Akronim like 'US_T%' and Urz_Miasto = 'Kraków'", "Urz_Akronim", "1", "5")
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal({"US_T2"}, CType(strona("results"), Object()).Select(Function(w) CStr(w("Urz_Akronim"))).ToArray())
        ' No match makes the call fail instead of returning an empty page. The message shows "*"
        ' for the empty column list.
        Assert.Equal("Brak rekordów (kolumny: * oraz warunek: Urz_UrzId < 0)", Blad(Lista("JK_pobierz_liste_urzedow_pagination", klucz, "", "Urz_UrzId < 0", "", "0", "0")))
    End Sub

    <Fact>
    Public Sub J18_banki()
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.BnkNazwy (BNa_Numer, BNa_Akronim, BNa_Nazwa1) VALUES ('10201111', 'BANK_T1', 'Bank Testowy Pierwszy'), ('10202222', 'BANK_T2', 'Bank Testowy Drugi')")
        Dim klucz = U.Klucz()
        ' With 0/0 the whole filtered set comes back. Sorted by BNa_Numer DESC, BANK_T2 (10202222)
        ' is first and BANK_T1 (10201111) second.
        Dim wynik = Lista("JK_pobierz_liste_bankow_pagination", klucz, "BNa_Akronim, BNa_Numer", "BNa_Akronim like 'BANK_T%'", "BNa_Numer DESC", "0", "0")
        Assert.Equal(2, wynik("totalcount"))
        Assert.Equal("BANK_T2", wynik("results")(0)("BNa_Akronim"))
        Assert.Equal("10201111", wynik("results")(1)("BNa_Numer"))
        Assert.Equal("Sesja wygasła.", Blad(Lista("JK_pobierz_liste_bankow_pagination", "zly", "", "", "", "0", "0")))
    End Sub

    <Fact>
    Public Sub J79_spis_wydrukow()
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.WdrZestawy (WdZ_Nazwa, WdZ_Standardowy) VALUES ('Zestaw testowy', 1), ('Zestaw własny', 0)")
        ' Ordered by name, so zs(0) is "Zestaw testowy" and zs(1) is "Zestaw własny".
        Dim zs = U.SQL("KNF_Konfiguracja", "SELECT WdZ_ID FROM CDN.WdrZestawy WHERE WdZ_Nazwa like 'Zestaw %' ORDER BY WdZ_Nazwa").Rows
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.Wydruki (Wdr_Nazwa, Wdr_Standardowy, Wdr_Rodzaj) VALUES ('Wydruk testowy A', 1, 1), ('Wydruk testowy B', 1, 1), ('Wydruk testowy własny', 0, 1), ('Wydruk testowy inny', 1, 2)")
        ' wd is in Wdr_ID order, which the test treats as insertion order: A, B, własny, inny.
        Dim wd = U.SQL("KNF_Konfiguracja", "SELECT Wdr_ID, Wdr_Standardowy FROM CDN.Wydruki WHERE Wdr_Nazwa like 'Wydruk testowy%' ORDER BY Wdr_ID").Rows
        ' Each printout is linked to the first set except index 2, the own printout, which goes to
        ' the second set. The link's Standardowy flag is copied from the printout.
        For i As Integer = 0 To 3
            U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.WdrPodlaczeniaWydrukow (WdPW_WdrID, WdPW_Standardowy, WdPW_WdZID) VALUES (" & wd(i)(0) & ", " & wd(i)(1) & ", " & zs(If(i = 2, 1, 0))(0) & ")")
        Next
        ' Both sets get the same process and context values, with Lp 1 and 2.
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.WdrPodlaczeniaZestawow (WdPZ_WdZID, WdPZ_ProcID, WdPZ_KontID, WdPZ_Lp) VALUES (" & zs(0)(0) & ", 900, 1, 1), (" & zs(1)(0) & ", 900, 1, 2)")
        Dim klucz = U.Klucz()
        ' The second condition adds nothing to the first. The total of 3 shows that the Wdr_Rodzaj
        ' 2 printout is excluded even though its name matches.
        Dim spis = U.Wywolaj("JK_Wydruk_Spis", "_Warunek", "Wdr_Nazwa like 'Wydruk testowy%' or Wdr_Nazwa = 'Wydruk testowy inny'", "_Od", "0", "_Ile", "0", "_KEY", klucz)
        Assert.Equal(3, spis("totalcount"))
        ' _Wydruk_TYP is 0 for the two standard printouts and 1 for the own one, the reverse of
        ' their Wdr_Standardowy values.
        Assert.Equal({"Wydruk testowy A|0", "Wydruk testowy B|0", "Wydruk testowy własny|1"},
                     CType(spis("results"), Object()).Select(Function(w) w("Nazwa_Wydruku") & "|" & w("_Wydruk_TYP")).ToArray())
        ' The own printout's _Wydruk_ID equals its Wdr_ID, compared as a string.
        Assert.Equal(CStr(wd(2)(0)), spis("results")(2)("_Wydruk_ID"))
        ' Offset 2 with page size 1 selects the third row, the own printout, so its set name is
        ' the second set's.
        Dim strona = U.Wywolaj("JK_Wydruk_Spis", "_Warunek", "Wdr_Nazwa like 'Wydruk testowy%'", "_Od", "2", "_Ile", "1", "_KEY", klucz)
        Assert.Equal("Zestaw własny", strona("results")(0)("Nazwa_Zestawu"))
        ' Here only _Ile is non-numeric; the message still lists both values.
        Assert.Equal("IsNumeric(_Od:=0)=false or IsNumeric(_Ile:=dużo)=false", Blad(U.Wywolaj("JK_Wydruk_Spis", "_Warunek", "", "_Od", "0", "_Ile", "dużo", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub Kolumny_predefiniowane_adres_kontrahenta_i_stawka_VAT()
        Dim klucz = U.Klucz()
        ' The two contractors share an address and differ only in flat number: "3" for ADR_1,
        ' empty for ADR_2.
        For Each knt In {"""Knt_Kod"":""ADR_1"",""Knt_NrLokalu"":""3""", """Knt_Kod"":""ADR_2"",""Knt_NrLokalu"":"""""}
            Assert.True(U.Wywolaj("JK_dodaj_kontrahenta", "_JSON", "{" & knt & ",""Knt_Nazwa1"":""Adresowy"",""Knt_Ulica"":""Adresowa Testowa"",""Knt_NrDomu"":""5"",""Knt_KodPocztowy"":""00-950"",""Knt_Miasto"":""Warszawa""}", "_KEY", klucz)("success"))
        Next
        ' P_ADRES_KNT is accepted both in the column list and in the warunek. The like pattern
        ' matches both composed addresses.
        Dim wynik = Lista("JK_pobierz_liste_kontrahentow_pagination", klucz, "Knt_Kod, P_ADRES_KNT", "P_ADRES_KNT like 'Adresowa Testowa 5%Warszawa'", "Knt_Kod", "0", "0")
        ' The address is street, house number, then "/" and the flat only when the flat is
        ' non-empty, then postcode and city. So ADR_2 has no "/".
        Assert.Equal({"ADR_1:Adresowa Testowa 5/3 00-950 Warszawa", "ADR_2:Adresowa Testowa 5 00-950 Warszawa"},
                     CType(wynik("results"), Object()).Select(Function(w) w("Knt_Kod") & ":" & w("P_ADRES_KNT")).ToArray())
        ' The rate has three decimals and trailing text.
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.Konfig (Kon_Numer, Kon_Wartosc, Kon_Opis) VALUES (301, '22.125 proc.', 'Stawka obcięta')")
        Dim stawki = Lista("JK_pobierz_liste_stawek_VAT_pagination", klucz, "P_STAWKA_VAT", "P_STAWKA_VAT = '22.12'", "", "0", "0")
        ' '22.125 proc.' becomes "22.12": the suffix is dropped and the value is cut to two
        ' decimals rather than rounded to 22.13. The filter matches that same form.
        Assert.Equal("22.12", stawki("results")(0)("P_STAWKA_VAT"))
    End Sub
End Class
