' Deletes VAT register entries and creates or deletes additional-register records through the
' shared session object Sesja. Each public function follows the same sequence: check the key with
' Czy_Sessja_Aktywna, log in with Logowanie_Do_Optimy, do the work and call Sesja.Save, then log
' out and wrap the outcome with Return_OK, Return_OK_Tekst or Return_Blad. Creating a record takes
' two JSON strings, which dekoduj_dane turns into ArrayLists of entries where index 1 holds a
' column name and index 2 its value. A failed login passes the login result back unchanged, and an
' inactive session returns an error without logging in.
Imports CDNBase
Imports CDNKPRR
Imports CDNRVAT
Imports CDNHeal
Imports CDNWypb
Imports JK_BibliotekaX_4

Partial Module GenerujDokumenty

#Region "DEKRETACJA"

    ''' <summary>
    ''' Removes the VAT register record whose VaN_VaNID equals the given ID by passing a filter
    ''' string to RejestryVAT.Delete, then commits the deletion with Sesja.Save.
    ''' </summary>
    Public Function usun_zapis_VAT(_VaN_VaNID As Integer,
                                   _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        Dim ret_val As String = ""

        If Czy_Sessja_Aktywna(_KEY) Then
            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If wynik_logowania = _Odp_OK Then

                Try
                    Dim rejestr As CDNRVAT.RejestryVAT = Sesja.CreateObject("CDN.RejestryVat")
                    rejestr.Delete("VaN_VaNID=" & _VaN_VaNID)
                    Sesja.Save()

                    ' Logout is called in both the success and the Catch branch, so once login has
                    ' succeeded the session is left on either path.
                    Wylogowanie_Z_Optimy(_form)
                    ret_val = Return_OK()

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ret_val = Return_Blad(ex.Message)
                End Try

            Else
                ret_val = wynik_logowania
            End If
        Else
            ret_val = Return_Blad("Sesja wygasła.")
        End If

        Return ret_val
    End Function

    ''' <summary>
    ''' Builds one new additional-register record. Header fields from _JSON_Nag are assigned by
    ''' column name, optional extra amounts come from _JSON_Elem, and after saving, the record's ID
    ''' is returned as a small JSON object such as {"EDN_EDNID":42}.
    ''' </summary>
    Public Function dodaj_zapis_ED(_JSON_Nag As String, _JSON_Elem As String,
                                   _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' Declared outside the loops so that one amount object carries over between successive
        ' entries of _JSON_Elem; it is assigned only when a Kdd_Kwota entry is reached.
        Dim kwota_dod As CDNRVAT.KwotaDodatkowa

        ' Both raw JSON inputs are logged with the caller name before the session is checked, so
        ' they are recorded even when the call is rejected.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", _form)

        Dim ret_val As String = ""

        If Czy_Sessja_Aktywna(_KEY) Then
            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If wynik_logowania = _Odp_OK Then

                Try

                    Dim ED As CDNRVAT.EwidencjeDodatkowe = CType(Sesja.CreateObject("CDN.EwidencjeDodatkowe"), CDNRVAT.EwidencjeDodatkowe)

                    Dim ed_item As CDNRVAT.EwidencjaDodatkowa = ED.AddNew()

                    Dim Json_NAG = CType(dekoduj_dane(_JSON_Nag), Collections.ArrayList)

                    Dim wartosc As String = ""

                    ' Entries whose trimmed value is empty are skipped, leaving that property as
                    ' AddNew created it. Names are matched case-insensitively because both the
                    ' entry name and the Case labels are trimmed and upper-cased. Values are
                    ' upper-cased too, so text such as names and addresses is stored in capitals.
                    For Each Json_Pole As Object In Json_NAG
                        wartosc = Json_Pole(2).ToString.Trim.ToUpper

                        If wartosc <> "" Then
                            ' A value that CType or CInt cannot convert throws, which jumps to the
                            ' Catch and returns an error before Sesja.Save runs, so nothing from
                            ' this call is committed.
                            Select Case Json_Pole(1).ToString.Trim.ToUpper

                                Case "EDN_Typ".Trim.ToUpper
                                    ed_item.Typ = CType(wartosc, Integer)

                                Case "EDN_Rejestr".Trim.ToUpper
                                    ed_item.Rejestr = wartosc

                                Case "EDN_DataWys".Trim.ToUpper
                                    ed_item.DataWys = wartosc

                                Case "EDN_DataOpe".Trim.ToUpper
                                    ed_item.DataOpe = wartosc

                                Case "EDN_DataKur".Trim.ToUpper
                                    ed_item.DataKur = wartosc

                                Case "EDN_MagazynDocelowy".Trim.ToUpper
                                    ed_item.MagazynDocelowy = wartosc

                                Case "EDN_MagazynZrodlowy".Trim.ToUpper
                                    ed_item.MagazynZrodlowy = wartosc

                                Case "EDN_NumerObcy".Trim.ToUpper
                                    ed_item.NumerObcy = wartosc

                                Case "EDN_PodmiotTyp".Trim.ToUpper
                                    ed_item.PodmiotTyp = CType(wartosc, Integer)

                                Case "EDN_PodID".Trim.ToUpper
                                    ' Loads the contractor by Knt_KnTid and attaches it as the
                                    ' record's Podmiot, then also stores the numeric PodID.
                                    ed_item.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(wartosc))
                                    ed_item.PodID = CInt(wartosc)

                                Case "EDN_KntNazwa1".Trim.ToUpper
                                    ed_item.Nazwa1 = wartosc

                                Case "EDN_KntNazwa2".Trim.ToUpper
                                    ed_item.Nazwa2 = wartosc

                                Case "EDN_KntNazwa3".Trim.ToUpper
                                    ed_item.Nazwa3 = wartosc

                                Case "EDN_KntKraj".Trim.ToUpper
                                    ' The address cases write through ed_item.Podmiot, so they
                                    ' change whichever contractor object is attached when they are
                                    ' reached. The order of entries in the JSON therefore matters
                                    ' relative to EDN_PodID.
                                    ed_item.Podmiot.Adres.Kraj = wartosc

                                Case "EDN_KntWojewodztwo".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Wojewodztwo = wartosc

                                Case "EDN_KntPowiat".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Powiat = wartosc

                                Case "EDN_KntGmina".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Gmina = wartosc

                                Case "EDN_KntUlica".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Ulica = wartosc

                                Case "EDN_KntNrDomu".Trim.ToUpper
                                    ed_item.Podmiot.Adres.NrDomu = wartosc

                                Case "EDN_KntNrLokalu".Trim.ToUpper
                                    ed_item.Podmiot.Adres.NrLokalu = wartosc

                                Case "EDN_KntMiasto".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Miasto = wartosc

                                Case "EDN_KntKodPocztowy".Trim.ToUpper
                                    ed_item.Podmiot.Adres.KodPocztowy = wartosc

                                Case "EDN_KntPoczta".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Poczta = wartosc

                                Case "EDN_KntAdres2".Trim.ToUpper
                                    ed_item.Podmiot.Adres.Dodatkowe = wartosc

                                Case "EDN_KatID".Trim.ToUpper
                                    ' Category, payment form and currency are looked up by ID in
                                    ' their collections and assigned as objects, not as raw IDs.
                                    ed_item.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc))

                                Case "EDN_FplID".Trim.ToUpper
                                    ed_item.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(wartosc))

                                Case "EDN_Termin".Trim.ToUpper
                                    ed_item.Termin = CType(wartosc, Date)

                                Case "EDN_KwotaRazem".Trim.ToUpper
                                    ed_item.KwotaRazem = CType(wartosc, Decimal)

                                Case "EDN_Waluta".Trim.ToUpper
                                    ed_item.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_WNaID=" & CInt(wartosc))

                                Case "EDN_KursNumer".Trim.ToUpper

                                Case "EDN_KursNumerDoVAT".Trim.ToUpper

                                Case "EDN_KursL".Trim.ToUpper
                                    ed_item.KursL = CType(wartosc, Double)

                                Case "EDN_KursM".Trim.ToUpper
                                    ed_item.KursM = CType(wartosc, Integer)

                                Case "EDN_PodmiotZalTyp".Trim.ToUpper

                                Case "EDN_PodZalId".Trim.ToUpper
                                    ed_item.PodmiotZaliczkowy = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(wartosc))

                                Case "EDN_AppRowID".Trim.ToUpper

                                Case "EDN_AppID".Trim.ToUpper

                                Case "EDN_KpRID".Trim.ToUpper
                                    ed_item.KprID = CType(wartosc, Integer)

                                Case "EDN_RycID".Trim.ToUpper
                                    ed_item.RycID = CType(wartosc, Integer)

                                Case "EDN_DekID".Trim.ToUpper

                                Case "EDN_PreDekID".Trim.ToUpper

                                Case "EDN_IdentKsiegNr".Trim.ToUpper

                                Case "EDN_IdentKsiegStr".Trim.ToUpper

                            End Select
                        End If
                    Next

                    ' The amounts section is optional; a blank _JSON_Elem leaves the record with
                    ' no extra amounts.
                    If _JSON_Elem.Trim <> "" Then

                        Dim KwotyDodatkowe = ed_item.KwotyDodatkowe

                        Dim Json_Element = CType(dekoduj_dane(_JSON_Elem), Collections.ArrayList)

                        Dim wartosc_kw As String = ""

                        ' Each Kdd_Kwota entry starts a new amount with AddNew, and the entries
                        ' after it fill in that same amount until the next Kdd_Kwota. For example,
                        ' the sequence Kwota, KontoWn, Kwota, KontoMa yields two amounts: the
                        ' first with Segment1 and the second with Segment2. Values here are
                        ' trimmed but not upper-cased.
                        For Each Json_Pole As Object In Json_Element
                            wartosc_kw = Json_Pole(2).ToString.Trim

                            If wartosc_kw <> "" Then
                                Select Case Json_Pole(1).ToString.Trim.ToUpper

                                    Case "Kdd_KontoWn".Trim.ToUpper
                                        kwota_dod.Segment1 = wartosc_kw

                                    Case "Kdd_KontoMa".Trim.ToUpper
                                        kwota_dod.Segment2 = wartosc_kw

                                    Case "Kdd_Kwota".Trim.ToUpper
                                        kwota_dod = KwotyDodatkowe.AddNew()
                                        ' Dots are replaced with commas before CType, so "12.50"
                                        ' becomes "12,50", which parses as 12.50 under a culture
                                        ' whose decimal separator is a comma.
                                        kwota_dod.Kwota = CType(wartosc_kw.Replace(".", ","), Decimal)

                                    Case "Kdd_KatID".Trim.ToUpper
                                        kwota_dod.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_kw))

                                    Case "Kdd_Kat2ID".Trim.ToUpper
                                        kwota_dod.Kategoria2 = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_kw))

                                    Case "Kdd_KolumnaKPR".Trim.ToUpper
                                        kwota_dod.KolumnaKPR = wartosc_kw

                                    Case "Kdd_KolumnaRYC".Trim.ToUpper
                                        kwota_dod.KolumnaRYC = wartosc_kw

                                End Select
                            End If
                        Next

                    End If

                    ' One Save commits the header and every amount added above together.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)
                    ' The response is built after logout from the ed_item object still held in
                    ' memory.
                    ret_val = Return_OK_Tekst("{""EDN_EDNID"":" & ed_item.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ret_val = Return_Blad(ex.Message)
                End Try

            Else
                ret_val = wynik_logowania
            End If
        Else
            ret_val = Return_Blad("Sesja wygasła.")
        End If

        Return ret_val
    End Function

    ''' <summary>
    ''' Deletes the additional-register record with the given EDN_EDNID by passing a filter to
    ''' EwidencjeDodatkowe.Delete, with the same session, save, logout and error handling as
    ''' usun_zapis_VAT.
    ''' </summary>
    Public Function usun_zapis_ED(_EDN_EDNID As Integer,
                                  _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        Dim ret_val As String = ""

        If Czy_Sessja_Aktywna(_KEY) Then
            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If wynik_logowania = _Odp_OK Then

                Try
                    Dim ED As CDNRVAT.EwidencjeDodatkowe = CType(Sesja.CreateObject("CDN.EwidencjeDodatkowe"), CDNRVAT.EwidencjeDodatkowe)
                    ED.Delete("EDN_EDNID=" & _EDN_EDNID)
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)
                    ret_val = Return_OK()

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ret_val = Return_Blad(ex.Message)
                End Try

            Else
                ret_val = wynik_logowania
            End If
        Else
            ret_val = Return_Blad("Sesja wygasła.")
        End If

        Return ret_val
    End Function


#End Region


End Module
