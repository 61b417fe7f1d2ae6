Imports Xunit

' J12, J13, J15, J19-J24, J26, J27, J29: operators, categories, payment forms, contractors and trade documents.
<Collection("Usluga")>
Public Class TestyKartoteki
    ''' <summary>
    ''' The shared fixture that xUnit hands to every test in the "Usluga" collection. Web-method
    ''' calls, logins and direct SQL all go through it, so the tests in this class see one database
    ''' and its earlier rows.
    ''' </summary>
    Private ReadOnly U As Usluga

    ''' <summary>
    ''' xUnit makes a fresh instance for each test and passes the same collection fixture each time,
    ''' so this field is the only state kept between calls.
    ''' </summary>
    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    ' The rows of a paged list that fit the filter (none when the list answers "Brak rekordów").
    Private Function Lista(metoda As String, warunek As String, klucz As String) As Object()
        ' Columns and sort are left empty, and _Od and _Ile are both sent as "0". Callers check
        ' Single or Empty on the answer, so the filter they pass has to narrow the list to the
        ' rows they made themselves.
        Dim odp = U.Wywolaj(metoda, "_Kolumny", "", "_Warunek", warunek, "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)
        ' A failure counts as an empty list only when its error starts with "Brak rekordów". Any
        ' other error fails the assertion before Return runs. The empty array is what lets callers
        ' use Assert.Empty after a delete.
        If Not odp("success") Then Assert.StartsWith("Brak rekordów", odp("results")("error")) : Return {}
        Return odp("results")
    End Function

    ''' <summary>
    ''' Unlike Lista, this checks nothing about success. It is used on pages whose columns, sort and
    ''' offset the test sets itself, and on answers that must succeed.
    ''' </summary>
    Private Shared Function Wiersze(odp As Object) As Object()
        Return odp("results")
    End Function

    ''' <summary>
    ''' Checks for failure before reading the error text, so a call that was meant to fail but
    ''' succeeded breaks the test here and not on a missing key.
    ''' </summary>
    Private Function Blad(odp As Object) As String
        Assert.False(odp("success"))
        Return odp("results")("error")
    End Function

    ' A trade document with two items straight in the tables (its add job is queued); answers its TrN_TrNID.
    Private Function Dokument(numer As String, Optional typ As Integer = 302) As Integer
        ' Writes the header with SQL alone and converts @@IDENTITY to Integer. The type defaults
        ' to 302, and the subject type and ID are both 1; J29 reads that ID back as DeN_PodmiotId.
        ' For example, Dokument("L24/2", 301) stores a 301 that the type-302 filters in J24 leave
        ' out.
        Dim id As Integer = U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TraNag (TrN_TypDokumentu, TrN_NumerPelny, TrN_DataDok, TrN_PodmiotTyp, TrN_PodID, TrN_RazemNetto) " &
                                  "VALUES (" & typ & ", '" & numer & "', '2026-03-01', 1, 1, 100); SELECT @@IDENTITY").Rows(0)(0)
        ' Exactly two items, with Lp 1 for T1 (quantity 1) and Lp 2 for T2 (quantity 3). J24
        ' expects T1 then T2, and J26 counts 2 rows.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TraElem (TrE_TrNID, TrE_Lp, TrE_TwrKod, TrE_Ilosc) VALUES (" & id & ", 1, 'T1', 1), (" & id & ", 2, 'T2', 3)")
        Return id
    End Function

    <Fact>
    Public Sub J12_nowy_operator_loguje_sie()
        ' The code is sent in lower case; the next line shows it comes back upper-cased as NOWY12.
        Dim odp = U.Wywolaj("JK_operator_dodaj", "_Kod_Operatora", "nowy12", "_Nazwisko_Operatora", "Nowak", "_KEY", U.Klucz())
        Assert.Equal("NOWY12", odp("results")("Ope_Kod"))
        ' The stand-in keeps the password the code sets as it is.
        Assert.True(U.Zaloguj("Firma_Demo", "NOWY12", "qHtklN0wNDY")("success"))
        ' With the key "zly" the call fails with the expired-session message, and nothing is
        ' added.
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_operator_dodaj", "_Kod_Operatora", "X", "_Nazwisko_Operatora", "X", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J13_zablokowany_operator_nie_loguje_sie_odblokowany_tak()
        Assert.True(U.Wywolaj("JK_operator_dodaj", "_Kod_Operatora", "OP13", "_Nazwisko_Operatora", "Kowal", "_KEY", U.Klucz())("success"))
        ' This key is taken while OP13 is still active, so that it can be tried after the lock.
        Dim kluczOp As String = U.Zaloguj("Firma_Demo", "OP13", "qHtklN0wNDY")("results")("key")
        Assert.True(U.Wywolaj("JK_operator_zablokuj", "_Kod_Operatora", "OP13", "_KEY", U.Klucz())("success"))
        ' Once locked, the same login and password are refused at login.
        Assert.Contains("BŁĄD logowania do Optimy!", Blad(U.Zaloguj("Firma_Demo", "OP13", "qHtklN0wNDY")))
        ' A key taken before the lock no longer opens the ERP; that job gives the ERP lock back, so the next job answers.
        Assert.Contains("Nieprawidłowy operator", Blad(U.Wywolaj("JK_dodaj_kategorie", "_JSON", "{""Kat_KodSzczegol"":""K13""}", "_KEY", kluczOp)))
        ' Unlocking restores the login, which the next line proves with the same password.
        Assert.True(U.Wywolaj("JK_operator_odblokuj", "_Kod_Operatora", "OP13", "_KEY", U.Klucz())("success"))
        Assert.True(U.Zaloguj("Firma_Demo", "OP13", "qHtklN0wNDY")("success"))
        ' For an unknown code, lock and unlock fail with the same text, which has the code
        ' appended straight after the colon.
        Assert.Equal("Błąd, nie odnaleziono operatora:BRAK13", Blad(U.Wywolaj("JK_operator_zablokuj", "_Kod_Operatora", "BRAK13", "_KEY", U.Klucz())))
        Assert.Equal("Błąd, nie odnaleziono operatora:BRAK13", Blad(U.Wywolaj("JK_operator_odblokuj", "_Kod_Operatora", "BRAK13", "_KEY", U.Klucz())))
    End Sub

    <Fact>
    Public Sub J15_kategoria_dodana_zmieniona_usunieta()
        Dim klucz = U.Klucz()
        ' Kat_Typ goes in as the string "2". The new ID is read from results and converted to
        ' Integer.
        Dim id As Integer = U.Wywolaj("JK_dodaj_kategorie", "_JSON", "{""Kat_KodSzczegol"":""K15"",""Kat_Opis"":""Przed"",""Kat_Typ"":""2""}", "_KEY", klucz)("results")("Kat_KatID")
        Dim w = Lista("JK_pobierz_liste_kategorii_pagination", "Kat_KodSzczegol = 'K15'", klucz)
        ' The list answers values as strings, hence CStr(id).
        Assert.Equal(CStr(id), w.Single()("Kat_KatID"))
        ' Inside the JSON, \n and \\ are escapes, so the stored description is Po 'A', a line
        ' feed, then C:\Dane. The check two lines down shows that the single quotes and the
        ' backslash come through unchanged.
        Dim edycja = U.Wywolaj("JK_edytuj_kategorie", "_JSON", "{""Kat_Opis"":""Po 'A'\nC:\\Dane""}", "_Kat_KatID", CStr(id), "_KEY", klucz)
        ' The edit answers the ID as a number, compared here with the Integer.
        Assert.Equal(id, edycja("results")("Kat_KatID"))
        Assert.Equal("Po 'A'" & vbLf & "C:\Dane", Lista("JK_pobierz_liste_kategorii_pagination", "Kat_KatID = " & id, klucz).Single()("Kat_Opis"))
        ' ID 999999 is taken to be absent, so the edit must report "Nie znaleziono".
        Assert.Contains("Nie znaleziono", Blad(U.Wywolaj("JK_edytuj_kategorie", "_JSON", "{""Kat_Opis"":""X""}", "_Kat_KatID", "999999", "_KEY", klucz)))
        Assert.True(U.Wywolaj("JK_usun_kategorie", "_Kat_KatID", CStr(id), "_KEY", klucz)("success"))
        ' After the delete, the list answers "Brak rekordów", which Lista turns into an empty
        ' array.
        Assert.Empty(Lista("JK_pobierz_liste_kategorii_pagination", "Kat_KatID = " & id, klucz))
        ' A non-integer ID is rejected with "<method> - Liczba: <value> nie jest typu Integer".
        Assert.Equal("JK_usun_kategorie - Liczba: x nie jest typu Integer", Blad(U.Wywolaj("JK_usun_kategorie", "_Kat_KatID", "x", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J19_lista_form_platnosci_stronicowana_z_filtrem()
        Dim klucz = U.Klucz()
        ' Three forms, two of them with FPl_Typ 2, so the filter below matches karta and przelew.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.FormyPlatnosci (FPl_Nazwa, FPl_Typ, FPl_Termin) VALUES ('L19 gotówka', 1, 0), ('L19 przelew', 2, 14), ('L19 karta', 2, 0)")
        ' The type-2 matches sorted by name are "L19 karta" then "L19 przelew". _Od 1 skips one
        ' row and _Ile 1 keeps one, so the page holds only przelew, while totalcount still counts
        ' both matches.
        Dim strona = U.Wywolaj("JK_pobierz_liste_form_platnosci_pagination", "_Kolumny", "FPl_Nazwa, FPl_Termin", "_Warunek", "FPl_Nazwa like 'L19%' and FPl_Typ = 2",
                               "_Sortowanie", "FPl_Nazwa", "_Od", "1", "_Ile", "1", "_KEY", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal("L19 przelew", Wiersze(strona).Single()("FPl_Nazwa"))
        ' The number 14 comes back as the string "14".
        Assert.Equal("14", Wiersze(strona)(0)("FPl_Termin"))
        ' A blank _Ile is reported as "empty", and the message names both values even though _Od 0
        ' is numeric.
        Assert.Equal("IsNumeric(_Od:=0)=false or IsNumeric(_Ile:=empty)=false", Blad(U.Wywolaj("JK_pobierz_liste_form_platnosci_pagination",
            "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "0", "_Ile", " ", "_KEY", klucz)))
    End Sub

    ' Edit and delete find the form by its key FPl_FPlId (the web methods call that ID _BRa_BRaID); other forms stay.
    <Fact>
    Public Sub J20_forma_platnosci_dodana_zmieniona_usunieta()
        Dim klucz = U.Klucz()
        ' A bank account made with SQL, so the form below can point at it through FPl_BRaId.
        Dim rachunek As Integer = U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.BnkRachunki (BRa_Akronim, BRa_Symbol) VALUES ('R20', 'R20'); SELECT @@IDENTITY").Rows(0)(0)
        ' A second form that the edit and delete of id must leave alone.
        Dim inna As Integer = U.Wywolaj("JK_dodaj_forme_platnosci", "_JSON", "{""FPl_Nazwa"":""F20 inna"",""FPl_Typ"":""1""}", "_KEY", klucz)("results")("BRa_BRaID")
        Dim id As Integer = U.Wywolaj("JK_dodaj_forme_platnosci", "_JSON", "{""FPl_Nazwa"":""F20"",""FPl_Typ"":""2"",""FPl_BRaId"":""" & rachunek & """,""FPl_Termin"":""7""}", "_KEY", klucz)("results")("BRa_BRaID")
        Dim w = Lista("JK_pobierz_liste_form_platnosci_pagination", "FPl_FPlId = " & id, klucz).Single()
        ' All three fields come back as strings, the account ID included.
        Assert.Equal({"F20", CStr(rachunek), "7"}, {w("FPl_Nazwa"), w("FPl_BRaId"), w("FPl_Termin")})
        ' The JSON carries only the name, and the edit answers the same ID.
        Assert.Equal(id, U.Wywolaj("JK_edytuj_forme_platnosci", "_JSON", "{""FPl_Nazwa"":""F20 nowa""}", "_BRa_BRaID", CStr(id), "_KEY", klucz)("results")("BRa_BRaID"))
        Assert.Equal("F20 nowa", Lista("JK_pobierz_liste_form_platnosci_pagination", "FPl_FPlId = " & id, klucz).Single()("FPl_Nazwa"))
        Assert.Equal("F20 inna", Lista("JK_pobierz_liste_form_platnosci_pagination", "FPl_FPlId = " & inna, klucz).Single()("FPl_Nazwa"))
        Assert.Contains("Nie znaleziono", Blad(U.Wywolaj("JK_edytuj_forme_platnosci", "_JSON", "{""FPl_Nazwa"":""X""}", "_BRa_BRaID", "999999", "_KEY", klucz)))
        Assert.True(U.Wywolaj("JK_usun_forme_platnosci", "_BRa_BRaID", CStr(id), "_KEY", klucz)("success"))
        Assert.Empty(Lista("JK_pobierz_liste_form_platnosci_pagination", "FPl_FPlId = " & id, klucz))
        ' Only the target form is gone; the other is still listed once.
        Assert.Single(Lista("JK_pobierz_liste_form_platnosci_pagination", "FPl_FPlId = " & inna, klucz))
    End Sub

    <Fact>
    Public Sub J21_listy_kontrahentow()
        Dim klucz = U.Klucz()
        ' Two of the three contractors are in Kraków, so totalcount below is 2.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nazwa1, Knt_Miasto) VALUES ('L21_A', 'Alfa', 'Gdańsk'), ('L21_B', 'Beta', 'Kraków'), ('L21_C', 'Gamma', 'Kraków')")
        ' The Kraków matches sorted DESC are L21_C then L21_B. _Od 1 skips L21_C, so the one-row
        ' page holds L21_B.
        Dim strona = U.Wywolaj("JK_pobierz_liste_kontrahentow_pagination", "_Kolumny", "Knt_Kod", "_Warunek", "Knt_Kod like 'L21%' and Knt_Miasto = 'Kraków'",
                               "_Sortowanie", "Knt_Kod DESC", "_Od", "1", "_Ile", "1", "_KEY", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal("L21_B", Wiersze(strona).Single()("Knt_Kod"))
        ' The plain list takes no _Od or _Ile and answers every match. Sorted by code, it gives
        ' the names Alfa, Beta, Gamma.
        Dim wszystkie = U.Wywolaj("JK_pobierz_liste_kontrahentow", "_Kolumny", "Knt_Kod, Knt_Nazwa1", "_Warunek", "Knt_Kod like 'L21%'", "_Sortowanie", "Knt_Kod", "_KEY", klucz)
        Assert.Equal({"Alfa", "Beta", "Gamma"}, Wiersze(wszystkie).Select(Function(k) CStr(k("Knt_Nazwa1"))).ToArray())
        ' The filter does not restrict by code, so Single holds only while no other contractor in
        ' the database is named Beta.
        Dim json = U.Wywolaj("JK_JSON_pobierz_liste_kontrahentow", "_Kolumny", "", "_Warunek", "Knt_Nazwa1 = 'Beta'", "_Sortowanie", "", "_KEY", klucz)
        Assert.Equal("L21_B", Wiersze(json).Single()("Knt_Kod"))
        ' A non-numeric _Od is refused with the same message shape as in J19.
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false", Blad(U.Wywolaj("JK_pobierz_liste_kontrahentow_pagination",
            "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "x", "_Ile", "1", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J22_kontrahent_z_adresem_i_NIP_dodany_zmieniony_usuniety()
        Dim klucz = U.Klucz()
        ' NIP, country, address and the supplier flag are all sent as strings.
        Dim dane = "{""Knt_Kod"":""K22"",""Knt_Nazwa1"":""Firma 22"",""Knt_NipE"":""5260001246"",""Knt_NipKraj"":""PL"",""Knt_Miasto"":""Poznań""," &
                   """Knt_Ulica"":""Długa"",""Knt_NrDomu"":""5"",""Knt_KodPocztowy"":""60-001"",""Knt_Rodzaj_Dostawca"":""1""}"
        ' The ID key is spelled KnT_KnTID, with mixed case, in the answer.
        Dim id As Integer = U.Wywolaj("JK_dodaj_kontrahenta", "_JSON", dane, "_KEY", klucz)("results")("KnT_KnTID")
        Dim w = Lista("JK_pobierz_liste_kontrahentow_pagination", "Knt_KntId = " & id, klucz).Single()
        Assert.Equal({"K22", "5260001246", "PL", "Poznań", "Długa", "5", "60-001", "1"},
                     {w("Knt_Kod"), w("Knt_NipE"), w("Knt_NipKraj"), w("Knt_Miasto"), w("Knt_Ulica"), w("Knt_NrDomu"), w("Knt_KodPocztowy"), w("Knt_Rodzaj_Dostawca")})
        ' The JSON add variant answers in the same shape when read through Wywolaj.
        Dim id2 As Integer = U.Wywolaj("JK_JSON_dodaj_kontrahenta", "_JSON", "{""Knt_Kod"":""K22J"",""Knt_Nazwa1"":""Json""}", "_KEY", klucz)("results")("KnT_KnTID")
        Assert.Equal("K22J", Lista("JK_pobierz_liste_kontrahentow_pagination", "Knt_KntId = " & id2, klucz).Single()("Knt_Kod"))
        ' The edit carries only city and NIP; the street check below shows that fields left out
        ' keep their old values.
        Assert.True(U.Wywolaj("JK_edytuj_kontrahenta", "_JSON", "{""Knt_Miasto"":""Łódź"",""Knt_NipE"":""1234563218""}", "_KnT_KnTID", CStr(id), "_KEY", klucz)("success"))
        w = Lista("JK_pobierz_liste_kontrahentow_pagination", "Knt_KntId = " & id, klucz).Single()
        Assert.Equal({"Łódź", "1234563218", "Długa"}, {w("Knt_Miasto"), w("Knt_NipE"), w("Knt_Ulica")})
        Assert.Contains("Nie znaleziono", Blad(U.Wywolaj("JK_edytuj_kontrahenta", "_JSON", "{""Knt_Miasto"":""X""}", "_KnT_KnTID", "999999", "_KEY", klucz)))
        Assert.True(U.Wywolaj("JK_usun_kontrahenta", "_KnT_KnTID", CStr(id), "_KEY", klucz)("success"))
        ' Deleting id leaves id2, which the next line finds once.
        Assert.Empty(Lista("JK_pobierz_liste_kontrahentow_pagination", "Knt_KntId = " & id, klucz))
        Assert.Single(Lista("JK_pobierz_liste_kontrahentow_pagination", "Knt_KntId = " & id2, klucz))
        ' "1x" is rejected as a whole; a leading digit does not make it an integer.
        Assert.Equal("JK_usun_kontrahenta - Liczba: 1x nie jest typu Integer", Blad(U.Wywolaj("JK_usun_kontrahenta", "_KnT_KnTID", "1x", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J23_rachunki_kontrahenta_w_schemacie_platnosci()
        Dim klucz = U.Klucz()
        ' The bank-name row whose number is passed as _BNa_Numer in both adds below.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.BnkNazwy (BNa_Numer, BNa_Akronim) VALUES ('10201026', 'PKO23')")
        Dim knt As Integer = U.Wywolaj("JK_dodaj_kontrahenta", "_JSON", "{""Knt_Kod"":""K23"",""Knt_Nazwa1"":""Firma 23""}", "_KEY", klucz)("results")("KnT_KnTID")
        Assert.True(U.Wywolaj("JK_dodaj_rachunek_KNT", "_KntID", CStr(knt), "_Fpl_Nazwa", "przelew", "_BNa_Numer", "10201026", "_Opis", "Główny",
                              "_RachunekNr", "11 1020 1026 0000 1102 0000 0001", "_KEY", klucz)("success"))
        ' The JSON variant writes its JSON alone.
        Assert.StartsWith("{""success"":true", U.Tekst("JK_JSON_dodaj_rachunek_KNT", "_KntID", CStr(knt), "_Fpl_Nazwa", "przelew", "_BNa_Numer", "10201026", "_Opis", "Drugi",
                                                      "_RachunekNr", "22 1020 1026 0000 1102 0000 0002", "_KEY", klucz))
        ' Rows are read straight from the payment schema of subject type 1, ordered by their
        ' sequence number.
        Dim sch = U.SQL("CDN_Firma_Demo", "SELECT Spl_LiczbaPorz, Spl_Opis, Spl_BNaNumer, Spl_RachunekNr FROM CDN.SchematPlatnosci WHERE Spl_PodmiotTyp = 1 AND Spl_PodmiotId = " & knt & " ORDER BY Spl_LiczbaPorz")
        ' Each row joined with "|" gives sequence|description|bank number|account. The second add
        ' gets 2, so sequence numbers count up per contractor in the order the accounts were
        ' added.
        Assert.Equal({"1|Główny|10201026|11 1020 1026 0000 1102 0000 0001", "2|Drugi|10201026|22 1020 1026 0000 1102 0000 0002"},
                     sch.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
        ' A bad key fails with the expired-session message, even with empty fields.
        Assert.Equal("Sesja wygasła.", Blad(U.Wywolaj("JK_dodaj_rachunek_KNT", "_KntID", CStr(knt), "_Fpl_Nazwa", "", "_BNa_Numer", "", "_Opis", "", "_RachunekNr", "1", "_KEY", "zly")))
    End Sub

    <Fact>
    Public Sub J24_listy_dokumentow_i_ich_elementy()
        Dim klucz = U.Klucz()
        Dim id = Dokument("L24/1")
        ' The only document of type 301, left out by the filter below but counted by the full
        ' list.
        Dokument("L24/2", 301)
        Dokument("L24/3")
        ' The type-302 matches sorted DESC are L24/3 then L24/1. _Od 1 with _Ile 5 leaves just
        ' L24/1, while totalcount is 2.
        Dim strona = U.Wywolaj("JK_pobierz_liste_dokumentow_pagination", "_Kolumny", "TrN_NumerPelny", "_Warunek", "TrN_NumerPelny like 'L24%' and TrN_TypDokumentu = 302",
                               "_Sortowanie", "TrN_NumerPelny DESC", "_Od", "1", "_Ile", "5", "_KEY", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal("L24/1", Wiersze(strona).Single()("TrN_NumerPelny"))
        ' The filter has no type, so all three documents come back.
        Dim wszystkie = U.Wywolaj("JK_pobierz_liste_dokumentow", "_Kolumny", "", "_Warunek", "TrN_NumerPelny like 'L24%'", "_Sortowanie", "TrN_TrNID", "_KEY", klucz)
        Assert.Equal(3, Wiersze(wszystkie).Length)
        ' Items are nested under the first result's Pozycje_Dokumentu, and _Kolumny limits their
        ' fields.
        Dim elementy = U.Wywolaj("JK_pobierz_elementy_dokumentu", "_Kolumny", "TrE_Lp, TrE_TwrKod", "_TRN_TRNID", CStr(id), "_KEY", klucz)
        Assert.Equal({"T1", "T2"}, CType(elementy("results")(0)("Pozycje_Dokumentu"), Object()).Select(Function(e) CStr(e("TrE_TwrKod"))).ToArray())
        Assert.Equal("JK_pobierz_elementy_dokumentu - Liczba: x nie jest typu Integer", Blad(U.Wywolaj("JK_pobierz_elementy_dokumentu", "_Kolumny", "", "_TRN_TRNID", "x", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J26_usuniety_dokument_znika_z_listy()
        Dim klucz = U.Klucz()
        Dim id = Dokument("D26/1")
        Dim zostaje = Dokument("D26/2")
        ' Only the first document is deleted; the second one checks that nothing else goes with
        ' it.
        Assert.True(U.Wywolaj("JK_usun_dokumentHA", "_TrN_TrNID", CStr(id), "_KEY", klucz)("success"))
        Assert.Equal({"D26/2"}, Lista("JK_pobierz_liste_dokumentow_pagination", "TrN_NumerPelny like 'D26%'", klucz).Select(Function(d) CStr(d("TrN_NumerPelny"))).ToArray())
        ' The deleted document's items are removed with it.
        Assert.Empty(U.SQL("CDN_Firma_Demo", "SELECT * FROM CDN.TraElem WHERE TrE_TrNID = " & id).Rows)
        ' The other document keeps both items written by Dokument.
        Assert.Equal(2, U.SQL("CDN_Firma_Demo", "SELECT * FROM CDN.TraElem WHERE TrE_TrNID = " & zostaje).Rows.Count)
        ' "2.5" is refused, so a decimal is not taken as an ID.
        Assert.Equal("JK_usun_dokumentHA - Liczba: 2.5 nie jest typu Integer", Blad(U.Wywolaj("JK_usun_dokumentHA", "_TrN_TrNID", "2.5", "_KEY", klucz)))
    End Sub

    <Fact>
    Public Sub J27_spiete_dokumenty_maja_relacje_w_obie_strony()
        Dim klucz = U.Klucz()
        Dim lewy = Dokument("Z27/L", 302)
        Dim prawy = Dokument("Z27/P", 306)
        ' Links a type-302 document with a type-306 one, passing each ID with its type.
        Assert.True(U.Wywolaj("JK_zepnij_dokumenty", "_Lewe_ID_Dokumentu", CStr(lewy), "_TypDokumentu_Lewego", "302", "_Prawe_ID_Dokumentu", CStr(prawy),
                              "_TypDokumentu_Prawego", "306", "_KEY", klucz)("success"))
        ' Ordering by the header type puts the 302 side first.
        Dim rel = U.SQL("CDN_Firma_Demo", "SELECT TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId FROM CDN.TraNagRelacje WHERE TrR_TrNId IN (" & lewy & ", " & prawy & ") ORDER BY TrR_TrNTyp")
        ' One link gives two rows, one seen from each document, each pointing at the other's type
        ' and ID.
        Assert.Equal({"302|" & lewy & "|306|" & prawy, "306|" & prawy & "|302|" & lewy}, rel.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
        ' A non-number fails before the insert; the ERP login is given back, so the next job answers.
        Assert.False(U.Wywolaj("JK_zepnij_dokumenty", "_Lewe_ID_Dokumentu", "abc", "_TypDokumentu_Lewego", "302", "_Prawe_ID_Dokumentu", CStr(prawy),
                               "_TypDokumentu_Prawego", "306", "_KEY", klucz)("success"))
        ' Still two rows, so the failed call added no relation.
        Assert.Equal(2, U.SQL("CDN_Firma_Demo", "SELECT * FROM CDN.TraNagRelacje WHERE TrR_TrNId IN (" & lewy & ", " & prawy & ")").Rows.Count)
        ' The left document can be deleted while its relation rows exist.
        Assert.True(U.Wywolaj("JK_usun_dokumentHA", "_TrN_TrNID", CStr(lewy), "_KEY", klucz)("success"))
    End Sub

    <Fact>
    Public Sub J29_zaksiegowany_dokument_w_zapisach_KH()
        Dim klucz = U.Klucz()
        Dim id = Dokument("K29/1")
        ' Posts the type-302 document on the given date with _SKN_SKNID 1, and answers the new
        ' DeN_DeNId.
        Dim odp = U.Wywolaj("JK_ksieguj_HA_do_KH", "_TypDok", "302", "_DataKs", "2026-03-15", "_TrN_TrNID", CStr(id), "_SKN_SKNID", "1", "_KEY", klucz)
        Dim den As Integer = odp("results")("DeN_DeNId")
        ' The date sent as _DataKs is the one stored in DeN_DataDok, so both conditions must
        ' match.
        Dim zapis = Lista("JK_pobierz_liste_zapisow_kh_pagination", "DeN_DeNId = " & den & " and DeN_DataDok = '2026-03-15'", klucz).Single()
        ' The entry takes the document's full number, and its subject ID 1 comes from the header
        ' written by Dokument.
        Assert.Equal({"K29/1", "1"}, {zapis("DeN_Dokument"), zapis("DeN_PodmiotId")})
        ' Declaring type 301 for a 302 document fails with an error naming 301.
        Assert.Contains("nie jest typu 301", Blad(U.Wywolaj("JK_ksieguj_HA_do_KH", "_TypDok", "301", "_DataKs", "2026-03-15", "_TrN_TrNID", CStr(id), "_SKN_SKNID", "1", "_KEY", klucz)))
        ' A date that cannot be parsed is refused before any posting.
        Assert.Equal("_DataKs nie jest typu DATETIME", Blad(U.Wywolaj("JK_ksieguj_HA_do_KH", "_TypDok", "302", "_DataKs", "jutro", "_TrN_TrNID", CStr(id), "_SKN_SKNID", "1", "_KEY", klucz)))
    End Sub
End Class
