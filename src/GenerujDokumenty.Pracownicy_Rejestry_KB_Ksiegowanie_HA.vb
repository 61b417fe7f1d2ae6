Partial Module GenerujDokumenty

    ''' <summary>
    ''' Adds an employee from the field/value pairs in _JSON (PRE_Kod, PRE_Nazwisko and PRE_Imie1
    ''' are required) and returns {"PRA_PraId":id}, or an error text.
    ''' </summary>
    Function dodaj_pracownika(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The call and its raw JSON are logged before the session check, so calls made with an
        ' expired key are logged too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim lista_JSON As Object = dekoduj_dane(_JSON)
            ' If dekoduj_dane gives back anything other than an ArrayList, that value itself
            ' becomes the reply when it is not Nothing; only a Nothing result turns into the "no
            ' data" error.
            If Not TypeOf lista_JSON Is ArrayList Then Return If(lista_JSON, Return_Blad("Brak danych w _JSON."))

            ' The required fields are checked before the login, so a rejected call never logs in.
            For Each wymagane In {"PRE_Kod", "PRE_Nazwisko", "PRE_Imie1"}
                ' A required field counts as present when at least one row has its name and a
                ' non-blank value, so a blank duplicate before or after a filled one does not
                ' cause a rejection.
                Dim jest As Boolean = False
                For Each it In lista_JSON
                    ' Names are compared trimmed and upper-cased, e.g. " pre_kod" with value "K1"
                    ' sets jest for PRE_Kod. "And" evaluates both sides, so every row must have
                    ' elements 1 and 2.
                    If it(1).ToString.Trim.ToUpper = wymagane.ToUpper And it(2).ToString.Trim <> "" Then jest = True
                Next
                If Not jest Then Return Return_Blad("Brak wymaganego pola " & wymagane & ".")
            Next

            ' Any login reply other than _Odp_OK is returned as it is, with no logout because no
            ' login took place.
            Dim _odp_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_Logowanie = _Odp_OK Then
                Try
                    Dim pPracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    Dim pPracownik As CDNPrac.Pracownik = pPracownicy.AddNew()

                    ' The new employee is filled by the same helper used for editing, so both
                    ' paths accept exactly the same three fields.
                    Pracownik_Ustaw_Pola(pPracownik, lista_JSON)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The ID is read only after Save has run.
                    Return Return_OK_Tekst("{""PRA_PraId"":" & pPracownik.ID & "}")
                Catch ex As Exception
                    ' Logout runs on the failure path as well, so an exception still ends with the
                    ' Optima login closed.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Changes the employee _PRE_PraId: only the fields sent are set. Returns {"PRA_PraId":id}.
    ''' </summary>
    Function edytuj_pracownika(_PRE_PraId As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_PRE_PraId = " & _PRE_PraId & ", _JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim lista_JSON As Object = dekoduj_dane(_JSON)
            ' No required-field check here, so an empty list of known fields still saves and
            ' returns the ID.
            If Not TypeOf lista_JSON Is ArrayList Then Return If(lista_JSON, Return_Blad("Brak danych w _JSON."))

            Dim _odp_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_Logowanie = _Odp_OK Then
                Try
                    Dim pPracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    ' The employee is fetched through the collection's default member with a
                    ' PRA_PraId filter built from the integer argument.
                    Dim pPracownik As CDNPrac.Pracownik = pPracownicy("PRA_PraId=" & _PRE_PraId)

                    Pracownik_Ustaw_Pola(pPracownik, lista_JSON)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The reply echoes the ID that was passed in, not one read back from the saved
                    ' object.
                    Return Return_OK_Tekst("{""PRA_PraId"":" & _PRE_PraId & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ' Names are trimmed and matched without regard to case; unknown names are skipped.
    Private Sub Pracownik_Ustaw_Pola(pPracownik As CDNPrac.Pracownik, lista_JSON As ArrayList)
        ' Rows are applied in order, so a repeated name ends with its last value. Values are
        ' written even when blank, so on an edit a sent empty PRE_Nazwisko clears the surname.
        For Each it In lista_JSON
            Select Case it(1).ToString.Trim.ToUpper
                Case "PRE_Kod".ToUpper
                    pPracownik.Kod = it(2).ToString.Trim
                Case "PRE_Nazwisko".ToUpper
                    pPracownik.Nazwisko = it(2).ToString.Trim
                Case "PRE_Imie1".ToUpper
                    pPracownik.Imie1 = it(2).ToString.Trim
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Adds a bank register (account) from the field/value pairs in _JSON, with the fields of
    ''' Rejestr_KB_Ustaw_Pola, and returns {"BRa_BRaID":id}, or an error text.
    ''' </summary>
    Public Function dodaj_rejestr_KB(_JSON As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        Module1._writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim tresc As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim l As Object = dekoduj_dane(_JSON)
            ' This follows the same rule as in the employee functions: a non-ArrayList result is
            ' passed back as the reply, and Nothing becomes the "no data" error.
            If Not TypeOf l Is ArrayList Then Return If(l, Return_Blad("Brak danych w _JSON."))

            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If wynik_logowania = _Odp_OK Then

                Try

                    Dim rachunki As OP_KASBOLib.Rachunki = Sesja.CreateObject("CDN.Rachunki")
                    Dim rachunek As OP_KASBOLib.Rachunek = rachunki.AddNew()

                    ' Rejestr_KB_Ustaw_Pola receives the new record before Save, so everything it
                    ' sets is stored in that one save.
                    Rejestr_KB_Ustaw_Pola(rachunek, l)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The reply is kept in tresc, and every path leaves through the single Return
                    ' at the end.
                    tresc = Return_OK_Tekst("{""BRa_BRaID"":" & rachunek.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    tresc = Return_Blad(ex.Message)
                End Try

            Else
                tresc = wynik_logowania
            End If

        Else
            tresc = Return_Blad("Sesja wygasła.")
        End If

        Return tresc
    End Function

    ''' <summary>
    ''' Posts the trade document _TrN_TrNID of type _TypDok to the ledger with the posting scheme
    ''' _SKN_SKNID on _DataKs, through the ERP, and returns the new posting as {"DeN_DeNId":id}.
    ''' </summary>
    Function ksieguj_HA_do_KH(ByVal _TypDok As Integer, ByVal _DataKs As Date, ByVal _TrN_TrNID As Integer, ByVal _SKN_SKNID As Integer, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        ' The posting date is logged in the year-month-day format, whatever the process culture.
        _writeFileLOG(_Funkcja_Wolajaca & " (_TypDok = " & _TypDok & ", _DataKs = " & Format(_DataKs, "yyyy-MM-dd") & ", _TrN_TrNID = " & _TrN_TrNID & ", _SKN_SKNID = " & _SKN_SKNID & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _odp_loguj As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_loguj = _Odp_OK Then

                Try

                    '--------------------------------------------
                    Dim TRN As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                    ' Posting goes through the trade-document collection. Ksieguj takes the type,
                    ' document ID, scheme ID and date in that order and returns the created
                    ' Dekret.
                    Dim _Dekret As CDNKH.Dekret = TRN.Ksieguj(_TypDok, _TrN_TrNID, _SKN_SKNID, _DataKs)
                    Sesja.Save()
                    '--------------------------------------------

                    Wylogowanie_Z_Optimy(_form)
                    ' The posting ID is read from the returned Dekret after Save and logout.
                    Return Return_OK_Tekst("{""DeN_DeNId"":" & _Dekret.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return _odp_loguj
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module
