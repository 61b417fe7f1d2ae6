' Adds one bank or cash record through the COM session object `Sesja` and returns the new record's
' ID as a JSON text. The flow is: check the session key, decode the JSON into name/value entries,
' and log in with Logowanie_Do_Optimy. It then creates a new ZapisKB, assigns every recognised
' field, saves, and logs out. Filtr_ID and Filtr_Tekst build the filter strings that look up
' related objects by numeric ID or by currency symbol. Failures come back as Return_Blad text
' instead of propagating, and Wylogowanie_Z_Optimy runs on both the success path and the exception
' path inside the Try.
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices.Marshal
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Net.Json
Imports System.Data.SqlClient


Imports ADODB
Imports Wssp
Imports System.Text.RegularExpressions ' Wymagana biblioteka
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports JK_Bibliotekax_4
Imports ICDNSrtb ' Just z Optimy
Imports ICDNBase
Imports ICDNHeal
Imports ICDNHeal2
Imports ICDNKPRR
Imports ICDNKH
Imports ICDNHlmn
Imports ICDNSlow
Imports ICDNRVAT
Imports ICDNPlcfg
Imports ICDNPrac
Imports ICDNWypb
Imports IOP_KASBOLib
Imports IOP_KALBLib


Partial Module GenerujDokumenty
#Region "Bank - ręczny zapis do KB"

    Function dodaj_zapis_KB(_JSON As String, _Funkcja_Wolajaca As String,
 _form As Object,
 _KEY As String) As String

        ' The raw JSON is logged before the session check, so requests with an expired key are
        ' recorded too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)


        ' Nothing is decoded or logged into when the key is inactive; the caller gets the fixed
        ' "Sesja wygasła." error instead.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim lista_danych As ArrayList = dekoduj_dane(_JSON)

            ' Any login result other than _Odp_OK is returned to the caller unchanged, and no
            ' logout is attempted on that path.
            Dim Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If Odp = _Odp_OK Then
                Try

                    ' AddNew on this collection creates the record. The numerator is taken from
                    ' that same record, so the register and document definition set later apply to
                    ' this record's numbering.
                    Dim zapisy_rozrachunku_kb As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")

                    Dim zapis_rozrachunku_kb As OP_KASBOLib.ZapisKB
                    Dim numerator_kb As OP_KASBOLib.Numerator ' Numerator

                    zapis_rozrachunku_kb = zapisy_rozrachunku_kb.AddNew
                    numerator_kb = zapis_rozrachunku_kb.Numerator


#Region "Pobranie parametrów"
                    ' Each entry is read as pole(1) = field name and pole(2) = value. Entries with
                    ' a blank value are skipped, so a field can never be set to empty text. Names
                    ' match case-insensitively because both sides are uppercased, and unknown
                    ' names are ignored. Entries are applied in list order, so a repeated name
                    ' overwrites the earlier one.
                    For Each pole In lista_danych
                        If pole(2).ToString.Trim <> "" Then
                            Dim NazwaPola As String
                            NazwaPola = pole(1).ToString.Trim.ToUpper
                            If NazwaPola = "BZp_RelTyp".Trim.ToUpper Then
                                zapis_rozrachunku_kb.RelTyp = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_RelID".Trim.ToUpper Then
                                zapis_rozrachunku_kb.RelID = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_BRpID".Trim.ToUpper Then
                                ' Filtr_ID turns a value such as " 12" into "BRp_BRpID=12". A
                                ' non-numeric value throws inside the Try and ends the whole call
                                ' as an error.
                                zapis_rozrachunku_kb.RaportKB = Sesja.CreateObject("cdn.RaportyKB").Item(Filtr_ID("BRp_BRpID", pole(2)))

                            ElseIf NazwaPola = "BZp_BRaID".Trim.ToUpper Then
                                ' The account object is used twice: once as the record's Rachunek
                                ' and once for its Symbol, which becomes the numerator's register.
                                Dim Obj_Rachunek As Object = Sesja.CreateObject("CDN.Rachunki").Item(Filtr_ID("BRa_BRaID", pole(2)))
                                zapis_rozrachunku_kb.Rachunek = Obj_Rachunek
                                numerator_kb.Rejestr = Obj_Rachunek.Symbol

                            ElseIf NazwaPola = "BZp_Typ".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Typ = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_KKrID".Trim.ToUpper Then
                                zapis_rozrachunku_kb.KartaKr = Sesja.CreateObject("CDN.KartyKredytowe").item(Filtr_ID("KKr_KKrId", pole(2)))

                            ElseIf NazwaPola = "BZp_KartaNr".Trim.ToUpper Then
                                zapis_rozrachunku_kb.KartaKrNr = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_KartaDW".Trim.ToUpper Then
                                ' CDate parses using the current culture, so the accepted date
                                ' text depends on the server's regional settings.
                                zapis_rozrachunku_kb.KartaKrDW = CDate(pole(2).ToString.Trim) ' Datetime 





                            ElseIf NazwaPola = "BZp_DDfID".Trim.ToUpper Then
                                ' The document definition is set on the numerator, not on the
                                ' record itself.
                                Dim Def_dokumentu As CDNHeal.DefinicjaDokumentu
                                Def_dokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").Item(Filtr_ID("DDf_DDfID", pole(2)))
                                numerator_kb.DefinicjaDokumentu = Def_dokumentu


                            ElseIf NazwaPola = "BZp_NumerObcy".Trim.ToUpper Then
                                zapis_rozrachunku_kb.NumerObcy = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_PodmiotTyp".Trim.ToUpper Then
                                zapis_rozrachunku_kb.PodTypZrodla = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_PodmiotID".Trim.ToUpper Then
                                ' The contractor is looked up by Knt_KnTid. The address entries
                                ' below write through this Podmiot, so BZp_PodmiotID must come
                                ' earlier in the list than any of them.
                                zapis_rozrachunku_kb.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").item(Filtr_ID("Knt_KnTid", pole(2)))
                            ElseIf NazwaPola = "BZp_PodmiotRachunekLp".Trim.ToUpper Then
                                zapis_rozrachunku_kb.PodmiotRachunekLp = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_BNaID".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Bank = Sesja.CreateObject("CDN.Banki").item(Filtr_ID("BNa_BNaId", pole(2)))
                            ElseIf NazwaPola = "BZp_RachunekNr".Trim.ToUpper Then
                                zapis_rozrachunku_kb.RachunekNr = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_IBAN".Trim.ToUpper Then
                                zapis_rozrachunku_kb.IBAN = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Nazwa1".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Nazwa1 = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Nazwa2".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Nazwa2 = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Nazwa3".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Nazwa3 = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Kraj".Trim.ToUpper Then
                                ' Address values are written onto the Adres of whatever Podmiot
                                ' the record has at this moment in the loop.
                                zapis_rozrachunku_kb.Podmiot.Adres.Kraj = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Wojewodztwo".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Wojewodztwo = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Powiat".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Powiat = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Gmina".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Gmina = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Ulica".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Ulica = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_NrDomu".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.NrDomu = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_NrLokalu".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.NrLokalu = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Miasto".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Miasto = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_KodPocztowy".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.KodPocztowy = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Poczta".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Poczta = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_Adres2".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Podmiot.Adres.Dodatkowe = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_KatID".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Kategoria = Sesja.CreateObject("CDN.Kategorie").item(Filtr_ID("Kat_KatID", pole(2)))


                            ElseIf NazwaPola = "BZp_DataDok".Trim.ToUpper Then
                                zapis_rozrachunku_kb.DataDok = CDate(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_KwotaSys".Trim.ToUpper Then
                                ' A decimal point is replaced with a comma before CDec, which
                                ' parses with the current culture. For example, "123.45" becomes
                                ' "123,45", which is read as 123.45 where comma is the decimal
                                ' separator.
                                zapis_rozrachunku_kb.KwotaSys = CDec(pole(2).ToString.Trim.Replace(".", ","))

                            ElseIf NazwaPola = "BZp_Kwota".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Kwota = CDec(pole(2).ToString.Trim.Replace(".", ","))
                            ElseIf NazwaPola = "BZp_Waluta".Trim.ToUpper Then
                                ' The currency is matched by symbol, e.g. "EUR" gives the filter
                                ' WNa_Symbol='EUR'.
                                zapis_rozrachunku_kb.Waluta = Sesja.CreateObject("CDN.Waluty").item(Filtr_Tekst("WNa_Symbol", pole(2)))

                            ElseIf NazwaPola = "BZp_WalutaDok".Trim.ToUpper Then
                                zapis_rozrachunku_kb.WalutaDok = Sesja.CreateObject("CDN.Waluty").item(Filtr_Tekst("WNa_Symbol", pole(2)))

                            ElseIf NazwaPola = "BZp_KursL".Trim.ToUpper Then
                                ' Unlike the amounts above, KursL is parsed without the
                                ' dot-to-comma replacement, so its accepted format follows the
                                ' current culture directly.
                                zapis_rozrachunku_kb.KursL = CDbl(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_KursM".Trim.ToUpper Then
                                zapis_rozrachunku_kb.KursM = CInt(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_Kierunek".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Kierunek = CInt(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_Rozliczono".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Rozliczono = CInt(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_DataKur".Trim.ToUpper Then
                                zapis_rozrachunku_kb.DataKur = CDate(pole(2).ToString.Trim)
                            ElseIf NazwaPola = "BZp_Opis".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Opis = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_KontoPrzeciwstawne".Trim.ToUpper Then
                                zapis_rozrachunku_kb.KontoPrzeciwstawne = pole(2).ToString.Trim
                            ElseIf NazwaPola = "BZp_MagazynWalut".Trim.ToUpper Then
                                zapis_rozrachunku_kb.MagazynWalut = pole(2).ToString.Trim

                            ElseIf NazwaPola = "BZp_WgKursuMW".Trim.ToUpper Then
                                zapis_rozrachunku_kb.WgKursuMW = CInt(pole(2).ToString.Trim)

                            ElseIf NazwaPola = "BZp_Wynagrodzenie".Trim.ToUpper Then
                                zapis_rozrachunku_kb.Wynagrodzenie = CInt(pole(2).ToString.Trim)


                            ElseIf NazwaPola = "BZp_KolumnaKPR".Trim.ToUpper Then
                                zapis_rozrachunku_kb.KolumnaKPR = CInt(pole(2).ToString.Trim)


                            End If
                        End If


                    Next
#End Region

                    ' Nothing is stored until this Save. The record's ID is read only after it.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    ' The ID is concatenated as a bare number, producing text such as
                    ' {"BZp_BZpID":1234}.
                    Return Return_OK_Tekst("{""BZp_BZpID"":" & zapis_rozrachunku_kb.ID & "}")
                Catch ex As Exception
                    ' Logout happens before the error is returned, so a failed field assignment or
                    ' a failed Save does not leave the session logged in.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return Odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Integer, which allows surrounding
    ''' whitespace and a leading sign. The number is re-emitted in canonical form, so "007" yields
    ''' "Pole=7". Text that is not an integer, or that exceeds Int32, throws.
    ''' </summary>
    Private Function Filtr_ID(_Pole As String, _Wartosc As Object) As String
        Dim id As Integer = Integer.Parse(_Wartosc.ToString.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
        Return _Pole & "=" & id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' If the value is already wrapped in single quotes, one enclosing pair is stripped and doubled
    ''' inner quotes are restored to single ones, so pre-quoted input is not quoted twice. Every
    ''' quote is then doubled for the literal. Both "'O''Brien'" and "O'Brien" give
    ''' WNa_Symbol='O''Brien'.
    ''' </summary>
    Private Function Filtr_Tekst(_Pole As String, _Wartosc As Object) As String
        Dim s As String = _Wartosc.ToString.Trim
        ' The length check keeps a lone "'" from counting as both the opening and closing quote.
        ' That value is not stripped and becomes "Pole=''''".
        If s.Length >= 2 AndAlso s.StartsWith("'") AndAlso s.EndsWith("'") Then
            s = s.Substring(1, s.Length - 2).Replace("''", "'")
        End If
        Return _Pole & "='" & s.Replace("'", "''") & "'"
    End Function

#End Region


End Module
