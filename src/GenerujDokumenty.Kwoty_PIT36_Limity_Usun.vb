' Provides three session-guarded operations that share one flow: check the session key with
' Czy_Sessja_Aktywna, log in through Logowanie_Do_Optimy, do the work, log out, and return the
' text built by Return_OK, Return_OK_Tekst or Return_Blad. Adding PIT36 declaration amounts first
' inserts a monthly header row into CDN.PracPitMies, then batches one CDN.PracPitKwoty insert per
' recognised JSON field, linked by the new PPM_PPMId. Removing those amounts deletes the child
' rows before the header. Removing an absence limit goes through the CDNPrac object model instead
' of SQL and saves the shared Sesja.
Imports CDNBase
Imports System.Web.HttpUtility

Imports System.Math
Imports System.Globalization

Imports System.Net.Json

Imports System.Data.SqlClient

Partial Module GenerujDokumenty

#Region "wprowadzanie_PIT36"
    ''' <summary>
    ''' Decodes _JSON with dekoduj_dane into items read as pole(1) for the key and pole(2) for the
    ''' value; on success the caller receives {"PPM_PPMId":n} wrapped by Return_OK_Tekst.
    ''' </summary>
    Function dodaj_kwote_deklaracji_PIT36(ByVal _PraID As Integer, ByVal PPM_Rok As Integer, ByVal PPM_Miesia As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        ' Logging happens before the session check, so the raw JSON is recorded even when the
        ' session has expired.
        _writeFileLOG(_Funkcja_Wolajaca & " (" & "_JSON = " & _JSON & ")", _form)
        If (Czy_Sessja_Aktywna(_KEY) = True) Then
            'gdy sesja aktywna
            Dim _JSON_Object As ArrayList = dekoduj_dane(_JSON)

            'logowanie do Optima
            Dim _odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login answer other than _Odp_OK is passed back to the caller unchanged.
            If _odp = _Odp_OK Then
                Try
                    ' The header row is created first because every amount row needs its
                    ' identifier; all three inserted values are Integers, so the values text is
                    ' only digits and commas, and PPM_Zablokowane always starts at 0.
                    Dim PPM_PPMId As Integer = Tabela_Insert_Local("CDN.PracPitMies", "PPM_PraId, PPM_Rok, PPM_Miesiac, PPM_Zablokowane", _PraID & "," & PPM_Rok & "," & PPM_Miesia & ",0", "PPM_PPMId", "PPM_PPMId", False)
                    ' Only a positive identifier counts as a successful insert.
                    If (PPM_PPMId > 0) Then
                        'jest ok
                        Dim _polecenia As String = ""
                        ' Keys are matched after trimming and upper-casing, so "p_kwotadekl_41200"
                        ' matches; keys not listed are ignored, and a repeated key produces a
                        ' repeated insert.
                        For Each pole In _JSON_Object
                            Select Case pole(1).ToString.Trim.ToUpper
                                Case "P_KwotaDekl_22300".Trim.ToUpper
                                    ' A value that is empty or only spaces is skipped, so no row
                                    ' is written for that number. Example: "1234,5" becomes
                                    ' "1234.5", and with PPM_PPMId 17 the statement reads VALUES
                                    ' (17,41200,1234.5).
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",22300," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_41200".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",41200," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_21905".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",21905," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_22305".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",22305," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_41205".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",41205," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_21705".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",21705," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_29001".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",29001," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_29002".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",29002," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                                Case "P_KwotaDekl_21900".Trim.ToUpper
                                    If pole(2).ToString.Trim.Replace(",", ".") <> "" Then
                                        _polecenia = _polecenia & vbNewLine & " insert into CDN.PracPitKwoty (PPK_PPMId, PPK_Numer, PPK_Wartosc) VALUES  (" & PPM_PPMId & ",21900," & Kwota_Do_SQL(pole(2).ToString.Trim.Replace(",", ".")) & ") ;"
                                    End If
                            End Select
                        Next
                        ' All inserts go out as one batch after the loop; a value that fails to
                        ' parse throws before this call, so the error is returned after the
                        ' CDN.PracPitMies row has already been inserted.
                        Tabela_WykonajPolecenie_Local(_polecenia, False)

                        Wylogowanie_Z_Optimy(_form)
                        Return Return_OK_Tekst("{""PPM_PPMId"":" & PPM_PPMId & "}")
                    Else
                        Return Return_Blad("Błąd dodawania kwot deklaracji PIT36 / PIT36L")
                    End If

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp
            End If

        Else
            ' An inactive session key is rejected before any login is attempted.
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Parses and re-formats with the invariant culture so the SQL literal always uses "." whatever
    ''' the server culture. NumberStyles.Float accepts a sign, a decimal point, an exponent and
    ''' surrounding spaces but no group separators: "1e3" gives "1000", while "1 234.5" throws
    ''' FormatException, which the caller's Catch turns into Return_Blad.
    ''' </summary>
    Private Function Kwota_Do_SQL(ByVal _wartosc As String) As String
        Return Decimal.Parse(_wartosc, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Takes the header identifier returned by dodaj_kwote_deklaracji_PIT36 and removes that header
    ''' together with its amounts.
    ''' </summary>
    Function usun_kwote_deklaracji_PIT36(ByVal _PPM_PPMId As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        If (Czy_Sessja_Aktywna(_KEY) = True) Then
            'gdy sesja aktywna
            'logowanie do Optima
            Dim _odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp = _Odp_OK Then
                Try
                    ' Amount rows reference the header through PPK_PPMId, so they are deleted
                    ' before the header row they point to.
                    Tabela_WykonajPolecenie_Local("delete from CDN.PracPitKwoty where PPK_PPMId = " & _PPM_PPMId, False)
                    Tabela_WykonajPolecenie_Local("delete from CDN.PracPitMies where PPM_PPMID = " & _PPM_PPMId, False)
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region


#Region "Limity"

    ''' <summary>
    ''' Deletes one absence limit of one employee through the object model: the employee is found by
    ''' PRA_PraId, and the limit is removed from that employee's Limity collection by PLN_PlnId.
    ''' </summary>
    Function usun_limit_nieobecnosci_per_pracownik(ByVal _PLN_PlnId As Integer, ByVal _PLN_PraId As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        If (Czy_Sessja_Aktywna(_KEY) = True) Then
            'gdy sesja aktywna

            'logowanie do Optima
            Dim _odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp = _Odp_OK Then
                Try
                    Dim Pracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    Dim Pracownik As CDNPrac.Pracownik
                    Dim _Limity As CDNBase.ClientCollection
                    Pracownik = Pracownicy.Item("PRA_PraId=" & _PLN_PraId)
                    _Limity = Pracownik.Limity
                    ' Delete is reached through the IClientCollection interface, which takes a
                    ' filter text in the same form as the Item lookup.
                    CType(_Limity, CDNBase.IClientCollection).Delete("PLN_PlnId=" & _PLN_PlnId)
                    ' The collection change is saved in the shared Sesja before logging out.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK
                Catch ex As Exception
                    ' The Catch also logs out, so a failed lookup or delete does not leave the
                    ' login open.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

End Module
