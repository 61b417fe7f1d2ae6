' Edits an existing cash-bank entry, found by its ID, through the session object `Sesja`. The edit
' runs only after the session key is confirmed and a login succeeds. A JSON list of field/value
' pairs is decoded, and each non-empty value is written to the entry by mapping column names to
' properties. The whole change is saved once, and then logout runs on both the success and the
' exception path. `Filtr_Tekst` quotes text values before they are joined into lookup filter
' strings.
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.Json

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Edycja zapisu kasowego do banku
    ''' </summary>
    Public Function edytuj_zapis_KB(_BZp_BZpID As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' The caller name and raw JSON are logged before the session check, so even calls with an
        ' expired session leave a log line.
        Call _writeFileLOG(_Funkcja_Wolajaca + " (_JSON = " + _JSON + ")", _form)

        Dim _Odp As String

        ' An inactive session skips both decoding and login, and the caller gets the error text
        ' from the Else branch.
        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _Pola_Aktualizowane As ArrayList
            ' Each decoded element is read below by index: position 1 holds the field name and
            ' position 2 holds the value.
            _Pola_Aktualizowane = dekoduj_dane(_JSON)

            Dim _Logowanie As String
            _Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login result other than `_Odp_OK` is passed back to the caller unchanged as the
            ' response.
            If _Logowanie = _Odp_OK Then

                Try
                    Dim ZapisyKB As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")
                    ' The lookup filter is built from the integer ID, so ID 15 gives
                    ' "BZp_BZpID=15".
                    Dim ZapisKB As OP_KASBOLib.ZapisKB = ZapisyKB("BZp_BZpID=" & _BZp_BZpID)
                    ' The numerator is fetched once, so both the register change (BZp_BRaID) and
                    ' the document definition change (BZp_DDfID) go to this same object before the
                    ' save.
                    Dim NumeratorKB As OP_KASBOLib.Numerator = ZapisKB.Numerator

                    For Each Pole As Object In _Pola_Aktualizowane

                        ' Blank or whitespace-only values are skipped, so this method cannot clear
                        ' a field. A name that matches no Case also has no effect.
                        If Pole(2).ToString.Trim <> "" Then


                            ' Matching ignores case and outer spaces, because both the incoming
                            ' name and each label are trimmed and uppercased; "bzp_opis" therefore
                            ' hits BZp_Opis. Pairs are applied in list order, so if a name
                            ' repeats, its last non-empty value wins.
                            Select Case Pole(1).ToString.Trim.ToUpper
                                ' tu trzeba biegać po polach i uzupełnić to co się przesłało
                                Case "BZp_RelTyp".Trim.ToUpper
                                    ZapisKB.RelTyp = CInt(Pole(2).ToString.Trim)
                                Case "BZp_RelID".Trim.ToUpper
                                    ZapisKB.RelID = CInt(Pole(2).ToString.Trim)
                                Case "BZp_BRpID".Trim.ToUpper
                                    ' Related objects are fetched from their collection with a
                                    ' filter built from the numeric value. A value that `CInt`
                                    ' cannot convert throws, which the Catch below turns into an
                                    ' error response.
                                    ZapisKB.RaportKB = Sesja.CreateObject("cdn.RaportyKB").Item("BRp_BRpID=" & CInt(Pole(2).ToString.Trim))
                                Case "BZp_BRaID".Trim.ToUpper
                                    Dim Rachunek As Object = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & CInt(Pole(2).ToString.Trim))
                                    ZapisKB.Rachunek = Rachunek
                                    ' Changing the account also sets the numerator register to
                                    ' that account's symbol, which keeps numbering tied to the
                                    ' chosen account.
                                    NumeratorKB.Rejestr = Rachunek.Symbol

                                Case "BZp_Typ".Trim.ToUpper
                                    ZapisKB.Typ = CInt(Pole(2).ToString.Trim)
                                Case "BZp_KKrID".Trim.ToUpper
                                    ZapisKB.KartaKr = Sesja.CreateObject("CDN.KartyKredytowe").item("KKr_KKrId=" & CInt(Pole(2).ToString.Trim))
                                Case "BZp_KartaNr".Trim.ToUpper
                                    ZapisKB.KartaKrNr = Pole(2).ToString.Trim
                                Case "BZp_KartaDW".Trim.ToUpper
                                    ZapisKB.KartaKrDW = CDate(Pole(2).ToString.Trim)
                                Case "BZp_DDfID".Trim.ToUpper
                                    Dim DefDokumentu As CDNHeal.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_DDfID=" & CInt(Pole(2).ToString.Trim))
                                    NumeratorKB.DefinicjaDokumentu = DefDokumentu
                                Case "BZp_NumerObcy".Trim.ToUpper
                                    ZapisKB.NumerObcy = Pole(2).ToString.Trim
                                Case "BZp_PodmiotTyp".Trim.ToUpper
                                    ZapisKB.PodTypZrodla = CInt(Pole(2).ToString.Trim)
                                Case "BZp_PodmiotID".Trim.ToUpper
                                    ZapisKB.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(Pole(2).ToString.Trim))
                                Case "BZp_PodmiotRachunekLp".Trim.ToUpper
                                    ZapisKB.PodmiotRachunekLp = CInt(Pole(2).ToString.Trim)
                                Case "BZp_BNaID".Trim.ToUpper
                                    ZapisKB.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CInt(Pole(2).ToString.Trim))
                                Case "BZp_RachunekNr".Trim.ToUpper
                                    ZapisKB.RachunekNr = Pole(2).ToString.Trim
                                Case "BZp_IBAN".Trim.ToUpper
                                    ZapisKB.IBAN = CInt(Pole(2).ToString.Trim)
                                Case "BZp_Nazwa1".Trim.ToUpper
                                    ZapisKB.Nazwa1 = Pole(2).ToString.Trim
                                Case "BZp_Nazwa2".Trim.ToUpper
                                    ZapisKB.Nazwa2 = Pole(2).ToString.Trim
                                Case "BZp_Nazwa3".Trim.ToUpper
                                    ZapisKB.Nazwa3 = Pole(2).ToString.Trim
                                Case "BZp_Kraj".Trim.ToUpper
                                    ' Address fields write into the address of whatever subject is
                                    ' currently attached. If BZp_PodmiotID comes later in the same
                                    ' list, it replaces the subject, and the earlier address
                                    ' changes stay on the previous one.
                                    ZapisKB.Podmiot.Adres.Kraj = Pole(2).ToString.Trim
                                Case "BZp_Wojewodztwo".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Wojewodztwo = Pole(2).ToString.Trim
                                Case "BZp_Powiat".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Powiat = Pole(2).ToString.Trim
                                Case "BZp_Gmina".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Gmina = Pole(2).ToString.Trim
                                Case "BZp_Ulica".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Ulica = Pole(2).ToString.Trim
                                Case "BZp_NrDomu".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.NrDomu = Pole(2).ToString.Trim
                                Case "BZp_NrLokalu".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.NrLokalu = Pole(2).ToString.Trim
                                Case "BZp_Miasto".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Miasto = Pole(2).ToString.Trim
                                Case "BZp_KodPocztowy".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.KodPocztowy = Pole(2).ToString.Trim
                                Case "BZp_Poczta".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Poczta = Pole(2).ToString.Trim
                                Case "BZp_Adres2".Trim.ToUpper
                                    ZapisKB.Podmiot.Adres.Dodatkowe = Pole(2).ToString.Trim
                                Case "BZp_KatID".Trim.ToUpper
                                    ZapisKB.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(Pole(2).ToString.Trim))
                                Case "BZp_DataDok".Trim.ToUpper
                                    ZapisKB.DataDok = CDate(Pole(2).ToString.Trim)
                                Case "BZp_KwotaSys".Trim.ToUpper
                                    ' Dots become commas before `CDec`, which parses with the
                                    ' current culture. Under a culture that uses a comma as the
                                    ' decimal separator, "12.50" is therefore read as 12,50.
                                    ZapisKB.KwotaSys = CDec(Pole(2).ToString.Trim.Replace(".", ","))
                                Case "BZp_Kwota".Trim.ToUpper
                                    ZapisKB.Kwota = CDec(Pole(2).ToString.Trim.Replace(".", ","))
                                Case "BZp_Waluta".Trim.ToUpper
                                    ' The currency symbol is quoted by `Filtr_Tekst`, so EUR
                                    ' becomes the filter WNa_Symbol='EUR'.
                                    ZapisKB.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & Filtr_Tekst(Pole(2).ToString.Trim))
                                Case "BZp_WalutaDok".Trim.ToUpper
                                    ZapisKB.WalutaDok = Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & Filtr_Tekst(Pole(2).ToString.Trim))
                                Case "BZp_KursL".Trim.ToUpper
                                    ZapisKB.KursL = CDbl(Pole(2).ToString.Trim)
                                Case "BZp_KursM".Trim.ToUpper
                                    ZapisKB.KursM = CInt(Pole(2).ToString.Trim)
                                Case "BZp_Kierunek".Trim.ToUpper
                                    ZapisKB.Kierunek = CInt(Pole(2).ToString.Trim)
                                Case "BZp_Rozliczono".Trim.ToUpper
                                    ZapisKB.Rozliczono = CInt(Pole(2).ToString.Trim)
                                Case "BZp_DataKur".Trim.ToUpper
                                    ZapisKB.DataKur = CDate(Pole(2).ToString.Trim)
                                Case "BZp_Opis".Trim.ToUpper
                                    ZapisKB.Opis = Pole(2).ToString.Trim
                                Case "BZp_KontoPrzeciwstawne".Trim.ToUpper
                                    ZapisKB.KontoPrzeciwstawne = Pole(2).ToString.Trim
                                Case "BZp_MagazynWalut".Trim.ToUpper
                                    ZapisKB.MagazynWalut = CInt(Pole(2).ToString.Trim)
                                Case "BZp_WgKursuMW".Trim.ToUpper
                                    ZapisKB.WgKursuMW = CInt(Pole(2).ToString.Trim)
                                Case "BZp_Wynagrodzenie".Trim.ToUpper
                                    ZapisKB.Wynagrodzenie = CInt(Pole(2).ToString.Trim)
                                Case "BZp_KolumnaKPR".Trim.ToUpper
                                    ZapisKB.KolumnaKPR = CInt(Pole(2).ToString.Trim)
                            End Select

                        End If
                    Next

                    ' All property changes are committed in this single save. If any assignment
                    ' threw, the save is never reached and nothing is written.
                    Sesja.Save()
                    Call Wylogowanie_Z_Optimy(_form)

                    ' On success the reply carries the entry's ID, for example {"BZp_BZpID":15}.
                    _Odp = Return_OK_Tekst("{""BZp_BZpID"":" & ZapisKB.ID & "}")
                Catch ex As Exception
                    ' Logout is repeated here so a failed edit does not leave the login open. Only
                    ' the exception message is returned to the caller.
                    Call Wylogowanie_Z_Optimy(_form)
                    _Odp = Return_Blad(ex.Message)
                End Try

            Else
                _Odp = _Logowanie
            End If

        Else
            _Odp = Return_Blad("Sesja wygasła.")
        End If

        Return _Odp

    End Function

    ''' <summary>
    ''' Turns a value into a single-quoted filter literal. One surrounding pair of quotes is removed
    ''' if present, and inner quotes are doubled, so O'Neil gives 'O''Neil' and 'PLN' gives 'PLN'.
    ''' Because of the length check, a lone quote character is not treated as wrapped; it becomes
    ''' four quote characters.
    ''' </summary>
    Private Function Filtr_Tekst(_Wartosc As String) As String
        If _Wartosc.Length >= 2 AndAlso _Wartosc.StartsWith("'") AndAlso _Wartosc.EndsWith("'") Then
            _Wartosc = _Wartosc.Substring(1, _Wartosc.Length - 2)
        End If
        Return "'" & _Wartosc.Replace("'", "''") & "'"
    End Function

End Module
