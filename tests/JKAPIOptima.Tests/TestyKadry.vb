Imports Xunit

' J54-J70: employees, employment records, payroll lists, payouts, absences, absence limits,
' civil-law contracts, allowances and the HR dictionaries. Every write job is followed by
' another job, which answers only when the write released the ERP lock.
<Collection("Usluga")>
Public Class TestyKadry
    Private ReadOnly U As Usluga

    ''' <summary>
    ''' xUnit supplies the Usluga instance through this constructor, since the class belongs to the
    ''' "Usluga" collection; no test builds its own.
    ''' </summary>
    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    ''' <summary>
    ''' Calls a paged list job. _Od is a zero-based count of rows to skip and _Ile is the page size,
    ''' as the results show: three rows sorted DESC with _Od "1" and _Ile "1" give the middle row.
    ''' Both go as strings, so a test can send "x" or "-" and reach the IsNumeric check, whose
    ''' message echoes both values. "totalcount" counts every row that matches the filter, not just
    ''' the page.
    ''' </summary>
    Private Function Lista(metoda As String, kolumny As String, warunek As String, sortowanie As String, od As String, ile As String, klucz As String) As Object
        Return U.Wywolaj(metoda, "_Kolumny", kolumny, "_Warunek", warunek, "_Sortowanie", sortowanie, "_Od", od, "_Ile", ile, "_KEY", klucz)
    End Function

    ''' <summary>
    ''' Calls the unpaged variant of a list job with the same column, filter and key parameters, an
    ''' empty sort and no _Od or _Ile.
    ''' </summary>
    Private Function Bez(metoda As String, kolumny As String, warunek As String, klucz As String) As Object
        Return U.Wywolaj(metoda, "_Kolumny", kolumny, "_Warunek", warunek, "_Sortowanie", "", "_KEY", klucz)
    End Function

    ''' <summary>
    ''' Reads a new record's ID from a successful write reply. When the reply fails and "results" is
    ''' a dictionary with an "error" entry, that text becomes the assertion message; AndAlso keeps
    ''' ContainsKey from running on any other shape of "results".
    ''' </summary>
    Private Shared Function Nr(odp As Object, nazwa As String) As Integer
        Assert.True(odp("success"), CStr(If(TypeOf odp("results") Is Dictionary(Of String, Object) AndAlso odp("results").ContainsKey("error"), odp("results")("error"), "")))
        ' CInt converts the late-bound value to Integer, so callers can compare it with the IDs
        ' they pass back in.
        Return CInt(odp("results")(nazwa))
    End Function

    ''' <summary>
    ''' An empty query counts as a failure, not an empty list: success is false and the error starts
    ''' with "Brak rekordów". The tests call it after deletes to show that the row is gone.
    ''' </summary>
    Private Shared Sub Brak(odp As Object)
        Assert.False(odp("success"))
        Assert.StartsWith("Brak rekordów", CStr(odp("results")("error")))
    End Sub

    ' An error answer, read as text: it starts as one and holds the fragment.
    Private Sub BladTekst(tresc As String, fragment As String)
        ' Matches an exact prefix with no space after the brace, so it needs "success" to be the
        ' first key of the serialized reply.
        Assert.StartsWith("{""success"":false", tresc)
        Assert.Contains(fragment, tresc)
    End Sub

    ''' <summary>
    ''' JavaScriptSerializer.DeserializeObject turns a JSON object into a Dictionary(Of String,
    ''' Object) and an array into Object(), so a raw Tekst reply can go through Nr and be indexed by
    ''' key.
    ''' </summary>
    Private Shared Function Json(tresc As String) As Object
        Return New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(tresc)
    End Function

    ''' <summary>
    ''' Adds an employee with the given code, the given surname and the first name "Jan", and
    ''' returns PRA_PraId. The JSON is built by concatenation, so kod and nazwisko must hold no
    ''' double quotes or backslashes.
    ''' </summary>
    Private Function Pracownik(klucz As String, kod As String, nazwisko As String) As Integer
        Return Nr(U.Wywolaj("JK_dodaj_pracownika", "_JSON", "{""PRE_Kod"":""" & kod & """,""PRE_Nazwisko"":""" & nazwisko & """,""PRE_Imie1"":""Jan""}", "_KEY", klucz), "PRA_PraId")
    End Function

    Private Function Wstaw(sql As String) As Integer
        Return CInt(U.SQL("CDN_Firma_Demo", sql & "; SELECT @@IDENTITY").Rows(0)(0))
    End Function

    <Fact>
    Public Sub J54_lista_pracownikow_stronicowana_z_filtrem()
        ' A fresh session key for this test, which every call passes as _KEY; J61 shows that an
        ' unknown key answers "Sesja wygasła.".
        Dim klucz = U.Klucz()
        For Each kod In {"L54A", "L54B", "L54C"}
            Pracownik(klucz, kod, "Nazwisko " & kod)
        Next
        ' Sorted DESC, the rows are L54C, L54B and L54A. _Od "1" skips L54C and _Ile "1" takes
        ' L54B, while totalcount stays 3. The list reads PRI_ columns even though the employee was
        ' added with PRE_ fields.
        Dim strona = Lista("JK_pobierz_liste_pracownikow_pagination", "PRI_Kod, PRI_Nazwisko", "PRI_Kod like 'L54%'", "PRI_Kod DESC", "1", "1", klucz)
        Assert.Equal(3, strona("totalcount"))
        Assert.Equal(1, strona("results").Length)
        Assert.Equal("L54B", strona("results")(0)("PRI_Kod"))
        Dim cala = Bez("JK_pobierz_liste_pracownikow", "PRI_Nazwisko", "PRI_Kod = 'L54C'", klucz)
        Assert.Equal("Nazwisko L54C", cala("results")(0)("PRI_Nazwisko"))
        ' Only _Od is bad here, yet the message names both values, because a single check covers
        ' the pair.
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false",
                     Lista("JK_pobierz_liste_pracownikow_pagination", "", "", "", "x", "1", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J55_pracownik_dodany_zmieniony_usuniety_w_J54_i_J56()
        Dim klucz = U.Klucz()
        Dim id = Pracownik(klucz, "P55", "Kowalski")
        ' A JSON without PRE_Kod is refused with this exact message.
        Assert.Equal("Brak wymaganego pola PRE_Kod.", U.Wywolaj("JK_dodaj_pracownika", "_JSON", "{""PRE_Nazwisko"":""X"",""PRE_Imie1"":""Y""}", "_KEY", klucz)("results")("error"))
        Assert.Equal(id, Nr(U.Wywolaj("JK_edytuj_pracownika", "_JSON", "{""PRE_Nazwisko"":""Nowak""}", "_PRE_PraId", id, "_KEY", klucz), "PRA_PraId"))
        ' An unknown ID fails with an error that names PRA_PraId=999999, even though the call
        ' passed _PRE_PraId.
        Assert.Contains("PRA_PraId=999999", U.Wywolaj("JK_edytuj_pracownika", "_JSON", "{""PRE_Nazwisko"":""X""}", "_PRE_PraId", "999999", "_KEY", klucz)("results")("error"))
        ' The surname changes while the first name "Jan" stays, so the edit only touches fields
        ' present in the JSON.
        Dim lista = Bez("JK_pobierz_liste_pracownikow", "PRI_Kod, PRI_Nazwisko, PRI_Imie1", "PRI_PraId = " & id, klucz)
        Assert.Equal("Nowak", lista("results")(0)("PRI_Nazwisko"))
        Assert.Equal("Jan", lista("results")(0)("PRI_Imie1"))
        ' The employment-record job shows the same employee under PRE_ columns, including the
        ' edited surname.
        Dim etat = Bez("JK_pobierz_etaty_pracownika", "PRE_Kod, PRE_Nazwisko", "PRE_PraId = " & id, klucz)
        Assert.Equal("P55", etat("results")(0)("PRE_Kod"))
        Assert.Equal("Nowak", etat("results")(0)("PRE_Nazwisko"))
        ' A non-integer ID is refused, and the message starts with the job name.
        Assert.Equal("JK_usun_pracownika - Liczba: x nie jest typu Integer", U.Wywolaj("JK_usun_pracownika", "_PRA_PraId", "x", "_KEY", klucz)("results")("error"))
        Assert.True(U.Wywolaj("JK_usun_pracownika", "_PRA_PraId", id, "_KEY", klucz)("success"))
        ' After the delete, both the employee list and the employment records report no rows.
        Brak(Bez("JK_pobierz_liste_pracownikow", "", "PRI_PraId = " & id, klucz))
        Brak(Bez("JK_pobierz_etaty_pracownika", "", "PRE_PraId = " & id, klucz))
    End Sub

    <Fact>
    Public Sub J56_etaty_pracownika_stronicowane_z_filtrem()
        Dim klucz = U.Klucz()
        For Each kod In {"E56A", "E56B"}
            Pracownik(klucz, kod, "Etat " & kod)
        Next
        ' In ascending order the rows are E56A and E56B; skipping one leaves E56B, and totalcount
        ' is 2.
        Dim strona = Lista("JK_pobierz_etaty_pracownika_pagination", "PRE_Kod", "PRE_Kod like 'E56%'", "PRE_Kod", "1", "1", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal("E56B", strona("results")(0)("PRE_Kod"))
        Assert.Equal("Etat E56A", Bez("JK_pobierz_etaty_pracownika", "PRE_Nazwisko", "PRE_Kod = 'E56A'", klucz)("results")(0)("PRE_Nazwisko"))
        ' "0" passes as numeric and only "y" fails, yet both values appear in the message.
        Assert.Equal("IsNumeric(_Od:=0)=false or IsNumeric(_Ile:=y)=false",
                     Lista("JK_pobierz_etaty_pracownika_pagination", "", "", "", "0", "y", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J57_lista_list_plac_stronicowana_z_filtrem()
        Dim klucz = U.Klucz()
        For Each nazwa In {"LP57 styczeń", "LP57 luty", "LP57 marzec"}
            ' Nr is called only for its success assertion; the IDs are discarded.
            Nr(U.Wywolaj("JK_dodaj_liste_plac", "_JSON", "{""LPL_Nazwa"":""" & nazwa & """,""LPL_DataOd"":""2026-01-01""}", "_KEY", klucz), "LPL_LplId")
        Next
        ' Sorted by name, the order is luty, marzec, styczeń. _Od "1" skips luty and _Ile "2"
        ' takes the other two, while totalcount is 3.
        Dim strona = Lista("JK_pobierz_liste_list_plac_pagination", "LPL_Nazwa", "LPL_Nazwa like 'LP57%'", "LPL_Nazwa", "1", "2", klucz)
        Assert.Equal(3, strona("totalcount"))
        ' results must be cast to Object() before LINQ's Select can run; each row is then indexed
        ' late-bound.
        Assert.Equal({"LP57 marzec", "LP57 styczeń"}, CType(strona("results"), Object()).Select(Function(r) CStr(r("LPL_Nazwa"))).ToArray())
        ' Dates come back as text in the form dd.MM.yyyy HH:mm:ss, with midnight when no time was
        ' sent.
        Assert.Equal("01.01.2026 00:00:00", Bez("JK_pobierz_liste_list_plac", "LPL_DataOd", "LPL_Nazwa = 'LP57 luty'", klucz)("results")(0)("LPL_DataOd"))
        ' "-" is not numeric; only the echoed fragment is checked.
        Assert.Contains("_Od:=-", Lista("JK_pobierz_liste_list_plac_pagination", "", "", "", "-", "1", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J58_lista_plac_dodana_zmieniona_usunieta()
        Dim klucz = U.Klucz()
        Dim id = Nr(U.Wywolaj("JK_dodaj_liste_plac", "_JSON", "{""LPL_Nazwa"":""LP58"",""LPL_DataOd"":""2026-01-01"",""LPL_DataDo"":""2026-01-31"",""LPL_Tryb"":""0""}", "_KEY", klucz), "LPL_LplId")
        ' An unreadable date fails; the reply is read as raw text and must echo the bad value.
        BladTekst(U.Tekst("JK_dodaj_liste_plac", "_JSON", "{""LPL_Nazwa"":""X"",""LPL_DataOd"":""nie data""}", "_KEY", klucz), "nie data")
        ' Only the name and end date are sent, so the start date stays 01.01.2026 in the read-back
        ' below.
        Assert.Equal(id, Nr(U.Wywolaj("JK_edytuj_liste_plac", "_JSON", "{""LPL_Nazwa"":""LP58b"",""LPL_DataDo"":""2026-02-28""}", "_LPL_LplId", id, "_KEY", klucz), "LPL_LplId"))
        Assert.Contains("LPL_LplId=999999", U.Wywolaj("JK_edytuj_liste_plac", "_JSON", "{""LPL_Nazwa"":""X""}", "_LPL_LplId", "999999", "_KEY", klucz)("results")("error"))
        Dim lista = Bez("JK_pobierz_liste_list_plac", "LPL_Nazwa, LPL_DataOd, LPL_DataDo", "LPL_LplId = " & id, klucz)
        Assert.Equal("LP58b", lista("results")(0)("LPL_Nazwa"))
        Assert.Equal("01.01.2026 00:00:00", lista("results")(0)("LPL_DataOd"))
        Assert.Equal("28.02.2026 00:00:00", lista("results")(0)("LPL_DataDo"))
        ' The ID is checked for Integer before anything else, and the job name leads the message.
        Assert.Equal("JK_usun_liste_plac - Liczba: abc nie jest typu Integer", U.Wywolaj("JK_usun_liste_plac", "_LPL_LplId", "abc", "_KEY", klucz)("results")("error"))
        Assert.True(U.Wywolaj("JK_usun_liste_plac", "_LPL_LplId", id, "_KEY", klucz)("success"))
        Brak(Bez("JK_pobierz_liste_list_plac", "", "LPL_LplId = " & id, klucz))
    End Sub

    ' A payout of a new employee with two elements of an ordinary type and one of source 22.
    Private Function Wyplata(klucz As String, kod As String) As Integer()
        ' Only the employee is added through the service; the type, list, payout and elements
        ' below are inserted by SQL.
        Dim pra = Pracownik(klucz, kod, "Wypłata")
        ' A payout type of source 0, which the first two elements use.
        Dim twp = Wstaw("INSERT INTO CDN.TypWyplata (TWP_Akronim, TWP_Nazwa, TWP_RodzajZrodla, TWP_Wskaznik) VALUES ('" & kod & "', 'Wynagrodzenie', 0, 0)")
        ' A second type, of source 22, carries the third element; J61 shows its contributions left
        ' out of the company totals.
        Dim twp22 = Wstaw("INSERT INTO CDN.TypWyplata (TWP_Akronim, TWP_Nazwa, TWP_RodzajZrodla, TWP_Wskaznik) VALUES ('" & kod & "Z', 'Zasiłek', 22, 0)")
        Dim lpl = Wstaw("INSERT INTO CDN.ListyPlac (LPL_Nazwa, LPL_Tryb) VALUES ('" & kod & "', 0)")
        ' Gross 5000 and net 3600.50, dated 2026-01-31; J60 reads the net back as "3600,50".
        Dim wpl = Wstaw("INSERT INTO CDN.Wyplaty (WPL_LplId, WPL_PraId, WPL_Tryb, WPL_DataDok, WPL_Brutto, WPL_Netto) VALUES (" & lpl & ", " & pra & ", 0, '2026-01-31', 5000, 3600.50)")
        ' The elements use twp, twp and twp22 in that order. Each is worth 2500 and carries the
        ' same contribution amounts, for example 244 pension and 41.75 accident, so only the
        ' source tells them apart.
        For Each t In {twp, twp, twp22}
            U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.WypElementy (WPE_WplId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_SklEmerFirma, WPE_SklRentFirma, WPE_SklWypadFirma, WPE_SklFP, " &
                  "WPE_SklFGSP, WPE_SklChorFirma, WPE_SklZdrowFirma, WPE_SklFEP) VALUES (" & wpl & ", " & t & ", 'El " & t & "', 2500, 244, 162.5, 41.75, 61.25, 2.5, 0, 0, 0)")
        Next
        ' Index 0 is the employee ID and index 1 is the payout ID.
        Return {pra, wpl}
    End Function

    <Fact>
    Public Sub J60_wyplaty_i_ich_elementy()
        Dim klucz = U.Klucz()
        Dim w = Wyplata(klucz, "W60")
        ' The employee has exactly one payout, so totalcount is 1.
        Dim wyplaty = Bez("JK_pobierz_liste_wyplat_pracownikow", "WPL_WplId, WPL_Netto, WPL_DataDok", "WPL_PraId = " & w(0), klucz)
        Assert.Equal(1, wyplaty("totalcount"))
        Assert.Equal("3600,50", wyplaty("results")(0)("WPL_Netto"))
        Assert.Equal("31.01.2026 00:00:00", wyplaty("results")(0)("WPL_DataDok"))
        ' The elements come back nested: the first result row holds "Pozycje_wyplaty_pracownika",
        ' an array of all three, including the source-22 element.
        Dim elementy = U.Wywolaj("JK_pobierz_elementy_wyplaty_pracownika", "_Kolumny", "WPE_Nazwa, WPE_Wartosc", "_Warunek", "WPE_WplId = " & w(1), "_KEY", klucz)
        Assert.Equal(3, elementy("results")(0)("Pozycje_wyplaty_pracownika").Length)
        ' 2500 comes back with two decimals and a decimal comma.
        Assert.Equal("2500,00", elementy("results")(0)("Pozycje_wyplaty_pracownika")(0)("WPE_Wartosc"))
        ' No employee has ID -1, so the list reports that there are no records.
        Brak(Bez("JK_pobierz_liste_wyplat_pracownikow", "", "WPL_PraId = -1", klucz))
    End Sub

    <Fact>
    Public Sub J61_skladki_ZUS_firmy_bez_zrodla_22()
        Dim klucz = U.Klucz()
        Dim w = Wyplata(klucz, "W61")
        ' Only _Warunek and _KEY are sent; no column list is needed.
        Dim skladki = U.Wywolaj("JK_pobierz_skladki_firma_ZUS", "_Warunek", "WPL_PraId = " & w(0), "_KEY", klucz)
        ' 488,00 = 244 × 2. The two source-0 elements are summed and the source-22 element is left
        ' out; with it the total would be 732,00.
        Assert.Equal("488,00", skladki("results")(0)("WPE_SklEmerFirma"))
        ' Likewise, 41,75 × 2 = 83,50.
        Assert.Equal("83,50", skladki("results")(0)("WPE_SklWypadFirma"))
        ' The key is checked even when the filter is empty, and an unknown key yields this
        ' message.
        Assert.Equal("Sesja wygasła.", U.Wywolaj("JK_pobierz_skladki_firma_ZUS", "_Warunek", "", "_KEY", "zly")("results")("error"))
    End Sub

    ' An absence of the employee pra from od to 2026-03-06; answers the raw reply.
    Private Function Nieobecnosc(klucz As String, pra As Integer, od As String) As String
        ' Each call inserts another 'UW' type and another title 110, so two calls create two pairs
        ' of dictionary rows with distinct IDs.
        Dim tnb = Wstaw("INSERT INTO CDN.TypNieobec (TNB_Akronim, TNB_Nazwa) VALUES ('UW', 'Urlop')")
        Dim tyu = Wstaw("INSERT INTO CDN.TytUbezp (TYU_TyUb4, TYU_Opis) VALUES (110, 'Pracownik')")
        ' The IDs go as JSON strings; the period ends 2026-03-06 with 5 working days. Returning
        ' raw text lets a caller either parse it with Json or check an error with BladTekst.
        Return U.Tekst("JK_dodaj_nieobecnosc", "_JSON", "{""PNB_PraId"":""" & pra & """,""PNB_TnbId"":""" & tnb & """,""PNB_TyuId"":""" & tyu &
                       """,""PNB_OkresOd"":""" & od & """,""PNB_OkresDo"":""2026-03-06"",""PNB_Opis"":""urlop"",""PNB_DniPracy"":""5""}", "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J62_nieobecnosci_stronicowane_z_filtrem()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "N62", "Nieobecny")
        ' The two absences start on 2026-03-02 and 2026-03-03.
        Dim id = Nr(Json(Nieobecnosc(klucz, pra, "2026-03-02")), "PNB_PnbId")
        Nr(Json(Nieobecnosc(klucz, pra, "2026-03-03")), "PNB_PnbId")
        ' DESC by start date puts 03-03 first; skipping one leaves the 03-02 absence, which is id.
        Dim strona = Lista("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", "PNB_PnbId, PNB_OkresOd", "PNB_PraId = " & pra, "PNB_OkresOd DESC", "1", "1", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal(1, strona("results").Length)
        ' List IDs come back as text, so id is compared through CStr.
        Assert.Equal(CStr(id), strona("results")(0)("PNB_PnbId"))
        Assert.Equal("02.03.2026 00:00:00", strona("results")(0)("PNB_OkresOd"))
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=1)=false",
                     Lista("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", "", "", "", "x", "1", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J63_nieobecnosc_dodana_zmieniona_usunieta()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "N63", "Nieobecny")
        Dim id = Nr(Json(Nieobecnosc(klucz, pra, "2026-03-02")), "PNB_PnbId")
        ' An unreadable start date fails and the reply echoes the value.
        BladTekst(Nieobecnosc(klucz, pra, "nie data"), "nie data")
        ' _Od "0" with _Ile "0" still returns the matching row.
        Dim dodana = Lista("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", "PNB_PraId, PNB_Opis", "PNB_PnbId = " & id, "", "0", "0", klucz)
        Assert.Equal(CStr(pra), dodana("results")(0)("PNB_PraId"))
        ' The edit changes the description and end date and returns the same ID.
        Assert.Equal(id, Nr(U.Wywolaj("JK_edytuj_nieobecnosc", "_JSON", "{""PNB_Opis"":""urlop zmieniony"",""PNB_OkresDo"":""2026-03-09""}", "_PNB_PnbId", id, "_KEY", klucz), "PNB_PnbId"))
        Assert.Contains("PNB_PnbId=999999", U.Wywolaj("JK_edytuj_nieobecnosc", "_JSON", "{""PNB_Opis"":""x""}", "_PNB_PnbId", "999999", "_KEY", klucz)("results")("error"))
        Dim zmieniona = Lista("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", "PNB_OkresDo, PNB_Opis", "PNB_PnbId = " & id, "", "0", "0", klucz)
        Assert.Equal("urlop zmieniony", zmieniona("results")(0)("PNB_Opis"))
        Assert.Equal("09.03.2026 00:00:00", zmieniona("results")(0)("PNB_OkresDo"))
        ' "1.5" is numeric but not an Integer, so it is refused.
        Assert.Equal("JK_usun_nieobecnosc - Liczba: 1.5 nie jest typu Integer", U.Wywolaj("JK_usun_nieobecnosc", "_PNB_PnbId", "1.5", "_KEY", klucz)("results")("error"))
        Assert.True(U.Wywolaj("JK_usun_nieobecnosc", "_PNB_PnbId", id, "_KEY", klucz)("success"))
        ' Once id is deleted the employee has no absences left, which shows the failed add above
        ' created no record.
        Brak(Lista("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", "", "PNB_PraId = " & pra, "", "0", "0", klucz))
    End Sub

    ' A limit of the type lnb for the employee pra in 2026.
    Private Function Limit(klucz As String, pra As Integer, lnb As Integer) As Integer
        ' The employee goes as a separate _PLN_PraID parameter (capital D). The JSON holds the
        ' limit type, year 2026, the full-year period and NaZadanie 4. The function returns
        ' PLN_PlnId.
        Return Nr(U.Wywolaj("JK_dodaj_limit_pracownika", "_PLN_PraID", pra, "_JSON", "{""PLN_LnbId"":""" & lnb &
                            """,""PLN_Rok"":""2026"",""PLN_OkresOd"":""2026-01-01"",""PLN_OkresDo"":""2026-12-31"",""NaZadanie"":""4""}", "_KEY", klucz), "PLN_PlnId")
    End Function

    <Fact>
    Public Sub J64_typy_limitow_limity_pracownika_i_ich_daty()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "L64", "Limitowy")
        ' Two limit types are created, and the second one is hourly (LNB_Godzinowy 1), which the
        ' dates job reports back.
        Dim lnb = Wstaw("INSERT INTO CDN.LimitNieobec (LNB_Akronim, LNB_Nazwa, LNB_Godzinowy) VALUES ('L64', 'Urlop 64', 0)")
        Dim lnb2 = Wstaw("INSERT INTO CDN.LimitNieobec (LNB_Akronim, LNB_Nazwa, LNB_Godzinowy) VALUES ('L64B', 'Opieka 64', 1)")
        ' By acronym, L64 precedes L64B; skipping one leaves L64B, with totalcount 2.
        Dim typy = Lista("JK_pobierz_liste_limitow_nieobecnosci_pagination", "LNB_Akronim", "LNB_Akronim like 'L64%'", "LNB_Akronim", "1", "1", klucz)
        Assert.Equal(2, typy("totalcount"))
        Assert.Equal("L64B", typy("results")(0)("LNB_Akronim"))
        Limit(klucz, pra, lnb)
        Dim id2 = Limit(klucz, pra, lnb2)
        ' Sorted by PLN_LnbId, lnb comes before lnb2 because it was inserted first. Skipping one
        ' leaves id2, with NaZadanie "4".
        Dim limity = Lista("JK_pobierz_liste_limitow_pracownika_pagination", "PLN_PlnId, PLN_NaZadanie", "PLN_PraId = " & pra, "PLN_LnbId", "1", "1", klucz)
        Assert.Equal(2, limity("totalcount"))
        Assert.Equal(CStr(id2), limity("results")(0)("PLN_PlnId"))
        Assert.Equal("4", limity("results")(0)("PLN_NaZadanie"))
        ' Takes the employee and the limit type as two numeric parameters and answers the type's
        ' hourly flag together with the limit's period.
        Dim daty = U.Wywolaj("JK_pobierz_daty_limitow_pracownika", "_PLN_PraId", pra, "_PLN_LnbId", lnb2, "_KEY", klucz)
        Assert.Equal("1", daty("results")(0)("LNB_Godzinowy"))
        Assert.Equal("31.12.2026 00:00:00", daty("results")(0)("PLN_OkresDo"))
        ' The same combined IsNumeric check as in the list jobs, applied here to the two ID
        ' parameters.
        Assert.Equal("IsNumeric(_PLN_PraId:=x)=false or IsNumeric(_PLN_LnbId:=1)=false",
                     U.Wywolaj("JK_pobierz_daty_limitow_pracownika", "_PLN_PraId", "x", "_PLN_LnbId", "1", "_KEY", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J65_limit_dodany_zmieniony_przeliczony_usuniety()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "L65", "Limitowy")
        Dim id = Limit(klucz, pra, Wstaw("INSERT INTO CDN.LimitNieobec (LNB_Akronim, LNB_Nazwa) VALUES ('L65', 'Urlop 65')"))
        ' A non-numeric employee ID is refused with this message even though the JSON is empty.
        Assert.Equal("IsNumeric(_PLN_PraID:=abc)=false", U.Wywolaj("JK_dodaj_limit_pracownika", "_PLN_PraID", "abc", "_JSON", "{}", "_KEY", klucz)("results")("error"))
        Assert.Equal(CStr(id), Lista("JK_pobierz_liste_limitow_pracownika_pagination", "PLN_PlnId", "PLN_PraId = " & pra, "", "0", "0", klucz)("results")(0)("PLN_PlnId"))
        ' The edit must log out of the ERP: the next job waits for the lock otherwise.
        Assert.Equal(id, Nr(U.Wywolaj("JK_edytuj_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", pra, "_JSON", "{""PLN_NaZadanie"":""2"",""PLN_EkwiwalentF"":""1,5""}", "_KEY", klucz), "PLN_PlnId"))
        ' The edit checks the employee ID too; the message names _PLN_PraID although the call
        ' sends _PLN_PraId.
        Assert.Contains("_PLN_PraID:=x", U.Wywolaj("JK_edytuj_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", "x", "_JSON", "{}", "_KEY", klucz)("results")("error"))
        ' Recalculation takes the employee and the limit and answers the limit ID.
        Assert.Equal(id, Nr(U.Wywolaj("JK_przelicz_limity_pracownika", "_PLN_PraId", pra, "_PLN_PlnId", id, "_KEY", klucz), "PLN_PlnId"))
        ' An unknown limit is reported by an error that holds the filter text PLN_PlnId = 999999.
        Assert.Contains("PLN_PlnId = 999999", U.Wywolaj("JK_przelicz_limity_pracownika", "_PLN_PraId", pra, "_PLN_PlnId", "999999", "_KEY", klucz)("results")("error"))
        Dim zmieniony = Lista("JK_pobierz_liste_limitow_pracownika_pagination", "PLN_NaZadanie, PLN_EkwiwalentF", "PLN_PlnId = " & id, "", "0", "0", klucz)
        Assert.Equal("2", zmieniony("results")(0)("PLN_NaZadanie"))
        ' EkwiwalentF, sent as "1,5" with a decimal comma, comes back unchanged.
        Assert.Equal("1,5", zmieniony("results")(0)("PLN_EkwiwalentF"))
        ' The delete checks that the employee exists before anything else.
        Assert.Contains("PRA_PraId=999999", U.Wywolaj("JK_usun_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", "999999", "_KEY", klucz)("results")("error"))
        ' Under another employee the limit is not found, and not deleted.
        Dim inny = Pracownik(klucz, "L65B", "Inny")
        Assert.StartsWith("Nie znaleziono obiektu", U.Wywolaj("JK_edytuj_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", inny, "_JSON", "{""PLN_NaZadanie"":""3""}", "_KEY", klucz)("results")("error"))
        ' The delete under the other employee still reports success, yet the next query shows that
        ' the limit belongs to pra.
        Assert.True(U.Wywolaj("JK_usun_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", inny, "_KEY", klucz)("success"))
        Assert.Equal(CStr(pra), Lista("JK_pobierz_liste_limitow_pracownika_pagination", "PLN_PraId", "PLN_PlnId = " & id, "", "0", "0", klucz)("results")(0)("PLN_PraId"))
        ' Only the delete under the owning employee removes the limit.
        Assert.True(U.Wywolaj("JK_usun_limit_pracownika", "_PLN_PlnId", id, "_PLN_PraId", pra, "_KEY", klucz)("success"))
        Brak(Lista("JK_pobierz_liste_limitow_pracownika_pagination", "", "PLN_PraId = " & pra, "", "0", "0", klucz))
    End Sub

    ' A civil-law contract of the employee pra for 1234,50.
    Private Function Umowa(klucz As String, pra As Integer, tytul As String) As Integer
        ' Each call inserts another insurance title 411.
        Dim tyu = Wstaw("INSERT INTO CDN.TytUbezp (TYU_TyUb4, TYU_Opis) VALUES (411, 'Zleceniobiorca')")
        ' The value is sent with a decimal comma, the period is April 2026 and UMW_Rodzaj is 1;
        ' the function returns UMW_UmwId.
        Return Nr(U.Wywolaj("JK_dodaj_umowe_C_P", "_JSON", "{""UMW_PraId"":""" & pra & """,""UMW_TyuId"":""" & tyu & """,""UMW_DataOd"":""2026-04-01""," &
                            """UMW_DataDo"":""2026-04-30"",""UMW_Tytul"":""" & tytul & """,""UMW_Wartosc"":""1234,50"",""UMW_Rodzaj"":""1""}", "_KEY", klucz), "UMW_UmwId")
    End Function

    <Fact>
    Public Sub J66_umowy_stronicowane_z_filtrem()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "U66", "Zleceniobiorca")
        Dim id = Umowa(klucz, pra, "Umowa A")
        Umowa(klucz, pra, "Umowa B")
        ' DESC by title gives Umowa B, then Umowa A; skipping one leaves Umowa A, which is id,
        ' with value "1234,50".
        Dim strona = Lista("JK_pobierz_liste_umow_pracownikow_pagination", "UMW_UmwId, UMW_Tytul, UMW_Wartosc", "UMW_PraId = " & pra, "UMW_Tytul DESC", "1", "1", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal(CStr(id), strona("results")(0)("UMW_UmwId"))
        Assert.Equal("1234,50", strona("results")(0)("UMW_Wartosc"))
        ' Filtering out id leaves only Umowa B.
        Assert.Equal("Umowa B", Bez("JK_pobierz_liste_umow_pracownikow", "UMW_Tytul", "UMW_PraId = " & pra & " and UMW_UmwId <> " & id, klucz)("results")(0)("UMW_Tytul"))
        Assert.Contains("_Od:=x", Lista("JK_pobierz_liste_umow_pracownikow_pagination", "", "", "", "x", "1", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J67_umowa_dodana_zmieniona_usunieta()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "U67", "Zleceniobiorca")
        Dim id = Umowa(klucz, pra, "Umowa A")
        ' A non-numeric UMW_PraId fails, and the raw reply echoes "x".
        BladTekst(U.Tekst("JK_dodaj_umowe_C_P", "_JSON", "{""UMW_PraId"":""x""}", "_KEY", klucz), "x")
        Assert.Equal("Umowa A", Bez("JK_pobierz_liste_umow_pracownikow", "UMW_Tytul", "UMW_UmwId = " & id, klucz)("results")(0)("UMW_Tytul"))
        ' An edit replaces the contract: the old one goes, the new one has a new ID.
        Dim nowa = Nr(U.Wywolaj("JK_edytuj_umowe_C_P", "_JSON", "{""UMW_DataOd"":""2026-04-01"",""UMW_DataDo"":""2026-05-31"",""UMW_Tytul"":""Umowa A2"",""UMW_Wartosc"":""2000,00""}",
                                "_PRA_PraId", pra, "_UMW_UmwId", id, "_KEY", klucz), "UMW_UmwId")
        ' An unknown employee on edit fails with an error that names PRA_PraId=999999.
        Assert.Contains("PRA_PraId=999999", U.Wywolaj("JK_edytuj_umowe_C_P", "_JSON", "{}", "_PRA_PraId", "999999", "_UMW_UmwId", id, "_KEY", klucz)("results")("error"))
        ' An edit that fails while the new contract is built keeps the old one.
        Assert.False(U.Wywolaj("JK_edytuj_umowe_C_P", "_JSON", "{""UMW_TwpId"":""x""}", "_PRA_PraId", pra, "_UMW_UmwId", nowa, "_KEY", klucz)("success"))
        ' The original id is gone after the successful edit.
        Brak(Bez("JK_pobierz_liste_umow_pracownikow", "", "UMW_UmwId = " & id, klucz))
        ' The replacement holds the edited title, the end date 31.05.2026 and the value 2000,00.
        Dim zmieniona = Bez("JK_pobierz_liste_umow_pracownikow", "UMW_Tytul, UMW_DataDo, UMW_Wartosc", "UMW_UmwId = " & nowa, klucz)
        Assert.Equal("Umowa A2", zmieniona("results")(0)("UMW_Tytul"))
        Assert.Equal("31.05.2026 00:00:00", zmieniona("results")(0)("UMW_DataDo"))
        Assert.Equal("2000,00", zmieniona("results")(0)("UMW_Wartosc"))
        ' The contract ID is checked for Integer, and the job name leads the message.
        Assert.Equal("JK_usun_umowe_C_P - Liczba: x nie jest typu Integer", U.Wywolaj("JK_usun_umowe_C_P", "_PRA_PraId", pra, "_UMW_UmwId", "x", "_KEY", klucz)("results")("error"))
        Dim inny = Pracownik(klucz, "U67B", "Inny")
        ' Deleting under another employee reports success, yet the contract still reads back under
        ' nowa.
        Assert.True(U.Wywolaj("JK_usun_umowe_C_P", "_PRA_PraId", inny, "_UMW_UmwId", nowa, "_KEY", klucz)("success"))
        Assert.Equal("Umowa A2", Bez("JK_pobierz_liste_umow_pracownikow", "UMW_Tytul", "UMW_UmwId = " & nowa, klucz)("results")(0)("UMW_Tytul"))
        ' Only the delete under the owning employee removes the contract, after which pra has
        ' none.
        Assert.True(U.Wywolaj("JK_usun_umowe_C_P", "_PRA_PraId", pra, "_UMW_UmwId", nowa, "_KEY", klucz)("success"))
        Brak(Bez("JK_pobierz_liste_umow_pracownikow", "", "UMW_PraId = " & pra, klucz))
    End Sub

    ''' <summary>
    ''' A column list shared by every allowance list call: PRI_Kod is the employee's code, and
    ''' DOD_Nieaktywny shows the inactive flag that J69 sets.
    ''' </summary>
    Private Const KolDodatkow = "DOH_DohId, PRI_Kod, DOH_Nazwa, DOH_WaznyOd, DOH_WaznyDo, DOH_Wartosc1, DOD_Nieaktywny"

    ' An allowance of the employee pra for kwota, valid in 2026; answers the raw reply.
    Private Function Dodatek(klucz As String, pra As Integer, kwota As String) As Object
        ' Each call inserts another 'DOD' pay type named "Dodatek stażowy".
        Dim twp = Wstaw("INSERT INTO CDN.TypWyplata (TWP_Akronim, TWP_Nazwa) VALUES ('DOD', 'Dodatek stażowy')")
        ' The JSON carries no name, and the list later shows the pay type's name as DOH_Nazwa. The
        ' amount goes as given, for example "150,25" with a decimal comma.
        Return U.Wywolaj("JK_dodaj_dodatki_per_pracownik", "_JSON", "{""DOD_PraId"":""" & pra & """,""DOH_TwpId"":""" & twp &
                         """,""DOH_WaznyOd"":""2026-01-01"",""DOH_WaznyDo"":""2026-12-31"",""DOH_Wartosc1"":""" & kwota & """}", "_KEY", klucz)
    End Function

    <Fact>
    Public Sub J68_dodatki_stronicowane_z_filtrem()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "D68", "Dodatkowy")
        Dim id = Nr(Dodatek(klucz, pra, "150,25"), "DOH_DohId")
        Nr(Dodatek(klucz, pra, "99"), "DOH_DohId")
        ' Sorted by DOH_Wartosc1, 99 comes before 150,25; that is numeric order, since as text
        ' "150,25" would come first. Skipping one leaves id.
        Dim strona = Lista("JK_pobierz_liste_dodatkow_per_pracownik_pagination", KolDodatkow, "DOD_PraId = " & pra, "DOH_Wartosc1", "1", "1", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal(CStr(id), strona("results")(0)("DOH_DohId"))
        ' The row joins the employee's code D68 and takes its name from the pay type.
        Assert.Equal("D68", strona("results")(0)("PRI_Kod"))
        Assert.Equal("Dodatek stażowy", strona("results")(0)("DOH_Nazwa"))
        Assert.Equal("150,25", strona("results")(0)("DOH_Wartosc1"))
        ' The column list is sent even here; only "_Ile:=z" is checked in the message.
        Assert.Contains("_Ile:=z", Lista("JK_pobierz_liste_dodatkow_per_pracownik_pagination", KolDodatkow, "", "", "0", "z", klucz)("results")("error"))
    End Sub

    <Fact>
    Public Sub J69_dodatek_dodany_zmieniony_usuniety()
        Dim klucz = U.Klucz()
        Dim pra = Pracownik(klucz, "D69", "Dodatkowy")
        Dim id = Nr(Dodatek(klucz, pra, "150,25"), "DOH_DohId")
        ' An unknown pay type 999999 makes the add fail, and the first allowance still reads
        ' 150,25.
        Assert.False(U.Wywolaj("JK_dodaj_dodatki_per_pracownik", "_JSON", "{""DOD_PraId"":""" & pra & """,""DOH_TwpId"":""999999"",""DOH_Wartosc1"":""1""}", "_KEY", klucz)("success"))
        Assert.Equal("150,25", Lista("JK_pobierz_liste_dodatkow_per_pracownik_pagination", KolDodatkow, "DOH_DohId = " & id, "", "0", "0", klucz)("results")(0)("DOH_Wartosc1"))
        ' The edit changes both dates and the amount, sets DOD_Nieaktywny to 1 and returns the
        ' same ID.
        Assert.Equal(id, Nr(U.Wywolaj("JK_edytuj_dodatek_per_pracownik", "_DOH_DohId", id, "_JSON", "{""DOH_WaznyOd"":""2026-02-01"",""DOH_WaznyDo"":""2026-11-30"",""DOH_Wartosc1"":""200,75"",""DOD_Nieaktywny"":""1""}", "_KEY", klucz), "DOH_DohId"))
        ' A non-numeric amount fails, and the read-back still shows 200,75 from the edit before.
        Assert.False(U.Wywolaj("JK_edytuj_dodatek_per_pracownik", "_DOH_DohId", id, "_JSON", "{""DOH_Wartosc1"":""abc""}", "_KEY", klucz)("success"))
        Dim zmieniony = Lista("JK_pobierz_liste_dodatkow_per_pracownik_pagination", KolDodatkow, "DOH_DohId = " & id, "", "0", "0", klucz)("results")(0)
        Assert.Equal("200,75", zmieniony("DOH_Wartosc1"))
        Assert.Equal("01.02.2026 00:00:00", zmieniony("DOH_WaznyOd"))
        Assert.Equal("30.11.2026 00:00:00", zmieniony("DOH_WaznyDo"))
        Assert.Equal("1", zmieniony("DOD_Nieaktywny"))
        ' The ID is checked for Integer, and the job name leads the message.
        Assert.Equal("JK_usun_dodatek_per_pracownik - Liczba: x nie jest typu Integer", U.Wywolaj("JK_usun_dodatek_per_pracownik", "_DOH_DohId", "x", "_KEY", klucz)("results")("error"))
        Assert.True(U.Wywolaj("JK_usun_dodatek_per_pracownik", "_DOH_DohId", id, "_KEY", klucz)("success"))
        ' After the delete the employee has no allowances, so the failed add created none.
        Brak(Lista("JK_pobierz_liste_dodatkow_per_pracownik_pagination", KolDodatkow, "DOD_PraId = " & pra, "", "0", "0", klucz))
    End Sub

    <Fact>
    Public Sub J70_slowniki_kadrowe()
        Dim klucz = U.Klucz()
        ' The dictionary rows are inserted directly, marked S70 or with titles 170 and 71, so each
        ' job's filter picks out only these rows.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TypWyplata (TWP_Akronim, TWP_Nazwa) VALUES ('S70A', 'Premia'), ('S70B', 'Nagroda')")
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TypNieobec (TNB_Akronim, TNB_Nazwa) VALUES ('S70', 'Urlop 70')")
        ' Two titles are inserted: 170 for the loop and 71 for the four-digit code check at the
        ' end.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TytUbezp (TYU_TyUb4, TYU_Opis) VALUES (170, 'Tytuł 70'), (71, 'Tytuł 71')")
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.PrzWyrej (PWR_Kod, PWR_Opis) VALUES ('S70', 'Wyrejestrowanie 70')")
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.TytUmowy (TUM_Symbol, TUM_Nazwa) VALUES ('S70', 'Umowa 70')")
        ' Document definitions of classes 600 and 302. The symbols filter matches both, yet only
        ' the class-600 row comes back, so the job narrows the rows beyond the filter.
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.DokDefinicje (DDf_Klasa, DDf_Symbol, DDf_Nazwa) VALUES (600, 'S70L', 'Lista 70'), (302, 'S70F', 'Faktura 70')")
        ' Two rows share the code S70, with kinds 3 and 2; the dismissal-reasons job returns only
        ' the kind-3 row, "Zwolnienie 70".
        U.SQL("CDN_Firma_Demo", "INSERT INTO CDN.DaneKadMod (DKM_Rodzaj, DKM_Kod, DKM_Nazwa) VALUES (3, 'S70', 'Zwolnienie 70'), (2, 'S70', 'Inne 70')")

        ' S70A precedes S70B; skipping one gives "Nagroda", with totalcount 2.
        Dim strona = Lista("JK_pobierz_liste_typow_wyplat_pagination", "TWP_Akronim, TWP_Nazwa", "TWP_Akronim like 'S70%'", "TWP_Akronim", "1", "1", klucz)
        Assert.Equal(2, strona("totalcount"))
        Assert.Equal("Nagroda", strona("results")(0)("TWP_Nazwa"))
        ' The unpaged job also reports totalcount, here 2.
        Assert.Equal(2, Bez("JK_pobierz_liste_typow_wyplat", "TWP_Nazwa", "TWP_Akronim like 'S70%'", klucz)("totalcount"))
        ' Each entry holds the job, the filter, the column to read and the value expected there.
        For Each s In {({"JK_pobierz_liste_typow_nieobecnosci_pagination", "TNB_Akronim = 'S70'", "TNB_Nazwa", "Urlop 70"}),
                       ({"JK_pobierz_liste_tytulow_ubezpieczenia_pagination", "TYU_TyUb4 = 170", "TYU_Opis", "Tytuł 70"}),
                       ({"JK_pobierz_liste_tytulow_wyrejestrowania_pagination", "PWR_Kod = 'S70'", "PWR_Opis", "Wyrejestrowanie 70"}),
                       ({"JK_pobierz_liste_tytulow_umow_pagination", "TUM_Symbol = 'S70'", "TUM_Nazwa", "Umowa 70"}),
                       ({"JK_pobierz_liste_symboli_list_plac_pagination", "DDf_Symbol = 'S70F' or DDf_Symbol = 'S70L'", "DDf_Nazwa", "Lista 70"}),
                       ({"JK_pobierz_liste_przyczyn_zwolnienia_pagination", "DKM_Kod = 'S70' or DKM_Kod = 'S71'", "DKM_Nazwa", "Zwolnienie 70"})}
            ' Entry order differs from argument order: s(2) is the column and s(1) the filter, and
            ' _Ile "10" covers every match.
            Dim odp = Lista(s(0), s(2), s(1), "", "0", "10", klucz)
            ' Each job must answer exactly one row, including the two jobs whose filters match two
            ' inserted rows.
            Assert.Equal(1, odp("totalcount"))
            Assert.Equal(s(3), odp("results")(0)(s(2)))
        Next
        ' The predefined code column is the row's own code, in four digits.
        Assert.Equal("0071", Lista("JK_pobierz_liste_tytulow_ubezpieczenia_pagination", "P_TYU_TyUb4", "TYU_TyUb4 = 71", "", "0", "0", klucz)("results")(0)("P_TYU_TyUb4"))
        ' "10" is numeric, yet the message names both values, as in the other list jobs.
        Assert.Equal("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=10)=false",
                     Lista("JK_pobierz_liste_tytulow_umow_pagination", "", "", "", "x", "10", klucz)("results")("error"))
    End Sub
End Class
