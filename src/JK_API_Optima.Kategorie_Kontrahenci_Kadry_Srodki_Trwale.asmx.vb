' Publishes SOAP web methods on the partial JK_API_Optima web service; each one only checks its
' identifier arguments and then forwards the call, with a method-name string, Me and the caller's
' _KEY, to a helper named after the operation, whose string result is returned to the client. Most
' checks go through _Czy_Integer, whose answer is compared with _Odp_OK; any other answer is
' returned unchanged and the helper is skipped. The absence-limit methods check with IsNumeric and
' report through Return_Blad instead, and the payroll-posting method passes work to Dodaj_Do_Cron
' rather than to a helper taking Me. Results of the _Czy_Integer-checked methods pass through the
' shared _Last_Error field, so it holds whatever the most recent such call produced.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net.Json.JsonParser
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region "Kategorie"
    ''' <summary>
    ''' Pattern shared by the single-ID delete and edit methods below: the ID is validated first,
    ''' and the helper runs only when the check answers exactly _Odp_OK; otherwise the check's own
    ''' answer becomes the response, so a rejected ID never reaches the helper.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kat_KatID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_kategorie(_Kat_KatID As String, _KEY As String) As String
        ' The same name literal and Me are given to the check and to the helper call below, so
        ' both steps report under one method name.
        _Last_Error = _Czy_Integer("JK_usun_kategorie", _Kat_KatID, Me)
        If _Last_Error = _Odp_OK Then
            ' Reached only after a successful check, so usun_kategorie always receives an ID
            ' string that _Czy_Integer accepted; its result overwrites _Last_Error and is returned
            ' as is.
            _Last_Error = usun_kategorie(_Kat_KatID, "JK_usun_kategorie", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Kontrahent"
    ''' <summary>
    ''' Add methods take no identifier, so nothing is validated here: the raw _JSON, including
    ''' whether Knt_Kod and Knt_Nazwa1 from the description are present, is left entirely to
    ''' dodaj_kontrahenta.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: " +
        "Knt_Kod As String (20) Unikalny kod kontrahenta , " + "Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_kontrahenta(_JSON As String, _KEY As String) As String
        Return dodaj_kontrahenta(_JSON, "JK_dodaj_kontrahenta", Me, _KEY)
    End Function

    ''' <summary>
    ''' Same operation as JK_dodaj_kontrahenta, but as a Sub it has no return value: the helper's
    ''' string is written straight into the HTTP response body, and the name literal passed on is
    ''' this method's own.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: " +
    "Knt_Kod As String (20) Unikalny kod kontrahenta , " + "Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: " +
    "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_kontrahenta(_JSON As String, _KEY As String)
        Me.Context.Response.Write(dodaj_kontrahenta(_JSON, "JK_JSON_dodaj_kontrahenta", Me, _KEY))
    End Sub

    <WebMethod(Description:="Parametry: _KnT_KnTID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_kontrahenta(_KnT_KnTID As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_kontrahenta", _KnT_KnTID, Me)
        If _Last_Error = _Odp_OK Then
            ' The contractor ID reaches the helper unchanged as a string; the check only decides
            ' whether the call happens.
            _Last_Error = usun_kontrahenta(_KnT_KnTID, "JK_usun_kontrahenta", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KnT_KnTID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_kontrahenta(_JSON As String, _KnT_KnTID As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_kontrahenta", _KnT_KnTID, Me)
        If _Last_Error = _Odp_OK Then
            ' Parameter order flips here: the web method takes _JSON before the ID, while
            ' edytuj_kontrahenta receives the ID first; the JSON body itself is not inspected
            ' before the call.
            _Last_Error = edytuj_kontrahenta(_KnT_KnTID, _JSON, "JK_edytuj_kontrahenta", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Pracownik"
    <WebMethod(Description:="Parametry: _PRA_PraId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_pracownika(_PRA_PraId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_pracownika", _PRA_PraId, Me)
        If _Last_Error = _Odp_OK Then
            ' Same ID-then-helper pattern; a failed check leaves usun_pracownika uncalled and
            ' returns the check's answer.
            _Last_Error = usun_pracownika(_PRA_PraId, "JK_usun_pracownika", Me, _KEY)
        End If
        Return _Last_Error
    End Function
    ''' <summary>
    ''' The description lists PRE_Kod, PRE_Nazwisko and PRE_Imie1 as required, but none is checked
    ''' in this method; the JSON goes unchanged to dodaj_pracownika.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: " +
        "PRE_Kod As String (20) Unikalny kod kontrahenta , " +
        "PRE_Nazwisko As String (40) , " +
        "PRE_Imie1 As String (30) . Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_pracownika(_JSON As String, _KEY As String) As String
        Return dodaj_pracownika(_JSON, "JK_dodaj_pracownika", Me, _KEY)
    End Function
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _PRE_PraId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_pracownika(_JSON As String, _PRE_PraId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_pracownika", _PRE_PraId, Me)
        If _Last_Error = _Odp_OK Then
            ' Only the employee ID is checked; an empty or malformed _JSON still reaches
            ' edytuj_pracownika once the ID passes.
            _Last_Error = edytuj_pracownika(_PRE_PraId, _JSON, "JK_edytuj_pracownika", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Lista płac"
    <WebMethod(Description:="Parametry: _LPL_LplId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_liste_plac(_LPL_LplId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_liste_plac", _LPL_LplId, Me)
        If _Last_Error = _Odp_OK Then
            ' Deletes by payroll-list ID only after _Czy_Integer accepts it; the helper's answer
            ' replaces the check's _Odp_OK in _Last_Error.
            _Last_Error = usun_liste_plac(_LPL_LplId, "JK_usun_liste_plac", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_liste_plac(_JSON As String, _KEY As String) As String
        ' A new payroll list has no ID yet, so there is nothing to pre-check and the JSON goes
        ' straight to the helper.
        Return dodaj_liste_plac(_JSON, "JK_dodaj_liste_plac", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _LPL_LplId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_liste_plac(_JSON As String, _LPL_LplId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_liste_plac", _LPL_LplId, Me)
        If _Last_Error = _Odp_OK Then
            ' As with the other edit wrappers, the helper receives the ID before the JSON, the
            ' reverse of this method's parameter order.
            _Last_Error = edytuj_liste_plac(_LPL_LplId, _JSON, "JK_edytuj_liste_plac", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Kwota wolna od podatku"
    <WebMethod(Description:="Parametry: _PraID As String (par.wymagany), _PPM_Rok As String (par.wymagany), _PPM_Miesia As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
    "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_kwote_deklaracji_PIT36(_PraID As String, _PPM_Rok As String, _PPM_Miesia As String, _JSON As String, _KEY As String) As String
        ' Only _PraID is validated; _PPM_Rok and _PPM_Miesia are forwarded as raw strings, so a
        ' year such as "abc" is left for the helper to handle.
        _Last_Error = _Czy_Integer("JK_dodaj_kwote_deklaracji_PIT36", _PraID, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = dodaj_kwote_deklaracji_PIT36(_PraID, _PPM_Rok, _PPM_Miesia, _JSON, "JK_dodaj_kwote_deklaracji_PIT36", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _PPM_PPMId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_kwote_deklaracji_PIT36(_PPM_PPMId As String, _KEY As String) As String
        ' Unlike the other wrappers, the name literal passed to both the check and the helper has
        ' no JK_ prefix, so it reads "usun_kwote_deklaracji_PIT36" rather than this web method's
        ' name.
        _Last_Error = _Czy_Integer("usun_kwote_deklaracji_PIT36", _PPM_PPMId, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = usun_kwote_deklaracji_PIT36(_PPM_PPMId, "usun_kwote_deklaracji_PIT36", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Umowa cywilno-prawa"
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_umowe_C_P(_JSON As String, _KEY As String) As String
        ' The helper is named dodaj_umowe_CP while the web method and its name literal use C_P; no
        ' ID is checked before the call.
        Return dodaj_umowe_CP(_JSON, "JK_dodaj_umowe_C_P", Me, _KEY)
    End Function
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _PRA_PraId As String (par.wymagany), _UMW_UmwId As String" +
        " (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_umowe_C_P(_JSON As String, _PRA_PraId As String, _UMW_UmwId As String, _KEY As String) As String
        ' Two IDs are checked in sequence: the employee ID first, then the contract ID only if the
        ' first passed. For example, _PRA_PraId "x" with _UMW_UmwId "5" returns the first check's
        ' answer and "5" is never examined.
        _Last_Error = _Czy_Integer("JK_edytuj_umowe_C_P", _PRA_PraId, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_edytuj_umowe_C_P", _UMW_UmwId, Me)
            If _Last_Error = _Odp_OK Then
                ' Reached only when both checks returned _Odp_OK; the helper gets both IDs before
                ' the JSON, unlike the web method's order.
                _Last_Error = edytuj_umowe_CP(_PRA_PraId, _UMW_UmwId, _JSON, "JK_edytuj_umowe_C_P", Me, _KEY)
            End If
        End If
        Return _Last_Error
    End Function
    <WebMethod(Description:="Parametry: _PRA_PraId As String (par.wymagany), _UMW_UmwId As String" +
        " (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_umowe_C_P(_PRA_PraId As Integer, _UMW_UmwId As String, _KEY As String) As String
        ' _PRA_PraId is declared Integer here, unlike the String IDs elsewhere, so the request
        ' value must already convert to Integer before this body runs; it still goes through
        ' _Czy_Integer like the string IDs.
        _Last_Error = _Czy_Integer("JK_usun_umowe_C_P", _PRA_PraId, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_usun_umowe_C_P", _UMW_UmwId, Me)
            If _Last_Error = _Odp_OK Then
                ' Both IDs have passed by this point; the helper takes the employee ID first and
                ' the contract ID second, matching the check order.
                _Last_Error = usun_umowe_C_P(_PRA_PraId, _UMW_UmwId, "JK_usun_umowe_C_P", Me, _KEY)
            End If
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Osiagnięta nieobecnosc"
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_nieobecnosc(_JSON As String, _KEY As String) As String
        ' Absence records are created from _JSON alone; any validation of its contents is left to
        ' dodaj_nieobecnosc.
        Return dodaj_nieobecnosc(_JSON, "JK_dodaj_nieobecnosc", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _PNB_PnbId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_nieobecnosc(_PNB_PnbId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_nieobecnosc", _PNB_PnbId, Me)
        If _Last_Error = _Odp_OK Then
            ' A failed check skips usun_nieobecnosc entirely and returns the check's answer.
            _Last_Error = usun_nieobecnosc(_PNB_PnbId, "JK_usun_nieobecnosc", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _PNB_PnbId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_nieobecnosc(_JSON As String, _PNB_PnbId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_nieobecnosc", _PNB_PnbId, Me)
        If _Last_Error = _Odp_OK Then
            ' The absence ID is passed before the JSON, reversing the web method's own parameter
            ' order.
            _Last_Error = edytuj_nieobecnosc(_PNB_PnbId, _JSON, "JK_edytuj_nieobecnosc", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Księgowanie listy płac"
    <WebMethod(Description:="Parametry: _LPL_LplId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_ksieguj_liste_plac_do_KPiR(_LPL_LplId As String, _KEY As String) As String
        ' The list is not posted in this method: once the ID passes, it is joined to the fixed
        ' prefix 10 with a "#" separator and handed to Dodaj_Do_Cron, whose answer is what the
        ' client gets back.
        _Last_Error = _Czy_Integer("JK_ksieguj_liste_plac_do_KPiR", _LPL_LplId, Me)
        If _Last_Error = _Odp_OK Then
            ' Example: _LPL_LplId "57" gives 10 & "#" & "57" = "10#57". Unlike the other helpers,
            ' Dodaj_Do_Cron receives no Me, only the string, the name literal and _KEY.
            _Last_Error = Dodaj_Do_Cron(10 & "#" & _LPL_LplId, "JK_ksieguj_liste_plac_do_KPiR", _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Dodatki per pracownik"
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dodatki_per_pracownik(_JSON As String, _KEY As String) As String
        ' Allowances are added from _JSON alone with no prior check; the helper's string is
        ' returned directly without touching _Last_Error.
        Return dodaj_dodatki_per_pracownik(_JSON, "JK_dodaj_dodatki_per_pracownik", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _DOH_DohId As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_dodatek_per_pracownik(_DOH_DohId As String, _JSON As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_dodatek_per_pracownik", _DOH_DohId, Me)
        If _Last_Error = _Odp_OK Then
            ' The allowance ID goes first, then the JSON, matching this web method's own order;
            ' the helper name is edytuj_dodatki_per_pracownik.
            _Last_Error = edytuj_dodatki_per_pracownik(_DOH_DohId, _JSON, "JK_edytuj_dodatek_per_pracownik", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _DOH_DohId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_dodatek_per_pracownik(_DOH_DohId As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_dodatek_per_pracownik", _DOH_DohId, Me)
        If _Last_Error = _Odp_OK Then
            ' Deletion runs only for an ID that _Czy_Integer accepted; otherwise
            ' usun_dodatek_per_pracownik is never called.
            _Last_Error = usun_dodatek_per_pracownik(_DOH_DohId, "JK_usun_dodatek_per_pracownik", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
#Region "Limity na pracownika"
    <WebMethod(Description:="_PLN_PraId As String " + " " +
                                "Zwracana wartość: " +
                                "wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przelicz_limity_pracownika(_PLN_PraId As String, _PLN_PlnId As String, _KEY As String) As String
        ' This group validates with IsNumeric rather than _Czy_Integer and never writes
        ' _Last_Error. Both IDs are tested with And, which evaluates both sides; IsNumeric accepts
        ' any numeric text, so "12.5" passes here and goes on to the helper.
        If IsNumeric(_PLN_PraId) And IsNumeric(_PLN_PlnId) Then
            Return przelicz_limity_nieobecnosci_per_pracownik(_PLN_PraId, _PLN_PlnId, "JK_przelicz_limity_pracownika", Me, _KEY)
        Else
            ' Blank or whitespace-only IDs are replaced with "empty" only so the message below
            ' shows something readable; Trim of a Nothing argument gives "", so a missing value
            ' reads the same way.
            If Trim(_PLN_PraId) = "" Then _PLN_PraId = "empty"
            If Trim(_PLN_PlnId) = "" Then _PLN_PlnId = "empty"
            ' Example: _PLN_PraId "" and _PLN_PlnId "x" produce IsNumeric(_PLN_PraId:=empty)=false
            ' or IsNumeric(_PLN_PlnId:=x)=false, which Return_Blad receives and whose result goes
            ' back to the client. Both values are shown even when only one failed.
            Return Return_Blad("IsNumeric(_PLN_PraId:=" + _PLN_PraId + ")=false or IsNumeric(_PLN_PlnId:=" + _PLN_PlnId + ")=false")
        End If
    End Function
    <WebMethod(Description:="_JSON As String " + " " +
                            "Zwracana wartość: " +
                            "wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_limit_pracownika(_PLN_PraID As String, _JSON As String, _KEY As String) As String
        ' Only the employee ID is checked; the new limit's contents come entirely from _JSON,
        ' which is passed on unread.
        If IsNumeric(_PLN_PraID) Then
            Return dodaj_limit_nieobecnosci_per_pracownik(_PLN_PraID, _JSON, "JK_dodaj_limit_pracownika", Me, _KEY)
        Else
            If Trim(_PLN_PraID) = "" Then _PLN_PraID = "empty"
            ' Same blank-to-"empty" substitution as above, so an empty ID yields
            ' IsNumeric(_PLN_PraID:=empty)=false.
            Return Return_Blad("IsNumeric(_PLN_PraID:=" + _PLN_PraID + ")=false")
        End If
    End Function
    <WebMethod(Description:="_PLN_PlnId As String , _PLN_PraId As String " + " " +
                            "Zwracana wartość: " +
                            "wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_limit_pracownika(_PLN_PlnId As String, _PLN_PraId As String, _KEY As String) As String
        ' Delete uses the _Czy_Integer pattern instead of IsNumeric, checking the limit ID before
        ' the employee ID; the helper receives them in that same order.
        _Last_Error = _Czy_Integer("JK_usun_limit_pracownika", _PLN_PlnId, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_usun_limit_pracownika", _PLN_PraId, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = usun_limit_nieobecnosci_per_pracownik(_PLN_PlnId, _PLN_PraId, "JK_usun_limit_pracownika", Me, _KEY)
            End If
        End If
        Return _Last_Error
    End Function
    <WebMethod(Description:="Parametry: _PLN_PlnId As String (par.wymagany), _PLN_PraId As String" +
        " (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_limit_pracownika(_PLN_PlnId As String, _PLN_PraId As String, _JSON As String, _KEY As String) As String
        If IsNumeric(_PLN_PraId) And IsNumeric(_PLN_PlnId) Then
            ' The web method takes _PLN_PlnId first, but edytuj_limit_nieobecnosci_per_pracownik
            ' receives _PLN_PraId first; swapping them here would put each ID into the other's
            ' slot.
            Return edytuj_limit_nieobecnosci_per_pracownik(_PLN_PraId, _PLN_PlnId, _JSON, "JK_edytuj_limit_pracownika", Me, _KEY)
        Else
            If Trim(_PLN_PraId) = "" Then _PLN_PraId = "empty"
            If Trim(_PLN_PlnId) = "" Then _PLN_PlnId = "empty"
            ' Same combined message as in JK_przelicz_limity_pracownika, built after the same
            ' blank-to-"empty" substitution for either ID.
            Return Return_Blad("IsNumeric(_PLN_PraID:=" + _PLN_PraId + ")=false or IsNumeric(_PLN_PlnId:=" + _PLN_PlnId + ")=false")
        End If

    End Function
#End Region
#Region "Środek trwały"
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_srodek_trwaly(_JSON As String, _KEY As String) As String
        ' Fixed assets are created from _JSON alone with no prior check; the helper's string is
        ' returned directly.
        Return dodaj_srodek_trwaly(_JSON, "JK_dodaj_srodek_trwaly", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _SrT_SrTID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_srodek_trwaly(_JSON As String, _SrT_SrTID As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_edytuj_srodek_trwaly", _SrT_SrTID, Me)
        If _Last_Error = _Odp_OK Then
            ' The asset ID is passed before the JSON, reversing this web method's parameter order,
            ' and only after _Czy_Integer accepted it.
            _Last_Error = edytuj_srodek_trwaly(_SrT_SrTID, _JSON, "JK_edytuj_srodek_trwaly", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _SrT_SrTID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: " +
        "wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_srodek_trwaly(_SrT_SrTID As String, _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_srodek_trwaly", _SrT_SrTID, Me)
        If _Last_Error = _Odp_OK Then
            ' If the ID check fails, usun_srodek_trwaly is never called and the check's answer is
            ' returned through _Last_Error.
            _Last_Error = usun_srodek_trwaly(_SrT_SrTID, "JK_usun_srodek_trwaly", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region
End Class
