Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports ADODB
Imports JK_Bibliotekax_4

<WebService(Namespace:="http://apiservice.example/wsdl/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region "Opisy funkcji"
    ''' <summary>
    ''' Attribute arguments must be constants, so these descriptions are Const; they are joined into
    ''' the WebMethod descriptions below and show up on the service help page and in the WSDL.
    ''' </summary>
    Private Const _Opis_Parametrow1 As String = "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany)."
    Private Const _Opis_Parametrow_Limit As String = "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany)."
    Private Const _Opis_Wynikow1 As String = "Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}"
    Private Const _Opis_Wynikow2 As String = "Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}"

#End Region
    ''' <summary>
    ''' Stores the instance in _JK_API_Optima, which JK_Login later passes to Sprawdz_Haslo_OPT, and
    ''' sets the response content type once for every method called on this instance.
    ''' </summary>
    Public Sub New()
        _JK_API_Optima = Me
        Me.Context.Response.ContentType = "application/json;charset=utf-8"
    End Sub
#Region "Logowanie do API"
    <WebMethod(Description:=" _Co_Oddac As String (par.wymagany)(możliwe wartości: BazyDanych / KopieBaz / WzoryBaz )" &
                         " , _KEY As String (par.wymagany). " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_baz(_Co_Oddac As String, _KEY As String) As String
        ' Forwards the choice in _Co_Oddac (BazyDanych, KopieBaz or WzoryBaz, per the description)
        ' with fixed collection and item labels; the key is checked by the helper, not here.
        Return pobierz_liste_baz("JK_pobierz_liste_baz", _KEY, Me, "BazyDanych", "BazaDanych", _Co_Oddac)
    End Function
    <WebMethod(Description:="Parametry: _Baza As String (par.wymagany), _User As String (par.wymagany), _Pass As String (par.wymagany). " & _Opis_Wynikow1)>
    Public Function JK_Login(_Baza As String, _User As String, _Pass As String) As String
        Try
            ' Runs before the checks so they can read the _Licencja_* values; the returned message
            ' is not used in this method.
            Dim _Licencja_Komunikat As String = Odczytaj_Licencje(False)
            Dim _Odp As String = ""
            Dim _Return As String
            ' A DEMO licence skips both the support-date and the expiry check and goes straight to
            ' the password check.
            If _Licencja_Data_Licencji.ToString() = "DEMO" Then
            Else
                ' Both dates are cut to their first 10 characters, parsed, then compared as
                ' yyyy-MM-dd strings, which sort like dates: a build date of 2024-03-01 against
                ' support ending 2023-12-31 gives "2024-03-01" > "2023-12-31", so login is
                ' refused.
                If Format(CDate(Mid(_Licencja_Data_Produkcji.Trim(), 1, 10)), "yyyy-MM-dd") > Format(CDate(Mid(_Licencja_Asysta.Trim(), 1, 10)), "yyyy-MM-dd") Then
                    Return Return_Blad("{""success"":false,""results"":{""Program zablokowany!"":""True"",""Data produkcji wersji programu: """ & _Licencja_Data_Produkcji & _
                               """,""Asysta udzielona do: "",""" & _Licencja_Asysta & """},""totalcount"":0}")
                End If
                If _Licencja_Data_Licencji < Now Then
                    Return Return_Blad("{""success"":false,""results"":{""Licencja na program wygasła!"":""True"",""Licencja (wersja " & _Licencja_Wersja & _
                               ") udzielona do: " & _Licencja_Data_Licencji & """},""totalcount"":0}")
                End If
            End If
            ' Any result other than _Odp_OK is treated as a ready error response and returned
            ' unchanged.
            _Last_Error = Sprawdz_Haslo_OPT(_JK_API_Optima, _User, _Pass, _Baza)

            If _Last_Error <> _Odp_OK Then
                Return _Last_Error
            End If
            ' The key built from user, password and database is what callers send as _KEY to every
            ' list method; no session is stored here.
            _Return = "{""success"":true,""results"":{""key"":""" & encodePassword(_User, _Pass, _Baza) & """},""totalcount"":0}"
            Return _Return
        Catch ex As Exception
            ' The log line names the database and user but leaves the password out.
            _writeFileLOG("JK_Login(_Baza: " & _Baza & " , _User: " & _User & ")" & ex.Message, Me)
            Return Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try
    End Function
    <WebMethod(Description:="Parametry: _Baza As String (par.wymagany), _User As String (par.wymagany), _Pass As String (par.wymagany). " & _Opis_Wynikow1)>
    Public Sub JK_JSON_Login(_Baza As String, _User As String, _Pass As String)
        _writeFileLOG("JK_JSON_Login => Start", Me)
        Dim _Licencja_Komunikat As String = Odczytaj_Licencje(False)
        Dim _KEY As String
        Try
            If _Licencja_Data_Licencji.ToString() = "DEMO" Then
            Else
                If Format(CDate(Mid(_Licencja_Data_Produkcji.Trim(), 1, 10)), "yyyy-MM-dd") > Format(CDate(Mid(_Licencja_Asysta.Trim(), 1, 10)), "yyyy-MM-dd") Then
                    _writeFileLOG("Program zablokowany! => Data produkcji wersji programu: " & _Licencja_Data_Produkcji & ",Asysta udzielona do: " & _Licencja_Asysta, Me)
                    Me.Context.Response.Write("{""success"":false,""results"":{""Program zablokowany!"":""True"",""Data produkcji wersji programu: """ & _Licencja_Data_Produkcji & _
                               """,""Asysta udzielona do: "",""" & _Licencja_Asysta & """},""totalcount"":0}")
                    Exit Sub
                End If
                ' Same expiry rule as JK_Login, with the reason also written to the log before the
                ' response.
                If _Licencja_Data_Licencji < Now _
                Then
                    _writeFileLOG("Licencja na program wygasła! => Licencja (wersja " & _Licencja_Wersja & ") udzielona do: " & _Licencja_Data_Licencji, Me)
                    Me.Context.Response.Write("{""success"":false,""results"":{""Licencja na program wygasła!"":""True"",""Licencja (wersja " & _Licencja_Wersja & _
                               ") udzielona do: " & _Licencja_Data_Licencji & """},""totalcount"":0}")
                    Exit Sub
                End If
            End If
            _Last_Error = Sprawdz_Haslo_OPT(Me, _User, _Pass, _Baza)

            If _Last_Error <> _Odp_OK Then
                Me.Context.Response.Write(_Last_Error)
                Exit Sub
            End If
            _KEY = encodePassword(_User, _Pass, _Baza)
            _writeFileLOG("JK_JSON_Login => Koniec", Me)
            ' The success body has the same shape as JK_Login's, with the key under results.key.
            Me.Context.Response.Write("{""success"":true,""results"":{""key"":""" & _KEY & """},""totalcount"":0}")
        Catch ex As Exception
            oo()
            Me.Context.Response.Write(Return_Blad("BŁĄD logowania do Optimy! " & ex.Message))
        End Try
    End Sub
#End Region
    <WebMethod(Description:="Parametry: _KEY As String (par.wymagany). " & _Opis_Wynikow1)>
    Public Function JK_Logout(_API_KEY As String) As String
        _writeFileLOG("JK_Logout", Me)
        Return WyLogowanie(_API_KEY)
    End Function

#Region "Ogólne"
    <WebMethod(Description:="Parametry: Brak. Zwracana wartość: data i czas w formacie " &
                            "{""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Function JK_czas_serwera() As String
        _writeFileLOG("JK_czas_serwera", Me)
        ' HH gives a 24-hour clock, so 23:34:55 is returned as written, not as 11:34:55.
        Return Return_OK_Tekst("{""Data i czas serwera"":""" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & """}")
    End Function
    <WebMethod(Description:="Parametry: Brak. Zwracana wartość: data i czas w formacie " &
                            "{""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Function JK_Licencja() As String
        _writeFileLOG("JK_Licencja", Me)
        ' Unlike the login methods, this passes True to Odczytaj_Licencje before reading the same
        ' licence fields.
        Dim _Licencja_Komunikat As String = Odczytaj_Licencje(True)
        Dim _Return As String = ""
        ' The object is built by string joining: each key keeps its trailing colon and space, each
        ' value is quoted, and only the last pair has no comma before the closing brace.
        _Return = "{"
        _Return = _Return & """Wersja aplikacji: "":""" & My.Application.Info.Version.ToString() & ""","
        _Return = _Return & """Licencja w wersji: "":""" & _Licencja_Wersja & ""","
        _Return = _Return & """Licencja udzielona dla: "":""" & _Licencja_Text & ""","
        _Return = _Return & """Licencja do dnia: "":""" & _Licencja_Data_Licencji & ""","
        _Return = _Return & """Data produkcji tej wersji programu: "":""" & _Licencja_Data_Produkcji & ""","
        _Return = _Return & """Asysta do dnia: "":""" & _Licencja_Asysta & """"
        _Return = _Return & "}"
        Return Return_OK_Tekst(_Return)
    End Function
#End Region
#Region "Pobieranie list - schemat z możliwością paginacji"

    '***************************
    '*** Obsługa kategorii ***
    '***************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_kategorii_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        ' _Od and _Ile come in as strings and are checked with IsNumeric before paging; they stay
        ' strings when passed on.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Column list, filter and sort are trimmed and handed to Pobierz_Liste with the
            ' cdn.Kategorie table and the plural and singular labels for the result.
            Return Pobierz_Liste("JK_pobierz_liste_kategorii_pagination", _KEY, Me, "Kategorie", "Kategoria", False, "cdn.Kategorie", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            ' Blank values are shown as "empty" so the message stays readable: _Od "" and _Ile "x"
            ' give "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=x)=false".
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
    '*******************************
    '*** Obsługa stawek Vat ***
    '*******************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_stawek_VAT_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' The caller's filter is put in brackets and joined with a fixed Kon_Numer condition
            ' on cdn.Konfig: "Kon_Wartosc > 0" becomes "(Kon_Wartosc > 0) and  (Kon_Numer = 301)
            ' ", and an empty filter leaves just " (Kon_Numer = 301) ". This list passes True
            ' where the others pass False.
            Return Pobierz_Liste("JK_pobierz_liste_stawek_VAT_pagination", _KEY, Me, "Stawki_VAT", "Stawka_VAT", True, "cdn.Konfig", _Kolumny.Trim(), IIf(_Warunek.Trim() <> "", "(" & _Warunek.Trim() & ") and ", "") & " (Kon_Numer = 301) ", _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            ' Same error rule as the other paged lists: a blank start or count is reported as
            ' "empty".
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
    '*******************************
    '*** Obsługa urzędow ***
    '*******************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_urzedow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Same paging flow as the category list, reading cdn.Urzedy with the labels Urzędy and
            ' Urząd.
            Return Pobierz_Liste("JK_pobierz_liste_urzedow_pagination", _KEY, Me, "Urzędy", "Urząd", False, "cdn.Urzedy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
    '***************************
    '*** Obsługa formy platnosci ***
    '***************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_form_platnosci_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Same paging flow, reading cdn.FormyPlatnosci; a non-numeric start or count leads to
            ' the error branch below.
            Return Pobierz_Liste("JK_pobierz_liste_form_platnosci_pagination", _KEY, Me, "Formy_Platnosci", "Forma_Platnosci", False, "cdn.FormyPlatnosci", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region
#Region "Dane firmy"

    '****************************
    '*** Obsługa pieczatki firmy ***
    '****************************
    <WebMethod(Description:=" _KEY As String (par.wymagany)." & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_pieczatke_firmy(_KEY As String) As String
        ' Takes only the key, with no columns, filter or paging, and reads cdn.Firma through its
        ' own helper with the same label for collection and item.
        Return pobierz_pieczatke_firmy("JK_pobierz_pieczatke_firmy", _KEY, Me, "PieczatkaFirmy", "PieczatkaFirmy", "cdn.Firma")
    End Function
#End Region
#Region "Rejestry banków"

    '*************************************
    '*** Obsługa rejestrow kont bankowych firmy ***
    '*************************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_rejestrow_KB_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        ' Same paging flow, reading cdn.BnkRachunki with the labels Rejestry and Rejestr.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_rejestrow_KB_pagination", _KEY, Me, "Rejestry", "Rejestr", False, "cdn.BnkRachunki", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region
#Region "Raporty banków"

    '*************************************
    '*** Obsługa raportow kont bankowych firmy ***
    '*************************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_raportow_KB_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Same paging flow, reading cdn.BnkRaporty; the sort text is passed on as given after
            ' trimming.
            Return Pobierz_Liste("JK_pobierz_liste_raportow_KB_pagination", _KEY, Me, "Raporty", "Raport", False, "cdn.BnkRaporty", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
    '*************************************
    '*** Obsługa zapisow z wyciągow z kont bankowych firmy ***
    '*************************************
    <WebMethod(Description:=_Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_zapisow_KB_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Same paging flow, reading cdn.BnkZapisy; the caller's filter is passed without the
            ' extra fixed condition the VAT list adds.
            Return Pobierz_Liste("JK_pobierz_liste_zapisow_KB_pagination", _KEY, Me, "Zapisy_KB", "Zapis_KB", False, "cdn.BnkZapisy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), _Od, _Ile)
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            ' Blank start or count values are again reported as "empty" before the error is
            ' returned.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

#End Region

End Class
