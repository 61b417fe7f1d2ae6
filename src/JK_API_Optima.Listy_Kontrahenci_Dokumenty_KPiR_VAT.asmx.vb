Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports ADODB
Imports ICDNBase
Imports ICDNKH


Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Checks _Od and _Ile and forwards a page of cdn.BnkNazwy under Banki/Bank to Pobierz_Liste.
    ''' The Boolean from IsNumeric is used directly, which behaves the same as the "= True" form.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_bankow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        ' A numeric string outside the Integer range passes IsNumeric but makes CInt throw, and
        ' that exception is not caught in this method.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_urzedow_pagination", _KEY, Me, "Banki", "Bank", False, "cdn.BnkNazwy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Single-line If statements replace blank values with empty for the error text. A
            ' Nothing _Od would throw at .Trim here.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Paginated list of cdn.kontrahenci under Kontrahenci/Kontrahent, with the same checks and
    ''' error text as the bank list.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kontrahentow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_kontrahentow_pagination", _KEY, Me, "Kontrahenci", "Kontrahent", False, "cdn.kontrahenci", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' This is a Sub, not a Function. The JSON from Pobierz_Liste over cdn.Kategorie is written
    ''' straight to the HTTP response with Context.Response.Write, so the web service framework has
    ''' no return value to serialize.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_kategorii_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_kategorii_pagination", _KEY, Me, "Kategorie", "Kategoria", False, "cdn.Kategorie", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            ' Errors take the same route: they are written to the response, not returned.
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

''' <summary>
''' Unpaginated list of cdn.kontrahenci. Pobierz_Liste is called without _Od and _Ile, and no input
''' is checked before the call.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_liste_kontrahentow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
Return Pobierz_Liste("JK_pobierz_liste_kontrahentow", _KEY, Me, "Kontrahenci", "Kontrahent", False, "cdn.kontrahenci", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim())
End Function

''' <summary>
''' Same query and label as JK_pobierz_liste_kontrahentow, but the result is written to the response
''' like the other JK_JSON_ methods.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Sub JK_JSON_pobierz_liste_kontrahentow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_kontrahentow", _KEY, Me, "Kontrahenci", "Kontrahent", False, "cdn.kontrahenci", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim()))
End Sub

    ''' <summary>
    ''' Paginated list of document headers from cdn.tranag, validated like the other paginated
    ''' lists.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dokumentow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_dokumentow_pagination", _KEY, Me, "Dokumenty", "Dokument", False, "cdn.tranag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

''' <summary>
''' Unpaginated counterpart over cdn.tranag. Nothing is validated, and a Nothing text argument
''' throws at .Trim().
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_liste_dokumentow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
Return Pobierz_Liste("JK_pobierz_liste_dokumentow", _KEY, Me, "Dokumenty", "Dokument", False, "cdn.tranag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim())
End Function

''' <summary>
''' Returns the cdn.traelem rows for one header ID through Pobierz_Pozycje. Unlike Pobierz_Liste,
''' that helper takes a single label and no sort or paging arguments.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _TRN_TRNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_elementy_dokumentu(_Kolumny As String, _TRN_TRNID As String, _KEY As String) As String
' The ID must pass _Czy_Integer first. Any result other than _Odp_OK is returned to the caller
' unchanged.
_Last_Error = _Czy_Integer("JK_pobierz_elementy_dokumentu", _TRN_TRNID, Me)
If _Last_Error = _Odp_OK Then
' The condition is "tre_trnid=" followed by the original string, not a converted number, so the
' text accepted by _Czy_Integer goes in exactly as received. For example, "42" gives
' "tre_trnid=42".
Return Pobierz_Pozycje("JK_pobierz_elementy_dokumentu", _KEY, Me, "Pozycje_Dokumentu", False, "cdn.traelem", _Kolumny.Trim(), "tre_trnid=" & _TRN_TRNID)
Else
Return _Last_Error
End If
End Function

''' <summary>
''' Paginated list of cdn.ZapisyKPR under Pozycje_KPiR/Pozycja_KPiR.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_zapisy_KPiR_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
If IsNumeric(_Od) And IsNumeric(_Ile) Then
Return Pobierz_Liste("JK_pobierz_zapisy_KPiR_pagination", _KEY, Me, "Pozycje_KPiR", "Pozycja_KPiR", False, "cdn.ZapisyKPR", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
Else
If _Od.Trim = "" Then _Od = "empty"
If _Ile.Trim = "" Then _Ile = "empty"
Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
End If
End Function

''' <summary>
''' Unpaginated list of cdn.ZapisyKPR, with no checks before the call.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_zapisy_KPiR(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
Return Pobierz_Liste("JK_pobierz_zapisy_KPiR", _KEY, Me, "Pozycje_KPiR", "Pozycja_KPiR", False, "cdn.ZapisyKPR", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim())
End Function

''' <summary>
''' Paginated list of cdn.VatNag under Dokumenty_VAT/Dokument_VAT.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_liste_rejestr_VAT_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
If IsNumeric(_Od) And IsNumeric(_Ile) Then
Return Pobierz_Liste("JK_pobierz_liste_rejestr_VAT_pagination", _KEY, Me, "Dokumenty_VAT", "Dokument_VAT", False, "cdn.VatNag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
Else
' There is no blank-to-empty substitution here, so a blank _Od shows in the message as
' "IsNumeric(_Od:=)=false".
Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
End If
End Function

''' <summary>
''' Response-writing twin of the paginated VAT list, passing the same label and arguments.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Sub JK_JSON_pobierz_liste_rejestr_VAT_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)
If IsNumeric(_Od) And IsNumeric(_Ile) Then
Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_rejestr_VAT_pagination", _KEY, Me, "Dokumenty_VAT", "Dokument_VAT", False, "cdn.VatNag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
Else
Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
End If
End Sub

''' <summary>
''' Unpaginated cdn.VatNag list; no input is checked.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_liste_rejestr_VAT(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
Return Pobierz_Liste("JK_pobierz_liste_rejestr_VAT", _KEY, Me, "Dokumenty_VAT", "Dokument_VAT", False, "cdn.VatNag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim())
End Function

''' <summary>
''' Writes the unpaginated cdn.VatNag list to the response, not as a return value.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Sub JK_JSON_pobierz_liste_rejestr_VAT(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_rejestr_VAT", _KEY, Me, "Dokumenty_VAT", "Dokument_VAT", False, "cdn.VatNag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim()))
End Sub

''' <summary>
''' Returns the cdn.VatTab rows whose VaT_VaNID equals the given ID. _Kolumny is passed untrimmed
''' here, unlike in the other element methods.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _VaT_VaNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_elementy_dokumentu_rejestr_VAT(_Kolumny As String, _VaT_VaNID As String, _KEY As String) As String
_Last_Error = _Czy_Integer("JK_pobierz_elementy_dokumentu", _VaT_VaNID, Me)
If _Last_Error = _Odp_OK Then
' The condition is "VaT_VaNID=" plus the raw string; for example, "7" gives "VaT_VaNID=7".
Return Pobierz_Pozycje("JK_pobierz_elementy_dokumentu_rejestr_VAT", _KEY, Me, "Pozycje_Dokumentu_VAT", False, "cdn.VatTab", _Kolumny, "VaT_VaNID=" & _VaT_VaNID)
Else
Return _Last_Error
End If
End Function

''' <summary>
''' Writes the cdn.VatTab rows for one header to the response, or the _Czy_Integer message when the
''' ID is rejected.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _VaT_VaNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Sub JK_JSON_pobierz_elementy_dokumentu_rejestr_VAT(_Kolumny As String, _VaT_VaNID As String, _KEY As String)
_Last_Error = _Czy_Integer("JK_pobierz_elementy_dokumentu", _VaT_VaNID, Me)
If _Last_Error = _Odp_OK Then
Dim _Response As String = Pobierz_Pozycje("JK_pobierz_elementy_dokumentu_rejestr_VAT", _KEY, Me, "Pozycje_Dokumentu_VAT", False, "cdn.VatTab", _Kolumny, "VaT_VaNID=" & _VaT_VaNID)
Context.Response.Write(Pobierz_Pozycje("JK_pobierz_elementy_dokumentu_rejestr_VAT", _KEY, Me, "Pozycje_Dokumentu_VAT", False, "cdn.VatTab", _Kolumny, "VaT_VaNID=" & _VaT_VaNID))
Else
Context.Response.Write(_Last_Error)
End If
End Sub

''' <summary>
''' Returns the cdn.VatTab7 rows for one header, filtered on Va7_VaNID, with _Kolumny trimmed.
''' </summary>
<WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Va7_VaNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_elementy_dokumentu_rejestr_VAT_metoda_kasowa(_Kolumny As String, _Va7_VaNID As String, _KEY As String) As String
_Last_Error = _Czy_Integer("JK_pobierz_elementy_dokumentu", _Va7_VaNID, Me)
If _Last_Error = _Odp_OK Then
Return Pobierz_Pozycje("JK_pobierz_elementy_dokumentu_rejestr_VAT_metoda_kasowa", _KEY, Me, "Pozycje_Dokumentu_VAT_metoda_kasowa", False, "cdn.VatTab7", _Kolumny.Trim(), "Va7_VaNID=" & _Va7_VaNID)
Else
Return _Last_Error
End If
End Function

''' <summary>
''' Builds its own column list, joined table expression and base filter for declarations. It sends
''' these to Pobierz_Liste as the columns, the table and the condition.
''' </summary>
<WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
Public Function JK_pobierz_liste_deklaracji_VAT7_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
If IsNumeric(_Od) And IsNumeric(_Ile) Then
Dim _Kolumny_deklar, _Tabele_deklar, _Warunki_deklar As String
' Month and year are split from DkN_RokMiesiac with % 100 and / 100; with integer arithmetic,
' 123407 gives month 7 and year 1234. When DkN_Wersja is 10 or more, element B decides: 0 keeps
' it, 1 subtracts 9, 2 subtracts 6 (so 12 becomes 3 or 6), and any other B value, including NULL,
' yields NULL. Below 10, a C value of 2 subtracts 6; otherwise the version is kept.
_Kolumny_deklar = " DkN_DkNID, CASE WHEN DkN_TypDeklar IN (15, 16, 17, 18, 19, 20) THEN 'Roczna' ELSE lower(CDN.MiesiacSlownie(DkN_RokMiesiac % 100)) END AS Miesiac, DkN_RokMiesiac % 100 AS MiesiacFlt, DkN_RokMiesiac / 100 AS Rok, CASE WHEN DkN_Wersja >= 10 THEN CASE B.DkE_WartoscL WHEN 0 THEN DkN_Wersja WHEN 1 THEN DkN_Wersja - 9 WHEN 2 THEN DkN_Wersja - 6 END ELSE CASE C.DkE_WartoscL WHEN 2 THEN DkN_Wersja - 6 ELSE DkN_Wersja END END AS Wersja, CASE DkN_TypDeklar WHEN 1 THEN (CASE DkN_Numer WHEN 0 THEN '' ELSE CAST(DkN_Numer AS VARCHAR(3)) END) WHEN 402 THEN 'Z' WHEN 403 THEN 'S' END AS Korekta, DkN_TS_Zal, DkN_Kwota, CASE DkN_TypDeklar WHEN 1 THEN (CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE 'zamknięta' END) ELSE (CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE (CASE IsNull(D .DkE_WartoscL, 0) WHEN 0 THEN 'zamknięta' ELSE 'zamknięta/korekta' END) END) END AS Status, CASE DkN_TypDeklar WHEN 1 THEN CDN.StatusEDeklaracji(DkN_DkNID) WHEN 402 THEN 'nie dotyczy' WHEN 403 THEN CDN.StatusEDeklaracji(DkN_DkNID) END AS StatusEDeklaracji, DkN_EDekl_DataWyslania, DkN_Wersja, DkN_EDekl_Status, DkN_Zablokowana, DkN_Finalna, DkN_DekId, DkN_PreDekId, DkN_TypDeklar, DkN_RokMiesiac, DkN_Numer"
' Each DeklElem join picks one element number per alias: 10000 as B, 10005 as C, and 1 as D. The
' joins are LEFT OUTER, so a header lacking an element still appears, with NULL for that alias. A
' header with several elements of the same number would appear once per match.
_Tabele_deklar = " CDN.DeklNag   LEFT OUTER JOIN CDN.DeklElem AS B ON B.DkE_DkNID = DkN_DkNID AND B.DkE_Numer = 10000 LEFT OUTER JOIN CDN.DeklElem AS C ON C.DkE_DkNID = DkN_DkNID AND C.DkE_Numer = 10005 LEFT OUTER JOIN CDN.DeklElem AS D ON D.DkE_DkNID = DkN_DkNID AND D.DkE_Numer = 1"
' Only DkN_TypDeklar = 1 rows are selected, so the 'Roczna', 'Z', 'S' and 'nie dotyczy' branches
' above cannot occur. Korekta is empty for number 0 and is otherwise the number as text. Status is
' 'obliczona' or 'zamknięta', depending on DkN_Zablokowana.
_Warunki_deklar = " (DkN_TypDeklar = 1)"
' The caller's condition is appended in parentheses. For example, "x=1 or y=2" gives "
' (DkN_TypDeklar = 1) and (x=1 or y=2)", so it cannot widen the type filter. A blank condition
' leaves the base filter alone.
Return Pobierz_Liste("JK_pobierz_liste_deklaracji_VAT7_pagination", _KEY, Me, "Deklaracje_VAT7", "Deklaracja_VAT7", False, _Tabele_deklar, _Kolumny_deklar, _Warunki_deklar & IIf(_Warunek.Trim <> "", " and (" & _Warunek.Trim & ")", ""), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
Else
' As in the VAT lists, blank values are not replaced in this message.
Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
End If
End Function

End Class
