Imports Xunit

' J30-J35: cash/bank registers, reports and entries; J71-J78: fixed assets, their dictionaries, equipment and vehicles.
<Collection("Usluga")>
Public Class TestyKasaTrwale
    ''' <summary>
    ''' The fixture that xUnit supplies through the "Usluga" collection; every call and every direct
    ''' SQL statement in these tests goes through it, so tests keep apart by their own keys and
    ''' distinct data prefixes.
    ''' </summary>
    Private ReadOnly U As Usluga

    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    ''' <summary>
    ''' Sends the JSON as "_JSON" with the key as "_KEY", fails with the JSON itself as the message
    ''' when "success" is false, and converts results(idKlucz) with CInt, so an ID that comes back
    ''' as text such as "42" still yields 42.
    ''' </summary>
    Private Function Dodaj(metoda As String, json As String, klucz As String, idKlucz As String) As Integer
        Dim odp = U.Wywolaj(metoda, "_JSON", json, "_KEY", klucz)
        Assert.True(odp("success"), json)
        Return CInt(odp("results")(idKlucz))
    End Function

    ' The rows of a paged list that fit the filter (all of them); none is an error "Brak rekordów ...".
    Private Function Wiersze(metoda As String, warunek As String, klucz As String, ParamArray dodatkowe() As String) As Object
        ' Empty "_Kolumny" and "_Sortowanie" leave the column choice and order to the service; the
        ' dodatkowe pairs go after "_KEY" for methods that take more filters, such as "_Warunek2".
        Dim pola As New List(Of String) From {"_Kolumny", "", "_Warunek", warunek, "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz}
        pola.AddRange(dodatkowe)
        ' The answer is used late-bound: callers take (0) for the first row, or ("error") when
        ' nothing matched, so one helper serves both shapes of "results".
        Return U.Wywolaj(metoda, pola.ToArray())("results")
    End Function

    Private Sub Brak(metoda As String, warunek As String, klucz As String, ParamArray dodatkowe() As String)
        ' Only the prefix is checked, so the rest of the message may vary with the filter;
        ' dodatkowe is passed on as an array so the extra pairs reach Wiersze unchanged.
        Assert.StartsWith("Brak rekordów", Wiersze(metoda, warunek, klucz, dodatkowe)("error"))
    End Sub

    ' Three rows fit warunek: the second of them sorted descending by kolumna, one per page; then a non-numeric _Od.
    Private Sub Strona(metoda As String, kolumna As String, warunek As String, drugi As String, klucz As String, ParamArray dodatkowe() As String)
        Dim pola As New List(Of String) From {"_Kolumny", kolumna, "_Warunek", warunek, "_Sortowanie", kolumna & " DESC", "_Od", "1", "_Ile", "1", "_KEY", klucz}
        pola.AddRange(dodatkowe)
        Dim odp = U.Wywolaj(metoda, pola.ToArray())
        Assert.True(odp("success"), metoda)
        ' totalcount counts every row that fits the filter, not just the page, so it is 3 while
        ' results holds one row.
        Assert.Equal(3, odp("totalcount"))
        Assert.Equal(1, odp("results").Length)
        Assert.Equal(drugi, odp("results")(0)(kolumna))
        pola(7) = "x"
        ' The error echoes both paging values, so "_Ile:=1" matches the "1" still at index 9.
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false", U.Wywolaj(metoda, pola.ToArray())("results")("error"))
    End Sub

    Private Function Rejestr(akronim As String, klucz As String) As Integer
        ' Acronym and name are joined into the JSON text as they are, so akronim must not hold
        ' quotes or backslashes.
        Return Dodaj("JK_dodaj_rejestr_KB", "{""BRa_Akronim"":""" & akronim & """,""BRa_Nazwa"":""Rejestr " & akronim & """}", klucz, "BRa_BRaID")
    End Function

    Private Function Raport(rejestrId As Integer, numer As String, klucz As String) As Integer
        ' Every report gets the same March 2026 dates; only the register and the number vary.
        Return Dodaj("JK_dodaj_raport_KB", "{""BRp_BRaID"":""" & rejestrId & """,""BRp_NumerObcy"":""" & numer & """,""BRp_DataDok"":""2026-03-01"",""BRp_DataZam"":""2026-03-31""}", klucz, "BRp_BRpID")
    End Function

    Private Function Zapis(raportId As Integer, rejestrId As Integer, opis As String, klucz As String) As Integer
        ' Each entry gets the amount "10.50"; opis is the value the list test sorts by.
        Return Dodaj("JK_dodaj_zapis_KB", "{""BZp_BRpID"":""" & raportId & """,""BZp_BRaID"":""" & rejestrId & """,""BZp_Kwota"":""10.50"",""BZp_Opis"":""" & opis & """}", klucz, "BZp_BZpID")
    End Function

    <Fact>
    Public Sub J30_lista_rejestrow_KB()
        Dim klucz = U.Klucz()
        ' Descending order of these three acronyms is LR_C, LR_B, LR_A, which puts LR_B second, as
        ' Strona expects.
        For Each a In {"LR_A", "LR_B", "LR_C"}
            Rejestr(a, klucz)
        Next
        Strona("JK_pobierz_liste_rejestrow_KB_pagination", "BRa_Akronim", "BRa_Akronim like 'LR%'", "LR_B", klucz)
    End Sub

    <Fact>
    Public Sub J31_rejestr_KB_dodaj_edytuj_usun()
        Dim klucz = U.Klucz()
        ' The bank dictionary row is written straight into CDN_Firma_Demo; the register refers to
        ' it only by BNa_Numer, and the list shows its BNa_BNaId.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.BnkNazwy (BNa_Numer, BNa_Akronim, BNa_Nazwa1) VALUES ('10901014', 'BZWBK', 'Bank Testowy')")
        Dim bank = CInt(U.SQL("CDN_Firma_Demo", "SELECT BNa_BNaId FROM CDN.BnkNazwy WHERE BNa_Numer = '10901014'").Rows(0)(0))
        Dim id = Dodaj("JK_dodaj_rejestr_KB", "{""BRa_Akronim"":"" bank1 "",""BRa_Nazwa"":""Rachunek firmowy"",""BRa_RachunekNr"":""61 1090 1014"",""BNa_Numer"":""10901014""}", klucz, "BRa_BRaID")
        Dim w = Wiersze("JK_pobierz_liste_rejestrow_KB_pagination", "BRa_BRaID = " & id, klucz)(0)
        ' IDs are compared as CStr because list values come back as text.
        Assert.Equal({"BANK1", "Rachunek firmowy", CStr(bank)}, {w("BRa_Akronim"), w("BRa_Nazwa"), w("BRa_BNaID")})
        ' A bank number that is not plain digits is refused with this message rather than matched
        ' against the dictionary.
        Assert.Equal("Nieprawidłowy numer banku.", U.Wywolaj("JK_dodaj_rejestr_KB", "_JSON", "{""BNa_Numer"":""1 OR 1=1""}", "_KEY", klucz)("results")("error"))

        Assert.True(U.Wywolaj("JK_edytuj_rejestr_KB", "_JSON", "{""BRa_Nazwa"":""Rachunek nowy"",""BRa_Akronim"":""""}", "_BRa_BRaID", id, "_KEY", klucz)("success"))
        w = Wiersze("JK_pobierz_liste_rejestrow_KB_pagination", "BRa_BRaID = " & id, klucz)(0)
        Assert.Equal({"BANK1", "Rachunek nowy"}, {w("BRa_Akronim"), w("BRa_Nazwa")})
        ' An ID that is not an integer is refused with an error naming the method and the value.
        Assert.Equal("JK_edytuj_rejestr_KB - Liczba: 1.5 nie jest typu Integer", U.Wywolaj("JK_edytuj_rejestr_KB", "_JSON", "{}", "_BRa_BRaID", "1.5", "_KEY", klucz)("results")("error"))

        Assert.True(U.Wywolaj("JK_usun_rejestr_KB", "_BRa_BRaID", id, "_KEY", klucz)("success"))
        Brak("JK_pobierz_liste_rejestrow_KB_pagination", "BRa_BRaID = " & id, klucz)
        ' The ID was already deleted, yet the answer is the session error, so a bad key is
        ' reported before anything about the row.
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_usun_rejestr_KB", "_BRa_BRaID", id, "_KEY", "zly")("results")("error"))
    End Sub

    <Fact>
    Public Sub J32_lista_raportow_KB()
        Dim klucz = U.Klucz()
        ' A fresh register holds all three reports, so the filter on BRp_BRaID sees exactly them.
        Dim r = Rejestr("LRP", klucz)
        For Each n In {"LRP/1", "LRP/2", "LRP/3"}
            Raport(r, n, klucz)
        Next
        ' Descending order LRP/3, LRP/2, LRP/1 puts LRP/2 second.
        Strona("JK_pobierz_liste_raportow_KB_pagination", "BRp_NumerObcy", "BRp_BRaID = " & r, "LRP/2", klucz)
    End Sub

    <Fact>
    Public Sub J33_raport_KB_dodaj_edytuj_usun()
        Dim klucz = U.Klucz()
        ' Two registers, so the edit can move the report from r1 to r2.
        Dim r1 = Rejestr("RAP1", klucz), r2 = Rejestr("RAP2", klucz)
        Dim id = Raport(r1, "RKB/1", klucz)
        Dim w = Wiersze("JK_pobierz_liste_raportow_KB_pagination", "BRp_BRpID = " & id, klucz)(0)
        ' Dates come back as text in the form "dd.MM.yyyy HH:mm:ss": "2026-03-01" reads back as
        ' "01.03.2026 00:00:00".
        Assert.Equal({CStr(r1), "RKB/1", "01.03.2026 00:00:00"}, {w("BRp_BRaID"), w("BRp_NumerObcy"), w("BRp_DataDok")})
        ' A register ID that is not a number makes the add fail.
        Assert.False(U.Wywolaj("JK_dodaj_raport_KB", "_JSON", "{""BRp_BRaID"":""x""}", "_KEY", klucz)("success"))

        Assert.True(U.Wywolaj("JK_edytuj_raport_KB", "_JSON", "{""BRp_BRaID"":""" & r2 & """,""BRp_NumerObcy"":""RKB/1a""}", "_BRp_BRpID", id, "_KEY", klucz)("success"))
        w = Wiersze("JK_pobierz_liste_raportow_KB_pagination", "BRp_BRpID = " & id, klucz)(0)
        Assert.Equal({CStr(r2), "RKB/1a"}, {w("BRp_BRaID"), w("BRp_NumerObcy")})
        ' 999999 is expected to match no report, which gives an error starting with "Nie
        ' znaleziono".
        Assert.StartsWith("Nie znaleziono", U.Wywolaj("JK_edytuj_raport_KB", "_JSON", "{}", "_BRp_BRpID", "999999", "_KEY", klucz)("results")("error"))

        Assert.True(U.Wywolaj("JK_usun_raport_KB", "_BRp_BRpID", id, "_KEY", klucz)("success"))
        Brak("JK_pobierz_liste_raportow_KB_pagination", "BRp_BRpID = " & id, klucz)
        Assert.Equal("JK_usun_raport_KB - Liczba: abc nie jest typu Integer", U.Wywolaj("JK_usun_raport_KB", "_BRp_BRpID", "abc", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J34_lista_zapisow_KB()
        Dim klucz = U.Klucz()
        Dim r = Rejestr("LZP", klucz)
        Dim rp = Raport(r, "LZP/1", klucz)
        For Each o In {"LZ_A", "LZ_B", "LZ_C"}
            Zapis(rp, r, o, klucz)
        Next
        ' The three entries share report rp; descending order LZ_C, LZ_B, LZ_A puts LZ_B second.
        Strona("JK_pobierz_liste_zapisow_KB_pagination", "BZp_Opis", "BZp_BRpID = " & rp, "LZ_B", klucz)
    End Sub

    <Fact>
    Public Sub J35_zapis_KB_dodaj_edytuj_usun()
        Dim klucz = U.Klucz()
        Dim r = Rejestr("ZAP", klucz)
        Dim rp = Raport(r, "ZAP/1", klucz)
        ' Category and counterparty are made through the service; the bank and the card below go
        ' in through SQL.
        Dim kat = Dodaj("JK_dodaj_kategorie", "{""Kat_KodSzczegol"":""KB_KAT"",""Kat_Opis"":""Kat KB"",""Kat_Typ"":""1""}", klucz, "Kat_KatID")
        Dim knt = Dodaj("JK_dodaj_kontrahenta", "{""Knt_Kod"":""KB_KNT"",""Knt_Nazwa1"":""Firma KB"",""Knt_Miasto"":""Kraków""}", klucz, "KnT_KnTID")
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.BnkNazwy (BNa_Numer, BNa_Akronim) VALUES ('11602202', 'ZAPBANK')")
        Dim bank = CInt(U.SQL("CDN_Firma_Demo", "SELECT BNa_BNaId FROM CDN.BnkNazwy WHERE BNa_Numer = '11602202'").Rows(0)(0))
        ' Inserts a card row with default values; SELECT @@IDENTITY in the same batch returns the
        ' new ID.
        Dim karta = CInt(U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.KartyKredytowe DEFAULT VALUES; SELECT @@IDENTITY").Rows(0)(0))
        ' BZp_Waluta is sent as "'PLN'" with single quotes and reads back as "PLN"; the amount
        ' "1234.56" reads back as "1234,56".
        Dim id = Dodaj("JK_dodaj_zapis_KB", "{""BZp_BRpID"":""" & rp & """,""BZp_BRaID"":""" & r & """,""BZp_PodmiotTyp"":""1"",""BZp_PodmiotID"":""" & knt & """,""BZp_KKrID"":""" & karta &
                       """,""BZp_BNaID"":""" & bank & """,""BZp_KatID"":""" & kat & """,""BZp_Waluta"":""'PLN'"",""BZp_Kwota"":""1234.56"",""BZp_Kierunek"":""1"",""BZp_DataDok"":""2026-03-05"",""BZp_Opis"":""Wpłata""}", klucz, "BZp_BZpID")
        Dim w = Wiersze("JK_pobierz_liste_zapisow_KB_pagination", "BZp_BZpID = " & id, klucz)(0)
        ' BZp_Miasto is not in the entry's JSON; "Kraków" comes from counterparty knt named by
        ' BZp_PodmiotID.
        Assert.Equal({CStr(rp), CStr(r), CStr(knt), "Kraków", CStr(bank), CStr(kat), "PLN", "1234,56", "05.03.2026 00:00:00", CStr(karta)},
                     {w("BZp_BRpID"), w("BZp_BRaID"), w("BZp_PodmiotID"), w("BZp_Miasto"), w("BZp_BNaID"), w("BZp_KatID"), w("BZp_Waluta"), w("BZp_Kwota"), w("BZp_DataDok"), w("BZp_KKrID")})
        ' A report ID that is not a number makes the add fail.
        Assert.False(U.Wywolaj("JK_dodaj_zapis_KB", "_JSON", "{""BZp_BRpID"":""1 or 1=1""}", "_KEY", klucz)("success"))

        Dim karta2 = CInt(U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.KartyKredytowe DEFAULT VALUES; SELECT @@IDENTITY").Rows(0)(0))
        Assert.True(U.Wywolaj("JK_edytuj_zapis_KB", "_JSON", "{""BZp_Kwota"":""99.90"",""BZp_KwotaSys"":""99.90"",""BZp_Waluta"":""EUR"",""BZp_Opis"":""Zmieniony"",""BZp_KKrID"":""" & karta2 & """}", "_BZp_BZpID", id, "_KEY", klucz)("success"))
        w = Wiersze("JK_pobierz_liste_zapisow_KB_pagination", "BZp_BZpID = " & id, klucz)(0)
        Assert.Equal({"99,90", "99,90", "EUR", "Zmieniony", CStr(knt), CStr(karta2)}, {w("BZp_Kwota"), w("BZp_KwotaSys"), w("BZp_Waluta"), w("BZp_Opis"), w("BZp_PodmiotID"), w("BZp_KKrID")})
        ' "7x" is not an integer and is refused with the method's error.
        Assert.Equal("JK_edytuj_zapis_KB - Liczba: 7x nie jest typu Integer", U.Wywolaj("JK_edytuj_zapis_KB", "_JSON", "{}", "_BZp_BZpID", "7x", "_KEY", klucz)("results")("error"))

        ' Deleting an entry removes that entry only; its report and the report's other entries stay.
        Dim drugi = Zapis(rp, r, "Drugi", klucz)
        Assert.True(U.Wywolaj("JK_usun_zapis_KB", "_BZp_BZpID", id, "_KEY", klucz)("success"))
        Brak("JK_pobierz_liste_zapisow_KB_pagination", "BZp_BZpID = " & id, klucz)
        ' Assert.Single proves the second entry still has exactly one row after the first was
        ' deleted.
        Assert.Single(Wiersze("JK_pobierz_liste_zapisow_KB_pagination", "BZp_BZpID = " & drugi, klucz))
        ' The report itself still lists after one of its entries is removed.
        Assert.Single(Wiersze("JK_pobierz_liste_raportow_KB_pagination", "BRp_BRpID = " & rp, klucz))
        ' The bad key gets the session error even though entry drugi exists.
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_usun_zapis_KB", "_BZp_BZpID", drugi, "_KEY", "zly")("results")("error"))
    End Sub

    Private Function Srodek(nr As String, klucz As String) As Integer
        ' SrT_Metoda is sent empty, and J73 reads it back as "1"; the balance value "3100.50"
        ' reads back as "3100,50".
        Return Dodaj("JK_dodaj_srodek_trwaly", "{""SrT_Typ"":""1"",""SrT_Grupa"":""4"",""SrT_Nazwa"":""Środek " & nr & """,""SrT_NrInwent"":""" & nr &
                     """,""SrT_DataZak"":""2026-01-10"",""SrT_WartoscBilan"":""3100.50"",""SrT_Stawka"":""30"",""SrT_Metoda"":"""",""SrT_KontoGl"":""011""}", klucz, "SrT_SrTID")
    End Function

    <Fact>
    Public Sub J71_lista_srodkow_trwalych_i_ich_dokumentow()
        Dim klucz = U.Klucz()
        ' Only the first asset's ID is kept, because the history rows below all point at it.
        Dim a = Srodek("LST_A", klucz)
        Srodek("LST_B", klucz)
        Srodek("LST_C", klucz)
        ' The history: no job writes it.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TrwaleHist (SrH_SrTID, SrH_TypDokumentu, SrH_Dokument, SrH_Rok, SrH_Miesiac, SrH_KwotaAm) VALUES " &
              "(" & a & ", 3, 'AM/1', 2026, 1, 77.5), (" & a & ", 3, 'AM/2', 2026, 2, 77.5), (" & a & ", 3, 'AM/3', 2025, 12, 10), (" & a & ", 1, 'OT/1', 2026, 1, 0)")
        ' This method takes "_Warunek2" as well; an empty value adds no history filter to the
        ' paged list.
        Strona("JK_pobierz_liste_srodkow_trwalych_pagination", "SrT_NrInwent", "SrT_NrInwent like 'LST%'", "LST_B", klucz, "_Warunek2", "")
        ' "_Warunek2" restricts the history that the computed columns sum. Of a's four rows, three
        ' are in 2026, yet the expected count is 2 and the sum 155,00 (77.5 + 77.5), so only AM/1
        ' and AM/2 count and OT/1 is in neither figure.
        Dim odp = U.Wywolaj("JK_pobierz_liste_srodkow_trwalych_pagination", "_Kolumny", "SrT_NrInwent, _Ilosc_Dokumentow, _KwotaAm", "_Warunek", "SrT_SrTID = " & a,
                            "_Sortowanie", "_KwotaAm DESC", "_Od", "0", "_Ile", "5", "_KEY", klucz, "_Warunek2", "SrH_Rok = 2026")
        Assert.Equal({"2", "155,00"}, {odp("results")(0)("_Ilosc_Dokumentow"), odp("results")(0)("_KwotaAm")})
        ' The variant without paging takes no "_Od" or "_Ile"; ascending LST_A, LST_B, LST_C puts
        ' LST_C at index 2.
        Dim wszystkie = U.Wywolaj("JK_pobierz_liste_srodkow_trwalych", "_Kolumny", "", "_Warunek", "SrT_NrInwent like 'LST%'", "_Sortowanie", "SrT_NrInwent", "_KEY", klucz)
        Assert.Equal("LST_C", wszystkie("results")(2)("SrT_NrInwent"))

        ' Type 3 leaves AM/1, AM/2 and AM/3 (no year filter here); descending order puts AM/2
        ' second.
        Strona("JK_pobierz_liste_dokumentow_srodka_trwalego_pagination", "SrH_Dokument", "SrH_SrTID = " & a & " and SrH_TypDokumentu = 3", "AM/2", klucz)
        Dim dok = U.Wywolaj("JK_pobierz_liste_dokumentow_srodka_trwalego", "_Kolumny", "SrH_Dokument", "_Warunek", "SrH_SrTID = " & a, "_Sortowanie", "SrH_Dokument", "_KEY", klucz)
        ' Without a type filter all four history rows come back, including OT/1 and the 2025 row.
        Assert.Equal(4, dok("results").Length)
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_liste_dokumentow_srodka_trwalego", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_KEY", "zly")("results")("error"))
    End Sub

    <Fact>
    Public Sub J72_slowniki_srodkow_trwalych()
        Dim klucz = U.Klucz()
        ' The KST dictionary lives in KNF_Konfiguracja, not the company database; descending 493,
        ' 492, 491 puts 492 second.
        U.SQL("KNF_Konfiguracja", "INSERT INTO CDN.KRST (KRS_Symbol, KRS_Opis, KRS_Grupa) VALUES ('491', 'Komputery', 4), ('492', 'Serwery', 4), ('493', 'Drukarki', 4)")
        Strona("JK_pobierz_liste_kst_pagination", "KRS_Symbol", "KRS_Symbol like '49%'", "492", klucz)
        ' The fourth row, "Magazyn", falls outside the like filter, so three rows remain as Strona
        ' needs.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TrwaleMiejscaUzytkowania (SrMU_SrTID, SrMU_Nazwa) VALUES (1, 'Biuro A'), (1, 'Biuro B'), (1, 'Biuro C'), (2, 'Magazyn')")
        Strona("JK_pobierz_liste_miejsc_uzytkowania_ST_pagination", "SrMU_Nazwa", "SrMU_Nazwa like 'Biuro%'", "Biuro B", klucz)
        ' Descending G3, G2, G1 puts G2 second.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.Grupy (Gru_Symbol, Gru_Nazwa) VALUES ('G1', 'Budynki'), ('G2', 'Maszyny'), ('G3', 'Pojazdy')")
        Strona("JK_pobierz_liste_grup_ST_pagination", "Gru_Symbol", "Gru_Symbol like 'G%'", "G2", klucz)
    End Sub

    <Fact>
    Public Sub J73_srodek_trwaly_dodaj_edytuj_usun()
        Dim klucz = U.Klucz()
        Dim id = Srodek("ST/1", klucz)
        Dim w = Wiersze("JK_pobierz_liste_srodkow_trwalych_pagination", "SrT_SrTID = " & id, klucz, "_Warunek2", "")(0)
        ' The empty SrT_Metoda from Srodek reads back as "1".
        Assert.Equal({"Środek ST/1", "3100,50", "10.01.2026 00:00:00", "1", "011"}, {w("SrT_Nazwa"), w("SrT_WartoscBilan"), w("SrT_DataZak"), w("SrT_Metoda"), w("SrT_KontoGl")})
        ' A bad key is refused on add as well, before the body is used.
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_dodaj_srodek_trwaly", "_JSON", "{""SrT_Nazwa"":""X""}", "_KEY", "zly")("results")("error"))

        Assert.True(U.Wywolaj("JK_edytuj_srodek_trwaly", "_JSON", "{""SrT_Nazwa"":""Serwer"",""SrT_WartoscKoszt"":""2000,25"",""SrT_DataZak"":""""}", "_SrT_SrTID", id, "_KEY", klucz)("success"))
        w = Wiersze("JK_pobierz_liste_srodkow_trwalych_pagination", "SrT_SrTID = " & id, klucz, "_Warunek2", "")(0)
        Assert.Equal({"Serwer", "2000,25", "10.01.2026 00:00:00"}, {w("SrT_Nazwa"), w("SrT_WartoscKoszt"), w("SrT_DataZak")})
        Assert.Equal("JK_edytuj_srodek_trwaly - Liczba: x nie jest typu Integer", U.Wywolaj("JK_edytuj_srodek_trwaly", "_JSON", "{}", "_SrT_SrTID", "x", "_KEY", klucz)("results")("error"))

        Assert.True(U.Wywolaj("JK_usun_srodek_trwaly", "_SrT_SrTID", id, "_KEY", klucz)("success"))
        Brak("JK_pobierz_liste_srodkow_trwalych_pagination", "SrT_SrTID = " & id, klucz, "_Warunek2", "")
        ' "2,5" is not an integer, so the delete is refused.
        Assert.Equal("JK_usun_srodek_trwaly - Liczba: 2,5 nie jest typu Integer", U.Wywolaj("JK_usun_srodek_trwaly", "_SrT_SrTID", "2,5", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J76_lista_wyposazenia()
        Dim klucz = U.Klucz()
        ' Descending W/3, W/2, W/1 puts W/2 second.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.Wyposazenie (Wyp_NrInwent, Wyp_Nazwa, Wyp_Wartosc) VALUES ('W/1', 'Biurko', 800), ('W/2', 'Krzesło', 300), ('W/3', 'Szafa', 650)")
        Strona("JK_pobierz_liste_wyposazenia_pagination", "Wyp_NrInwent", "Wyp_NrInwent like 'W/%'", "W/2", klucz)
        ' Wyp_Wartosc > 500 keeps Biurko (800) and Szafa (650); sorting by name gives that order.
        Dim odp = U.Wywolaj("JK_pobierz_liste_wyposazenia", "_Kolumny", "Wyp_Nazwa", "_Warunek", "Wyp_Wartosc > 500", "_Sortowanie", "Wyp_Nazwa", "_KEY", klucz)
        ' results is cast to Object() so LINQ Select can turn each row into its name.
        Assert.Equal({"Biurko", "Szafa"}, CType(odp("results"), Object()).Select(Function(r) CStr(r("Wyp_Nazwa"))).ToArray())
    End Sub

    Private Function Pojazd(rej As String, klucz As String) As Integer
        ' Every vehicle is a 1600 Skoda; only the registration differs, and it is what the list
        ' tests filter and sort on.
        Return Dodaj("JK_dodaj_srodek_transportu", "{""AuE_Rejestracja"":""" & rej & """,""AuE_Marka"":""Skoda"",""AuE_Pojemnosc"":""1600"",""AuE_KlasaPoj"":""2""}", klucz, "AuE_AuEID")
    End Function

    <Fact>
    Public Sub J77_lista_srodkow_transportu()
        Dim klucz = U.Klucz()
        ' Descending LKR 3, LKR 2, LKR 1 puts LKR 2 second.
        For Each r In {"LKR 1", "LKR 2", "LKR 3"}
            Pojazd(r, klucz)
        Next
        Strona("JK_pobierz_liste_srodkow_transportu_pagination", "AuE_Rejestracja", "AuE_Rejestracja like 'LKR%'", "LKR 2", klucz)
    End Sub

    <Fact>
    Public Sub J78_srodek_transportu_dodaj_edytuj_usun()
        Dim klucz = U.Klucz()
        Dim id = Pojazd("KR 12345", klucz)
        Dim w = Wiersze("JK_pobierz_liste_srodkow_transportu_pagination", "AuE_AuEID = " & id, klucz)(0)
        ' AuE_Nieaktywny was not sent and reads back as "0".
        Assert.Equal({"KR 12345", "Skoda", "1600", "0"}, {w("AuE_Rejestracja"), w("AuE_Marka"), w("AuE_Pojemnosc"), w("AuE_Nieaktywny")})
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_dodaj_srodek_transportu", "_JSON", "{""AuE_Marka"":""X""}", "_KEY", "zly")("results")("error"))

        Assert.True(U.Wywolaj("JK_edytuj_srodek_transportu", "_JSON", "{""AuE_Marka"":""Fiat"",""AuE_Nieaktywny"":""1"",""AuE_Opis"":"" ""}", "_AuE_AuEID", id, "_KEY", klucz)("success"))
        w = Wiersze("JK_pobierz_liste_srodkow_transportu_pagination", "AuE_AuEID = " & id, klucz)(0)
        Assert.Equal({"KR 12345", "Fiat", "1"}, {w("AuE_Rejestracja"), w("AuE_Marka"), w("AuE_Nieaktywny")})
        ' 999999 is expected to match no vehicle.
        Assert.StartsWith("Nie znaleziono", U.Wywolaj("JK_edytuj_srodek_transportu", "_JSON", "{}", "_AuE_AuEID", "999999", "_KEY", klucz)("results")("error"))

        Assert.True(U.Wywolaj("JK_usun_srodek_transportu", "_AuE_AuEID", id, "_KEY", klucz)("success"))
        Brak("JK_pobierz_liste_srodkow_transportu_pagination", "AuE_AuEID = " & id, klucz)
        ' An empty ID is shown as "empty" in the error text.
        Assert.Equal("JK_usun_srodek_transportu - Liczba: empty nie jest typu Integer", U.Wywolaj("JK_usun_srodek_transportu", "_AuE_AuEID", "", "_KEY", klucz)("results")("error"))
    End Sub
End Class
