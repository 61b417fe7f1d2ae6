' Adds and deletes a contractor record through the accounting system's COM objects, for a caller
' identified by a session key. Both functions follow the same path: check the key with
' Czy_Sessja_Aktywna, log in with Logowanie_Do_Optimy, work through the shared Sesja object, call
' Sesja.Save, log out, and return a text result. That result is built by Return_OK,
' Return_OK_Tekst or Return_Blad. Login must come before any use of Sesja, and
' Wylogowanie_Z_Optimy runs after a successful login whether the work succeeds or throws.
Imports System.Data.Odbc
Imports System.Data.OleDb

Imports CDNBase
Imports ADODB
Imports CDNSlow
Imports CDNKPRR
Imports CDNHeal
Imports CDNHeal2
Imports CDNHlmn
Imports CDNWypb
Imports CDNPrac
Imports CDNSrtb
Imports CDNRVAT
Imports CDNPlcfg
Imports CDNDeklaracje
Imports CDNKH

Partial Module GenerujDokumenty

#Region "dodawanie kontrahena"

    ''' <summary>
    ''' Reads the decoded JSON as a list of entries, where index 1 of each entry is a field name and
    ''' index 2 is its value. It returns the new record's ID wrapped in JSON, the login result
    ''' unchanged if login fails, or an error text.
    ''' </summary>
    Function dodaj_kontrahenta(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String


        ' The raw JSON is logged before the session check, so calls that are later rejected still
        ' leave a trace.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim Wynik_Metody As String

        ' An expired key is answered with "Sesja wygasła." without logging in at all.
        Dim Czy_jest_aktywna_SESSJA As Boolean = Czy_Sessja_Aktywna(_KEY)

        If Czy_jest_aktywna_SESSJA = True Then

            Dim _dane_przeslane_JSON As ArrayList = dekoduj_dane(_JSON)

            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Any login answer other than _Odp_OK is passed back to the caller as it stands.
            If Wynik_Logowania = _Odp_OK Then

                'w tym miejscu obsługa optima - start

                Try

                    ' The collection comes from the shared Sesja opened by the login above. AddNew
                    ' makes the record in memory, and nothing reaches the database until
                    ' Sesja.Save.
                    Dim Kontrahenci As CDNHeal.Kontrahenci = CType(Sesja.CreateObject("CDN.Kontrahenci"), CDNHeal.Kontrahenci)

                    Dim Kontrahent As CDNHeal.Kontrahent = CType(Kontrahenci.AddNew, CDNHeal.Kontrahent)

                    ' Both the field name and the expected name are trimmed and upper-cased, so
                    ' matching ignores case and surrounding spaces. Names that match nothing are
                    ' skipped silently. Repeated names overwrite each other: "Knt_Kod"="A"
                    ' followed by " knt_kod "="B" leaves Akronim "B".
                    For Each o As Object In _dane_przeslane_JSON

                        Dim _nazwa_pola_tabela As String = o(1).ToString().Trim.ToUpper

                        If _nazwa_pola_tabela = "Knt_Kod".Trim.ToUpper Then
                            Kontrahent.Akronim = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Nazwa1".Trim.ToUpper Then
                            Kontrahent.Nazwa1 = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Nazwa2".Trim.ToUpper Then
                            Kontrahent.Nazwa2 = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Nazwa3".Trim.ToUpper Then
                            Kontrahent.Nazwa3 = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_NipE".Trim.ToUpper Then
                            Kontrahent.NumerNIP.NipE = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_NipKraj".Trim.ToUpper Then
                            Kontrahent.NumerNIP.NIPKraj = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Pesel".Trim.ToUpper Then
                            Kontrahent.Pesel = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Email".Trim.ToUpper Then
                            Kontrahent.Email = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Telefon1".Trim.ToUpper Then
                            Kontrahent.Telefon = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_OsNazwisko".Trim.ToUpper Then
                            Kontrahent.OsNazwisko = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Finalny".Trim.ToUpper Then
                            ' The numeric fields are converted with CInt, so a value such as "abc"
                            ' throws. The Catch below then logs out and returns the message, and
                            ' Sesja.Save is never reached.
                            Kontrahent.Finalny = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Export".Trim.ToUpper Then
                            Kontrahent.Export = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Kraj".Trim.ToUpper Then
                            Kontrahent.Adres.Kraj = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Miasto".Trim.ToUpper Then
                            Kontrahent.Adres.Miasto = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Wojewodztwo".Trim.ToUpper Then
                            Kontrahent.Adres.Wojewodztwo = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Poczta".Trim.ToUpper Then
                            Kontrahent.Adres.Poczta = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_KodPocztowy".Trim.ToUpper Then
                            Kontrahent.Adres.KodPocztowy = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_Ulica".Trim.ToUpper Then
                            Kontrahent.Adres.Ulica = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_NrDomu".Trim.ToUpper Then
                            Kontrahent.Adres.NrDomu = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_NrLokalu".Trim.ToUpper Then
                            Kontrahent.Adres.NrLokalu = o(2).ToString().Trim

                        ElseIf _nazwa_pola_tabela = "Knt_PowiazanyUoV".Trim.ToUpper Then
                            Kontrahent.PowiazanyUoV = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_FplID".Trim.ToUpper Then
                            Kontrahent.FPlID = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Rodzaj_Dostawca".Trim.ToUpper Then
                            Kontrahent.Rodzaj_Dostawca = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Rodzaj_Odbiorca".Trim.ToUpper Then
                            Kontrahent.Rodzaj_Odbiorca = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Rodzaj_Partner".Trim.ToUpper Then
                            Kontrahent.Rodzaj_Partner = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Rodzaj_Konkurencja".Trim.ToUpper Then
                            Kontrahent.Rodzaj_Konkurencja = CInt(o(2).ToString().Trim)

                        ElseIf _nazwa_pola_tabela = "Knt_Rodzaj_Potencjalny".Trim.ToUpper Then
                            Kontrahent.Rodzaj_Potencjalny = CInt(o(2).ToString().Trim)

                        End If

                    Next


                    ' The Kontrahent.ID used in the reply is read only after this Save.
                    Sesja.Save()

                    ' The logout happens before the reply is built, so the session is closed on
                    ' the success path as well.
                    Wylogowanie_Z_Optimy(_form)

                    ' For example, a record with ID 125 gives the text {"KnT_KnTID":125}, which
                    ' Return_OK_Tekst wraps into the reply.
                    Wynik_Metody = Return_OK_Tekst("{""KnT_KnTID"":" & Kontrahent.ID & "}")

                Catch ex As Exception

                    ' Logging out here closes the session after a failure in CreateObject, AddNew,
                    ' an assignment or Save.
                    Wylogowanie_Z_Optimy(_form)

                    Wynik_Metody = Return_Blad(ex.Message)

                End Try


            Else

                Wynik_Metody = Wynik_Logowania

            End If

        Else

            Wynik_Metody = Return_Blad("Sesja wygasła.")

        End If

        Return Wynik_Metody

    End Function

#End Region

#Region "usuwanie kontrahena"

    ''' <summary>
    ''' Deletes one record chosen by its ID, following the same session and login steps as the add
    ''' function. It returns Return_OK, the login answer, or an error text.
    ''' </summary>
    Function usun_kontrahenta(_KnT_KnTID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        Dim Wynik_Metody As String

        Dim Czy_jest_aktywna_SESSJA As Boolean = Czy_Sessja_Aktywna(_KEY)

        If Czy_jest_aktywna_SESSJA = True Then

            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If Wynik_Logowania = _Odp_OK Then

                Try

                    Dim Kontrahenci As CDNHeal.Kontrahenci = CType(Sesja.CreateObject("CDN.Kontrahenci"), CDNHeal.Kontrahenci)

                    ' The filter is built from the integer ID, for example "KnT_KnTID=125".
                    ' Because the parameter is an Integer, the filter can hold only digits and a
                    ' sign. The deletion takes effect at the Save that follows.
                    Kontrahenci.Delete("KnT_KnTID=" & _KnT_KnTID)

                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    Wynik_Metody = Return_OK()

                Catch ex As Exception

                    ' A failure in Delete or Save is reported through Return_Blad after logging
                    ' out, so no session is left open.
                    Wylogowanie_Z_Optimy(_form)

                    Wynik_Metody = Return_Blad(ex.Message)

                End Try


            Else

                Wynik_Metody = Wynik_Logowania

            End If

        Else

            Wynik_Metody = Return_Blad("Sesja wygasła.")

        End If

        ' Every branch sets Wynik_Metody exactly once before this return.
        Return Wynik_Metody

    End Function
#End Region

End Module
