Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.IO.StreamReader
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail

#Disable Warning BC42105 ' Funkcja nie zwraca wartości, we wszystkich drogach kodu
Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

    '--------TYTULY WYREJESTROWANIA --------
    '-----------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_tytulow_wyrejestrowania_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_tytulow_wyrejestrowania_pagination", _KEY, Me, "Tytuly_Wyrejestrowania", "Tytul_Wyrejestrowania", False, "cdn.PrzWyrej", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------TYTULY UMOWY --------
    '-----------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_tytulow_umow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_tytulow_umow_pagination", _KEY, Me, "Tytuly_Umowy", "Tytul_Umowy", False, "cdn.TytUmowy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------SYMBOLE LIST PLAC --------
    '-----------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_symboli_list_plac_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_symboli_list_plac_pagination", _KEY, Me, "Symbole_List_Płac", "Symbol_Listy_Płac", False, "cdn.DokDefinicje", _Kolumny.Trim(), IIf(_Warunek.Trim() <> "", "(" & _Warunek.Trim() & ") and ", "") & " (DDf_Klasa = 600) ", _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------DEKLARACJE 1--------
    '------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_deklaracji_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_pagination", _KEY, Me, "Deklaracje", "Deklaracja", False, "cdn.DeklNag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_elementy_deklaracji_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_elementy_deklaracji_pagination", _KEY, Me, "Deklaracje_Elementy", "Deklaracja_Element", False, "cdn.DeklElem", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------DEKLARACJE 2--------
    '------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_deklaracji_JOIN_elementy_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_JOIN_elementy_pagination", _KEY, Me, "Deklaracje", "Deklaracja", False, "CDN.DeklElem RIGHT OUTER JOIN CDN.DeklNag ON CDN.DeklElem.DkE_DkNID = CDN.DeklNag.DkN_DkNID", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------ELEMENTY WYDRUKU--------
    '------------------------------

    ''' <param name="_Kolumny">Parametr opcjonalny</param>
    ''' <param name="_Warunek">Parametr opcjonalny</param>
    ''' <param name="_KEY">Klucz uwierzytelniający</param>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_elementy_wydruku_deklaracji_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_elementy_wydruku_deklaracji_pagination", _KEY, Me, "Deklaracje_Elementy_Wydruku", "Deklaracja_Element_Wydruku", False, "cdn.DeklWydr", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------LIMITY NIEOBECNOSCI--------
    '---------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_limitow_nieobecnosci_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_limitow_nieobecnosci_pagination", _KEY, Me, "Limity_Nieobecnosci", "Limit_Nieobecnosci", False, "cdn.LimitNieobec", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    '--------LIMITY PRACOWNIKA--------
    '---------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_limitow_pracownika_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_limitow_pracownika_pagination", _KEY, Me, "Limity_Nieobecnosci_Pracownika", "Limit_Nieobecnosci_Pracownika", False, "cdn.PracLimit", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' _PLN_PraId As String, _PLN_LnbId As String
    ''' Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="_PLN_PraId As String, _PLN_LnbId As String Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_daty_limitow_pracownika(_PLN_PraId As String, _PLN_LnbId As String, _KEY As String) As String
        If (IsNumeric(_PLN_PraId) And IsNumeric(_PLN_LnbId)) Then
            Return Pobierz_Liste("JK_pobierz_daty_limitow_pracownika", _KEY, Me, "Limity_Nieobecnosci_Pracownika", "Limit_Nieobecnosci_Pracownika", False, "CDN.LimitNieobec INNER JOIN CDN.PracLimit ON CDN.LimitNieobec.LNB_LnbId = CDN.PracLimit.PLN_LnbId", " CDN.LimitNieobec.LNB_Godzinowy, CDN.PracLimit.PLN_OkresOd, CDN.PracLimit.PLN_WaznyOd, CDN.PracLimit.PLN_OkresDo", "(CDN.PracLimit.PLN_PraId = " & _PLN_PraId & ") AND (CDN.PracLimit.PLN_LnbId = " & _PLN_LnbId & ")", "", 0, 0)
        Else
            If (_PLN_LnbId.Trim = "") Then _PLN_LnbId = "empty"
            If (_PLN_PraId.Trim = "") Then _PLN_PraId = "empty"
            Return Return_Blad("IsNumeric(_PLN_PraId:=" & _PLN_PraId & ")=false or IsNumeric(_PLN_LnbId:=" & _PLN_LnbId & ")=false")
        End If
    End Function

    '--------PRZYCZYNY ZWOLNIENIA--------
    '---------------------------------------

    ''' <summary>
    ''' Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_liste_przyczyn_zwolnienia_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Return Pobierz_Liste("JK_pobierz_liste_przyczyn_zwolnienia_pagination", _KEY, Me, "Przyczyny_Zwolnienia", "Przyczyna_Zwolnienia", False, "cdn.DaneKadMod", _Kolumny.Trim(), IIf(_Warunek.Trim() <> "", "(" & _Warunek.Trim() & ") and ", "") & " (DKM_Rodzaj = 3)", _Sortowanie.Trim(), _Od, _Ile)
        Else
            If (_Od.Trim = "") Then _Od = "empty"
            If (_Ile.Trim = "") Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Parametry: _Warunek As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Function JK_pobierz_skladki_firma_ZUS(_Warunek As String, _KEY As String) As String
        Dim _Kolumny = "SUM(WypElementy.WPE_SklEmerFirma) AS WPE_SklEmerFirma, SUM(WypElementy.WPE_SklRentFirma) AS WPE_SklRentFirma, SUM(WypElementy.WPE_SklWypadFirma) AS WPE_SklWypadFirma, SUM(WypElementy.WPE_SklFP) AS WPE_SklFP, SUM(WypElementy.WPE_SklFGSP) AS WPE_SklFGSP, SUM(WypElementy.WPE_SklChorFirma) AS WPE_SklChorFirma, SUM(WypElementy.WPE_SklZdrowFirma) AS WPE_SklZdrowFirma, SUM(WypElementy.WPE_SklFEP) AS WPE_SklFEP"
        Dim _Tabele = "CDN.Wyplaty AS Wyplaty INNER JOIN CDN.ListyPlac AS ListyPlac ON Wyplaty.WPL_LplId = ListyPlac.LPL_LplId INNER JOIN CDN.WypElementy AS WypElementy ON Wyplaty.WPL_WplId = WypElementy.WPE_WplId INNER JOIN CDN.TypWyplata AS TypWyplata ON WypElementy.WPE_TwpId = TypWyplata.TWP_TwpId"
        Dim _Warunek_nowy As String = "(TypWyplata.TWP_RodzajZrodla <> 22) AND (TypWyplata.TWP_Wskaznik = 0) AND (NOT (Wyplaty.WPL_Tryb = 1 OR Wyplaty.WPL_Tryb = 2))" & IIf(_Warunek.Trim <> "", " and (" & _Warunek & ")", "")

        Return Pobierz_Liste("JK_pobierz_skladki_firma_ZUS", _KEY, Me, "Składki", "Składka", False, _Tabele, _Kolumny, _Warunek_nowy, "", 0, 0)
    End Function

    '--------DEKLARACJE PIT4 (INFO)--------
    '-------------------------------------
    ''' <summary>
    ''' Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_deklaracji_PIT4_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If (IsNumeric(_Od) And IsNumeric(_Ile)) Then
            Dim _kolumnyStr As String = " DkN_DkNId, " &
                          "case when DkN_TypDeklar IN(15,16,17,18,19,20) then 'Roczna' else lower(CDN.MiesiacSlownie(DkN_RokMiesiac%100)) end AS [Miesiac], " &
                          "DkN_RokMiesiac%100 AS [MiesiacFlt], " &
                          "DkN_RokMiesiac/100 AS [Rok], " &
                          "DkN_Wersja, " &
                          "CASE DkN_Numer " &
                            "WHEN 0 THEN '' " &
                            "ELSE CAST(DkN_Numer AS VARCHAR(3)) " &
                          "END " &
                          "AS [Korekta], " &
                           "DkN_Numer, " &
                           "DKN_TS_Zal, " &
                           "DKN_Kwota, " &
                           "CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE 'zamknięta' END AS [Status], " &
                           "CDN.StatusEDeklaracji(DkN_DkNID) AS [StatusEDeklaracji], " &
                           "DkN_EDekl_DataWyslania, " &
                           "DkN_EDekl_Status, " &
                           "DkN_Zablokowana, " &
                           "DkN_Finalna, " &
                           "DkN_DekID, " &
                           "DkN_PreDekId, " &
                           "DkN_TypDeklar, " &
                           "DkN_RokMiesiac "
            Dim _tabela As String = " CDN.DeklNag"
            Dim _warunekstr As String = " ((((DKN_TypDeklar = 3 or DKN_TypDeklar = 18) " &
                       "AND (DKN_Wersja = 18 OR DKN_Wersja = 15 OR DKN_Wersja = 2 OR DKN_Wersja = 3 or DKN_Wersja = 4 or DKN_Wersja = 5)))) "

            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_PIT4_pagination", _KEY, Me, "Deklaracje_PIT4", "Deklaracja_PIT4", False, _tabela, _kolumnyStr, _warunekstr & IIf(_Warunek.Trim() <> "", " and (" & _Warunek.Trim() & ")", ""), _Sortowanie.Trim(), _Od, _Ile)
        Else
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

End Class
