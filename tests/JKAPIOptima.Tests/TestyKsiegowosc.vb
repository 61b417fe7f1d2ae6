Imports Xunit

' J36-J38, J41-J48, J50-J53: the VAT register, additional records, KPiR, the general ledger and declarations.
<Collection("Usluga")>
Public Class TestyKsiegowosc
    ''' <summary>
    ''' The fixture that xUnit supplies through the "Usluga" collection; all service calls and
    ''' direct SQL go through it.
    ''' </summary>
    Private ReadOnly U As Usluga
    ''' <summary>
    ''' The database every direct SQL statement in this class runs against.
    ''' </summary>
    Private Const Baza As String = "CDN_Firma_Demo"
    ' How an error answer starts.
    Private Const Blad As String = "{""success"":false,""results"":{""error"":"

    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    ' Test data the service has no job to write; answers the new row's ID.
    Private Function Wstaw(sql As String) As Integer
        ' The ID comes from SELECT @@IDENTITY in the same batch; after a multi-row INSERT it is
        ' the last row's ID.
        Return CInt(U.SQL(Baza, sql & "; SELECT @@IDENTITY").Rows(0)(0))
    End Function

    ''' <summary>
    ''' "_Od" 0 and "_Ile" 0 by default return every matching row, so callers can read totalcount
    ''' for the whole filter.
    ''' </summary>
    Private Function Lista(metoda As String, klucz As String, kolumny As String, warunek As String, Optional sort As String = "", Optional od As String = "0", Optional ile As String = "0") As Object
        Return U.Wywolaj(metoda, "_Kolumny", kolumny, "_Warunek", warunek, "_Sortowanie", sort, "_Od", od, "_Ile", ile, "_KEY", klucz)
    End Function

    Private Shared Sub Udane(odp As Object)
        ' The whole answer is serialized into the failure message, so the service's error text
        ' shows when success is false.
        Assert.True(odp("success"), New Web.Script.Serialization.JavaScriptSerializer().Serialize(odp))
    End Sub

    Private Function Kategoria() As Integer
        ' Every call inserts a new category row; DodajVAT calls it once per entry.
        Return Wstaw("INSERT INTO CDN.Kategorie (Kat_Typ, Kat_KodSzczegol, Kat_Opis) VALUES (2, 'KSIEG', 'Księgowość')")
    End Function

    ' A VAT register entry with one line through J37; answers VaN_VaNID.
    Private Function DodajVAT(klucz As String, rejestr As String, dokument As String, netto As String) As Integer
        ' Empty "_JSON_KwotyDod" and "_JSON_Platnosci" give an entry with no extra amounts and no
        ' payments; VaT_VAT is "23.00" whatever netto is.
        Dim odp = U.Wywolaj("JK_dodaj_zapis_VAT", "_JSON_Nag", "{""VaN_Typ"":""1"",""VaN_Rejestr"":""" & rejestr & """,""VaN_Dokument"":""" & dokument & """,""VaN_DataWys"":""2026-03-05""}",
                            "_JSON_Elem", "{""VaT_KatID"":""" & Kategoria() & """,""VaT_Stawka"":""23"",""VaT_Netto"":""" & netto & """,""VaT_VAT"":""23.00""}",
                            "_JSON_KwotyDod", "", "_JSON_Platnosci", "", "_KEY", klucz)
        Udane(odp)
        ' results("VaN_VaNID") is converted to Integer when returned.
        Return odp("results")("VaN_VaNID")
    End Function

    <Fact>
    Public Sub J36_lista_rejestru_VAT_i_pozycje()
        Dim klucz = U.Klucz()
        Dim id1 = DodajVAT(klucz, "R36", "FV/36/1", "100.50")
        Dim id2 = DodajVAT(klucz, "R36", "FV/36/2", "200")
        ' Descending FV/36/2, FV/36/1, skip one, take one: the page holds id1, and totalcount is
        ' 2.
        Dim strona = Lista("JK_pobierz_liste_rejestr_VAT_pagination", klucz, "VaN_VaNID, VaN_Dokument", "VaN_Rejestr = 'R36'", "VaN_Dokument DESC", "1", "1")
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal(CStr(id1), strona("results")(0)("VaN_VaNID"))
        Assert.Equal(1, strona("results").Length)
        Dim json = Lista("JK_JSON_pobierz_liste_rejestr_VAT_pagination", klucz, "VaN_Dokument", "VaN_Dokument = 'FV/36/2'")
        Assert.Equal("FV/36/2", json("results")(0)("VaN_Dokument"))
        Dim wszystkie = U.Wywolaj("JK_pobierz_liste_rejestr_VAT", "_Kolumny", "VaN_Dokument", "_Warunek", "VaN_Rejestr = 'R36'", "_Sortowanie", "VaN_Dokument", "_KEY", klucz)
        Assert.Equal({"FV/36/1", "FV/36/2"}, CType(wszystkie("results"), Object()).Select(Function(r) CStr(r("VaN_Dokument"))).ToArray())
        Dim jsonW = U.Wywolaj("JK_JSON_pobierz_liste_rejestr_VAT", "_Kolumny", "", "_Warunek", "VaN_VaNID = " & id2, "_Sortowanie", "", "_KEY", klucz)
        Assert.Equal("FV/36/2", jsonW("results")(0)("VaN_Dokument"))
        ' Lines come nested: results(0) holds the array "Pozycje_Dokumentu_VAT", one element per
        ' line.
        Dim poz = U.Wywolaj("JK_pobierz_elementy_dokumentu_rejestr_VAT", "_Kolumny", "VaT_Netto, VaT_Stawka", "_VaT_VaNID", CStr(id1), "_KEY", klucz)
        Assert.Equal("100,50", poz("results")(0)("Pozycje_Dokumentu_VAT")(0)("VaT_Netto"))
        Dim pozJson = U.Wywolaj("JK_JSON_pobierz_elementy_dokumentu_rejestr_VAT", "_Kolumny", "VaT_Netto", "_VaT_VaNID", CStr(id2), "_KEY", klucz)
        Assert.Equal("200,00", pozJson("results")(0)("Pozycje_Dokumentu_VAT")(0)("VaT_Netto"))
        ' A cash-method row written straight for id1, which the "metoda_kasowa" method reads
        ' through "_Va7_VaNID".
        U.SQL(Baza, "INSERT INTO CDN.VatTab7 (Va7_VaNID, Va7_DeklRokMies, Va7_Stawka, Va7_Netto, Va7_VAT) VALUES (" & id1 & ", 202603, 23, 50.25, 11.56)")
        Dim kasa = U.Wywolaj("JK_pobierz_elementy_dokumentu_rejestr_VAT_metoda_kasowa", "_Kolumny", "Va7_Netto", "_Va7_VaNID", CStr(id1), "_KEY", klucz)
        Assert.Equal("50,25", kasa("results")(0)("Pozycje_Dokumentu_VAT_metoda_kasowa")(0)("Va7_Netto"))
        ' "_Od" "x" is not a number, so the list fails.
        Assert.False(Lista("JK_pobierz_liste_rejestr_VAT_pagination", klucz, "", "", "", "x", "1")("success"))
        ' A non-numeric entry ID fails the lines query.
        Assert.False(U.Wywolaj("JK_pobierz_elementy_dokumentu_rejestr_VAT", "_Kolumny", "", "_VaT_VaNID", "abc", "_KEY", klucz)("success"))
    End Sub

    <Fact>
    Public Sub J37_zapis_VAT_z_pozycjami_kwotami_i_platnosciami()
        Dim klucz = U.Klucz()
        Dim kat = Kategoria()
        Dim fpl = Wstaw("INSERT INTO CDN.FormyPlatnosci (FPl_Nazwa, FPl_Typ) VALUES ('przelew37', 2)")
        Dim knt = Wstaw("INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nazwa1, Knt_Miasto) VALUES ('K37', 'Dostawca 37', 'Gdańsk')")
        Dim nag = "{""VaN_Typ"":""1"",""VaN_Rejestr"":""zakup"",""VaN_Dokument"":""fv/37"",""VaN_DataWys"":""2026-03-10"",""VaN_PodmiotTyp"":""1"",""VaN_PodID"":""" & knt & """}"
        ' The amounts agree: 1234.56 × 23% = 283.9488, rounded 283.95, and 1234.56 + 283.95 =
        ' 1518.51, the payment amount; the extra amount 150.25 stands apart.
        Dim odp = U.Wywolaj("JK_dodaj_zapis_VAT", "_JSON_Nag", nag,
                            "_JSON_Elem", "{""VaT_KatID"":""" & kat & """,""VaT_Stawka"":""23"",""VaT_Netto"":""1234.56"",""VaT_VAT"":""283.95""}",
                            "_JSON_KwotyDod", "{""Kdd_Kwota"":""150.25"",""Kdd_KontoWn"":""402"",""Kdd_KontoMa"":""202""}",
                            "_JSON_Platnosci", "{""BZd_Termin"":""2026-04-10"",""BZd_Kwota"":""1518.51"",""BZd_FplID"":""" & fpl & """}", "_KEY", klucz)
        Udane(odp)
        Dim id As Integer = odp("results")("VaN_VaNID")
        Dim wiersz = Lista("JK_pobierz_liste_rejestr_VAT_pagination", klucz, "VaN_Rejestr, VaN_Dokument, VaN_KntNazwa1, VaN_KntMiasto", "VaN_VaNID = " & id)("results")(0)
        Assert.Equal("ZAKUP", wiersz("VaN_Rejestr"))
        Assert.Equal("FV/37", wiersz("VaN_Dokument"))
        Assert.Equal("Gdańsk", wiersz("VaN_KntMiasto"))
        Dim poz = U.Wywolaj("JK_pobierz_elementy_dokumentu_rejestr_VAT", "_Kolumny", "VaT_Netto, VaT_VAT, VaT_KatID", "_VaT_VaNID", CStr(id), "_KEY", klucz)("results")(0)("Pozycje_Dokumentu_VAT")(0)
        Assert.Equal("1234,56", poz("VaT_Netto"))
        Assert.Equal(CStr(kat), poz("VaT_KatID"))
        ' Extra amounts are read straight from CDN.KwotyDodatkowe by the entry ID.
        Dim kwota = U.SQL(Baza, "SELECT Kdd_Kwota, Kdd_KontoWn, Kdd_KontoMa FROM CDN.KwotyDodatkowe WHERE Kdd_VaNID = " & id).Rows(0)
        Assert.Equal(150.25D, CDec(kwota("Kdd_Kwota")))
        Assert.Equal("202", kwota("Kdd_KontoMa"))
        ' Payments are matched by BZd_DokumentID; exactly one row must exist for the single
        ' payment sent.
        Dim plat = U.SQL(Baza, "SELECT BZd_Kwota, BZd_FplID, BZd_PodmiotID FROM CDN.BnkZdarzenia WHERE BZd_DokumentID = " & id).Rows
        Assert.Equal(1, plat.Count)
        Assert.Equal(1518.51D, CDec(plat(0)("BZd_Kwota")))
        Assert.Equal(fpl, CInt(plat(0)("BZd_FplID")))
        ' The JSON variant takes a header with no type or date and a line with no rate.
        Dim json = U.Wywolaj("JK_JSON_dodaj_zapis_VAT", "_JSON_Nag", "{""VaN_Rejestr"":""zakup"",""VaN_Dokument"":""fv/37/json""}",
                             "_JSON_Elem", "{""VaT_KatID"":""" & kat & """,""VaT_Netto"":""10.10""}", "_JSON_KwotyDod", "", "_JSON_Platnosci", "", "_KEY", klucz)
        Assert.True(json("success"))
        ' The new ID is joined into the filter; totalcount 1 shows the entry exists.
        Assert.Equal(1, Lista("JK_pobierz_liste_rejestr_VAT_pagination", klucz, "", "VaN_VaNID = " & json("results")("VaN_VaNID"))("totalcount"))
        ' A line amount that is not a number ends in an error, and the ERP is free for the next job.
        Dim zle = U.Tekst("JK_dodaj_zapis_VAT", "_JSON_Nag", "{""VaN_Dokument"":""fv/zle""}", "_JSON_Elem", "{""VaT_KatID"":""" & kat & """,""VaT_Netto"":""dużo""}",
                            "_JSON_KwotyDod", "", "_JSON_Platnosci", "", "_KEY", klucz)
        ' An error answer starts with Blad; only the prefix is checked, since the message text may
        ' vary.
        Assert.StartsWith(Blad, zle)
        ' The filter uses upper-case 'FV/ZLE' because numbers are stored upper-cased; finding no
        ' rows shows the failed call left no header behind.
        Assert.Contains("Brak rekordów", U.Tekst("JK_pobierz_liste_rejestr_VAT_pagination", "_Kolumny", "", "_Warunek", "VaN_Dokument = 'FV/ZLE'",
                                                 "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz))
    End Sub

    <Fact>
    Public Sub J38_usuniety_zapis_VAT_znika_z_listy()
        Dim klucz = U.Klucz()
        Dim id = DodajVAT(klucz, "R38", "FV/38", "5")
        Assert.True(U.Wywolaj("JK_usun_zapis_VAT", "_VaN_VaNID", CStr(id), "_KEY", klucz)("success"))
        Assert.Equal(0, Lista("JK_pobierz_liste_rejestr_VAT_pagination", klucz, "", "VaN_VaNID = " & id)("totalcount"))
        ' The lines in CDN.VatTab go with the header.
        Assert.Equal(0, U.SQL(Baza, "SELECT * FROM CDN.VatTab WHERE VaT_VaNID = " & id).Rows.Count)
        ' "jeden" is not a number, so the delete fails.
        Assert.False(U.Wywolaj("JK_usun_zapis_VAT", "_VaN_VaNID", "jeden", "_KEY", klucz)("success"))
    End Sub

    <Fact>
    Public Sub J41_zapis_ewidencji_dodatkowej_dodany_i_usuniety()
        Dim klucz = U.Klucz()
        Dim odp = U.Wywolaj("JK_dodaj_zapis_ED", "_JSON_Nag", "{""EDN_Typ"":""1"",""EDN_Rejestr"":""ed"",""EDN_NumerObcy"":""ed/41"",""EDN_DataWys"":""2026-03-12"",""EDN_KwotaRazem"":""99,99""}",
                            "_JSON_KwotyDod", "{""Kdd_Kwota"":""99.99"",""Kdd_KontoWn"":""401"",""Kdd_KontoMa"":""201""}", "_KEY", klucz)
        Udane(odp)
        Dim id As Integer = odp("results")("EDN_EDNID")
        Dim nag = U.SQL(Baza, "SELECT EDN_Rejestr, EDN_NumerObcy, EDN_KwotaRazem FROM CDN.EwidDodNag WHERE EDN_EDNID = " & id).Rows(0)
        ' "ed/41" is stored upper-cased.
        Assert.Equal("ED/41", nag("EDN_NumerObcy"))
        Assert.Equal(99.99D, CDec(nag("EDN_KwotaRazem")))
        Dim kwota = U.SQL(Baza, "SELECT Kdd_Kwota, Kdd_KontoMa FROM CDN.KwotyDodatkowe WHERE Kdd_EDNID = " & id).Rows(0)
        Assert.Equal(99.99D, CDec(kwota("Kdd_Kwota")))
        Assert.Equal("201", kwota("Kdd_KontoMa"))
        ' The ID parameter here is spelled "_EdN_EdNID", in mixed case.
        Assert.True(U.Wywolaj("JK_usun_zapis_ED", "_EdN_EdNID", CStr(id), "_KEY", klucz)("success"))
        Assert.Equal(0, U.SQL(Baza, "SELECT * FROM CDN.EwidDodNag WHERE EDN_EDNID = " & id).Rows.Count)
        ' The extra amounts are removed together with the header.
        Assert.Equal(0, U.SQL(Baza, "SELECT * FROM CDN.KwotyDodatkowe WHERE Kdd_EDNID = " & id).Rows.Count)
        ' An empty ID makes the delete fail.
        Assert.False(U.Wywolaj("JK_usun_zapis_ED", "_EdN_EdNID", "", "_KEY", klucz)("success"))
    End Sub

    Private Function DodajKPiR(klucz As String, dokument As String, sprzedaz As String) As Object
        ' Every entry is in 202603 with the same counterparty; sprzedaz is passed as given, so
        ' callers may use a dot or a comma.
        Return U.Wywolaj("JK_dodaj_zapis_KPiR", "_JSON", "{""KPR_RokMies"":""202603"",""KPR_DataOpe"":""2026-03-15"",""KPR_Dokument"":""" & dokument &
                         """,""KPR_KntNazwa1"":""Odbiorca"",""KPR_KntKraj"":""Polska"",""KPR_KntAdres2"":""II piętro"",""KPR_Sprzedaz"":""" & sprzedaz & """}", "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J42_lista_zapisow_KPiR()
        Dim klucz = U.Klucz()
        For Each dok In {"KP/42/1", "KP/42/2", "KP/42/3"}
            Udane(DodajKPiR(klucz, dok, "10"))
        Next
        ' Descending KP/42/3, KP/42/2, KP/42/1, skip one, take one: KP/42/2.
        Dim strona = Lista("JK_pobierz_zapisy_KPiR_pagination", klucz, "KPR_Dokument", "KPR_Dokument like 'KP/42%'", "KPR_Dokument DESC", "1", "1")
        Assert.Equal(3, strona("totalcount"))
        Assert.Equal("KP/42/2", strona("results")(0)("KPR_Dokument"))
        Assert.Equal(1, strona("results").Length)
        Dim wszystkie = U.Wywolaj("JK_pobierz_zapisy_KPiR", "_Kolumny", "KPR_Dokument", "_Warunek", "KPR_Dokument = 'KP/42/2'", "_Sortowanie", "", "_KEY", klucz)
        Assert.Equal("KP/42/2", wszystkie("results")(0)("KPR_Dokument"))
        ' "_Ile" "dwa" is not a number, so the list fails.
        Assert.False(Lista("JK_pobierz_zapisy_KPiR_pagination", klucz, "", "", "", "0", "dwa")("success"))
    End Sub

    <Fact>
    Public Sub J43_zapis_KPiR_dodany_i_usuniety()
        Dim klucz = U.Klucz()
        Dim odp = DodajKPiR(klucz, "KP/43", "1234,56")
        Udane(odp)
        Dim id As Integer = odp("results")("KPR_KPRID")
        Dim wiersz = Lista("JK_pobierz_zapisy_KPiR_pagination", klucz, "KPR_Dokument, KPR_Sprzedaz, KPR_KntKraj, KPR_KntAdres2", "KPR_KPRID = " & id)("results")(0)
        ' Sales sent as "1234,56" read back unchanged; the country and the second address line are
        ' stored as sent.
        Assert.Equal({"1234,56", "Polska", "II piętro"}, {wiersz("KPR_Sprzedaz"), wiersz("KPR_KntKraj"), wiersz("KPR_KntAdres2")})
        Assert.True(U.Wywolaj("JK_usun_zapis_KPiR", "_KPR_KPRID", CStr(id), "_KEY", klucz)("success"))
        Assert.Equal(0, Lista("JK_pobierz_zapisy_KPiR_pagination", klucz, "", "KPR_KPRID = " & id)("totalcount"))
        ' "1x" is not an integer, so the delete fails.
        Assert.False(U.Wywolaj("JK_usun_zapis_KPiR", "_KPR_KPRID", "1x", "_KEY", klucz)("success"))
    End Sub

    ' An open period 2026 with its synthetic accounts 201 and 402; answers OOb_OObId.
    Private Function Okres() As Integer
        ' OOb_Stan 0 with dates covering all of 2026, so postings dated 2026-03-20 fall inside it.
        Dim oob = Wstaw("INSERT INTO CDN.OkresyObrach (OOb_Symbol, OOb_Nazwa, OOb_DataOtw, OOb_DataZam, OOb_Stan) VALUES ('2026', 'Rok 2026', '2026-01-01', '2026-12-31', 0)")
        U.SQL(Baza, "INSERT INTO CDN.Konta (Acc_OObId, Acc_Numer, Acc_Nazwa, Acc_Poziom) VALUES (" & oob & ", '201', 'Rozrachunki', 1), (" & oob & ", '402', 'Usługi obce', 1)")
        Return oob
    End Function

    <Fact>
    Public Sub J44_okresy_konta_dzienniki_schematy()
        Dim klucz = U.Klucz()
        Dim oob = Okres()
        ' Two journals in one statement; Wstaw's ID is not needed here.
        Wstaw("INSERT INTO CDN.Dzienniki (Dzi_OObId, Dzi_Symbol, Dzi_Nazwa) VALUES (" & oob & ", 'ZAK', 'Zakupy'), (" & oob & ", 'SPR', 'Sprzedaż')")
        Wstaw("INSERT INTO CDN.SchKsiNag (SKN_Symbol, SKN_Nazwa, SKN_Typ) VALUES ('SCH44', 'Schemat zakupu', 1)")
        Dim okresy = Lista("JK_pobierz_liste_okresow_obrachunkowych_kh_pagination", klucz, "OOb_OObId, OOb_Symbol", "OOb_OObId = " & oob)
        Assert.Equal("2026", okresy("results")(0)("OOb_Symbol"))
        ' A second period with its own 201 and 402; the account list filtered by "_Acc_OObId" must
        ' still count only oob's two.
        Okres()
        ' Descending 402, 201, skip one: the page holds 201.
        Dim konta = U.Wywolaj("JK_pobierz_liste_kont_kh_pagination", "_Acc_OObId", CStr(oob), "_Kolumny", "Acc_Numer", "_Warunek", "",
                              "_Sortowanie", "Acc_Numer DESC", "_Od", "1", "_Ile", "1", "_KEY", klucz)
        Assert.Equal(2, konta("totalcount"))
        Assert.Equal("201", konta("results")(0)("Acc_Numer"))
        ' "_Acc_OObId" "rok" is not a number, so the list fails.
        Assert.False(U.Wywolaj("JK_pobierz_liste_kont_kh_pagination", "_Acc_OObId", "rok", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)("success"))
        ' Ascending SPR, ZAK, skip one: ZAK.
        Dim dzienniki = Lista("JK_pobierz_liste_dziennikow_kh_pagination", klucz, "Dzi_Symbol", "Dzi_OObId = " & oob, "Dzi_Symbol", "1", "1")
        Assert.Equal(2, dzienniki("totalcount"))
        Assert.Equal("ZAK", dzienniki("results")(0)("Dzi_Symbol"))
        ' The method name is spelled "shematow".
        Assert.Equal("Schemat zakupu", Lista("JK_pobierz_liste_shematow_pagination", klucz, "SKN_Nazwa", "SKN_Symbol = 'SCH44'")("results")(0)("SKN_Nazwa"))
        ' "_Od" "pierwszy" is not a number, so the list fails.
        Assert.False(Lista("JK_pobierz_liste_shematow_pagination", klucz, "", "", "", "pierwszy", "1")("success"))
    End Sub

    ' A posting dated 2026-03-20 in period oob: line 1 402 / 201-2 (a new account), line 2 402 / 201.
    Private Function DodajDekret(klucz As String, oob As Integer, dokument As String) As Object
        Return U.Wywolaj("JK_dodaj_dekret_KH", "_Acc_OObId", CStr(oob),
                         "_JSON_Nag", "{""DeN_Dokument"":""" & dokument & """,""DeN_DataDok"":""2026-03-20"",""DeN_DataOpe"":""2026-03-20"",""DeN_KwotaWn"":""300.50""}",
                         "_JSON_Elem", "{""000001__DeE_Lp"":""1"",""000001__DeE_Kwota"":""200.25"",""000001__DeE_KontoWn"":""402"",""000001__DeE_KontoMa"":""201-2""," &
                         """000002__DeE_Lp"":""2"",""000002__KontoMA_Slownikowe"":"""",""000002__DeE_Kwota"":""100.25"",""000002__DeE_KontoWn"":""402"",""000002__DeE_KontoMa"":""201""}", "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J45_zapisy_pozycje_i_obroty_kh()
        Dim klucz = U.Klucz()
        Dim oob = Okres()
        Dim den As Integer = DodajDekret(klucz, oob, "PK/45")("results")("DeN_DeNId")
        Dim zapisy = Lista("JK_pobierz_liste_zapisow_kh_pagination", klucz, "DeN_DeNId, DeN_Dokument", "DeN_OObId = " & oob)
        Assert.Equal(1, zapisy("totalcount"))
        Assert.Equal("PK/45", zapisy("results")(0)("DeN_Dokument"))
        Dim pozycje = Lista("JK_pobierz_liste_pozycji_zapisow_kh_pagination", klucz, "DeE_Lp, DeE_Kwota", "DeE_DeNId = " & den, "DeE_Lp DESC", "1", "1")
        Assert.Equal(2, pozycje("totalcount"))
        Assert.Equal("200,25", pozycje("results")(0)("DeE_Kwota"))
        Dim acc = CInt(U.SQL(Baza, "SELECT Acc_AccId FROM CDN.Konta WHERE Acc_OObId = " & oob & " AND Acc_Numer = '402'").Rows(0)(0))
        ' Turnover rows for account 402 in months 3 and 4, written straight.
        U.SQL(Baza, "INSERT INTO CDN.Obroty (Obr_AccId, Obr_OObId, Obr_Okres, Obr_ObrotyWn, Obr_ObrotyMa) VALUES (" & acc & ", " & oob & ", 3, 300.50, 0), (" & acc & ", " & oob & ", 4, 10, 0)")
        ' Ascending months 3, 4, skip one: month 4, shown as "10,00".
        Dim obroty = Lista("JK_pobierz_liste_obrotow_kh_pagination", klucz, "Obr_Okres, Obr_ObrotyWn", "Obr_AccId = " & acc, "Obr_Okres", "1", "1")
        Assert.Equal(2, obroty("totalcount"))
        Assert.Equal("10,00", obroty("results")(0)("Obr_ObrotyWn"))
        ' "-" is not a number for "_Od", so the list fails.
        Assert.False(Lista("JK_pobierz_liste_obrotow_kh_pagination", klucz, "", "", "", "-", "1")("success"))
    End Sub

    <Fact>
    Public Sub J46_dekret_zaklada_konto_i_znika_po_usunieciu()
        Dim klucz = U.Klucz()
        Dim oob = Okres()
        Dim odp = DodajDekret(klucz, oob, "PK/46")
        Udane(odp)
        Dim den As Integer = odp("results")("DeN_DeNId")
        Dim pozycje = Lista("JK_pobierz_liste_pozycji_zapisow_kh_pagination", klucz, "DeE_Lp, DeE_Kwota, DeE_KontoMa", "DeE_DeNId = " & den, "DeE_Lp")("results")
        Assert.Equal("200,25", pozycje(0)("DeE_Kwota"))
        Assert.Equal("201-2", pozycje(0)("DeE_KontoMa"))
        ' The account 201-2 was made under 201 in the period.
        Dim konto = U.Wywolaj("JK_pobierz_liste_kont_kh_pagination", "_Acc_OObId", CStr(oob), "_Kolumny", "Acc_Numer, Acc_ParId", "_Warunek", "Acc_OObId = " & oob & " and Acc_Numer = '201-2'",
                              "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)
        ' Filtered on the period and the number, so exactly one 201-2 exists.
        Assert.Equal(1, konto("totalcount"))
        ' An account whose parent is not in the period ends in an error; the ERP is free again.
        Dim zle = U.Tekst("JK_dodaj_dekret_KH", "_Acc_OObId", CStr(oob), "_JSON_Nag", "{""DeN_Dokument"":""PK/ZLE""}",
                            "_JSON_Elem", "{""000001__DeE_Lp"":""1"",""000001__DeE_KontoWn"":""999-1""}", "_KEY", klucz)
        ' The failed posting answers with an error rather than leaving the next calls waiting.
        Assert.StartsWith(Blad, zle)
        ' The delete right after the failure answers, so the earlier error did not block the
        ' service.
        Assert.True(U.Wywolaj("JK_usun_dekret_KH", "_DeN_DeNId", CStr(den), "_KEY", klucz)("success"))
        Assert.Equal(0, Lista("JK_pobierz_liste_zapisow_kh_pagination", klucz, "", "DeN_DeNId = " & den)("totalcount"))
        ' The lines go with the posting.
        Assert.Equal(0, Lista("JK_pobierz_liste_pozycji_zapisow_kh_pagination", klucz, "", "DeE_DeNId = " & den)("totalcount"))
        ' "x" is not an integer, so the delete fails.
        Assert.False(U.Wywolaj("JK_usun_dekret_KH", "_DeN_DeNId", "x", "_KEY", klucz)("success"))
    End Sub

    <Fact>
    Public Sub J47_przeliczenie_zestawienia_kh()
        Dim klucz = U.Klucz()
        Dim zkn = Wstaw("INSERT INTO CDN.ZestKsiegNag (ZKN_Symbol, ZKN_Nazwa) VALUES ('Z47', 'Zestawienie obrotów')")
        Assert.True(U.Wywolaj("JK_przelicz_Zestawienie_KH", "_ZKN_ZKNId", CStr(zkn), "_KEY", klucz)("success"))
        Assert.False(IsDBNull(U.SQL(Baza, "SELECT ZKN_DataPrzeliczenia FROM CDN.ZestKsiegNag WHERE ZKN_ZKNId = " & zkn).Rows(0)(0)))
        ' 999999 is expected to match no statement, so the call fails.
        Dim brak = U.Wywolaj("JK_przelicz_Zestawienie_KH", "_ZKN_ZKNId", "999999", "_KEY", klucz)
        Assert.False(brak("success"))
        ' "z" is not a number, so the call fails.
        Assert.False(U.Wywolaj("JK_przelicz_Zestawienie_KH", "_ZKN_ZKNId", "z", "_KEY", klucz)("success"))
        ' Both answers released the ERP: the next job answers.
        Assert.True(U.Wywolaj("JK_przelicz_Zestawienie_KH", "_ZKN_ZKNId", CStr(zkn), "_KEY", klucz)("success"))
    End Sub

    ' A declaration of a type and period through U.SQL (J49 only queues); answers DkN_DkNID.
    Private Function Deklaracja(typ As Integer, rokMies As Integer, Optional wersja As Integer = 18) As Integer
        ' Every declaration gets one element (number 45, 678.90) and one print row ("Urząd"); each
        ' test uses its own year, 2048, 2050 or 2051, so the DkN_RokMiesiac / 100 filters see only
        ' its rows.
        Dim id = Wstaw("INSERT INTO CDN.DeklNag (DkN_TypDeklar, DkN_RokMiesiac, DkN_Wersja, DkN_Kwota) VALUES (" & typ & ", " & rokMies & ", " & wersja & ", 123.45)")
        U.SQL(Baza, "INSERT INTO CDN.DeklElem (DkE_DkNID, DkE_Numer, DkE_WartoscN) VALUES (" & id & ", 45, 678.90)")
        U.SQL(Baza, "INSERT INTO CDN.DeklWydr (DkW_DkNID, DkW_Numer, DkW_Wartosc) VALUES (" & id & ", 1, 'Urząd')")
        Return id
    End Function

    <Fact>
    Public Sub J48_listy_deklaracji()
        Dim klucz = U.Klucz()
        Dim vat7 = Deklaracja(1, 204801)
        ' A second type-1 declaration, in month 204802, with DkN_EDekl_Status 2; its ID goes
        ' straight into the UPDATE.
        U.SQL(Baza, "UPDATE CDN.DeklNag SET DkN_EDekl_Status = 2 WHERE DkN_DkNID = " & Deklaracja(1, 204802))
        Dim ue = Deklaracja(11, 204801)
        Dim pit4 = Deklaracja(3, 204801)
        Dim pit8 = Deklaracja(6, 204801)
        ' Five declarations in creation order: vat7, the 204802 one, ue, pit4, pit8. Sorted by ID,
        ' skip one, take two: the page holds the second and ue.
        Dim ogolna = Lista("JK_pobierz_liste_deklaracji_pagination", klucz, "DkN_DkNID, DkN_TypDeklar", "DkN_RokMiesiac / 100 = 2048", "DkN_DkNID", "1", "2")
        Assert.Equal(5, ogolna("totalcount"))
        Assert.Equal(CStr(ue), ogolna("results")(1)("DkN_DkNID"))
        Assert.Equal("678,90", Lista("JK_pobierz_elementy_deklaracji_pagination", klucz, "DkE_WartoscN", "DkE_DkNID = " & pit4)("results")(0)("DkE_WartoscN"))
        ' Each declaration has one element, so the join gives one row.
        Assert.Equal(1, Lista("JK_pobierz_liste_deklaracji_JOIN_elementy_pagination", klucz, "DkN_DkNID, DkE_Numer", "DkN_DkNID = " & vat7)("totalcount"))
        Assert.Equal("Urząd", Lista("JK_pobierz_elementy_wydruku_deklaracji_pagination", klucz, "DkW_Wartosc", "DkW_DkNID = " & pit8)("results")(0)("DkW_Wartosc"))
        ' pit8 was created last for 2048, and the answer is its ID.
        Assert.Equal(CStr(pit8), U.Wywolaj("JK_pobierz_Last_DkN_DkNID", "_Warunek", "DkN_RokMiesiac / 100 = 2048", "_KEY", klucz)("results")(0)("DkN_DkNID"))
        ' Only the two type-1 declarations list here; sorted by month, 204801 comes first, with
        ' "MiesiacFlt" "1".
        Dim v7 = Lista("JK_pobierz_liste_deklaracji_VAT7_pagination", klucz, "", "DkN_RokMiesiac / 100 = 2048", "DkN_RokMiesiac", "0", "2")
        Assert.Equal(2, v7("totalcount"))
        Assert.Equal("obliczona", v7("results")(0)("Status"))
        Assert.Equal("1", v7("results")(0)("MiesiacFlt"))
        ' Each declaration shows its own e-declaration status.
        Assert.Equal({"niewysłana", "wysłana, odebrano UPO"}, {v7("results")(0)("StatusEDeklaracji"), v7("results")(1)("StatusEDeklaracji")})
        ' The VAT-UE list holds only ue (type 11); its key is spelled "DkN_DkNId".
        Assert.Equal(CStr(ue), Lista("JK_pobierz_liste_deklaracji_VAT_UE_pagination", klucz, "", "DkN_RokMiesiac / 100 = 2048")("results")(0)("DkN_DkNId"))
        ' The combined list counts both type-1 declarations and the type-11 one: 3.
        Assert.Equal(3, Lista("JK_pobierz_liste_deklaracji_VAT_7_UE_pagination", klucz, "", "DkN_RokMiesiac / 100 = 2048")("totalcount"))
        ' Type 3 (pit4) and, on the next line, type 6 (pit8) each list once.
        Assert.Equal(1, Lista("JK_pobierz_liste_deklaracji_PIT4_pagination", klucz, "", "DkN_RokMiesiac / 100 = 2048")("totalcount"))
        Assert.Equal(1, Lista("JK_pobierz_liste_deklaracji_PIT8_pagination", klucz, "", "DkN_RokMiesiac / 100 = 2048")("totalcount"))
        ' "_Od" "a" is not a number, so the list fails.
        Assert.False(Lista("JK_pobierz_liste_deklaracji_VAT7_pagination", klucz, "", "", "", "a", "1")("success"))
    End Sub

    <Fact>
    Public Sub J50_zablokowana_deklaracja_zamknieta_na_liscie()
        Dim klucz = U.Klucz()
        Dim id = Deklaracja(1, 205001)
        ' "_Zablokuj" "1" locks it, and the VAT-7 list then shows "zamknięta".
        Assert.True(U.Wywolaj("JK_Deklaracja_Zablokuj", "_DkN_DkNID", CStr(id), "_Zablokuj", "1", "_KEY", klucz)("success"))
        Dim wiersz = Lista("JK_pobierz_liste_deklaracji_VAT7_pagination", klucz, "", "DkN_DkNID = " & id)("results")(0)
        Assert.Equal("zamknięta", wiersz("Status"))
        ' The lock on the ERP was released: the next job answers, and unlocks.
        Assert.True(U.Wywolaj("JK_Deklaracja_Zablokuj", "_DkN_DkNID", CStr(id), "_Zablokuj", "0", "_KEY", klucz)("success"))
        ' After unlocking, DkN_Zablokowana reads "0".
        Assert.Equal("0", Lista("JK_pobierz_liste_deklaracji_pagination", klucz, "DkN_Zablokowana", "DkN_DkNID = " & id)("results")(0)("DkN_Zablokowana"))
        ' "tak" is not a number, so the lock call fails.
        Assert.False(U.Wywolaj("JK_Deklaracja_Zablokuj", "_DkN_DkNID", CStr(id), "_Zablokuj", "tak", "_KEY", klucz)("success"))
    End Sub

    <Fact>
    Public Sub J51_usuniete_deklaracje_znikaja_z_listy()
        Dim klucz = U.Klucz()
        Dim jedna = Deklaracja(1, 205101)
        ' Two type-3 declarations in 205102, so the bulk delete must remove more than one.
        Deklaracja(3, 205102)
        Deklaracja(3, 205102)
        ' Same month, but type 6, so the bulk delete leaves it.
        Dim inna = Deklaracja(6, 205102)
        Assert.True(U.Wywolaj("JK_usun_deklaracje", "_DkN_DkNID", CStr(jedna), "_KEY", klucz)("success"))
        Assert.Equal(0, Lista("JK_pobierz_liste_deklaracji_pagination", klucz, "", "DkN_DkNID = " & jedna)("totalcount"))
        ' The elements go with the declaration.
        Assert.Equal(0, Lista("JK_pobierz_elementy_deklaracji_pagination", klucz, "", "DkE_DkNID = " & jedna)("totalcount"))
        ' Deletes every declaration of the given month and type.
        Assert.True(U.Wywolaj("JK_usun_deklaracje_rokmiesiac", "_DkN_RokMiesiac", "205102", "_DkN_TypDeklar", "3", "_KEY", klucz)("success"))
        Dim reszta = Lista("JK_pobierz_liste_deklaracji_pagination", klucz, "DkN_DkNID", "DkN_RokMiesiac / 100 = 2051")
        Assert.Equal(1, reszta("totalcount"))
        Assert.Equal(CStr(inna), reszta("results")(0)("DkN_DkNID"))
        ' "2051-02" is not the numeric form, so the call fails.
        Assert.False(U.Wywolaj("JK_usun_deklaracje_rokmiesiac", "_DkN_RokMiesiac", "2051-02", "_DkN_TypDeklar", "3", "_KEY", klucz)("success"))
    End Sub

    Private Function DodajPIT36(klucz As String, miesiac As String, kwota As String) As Object
        ' Every call books employee 52 in 2026, with month and one amount varying; the parameter
        ' is spelled "_PPM_Miesia", and the second amount is sent with a comma.
        Return U.Wywolaj("JK_dodaj_kwote_deklaracji_PIT36", "_PraID", "52", "_PPM_Rok", "2026", "_PPM_Miesia", miesiac,
                         "_JSON", "{""P_KwotaDekl_22300"":""" & kwota & """,""P_KwotaDekl_41200"":""12,5""}", "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J52_lista_kwot_deklaracji_per_wlasciciel()
        Dim klucz = U.Klucz()
        For Each m In {"1", "2", "3"}
            Udane(DodajPIT36(klucz, m, "100"))
        Next
        ' Descending months 3, 2, 1, skip one: "2".
        Dim strona = Lista("JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination", klucz, "PPM_Miesiac", "PPM_PraId = 52", "PPM_Miesiac DESC", "1", "1")
        Assert.Equal(3, strona("totalcount"))
        Assert.Equal("2", strona("results")(0)("PPM_Miesiac"))
        Assert.Equal(1, strona("results").Length)
        ' "_Od" "x" is not a number, so the list fails.
        Assert.False(Lista("JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination", klucz, "", "", "", "x", "2")("success"))
    End Sub

    <Fact>
    Public Sub J53_kwoty_PIT36_dodane_i_usuniete()
        Dim klucz = U.Klucz()
        ' Employee 53 keeps these rows apart from J52's employee 52.
        Dim odp = U.Wywolaj("JK_dodaj_kwote_deklaracji_PIT36", "_PraID", "53", "_PPM_Rok", "2026", "_PPM_Miesia", "4",
                            "_JSON", "{""P_KwotaDekl_22300"":""1234.56"",""P_KwotaDekl_41200"":""12,5""}", "_KEY", klucz)
        Udane(odp)
        Dim id As Integer = odp("results")("PPM_PPMId")
        Dim wiersz = Lista("JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination", klucz, "PPM_PPMId, PPM_Rok, PPM_Miesiac", "PPM_PPMId = " & id)("results")(0)
        Assert.Equal(CStr(id), wiersz("PPM_PPMId"))
        Assert.Equal("4", wiersz("PPM_Miesiac"))
        ' Ordered by PPK_Numer; the asserts expect the 22300 amount first and the 41200 amount
        ' second.
        Dim kwoty = U.SQL(Baza, "SELECT PPK_Numer, PPK_Wartosc FROM CDN.PracPitKwoty WHERE PPK_PPMId = " & id & " ORDER BY PPK_Numer").Rows
        Assert.Equal(1234.56D, CDec(kwoty(0)("PPK_Wartosc")))
        Assert.Equal(12.5D, CDec(kwoty(1)("PPK_Wartosc")))
        ' An amount that is not a number ends in an error; the ERP is free for the delete.
        Assert.False(U.Wywolaj("JK_dodaj_kwote_deklaracji_PIT36", "_PraID", "53", "_PPM_Rok", "2026", "_PPM_Miesia", "5",
                               "_JSON", "{""P_KwotaDekl_22300"":""sto""}", "_KEY", klucz)("success"))
        ' The delete still answers after the failed add.
        Assert.True(U.Wywolaj("JK_usun_kwote_deklaracji_PIT36", "_PPM_PPMId", CStr(id), "_KEY", klucz)("success"))
        Assert.Equal(0, Lista("JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination", klucz, "", "PPM_PPMId = " & id)("totalcount"))
        ' The amount rows go with the PPM row.
        Assert.Equal(0, U.SQL(Baza, "SELECT * FROM CDN.PracPitKwoty WHERE PPK_PPMId = " & id).Rows.Count)
    End Sub
End Class
