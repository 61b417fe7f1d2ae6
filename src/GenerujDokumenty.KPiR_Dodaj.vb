' Adds one KPiR record from a JSON payload and returns either its new ID or an error reply as
' text. The caller's key must name an active session, after which the code logs in, asks the
' session for a new record, decodes the JSON into rows, and copies each recognised name/value pair
' onto that record. Saving and logging out happen only after every row has been applied. Any
' exception along the way logs out and is turned into an error reply instead of being rethrown.
Imports CDNBase
Imports CDNPrac
Imports CDNSlow
Imports IOP_KASBOLib
Imports ADODB
Imports System.Runtime.InteropServices.Marshal
Imports IOP_KALBLib
Imports CDNWypb
Imports System.Security.Cryptography
Imports CDNSrtb
Imports System.Web
Imports CDNHlmn
Imports CDNRVAT
Imports CDNHeal2
Imports System.Net.Json
Imports JK_Bibliotekax_4
Imports CDNPlcfg
Imports IOP_KALB2Lib
Imports CDNHeal
Imports CDNKPRR

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Returns text built by Return_OK_Tekst or Return_Blad, or the login reply unchanged, so
    ''' callers always get a reply string and never an exception from the body. _Funkcja_Wolajaca
    ''' only labels the log entry and the login, and _form is passed through to logging, login and
    ''' logout.
    ''' </summary>
    Function dodaj_zapis_KPiR(ByVal _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The full raw payload is logged before any check, so rejected calls are logged as well.
        _writeFileLOG(_Funkcja_Wolajaca + " (_JSON = " + _JSON + ")", _form)

        ' The key is checked before any login; a stale key produces the expired-session reply
        ' without touching the accounting session.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim _Odpowiedz As String
            ' Anything other than _Odp_OK is returned to the caller as is (see the Else branch
            ' below).
            _Odpowiedz = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _Odpowiedz = _Odp_OK Then
                Try
                    ' The collection and the new record come from the shared Sesja object, so the
                    ' later Sesja.Save call is what commits this record.
                    Dim ZapisyKPR As ZapisyKPR = Sesja.CreateObject("CDN.ZapisyKPR")
                    ' AddNew supplies the starting values; any field the payload omits or sends
                    ' empty keeps whatever AddNew gave it.
                    Dim ZapisKPR As ZapisKPR = ZapisyKPR.AddNew

                    ' Each decoded row is read by position here: index 1 holds the field name and
                    ' index 2 holds its value; index 0 is not used.
                    Dim _Naglowek As ArrayList = dekoduj_dane(_JSON)

                    ' Rows are applied in payload order, so if a name appears twice the later row
                    ' overwrites the earlier one.
                    For Each _Wiersz In _Naglowek

                        ' Names match after trimming and upper-casing both sides, so "kpr_lp " and
                        ' "KPR_Lp" select the same case. A row whose name matches no case is
                        ' ignored without error.
                        Select Case _Wiersz(1).ToString.Trim.ToUpper
                            Case "KPR_Bufor".Trim.ToUpper
                                ' This blank test repeats in every case: a value that is empty or
                                ' only spaces never overwrites the field, so the payload cannot
                                ' clear a default this way.
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ' CInt uses the current culture and rounds halves to even, so
                                    ' "2.5" would become 2. Text that cannot be converted throws,
                                    ' and the record is then left unsaved.
                                    ZapisKPR.Bufor = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_RokMies".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.RokMies = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Lp".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Lp = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_OrgId".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.OrgID = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_DataOpe".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ' Date.Parse follows the current culture. For example,
                                    ' "03/04/2024" may be read as 3 April or as 4 March depending
                                    ' on that culture, and an unparseable value throws into the
                                    ' Catch below.
                                    ZapisKPR.DataOpe = Date.Parse(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Dokument".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Dokument = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_PodmiotTyp".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.PodmiotTyp = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_PodID".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.PodID = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_KntNazwa1".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Nazwa1 = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntNazwa2".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Nazwa2 = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntNazwa3".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Nazwa3 = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntKraj".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ' The address fields are written to the address object under
                                    ' the record's Podmiot property rather than to the record
                                    ' itself.
                                    ZapisKPR.Podmiot.Adres.Kraj = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntWojewodztwo".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Wojewodztwo = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntPowiat".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Powiat = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntGmina".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Gmina = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntUlica".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Ulica = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntNrDomu".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.NrDomu = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntNrLokalu".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.NrLokalu = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntMiasto".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Miasto = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntKodPocztowy".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.KodPocztowy = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntPoczta".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Poczta = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntAdres2".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Podmiot.Adres.Dodatkowe = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KntNipE".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.NipE = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_KatID".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ' The ID is first converted with CInt and then formatted with
                                    ' the invariant culture, so a value of 7 always gives the
                                    ' filter "Kat_KatID=7". The matching item from the category
                                    ' collection becomes the record's Kategoria.
                                    ZapisKPR.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(_Wiersz(2).ToString.Trim).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                End If
                            Case "KPR_Kategoria".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.KategoriaOpis = _Wiersz(2).ToString.Trim
                                End If

                            Case "KPR_Sprzedaz".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ' Money columns use CDec, which is culture-dependent. "12,50"
                                    ' gives 12.5 only where a comma is the decimal separator, so
                                    ' callers must match the host's culture.
                                    ZapisKPR.Sprzedaz = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Pozostale".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Pozostale = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Towary".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Towary = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Uboczne".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Uboczne = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Reklama".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Reklama = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Wynagrodz".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Wynagrodz = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Inne".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Inne = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Zaszlosci".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Zaszlosci = CDec(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_Uwagi".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Uwagi = _Wiersz(2).ToString.Trim
                                End If
                            Case "KPR_Zrodlo".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.Zrodlo = CInt(_Wiersz(2).ToString.Trim)
                                End If
                            Case "KPR_OpisKorekta".Trim.ToUpper
                                If _Wiersz(2).ToString.Trim <> "" Then
                                    ZapisKPR.OpisKorekta = _Wiersz(2).ToString.Trim
                                End If
                        End Select
                    Next

                    ' Save runs only after every row has been applied without error. A conversion
                    ' failure in any row therefore skips it entirely.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' The ID is read after Save and placed into a one-field JSON object, e.g.
                    ' {"KPR_KPRID":123}. Concatenation means a numeric ID produces an unquoted
                    ' number.
                    dodaj_zapis_KPiR = Return_OK_Tekst("{""KPR_KPRID"":" & ZapisKPR.ID & "}")

                Catch ex As Exception
                    ' The Catch logs out too, so both the success path and the failure path end
                    ' the login made above.
                    Wylogowanie_Z_Optimy(_form)
                    dodaj_zapis_KPiR = Return_Blad(ex.Message)
                End Try
            Else
                ' A failed login makes no logout call and sends back the login routine's own
                ' reply.
                dodaj_zapis_KPiR = _Odpowiedz
            End If
        Else
            ' This fixed message means the key check at the top failed.
            dodaj_zapis_KPiR = Return_Blad("Sesja wygasła.")
        End If
    End Function

End Module
