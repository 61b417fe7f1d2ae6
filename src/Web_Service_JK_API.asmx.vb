' Exposes web methods that take string arguments, validate them and pass the work on to helper
' routines or to a queue, returning a reply string to the caller. Methods that take a record ID
' validate it with _Czy_Integer before anything else. Each check runs only while _Last_Error still
' equals _Odp_OK, so the first non-OK reply goes back to the caller unchanged. Valid IDs are
' converted with CInt and handed to a helper along with the method name, the service instance and
' the session key. Other requests go to Dodaj_Do_Cron as one "#"-joined string plus an action
' name. JK_ksieguj_HA_do_KH and JK_Wydruk_Generuj check the session themselves against the
' JK_Session table, and the printout method inserts its own JK_Cron row.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Math
Imports ADODB
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region "ŚRODKI TRWAŁE"
    ''' <summary>
    ''' Validates six numeric arguments, then queues one action carrying all of them. Nothing is
    ''' processed directly here; the reply is whatever the last step left in _Last_Error.
    ''' </summary>
    <WebMethod(Description:="Parametry: _SrT_SrTID As String, _poczOORok As String, _poczOOMiesiac As String, _dlugoscOO As String, _rokAM As String, _miesiacAM As String, _KEY As String (wszystkie par.wymagane). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_generuj_AM_srodek_trwaly(ByVal _SrT_SrTID As String, ByVal _poczOORok As String, ByVal _poczOOMiesiac As String,
                                              ByVal _dlugoscOO As String, ByVal _rokAM As String, ByVal _miesiacAM As String, ByVal _KEY As String) As String
        ' First check in a chain. Each later line runs only if every earlier check produced
        ' _Odp_OK, so the caller sees the error for the first bad argument only. Dodaj_Do_Cron is
        ' never reached unless all six checks pass.
        _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _SrT_SrTID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _poczOORok, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _poczOOMiesiac, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _dlugoscOO, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _rokAM, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_generuj_AM_srodek_trwaly", _miesiacAM, Me)
        ' The six values are joined with "#" in the order of the parameter list, for example
        ' "12#a#b#60#c#d". Whatever reads this action must split the string in that same order.
        ' The key is passed on separately rather than being put into the joined string.
        If _Last_Error = _Odp_OK Then _Last_Error = Dodaj_Do_Cron(_SrT_SrTID & "#" & _poczOORok & "#" & _poczOOMiesiac & "#" & _dlugoscOO & "#" & _rokAM & "#" & _miesiacAM, "Generuj_AM_srodek_trwaly", _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _SrH_SrHID As String, _KEY As String (wszystkie par.wymagane). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_Ksieguj_AM_srodek_trwaly_do_KPiR(ByVal _SrH_SrHID As String, ByVal _KEY As String) As String
        ' The session is checked before the ID. With an expired key the reply is always
        ' "Sesja wygasła.", even when the ID is not an integer.
        If Czy_Sessja_Aktywna(_KEY) Then
            ' Runs only for a live session. The ID check and the queueing then follow the same
            ' chain pattern as the other methods.
            _Last_Error = _Czy_Integer("JK_Ksieguj_AM_srodek_trwaly_do_KPiR", _SrH_SrHID, Me)
            If _Last_Error = _Odp_OK Then _Last_Error = Dodaj_Do_Cron(_SrH_SrHID, "Ksieguj_AM_srodek_trwaly_do_KPiR", _KEY)
            Return _Last_Error
        Else
            ' Built directly with Return_Blad, so no _Czy_Integer or Dodaj_Do_Cron reply can reach
            ' the caller on this path.
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

#Region "ŚRODKI TRANSPORTU"
    ''' <summary>
    ''' Takes no record ID, so there is nothing to check here. The JSON and key go straight to
    ''' dodaj_srodek_transportu, and its reply is returned as is.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_srodek_transportu(ByVal _JSON As String, ByVal _KEY As String) As String
        Return dodaj_srodek_transportu(_JSON, "JK_dodaj_srodek_transportu", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _AuE_AuEID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_edytuj_srodek_transportu(ByVal _JSON As String, ByVal _AuE_AuEID As String, ByVal _KEY As String) As String
        ' Converting before the check would throw for non-numeric input. That is why CInt on the
        ' next line runs only once the check has returned _Odp_OK.
        _Last_Error = _Czy_Integer("JK_edytuj_srodek_transportu", _AuE_AuEID, Me)
        ' The method name is passed along so the helper can label its own messages with the public
        ' entry point.
        If _Last_Error = _Odp_OK Then _Last_Error = edytuj_srodek_transportu(CInt(_AuE_AuEID), _JSON, "JK_edytuj_srodek_transportu", Me, _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _AuE_AuEID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_srodek_transportu(ByVal _AuE_AuEID As String, ByVal _KEY As String) As String
        ' Same check-then-convert chain as the edit method. A bad ID returns the check's reply,
        ' and usun_srodek_transportu is never called.
        _Last_Error = _Czy_Integer("JK_usun_srodek_transportu", _AuE_AuEID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_srodek_transportu(CInt(_AuE_AuEID), "JK_usun_srodek_transportu", Me, _KEY)
        Return _Last_Error
    End Function
#End Region

#Region "FORMY PŁATNOŚCI"
    ''' <summary>
    ''' Pure delegation. Any parsing of the JSON and any session handling happen inside
    ''' dodaj_forme_platnosci, not here.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_forme_platnosci(ByVal _JSON As String, ByVal _KEY As String) As String
        Return dodaj_forme_platnosci(_JSON, "JK_dodaj_forme_platnosci", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_edytuj_forme_platnosci(ByVal _JSON As String, ByVal _BRa_BRaID As String, ByVal _KEY As String) As String
        ' The ID is checked and converted here, but the JSON passes through untouched to
        ' edytuj_forme_platnosci.
        _Last_Error = _Czy_Integer("JK_edytuj_forme_platnosci", _BRa_BRaID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = edytuj_forme_platnosci(CInt(_BRa_BRaID), _JSON, "JK_edytuj_forme_platnosci", Me, _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_forme_platnosci(ByVal _BRa_BRaID As String, ByVal _KEY As String) As String
        ' Only the ID and key reach the delete helper. The reply is the check's error or the
        ' helper's result.
        _Last_Error = _Czy_Integer("JK_usun_forme_platnosci", _BRa_BRaID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_forme_platnosci(CInt(_BRa_BRaID), "JK_usun_forme_platnosci", Me, _KEY)
        Return _Last_Error
    End Function
#End Region

#Region "RAPORTY KB"
    ''' <summary>
    ''' Like the other add methods, this relies entirely on dodaj_raport_KB for validation of the
    ''' JSON and the key.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_raport_KB(ByVal _JSON As String, ByVal _KEY As String) As String
        Return dodaj_raport_KB(_JSON, "JK_dodaj_raport_KB", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _BRp_BRpID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_edytuj_raport_KB(ByVal _JSON As String, ByVal _BRp_BRpID As String, ByVal _KEY As String) As String
        ' The parameter validated here is _BRp_BRpID. After CInt it becomes the first argument of
        ' edytuj_raport_KB.
        _Last_Error = _Czy_Integer("JK_edytuj_raport_KB", _BRp_BRpID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = edytuj_raport_KB(CInt(_BRp_BRpID), _JSON, "JK_edytuj_raport_KB", Me, _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_raport_KB(ByVal _BRp_BRpID As String, ByVal _KEY As String) As String
        ' The check and the helper call use the same method name, so messages from both refer to
        ' JK_usun_raport_KB.
        _Last_Error = _Czy_Integer("JK_usun_raport_KB", _BRp_BRpID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_raport_KB(CInt(_BRp_BRpID), "JK_usun_raport_KB", Me, _KEY)
        Return _Last_Error
    End Function
#End Region

#Region "REJESTRY KB"
    ''' <summary>
    ''' Delegates unchanged to dodaj_rejestr_KB and returns its reply.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_rejestr_KB(ByVal _JSON As String, ByVal _KEY As String) As String
        Return dodaj_rejestr_KB(_JSON, "JK_dodaj_rejestr_KB", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_edytuj_rejestr_KB(ByVal _JSON As String, ByVal _BRa_BRaID As String, ByVal _KEY As String) As String
        ' Same chain: the check must yield _Odp_OK before the ID is converted and the edit helper
        ' is called.
        _Last_Error = _Czy_Integer("JK_edytuj_rejestr_KB", _BRa_BRaID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = edytuj_rejestr_KB(CInt(_BRa_BRaID), _JSON, "JK_edytuj_rejestr_KB", Me, _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_rejestr_KB(ByVal _BRa_BRaID As String, ByVal _KEY As String) As String
        ' A failed check leaves its own reply in _Last_Error, and that reply is what gets
        ' returned.
        _Last_Error = _Czy_Integer("JK_usun_rejestr_KB", _BRa_BRaID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_rejestr_KB(CInt(_BRa_BRaID), "JK_usun_rejestr_KB", Me, _KEY)
        Return _Last_Error
    End Function

#End Region

#Region "ZAPISY KB"
    ''' <summary>
    ''' Only _KntID is validated. The payment-form name, number, description and account number are
    ''' passed to dodaj_rachunek_KNT exactly as received.
    ''' </summary>
    <WebMethod(Description:="Parametry: _KntID As String (par.wymagany),_Fpl_Nazwa As String (par.wymagany),_BNa_Numer As String (par.wymagany),_Opis As String (par.wymagany),_RachunekNr As String (par.wymagany), _KEY As String (par.wymagany). ")> _
    Public Function JK_dodaj_rachunek_KNT(ByVal _KntID As String, ByVal _Fpl_Nazwa As String, ByVal _BNa_Numer As String, ByVal _Opis As String, ByVal _RachunekNr As String, ByVal _KEY As String) As String
        ' If this check fails, dodaj_rachunek_KNT is never called and its reply never replaces the
        ' check's.
        _Last_Error = _Czy_Integer("JK_dodaj_rachunek_KNT", _KntID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = dodaj_rachunek_KNT(CInt(_KntID), _Fpl_Nazwa, _BNa_Numer, _Opis, _RachunekNr, "JK_dodaj_rachunek_KNT", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Same work as JK_dodaj_rachunek_KNT, but declared as a Sub, so the normal web method return
    ''' carries no value.
    ''' </summary>
    <WebMethod(Description:="Parametry: _KntID As String (par.wymagany),_Fpl_Nazwa As String (par.wymagany),_BNa_Numer As String (par.wymagany),_Opis As String (par.wymagany),_RachunekNr As String (par.wymagany), _KEY As String (par.wymagany). ")> _
    Public Sub JK_JSON_dodaj_rachunek_KNT(ByVal _KntID As String, ByVal _Fpl_Nazwa As String, ByVal _BNa_Numer As String, ByVal _Opis As String,
                                            ByVal _RachunekNr As String, ByVal _KEY As String)
        ' The reply text is written straight into the HTTP response, so callers read the raw body.
        _Last_Error = _Czy_Integer("JK_dodaj_rachunek_KNT", _KntID, Me)
        ' Uses the name "JK_dodaj_rachunek_KNT" rather than this method's own name. Both entry
        ' points therefore produce identically labelled messages.
        If _Last_Error = _Odp_OK Then _Last_Error = dodaj_rachunek_KNT(CInt(_KntID), _Fpl_Nazwa, _BNa_Numer, _Opis, _RachunekNr, "JK_dodaj_rachunek_KNT", Me, _KEY)
        ' Written whether the chain ended in an error or in the helper's reply, so the body always
        ' holds exactly one reply string.
        Context.Response.Write(_Last_Error)
    End Sub

    ''' <summary>
    ''' Takes no ID. The JSON goes to dodaj_zapis_KB without any check here.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_zapis_KB(ByVal _JSON As String, ByVal _KEY As String) As String
        Return dodaj_zapis_KB(_JSON, "JK_dodaj_zapis_KB", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _BZp_BZpID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_edytuj_zapis_KB(ByVal _JSON As String, ByVal _BZp_BZpID As String, ByVal _KEY As String) As String
        ' CInt is reached only after a successful check, so it receives an already validated
        ' string.
        _Last_Error = _Czy_Integer("JK_edytuj_zapis_KB", _BZp_BZpID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = edytuj_zapis_KB(CInt(_BZp_BZpID), _JSON, "JK_edytuj_zapis_KB", Me, _KEY)
        Return _Last_Error
    End Function

    <WebMethod(Description:="Parametry: _BZp_BZpID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_zapis_KB(ByVal _BZp_BZpID As String, ByVal _KEY As String) As String
        ' Follows the same pattern as the other deletions: check, convert, call the helper, return
        ' _Last_Error.
        _Last_Error = _Czy_Integer("JK_usun_zapis_KB", _BZp_BZpID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_zapis_KB(CInt(_BZp_BZpID), "JK_usun_zapis_KB", Me, _KEY)
        Return _Last_Error
    End Function
#End Region

#Region "DEKRETACJE"
#Region "Nowe dekretacje"
    ''' <summary>
    ''' Only the document ID is checked. _Rejestr is appended after a "#" without validation, giving
    ''' for example "345#R1" when the ID is "345".
    ''' </summary>
    <WebMethod(Description:="Parametry: _TrN_TrNID As String (par.wymagany), _Rejestr As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_Ksieguj_dokument_do_VAT(ByVal _TrN_TrNID As String, ByVal _Rejestr As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_Ksieguj_dokument_do_VAT", _TrN_TrNID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = Dodaj_Do_Cron(_TrN_TrNID & "#" & _Rejestr, "Ksieguj_dokument_do_VAT", _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Neither JSON string is checked here. The header and element JSON are joined with a single
    ''' "#", so the queued text holds both in that order.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_dodaj_dokumentHA(ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, ByVal _KEY As String) As String
        Return Dodaj_Do_Cron(_JSON_Nag & "#" & _JSON_Elem, "Dodaj_dokumentHA", _KEY)
    End Function
#End Region

    <WebMethod(Description:="Parametry: _TrN_TrNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_usun_dokumentHA(ByVal _TrN_TrNID As String, ByVal _KEY As String) As String
        ' The ID must pass the check before CInt converts it for usun_dokumentHA.
        _Last_Error = _Czy_Integer("JK_usun_dokumentHA", _TrN_TrNID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = usun_dokumentHA(CInt(_TrN_TrNID), "JK_usun_dokumentHA", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Validates three numeric arguments and a date, confirms the session itself, and only then
    ''' calls ksieguj_HA_do_KH directly rather than queueing.
    ''' </summary>
    <WebMethod(Description:="Parametry: _TypDok As String (par.wymagany), _DataKs As String (par.wymagany), _TrN_TrNID As String (par.wymagany), _SKN_SKNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_ksieguj_HA_do_KH(ByVal _TypDok As String, ByVal _DataKs As String, ByVal _TrN_TrNID As String, ByVal _SKN_SKNID As String, ByVal _KEY As String) As String
        ' The checks are nested in the order type, document ID, SKN ID. The first one that fails
        ' decides the error text, and the checks after it are skipped.
        _Last_Error = _Czy_Integer("JK_ksieguj_HA_do_KH", _TypDok, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_ksieguj_HA_do_KH", _TrN_TrNID, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = _Czy_Integer("JK_ksieguj_HA_do_KH", _SKN_SKNID, Me)
                If _Last_Error = _Odp_OK Then
                    Dim _DataKsD As DateTime
                    Try
                        ' Used only as a parse test. A string that cannot become a DateTime
                        ' throws, and the catch turns that into a readable error instead of a
                        ' fault.
                        _DataKsD = CType(_DataKs, DateTime)
                        _Last_Error = _Odp_OK
                    Catch ex As Exception
                        _Last_Error = Return_Blad("_DataKs nie jest typu DATETIME")
                    End Try
                    If _Last_Error = _Odp_OK Then
                        Try
                            ' A session counts as active when an unarchived row for this key has
                            ' JK_Session_Time at or after the current moment, compared as
                            ' "yyyy-MM-dd HH:mm:ss" text. A row whose time is one second in the
                            ' past returns no rows. Single quotes in the key are doubled before it
                            ' is placed in the filter.
                            Dim dane As DataTable = Module_JK_Tabele_Local.Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
                            ' An empty result means no matching live session, which leads to the
                            ' "Sesja wygasła." reply below.
                            If dane.Rows.Count > 0 Then
                                ' _DataKs is converted again with CDate, which parses the string
                                ' the same way the CType check above did.
                                _Last_Error = ksieguj_HA_do_KH(CInt(_TypDok), CDate(_DataKs), CInt(_TrN_TrNID), CInt(_SKN_SKNID), "JK_ksieguj_HA_do_KH", Me, _KEY)
                            Else
                                _Last_Error = Return_Blad("Sesja wygasła.")
                            End If
                        Catch ex As Exception
                            ' Covers both the session query and the ksieguj_HA_do_KH call, so an
                            ' exception from either one is reported with this login-error prefix
                            ' and the exception text.
                            _Last_Error = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
                        End Try
                    End If
                End If
            End If
        End If
        ' Returns the first failed check's error, the date error, the session error or the posting
        ' result, whichever set _Last_Error last.
        Return _Last_Error
    End Function

#End Region

#Region "WYDRUKI"
    ''' <summary>
    ''' Checks the two numeric arguments, logs the request, confirms the session and inserts a
    ''' JK_Cron row for a printout. It replies with the new row's ID.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Wydruk_Filtr As String (par.wymagany), _Wydruk_TYP As String (par.wymagany), _Wydruk_ID As String (par.wymagany), _Wydruk_Nazwa As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_Wydruk_Generuj(ByVal _Wydruk_Filtr As String, ByVal _Wydruk_TYP As String, ByVal _Wydruk_ID As String, _
                                                 ByVal _Wydruk_Nazwa As String, ByVal _KEY As String) As String
        ' Only type and ID are checked. The filter and name are free text that is quote-escaped
        ' further down.
        _Last_Error = _Czy_Integer("JK_Wydruk_Generuj", _Wydruk_TYP, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = _Czy_Integer("JK_Wydruk_Generuj", _Wydruk_ID, Me)
        If _Last_Error = _Odp_OK Then
            ' Logging happens before the session lookup, so requests with an expired key are still
            ' written to the log.
            _writeFileLOG("JK_Wydruk_Generuj  _Wydruk_TYP:=" & _Wydruk_TYP & "  _Wydruk_ID:=" & _Wydruk_ID & "  _Wydruk_Nazwa:=" & _Wydruk_Nazwa, Me)
            Try
                ' Same live-session filter as in JK_ksieguj_HA_do_KH: an unarchived row for the
                ' key with a time not earlier than now.
                Dim dane As DataTable = Module_JK_Tabele_Local.Tabela_Select_Local("*", _
                                                                "JK_Session", _
                                                                "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", _
                                                                "", True, 0, 0)
                ' A session row is required because its JK_Session_ID becomes the first inserted
                ' value.
                If dane.Rows.Count > 0 Then
                    ' Values follow the column list below: session ID, 'Wydruk', current time, two
                    ' empty strings, 0, 0, and the N'' text. Filter a='x', type 3, ID 17, name R
                    ' and key K give N'a=''x''#3#17#R#K'. Filter, name and key have their quotes
                    ' doubled, while type and ID have already passed the integer check.
                    Dim _ins As String = dane.Rows(0).Item("JK_Session_ID") & _
                     ",'Wydruk','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & _
                     "','','',0,0,N'" & _Wydruk_Filtr.Replace("'", "''") & _
                     "#" & _Wydruk_TYP & "#" & _Wydruk_ID & "#" & Replace(_Wydruk_Nazwa, "'", "''") & "#" & Replace(_KEY, "'", "''") & "'"
                    ' The value returned by Tabela_Insert_Local is placed unquoted after
                    ' "JK_Cron_ID": and wrapped by Return_OK_Tekst.
                    Return Return_OK_Tekst("{""JK_Cron_ID"":" & Module_JK_Tabele_Local.Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, " & _
                    "JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", _ins, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
                Else
                    Return Return_Blad("Sesja wygasła.")
                End If
            Catch ex As Exception
                ' Any exception from the lookup or the insert ends up here, with its message
                ' appended to the login-error text.
                Return Return_Blad("BŁĄD logowania do Optimy! " + ex.Message)
            End Try
        Else
            ' Reached only when the type or ID check failed. In that case nothing is logged or
            ' inserted.
            Return _Last_Error
        End If
    End Function

#End Region
End Class
