' Adds, edits and deletes per-employee allowance records kept in two tables: CDN.Dodatki holds one
' row per allowance and CDN.DodatkiHist holds its dated entries with validity and value. The three
' public functions share one order: check the session key, decode the JSON fields where there are
' any, call Logowanie_Do_Optimy, run SQL through the Tabela_*_Local helpers, then call
' Wylogowanie_Z_Optimy before building the reply. Values are spliced into SQL text, so the two
' private literal helpers shape strings and numbers first. Success is judged by comparing the
' shared _Last_Error with _Odp_OK.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web


Partial Module GenerujDokumenty


    ''' <summary>
    ''' Builds a SQL string literal from a raw value, with Nothing treated as empty. Any casing of
    ''' NULL yields a bare NULL. One pair of outer quotes is stripped so an already quoted value is
    ''' not quoted twice, and inner apostrophes are doubled: "'ABC'" gives 'ABC' and O'Neil gives
    ''' 'O''Neil'. An empty value gives ''.
    ''' </summary>
    Private Function Dodatki_Literal_Tekst(_Wartosc As String) As String
        Dim _Tekst As String = If(_Wartosc, "").Trim()
        If _Tekst.ToUpper() = "NULL" Then Return "NULL"
        If _Tekst.Length >= 2 AndAlso _Tekst.StartsWith("'") AndAlso _Tekst.EndsWith("'") Then
            _Tekst = _Tekst.Substring(1, _Tekst.Length - 2)
        End If
        Return "'" & _Tekst.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Builds an invariant-culture numeric literal and accepts either a comma or a dot as the
    ''' decimal mark: "12,50" becomes 12.50. Empty or non-numeric text makes Decimal.Parse throw,
    ''' and the callers' Catch blocks turn that into an error reply.
    ''' </summary>
    Private Function Dodatki_Literal_Liczba(_Wartosc As String) As String
        Return Decimal.Parse(If(_Wartosc, "").Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

#Region "Dodatki_per_Pracownik"

    ''' <summary>
    ''' Creates the CDN.Dodatki row first, then a CDN.DodatkiHist row that points to it through the
    ''' new DOD_DodId. The history row's id is returned as JSON.
    ''' </summary>
    Function dodaj_dodatki_per_pracownik(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        Call _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _Pola As ArrayList = dekoduj_dane(_JSON)

            Dim _odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _odp = _Odp_OK Then

                Try

                    ' These defaults apply whenever a field is missing or blank. The ids default
                    ' to -1, both dates default to today, and Wartosc1 defaults to empty, which
                    ' makes Dodatki_Literal_Liczba throw.
                    Dim _DOD_PraId As Integer = -1, _DOH_TwpId As Integer = -1, _DOH_ListaPlacSymbol As String = "", _DOH_WaznyOd As Date = Now, _DOH_WaznyDo As Date = Now, _DOH_Wartosc1 As String = "", _DOD_Nieaktywny As Integer = 0

                    '****************************************************
                    'wydłubywanie pól ze wszystkich list z jsona

                    For Each p In _Pola
                        ' Field names from p(1) are compared in upper case, so matching ignores
                        ' case. A repeated field overwrites the earlier one. Integer and Date
                        ' fields rely on implicit conversion from text, so unconvertible input
                        ' throws into the Catch.
                        Select Case p(1).ToString().Trim().ToUpper()

                            Case "DOD_Nieaktywny".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOD_Nieaktywny = p(2).ToString().Trim()
                            Case "DOD_PraId".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOD_PraId = p(2).ToString().Trim()
                            Case "DOH_TwpId".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_TwpId = p(2).ToString().Trim()
                            Case "DOH_ListaPlacSymbol".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_ListaPlacSymbol = p(2).ToString().Trim()
                            Case "DOH_WaznyOd".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_WaznyOd = p(2).ToString().Trim()
                            Case "DOH_WaznyDo".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_WaznyDo = p(2).ToString().Trim()
                            Case "DOH_Wartosc1".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_Wartosc1 = p(2).ToString().Trim()

                        End Select
                    Next

                    '****************************************************
                    'dodanie do tabeli CDN.Dodatki
                    Dim KolumnyINSERT = _
                            "DOD_PraId	,DOD_Nazwa	,DOD_RdzId	,DOD_Nieaktywny	,DOD_Rodzaj"

                    ' The type's name is used as the allowance name in both inserts. Rows(0)
                    ' throws when no CDN.TypWyplata row matches, for example when DOH_TwpId is
                    ' left at -1.
                    Dim tbTWP As DataTable = Tabela_Select_Local(" TWP_Nazwa", "CDN.TypWyplata", "TWP_TwpId=" & _DOH_TwpId, "", False)
                    ' The five values must follow KolumnyINSERT in order. DOD_RdzId is always NULL
                    ' and DOD_Rodzaj is always 0.
                    Dim Wartosci = _
                        _DOD_PraId & ",'" & _
                        Replace(tbTWP.Rows(0).Item("TWP_Nazwa"), "'", "''") & "',NULL," & _
                        _DOD_Nieaktywny & ",0"
                    ' The returned DOD_DodId is needed as DOH_DodId below. A result of 0 is
                    ' treated as a failed insert, and no history row is written.
                    Dim _Id_Dod As Integer = Tabela_Insert_Local("CDN.Dodatki", KolumnyINSERT, Wartosci, "DOD_DodId", "DOD_DodId", False)

                    If _Id_Dod <> 0 Then

                        '****************************************************
                        'dodanie do tabeli CDN.DodatkiHist
                        Dim KolumnyINSERTHist = _
                            "DOH_DodId, DOH_TwpId, DOH_ListaPlacSymbol, DOH_Nazwa, DOH_OkresOd, DOH_OkresDo, DOH_WaznyOd, DOH_WaznyDo, DOH_Wartosc1, DOH_Wartosc2, DOH_PozyczkaNr, DOH_Opis, DOH_OpeZalId, DOH_StaZalId, DOH_TS_Zal, DOH_OpeModId, DOH_StaModId, DOH_TS_Mod"

                        ' The 18 values must follow KolumnyINSERTHist in order. The period is
                        ' fixed to 1900-01-01..2999-12-31, validity dates are cut to midnight,
                        ' Wartosc2 is 0, both operator and station ids are 1, and both timestamps
                        ' are the current time.
                        Dim WartosciHist = _
                            _Id_Dod & "," & _
                            _DOH_TwpId & "," & _
                            Dodatki_Literal_Tekst(_DOH_ListaPlacSymbol) & ",'" & _
                            Replace(tbTWP.Rows(0).Item("TWP_Nazwa"), "'", "''") & "','1900-01-01 00:00:00','2999-12-31 00:00:00','" & _
                            Format(_DOH_WaznyOd, "yyyy-MM-dd") & " 00:00:00','" & _
                            Format(_DOH_WaznyDo, "yyyy-MM-dd") & " 00:00:00'," & _
                            Dodatki_Literal_Liczba(_DOH_Wartosc1) & ",0,'','',1,1,'" & _
                            Format(Now, "yyyy-MM-dd HH:mm:ss") & "',1,1,'" & _
                            Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"

                        Dim _Id_DodH As Integer = Tabela_Insert_Local("CDN.DodatkiHist", KolumnyINSERTHist, WartosciHist, " DOH_DohId", " DOH_DohId", False)

                        ' _Last_Error reflects the helper calls above. Logout happens on every
                        ' branch once login has succeeded.
                        If _Last_Error = _Odp_OK Then

                            Wylogowanie_Z_Optimy(_form)

                            ' A new history id of 57 gives the payload {"DOH_DohId":57}.
                            dodaj_dodatki_per_pracownik = Return_OK_Tekst("{""DOH_DohId"":" & _Id_DodH & "}")

                        Else

                            Wylogowanie_Z_Optimy(_form)

                            dodaj_dodatki_per_pracownik = Return_Blad(_Last_Error)

                        End If

                    Else

                        Wylogowanie_Z_Optimy(_form)

                        dodaj_dodatki_per_pracownik = Return_Blad(_Last_Error)

                    End If

                Catch ex As Exception

                    Wylogowanie_Z_Optimy(_form)

                    dodaj_dodatki_per_pracownik = Return_Blad(ex.Message)

                End Try

            Else

                dodaj_dodatki_per_pracownik = _odp

            End If

        Else

            dodaj_dodatki_per_pracownik = Return_Blad("Sesja wygasła.")

        End If

    End Function

    ''' <summary>
    ''' Updates one history row in place, and also sets the active flag on its parent CDN.Dodatki
    ''' row.
    ''' </summary>
    Function edytuj_dodatki_per_pracownik(_DOH_DohId As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        Call _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _Pola As ArrayList = dekoduj_dane(_JSON)

            Dim _odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _odp = _Odp_OK Then

                Try

                    ' Here the symbol defaults to "Null", which Dodatki_Literal_Tekst turns into
                    ' SQL NULL, so omitting it clears the column. Omitted dates become today, and
                    ' an omitted DOD_Nieaktywny resets the flag to 0.
                    Dim _DOH_ListaPlacSymbol As String = "Null", _DOH_WaznyOd As Date = Now, _DOH_WaznyDo As Date = Now, _DOH_Wartosc1 As String = "", _DOD_Nieaktywny As Integer = 0

                    For Each p In _Pola
                        Select Case p(1).ToString().Trim().ToUpper()

                            Case "DOD_Nieaktywny".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOD_Nieaktywny = p(2).ToString().Trim()
                            Case "DOH_ListaPlacSymbol".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_ListaPlacSymbol = p(2).ToString().Trim()
                            Case "DOH_WaznyOd".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_WaznyOd = p(2).ToString().Trim()
                            Case "DOH_WaznyDo".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_WaznyDo = p(2).ToString().Trim()
                            Case "DOH_Wartosc1".Trim().ToUpper() : If (p(2).ToString().Trim() <> "") Then _DOH_Wartosc1 = p(2).ToString().Trim()

                        End Select
                    Next

                    '****************************************************
                    'aktualizacja tabeli CDN.DodatkiHist
                    Dim _Wynik As String = " DOH_ListaPlacSymbol = " & Dodatki_Literal_Tekst(_DOH_ListaPlacSymbol) & ", " & _
                        "DOH_WaznyOd = '" & Format(_DOH_WaznyOd, "yyyy-MM-dd") & " 00:00:00', " & _
                        "DOH_WaznyDo = '" & Format(_DOH_WaznyDo, "yyyy-MM-dd") & " 00:00:00'," & _
                        "DOH_Wartosc1 = " & Dodatki_Literal_Liczba(_DOH_Wartosc1)

                    Tabela_WykonajPolecenie_Local("update CDN.DodatkiHist set " & _Wynik & " where DOH_DohId = " & _DOH_DohId, False)

                    ' The parent id is read from the history row, because the caller only supplies
                    ' DOH_DohId.
                    Dim tbCo_Edyt = Tabela_Select_Local("top(1) DOH_DodId", "cdn.DodatkiHist", "DOH_DohId = " & _DOH_DohId, "", False)

                    If tbCo_Edyt.Rows.Count > 0 Then

                        ' This runs only when the history row exists. An unknown DOH_DohId leaves
                        ' CDN.Dodatki untouched.
                        Tabela_WykonajPolecenie_Local("update CDN.Dodatki set DOD_Nieaktywny = " & _DOD_Nieaktywny & " where DOD_DodId = " & tbCo_Edyt.Rows(0).Item(0), False)

                    End If

                    If _Last_Error = _Odp_OK Then

                        Wylogowanie_Z_Optimy(_form)

                        ' The reply echoes the caller's id and does not depend on whether any row
                        ' matched.
                        edytuj_dodatki_per_pracownik = Return_OK_Tekst("{""DOH_DohId"":" & _DOH_DohId & "}")

                    Else

                        Wylogowanie_Z_Optimy(_form)

                        edytuj_dodatki_per_pracownik = Return_Blad(_Last_Error)

                    End If

                Catch ex As Exception

                    Wylogowanie_Z_Optimy(_form)

                    edytuj_dodatki_per_pracownik = Return_Blad(ex.Message)

                End Try

            Else

                edytuj_dodatki_per_pracownik = _odp

            End If

        Else

            edytuj_dodatki_per_pracownik = Return_Blad("Sesja wygasła.")

        End If

    End Function

    ''' <summary>
    ''' Writes no log entry, unlike the other two functions. It removes only the CDN.DodatkiHist
    ''' row, and the parent CDN.Dodatki row remains.
    ''' </summary>
    Function usun_dodatek_per_pracownik(_DOH_DohId As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _odp = _Odp_OK Then

                Try

                    Tabela_WykonajPolecenie_Local("delete from CDN.DodatkiHist where DOH_DohId = " & _DOH_DohId, False)

                    Wylogowanie_Z_Optimy(_form)

                    ' Logout has already happened here. On failure _Last_Error is returned as it
                    ' stands, not passed through Return_Blad.
                    If _Last_Error = _Odp_OK Then usun_dodatek_per_pracownik = Return_OK() Else usun_dodatek_per_pracownik = _Last_Error

                Catch ex As Exception

                    Wylogowanie_Z_Optimy(_form)

                    usun_dodatek_per_pracownik = Return_Blad(ex.Message)

                End Try

            Else

                ' A failed login reply is passed back unchanged, and no logout is attempted.
                usun_dodatek_per_pracownik = _odp

            End If

        Else

            usun_dodatek_per_pracownik = Return_Blad("Sesja wygasła.")

        End If

    End Function

#End Region

End Module
