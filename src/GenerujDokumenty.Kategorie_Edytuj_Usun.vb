' Edits or deletes one category record, picked by its Kat_KatID, through the Sesja object. Both
' functions follow the same path: check the key with Czy_Sessja_Aktywna, log in with
' Logowanie_Do_Optimy, work on the collection that Sesja.CreateObject("CDN.Kategorie") returns,
' call Sesja.Save, then call Wylogowanie_Z_Optimy. After a successful login, logout is called on
' both the success path and the exception path. Results are strings from Return_OK,
' Return_OK_Tekst or Return_Blad, and a failed login returns the login result unchanged.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports CDNBase
Imports CDNHeal
Imports System.Net.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Module GenerujDokumenty

    Public Function edytuj_kategorie(ByVal _Kat_KatID As Int32, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        ' Logging comes before the session check, so calls with an expired key are still written
        ' to the log.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then

            ' dekoduj_dane runs outside the Try, so an exception it raises goes to the caller
            ' instead of becoming a Return_Blad result.
            Dim _Lista_z_JSON As ArrayList = dekoduj_dane(_JSON)

            Dim Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If Logowanie = _Odp_OK Then

                Try

                    Dim _Kategorie As Object = Sesja.CreateObject("CDN.Kategorie")
                    ' The record is found with a filter string; for example, ID 15 gives
                    ' "Kat_KatID=15".
                    Dim _Kategoria As Kategoria = _Kategorie.item("Kat_KatID=" & _Kat_KatID)

                    For Each _Rekord In _Lista_z_JSON

                        ' Field names are trimmed and upper-cased on both sides, so " kat_opis"
                        ' matches "Kat_Opis". Names with no matching Case are skipped, because
                        ' there is no Case Else.
                        Select Case _Rekord(1).ToString.Trim.ToUpper

                            ' Fields with this blank-value guard keep their current value when the
                            ' JSON value is empty. Codes, Opis, the KontoSegment fields and the
                            ' Elixir fields have no guard, so an empty value overwrites them with
                            ' an empty string.
                            Case "Kat_Typ".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Typ = _Rekord(2).ToString.Trim
                            Case "Kat_Poziom".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Poziom = _Rekord(2).ToString.Trim
                            Case "Kat_KodOgolny".Trim.ToUpper : _Kategoria.KodOgolny = _Rekord(2).ToString.Trim
                            Case "Kat_KodSzczegol".Trim.ToUpper : _Kategoria.Kod = _Rekord(2).ToString.Trim
                            Case "Kat_Opis".Trim.ToUpper : _Kategoria.Opis = _Rekord(2).ToString.Trim
                            Case "Kat_KolumnaKPIR".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.KolumnaKPIR = _Rekord(2).ToString.Trim
                            Case "Kat_KolumnaRycz".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.KolumnaRycz = _Rekord(2).ToString.Trim
                            Case "Kat_WzID".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.WzID = _Rekord(2).ToString.Trim
                            Case "Kat_Stawka".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Stawka = _Rekord(2).ToString.Trim
                            Case "Kat_Flaga".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Flaga = _Rekord(2).ToString.Trim
                            Case "Kat_Zrodlowa".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Zrodlowa = _Rekord(2).ToString.Trim
                            Case "Kat_Odliczenia".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Odliczenia = _Rekord(2).ToString.Trim
                            Case "Kat_RodzajZakupu".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.RodzajZakupu = _Rekord(2).ToString.Trim
                            Case "Kat_Fiskalny".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Fiskalny = _Rekord(2).ToString.Trim
                            Case "Kat_Detal".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Detal = _Rekord(2).ToString.Trim
                            Case "Kat_Kwota".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Kwota = _Rekord(2).ToString.Trim
                            Case "Kat_Udzial".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Udzial = _Rekord(2).ToString.Trim
                            Case "Kat_Budzet".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Budzet = _Rekord(2).ToString.Trim
                            Case "Kat_Nieaktywny".Trim.ToUpper : If _Rekord(2).ToString.Trim <> "" Then _Kategoria.Nieaktywny = _Rekord(2).ToString.Trim
                            Case "Kat_KontoSegmentWN".Trim.ToUpper : _Kategoria.KontoSegmentWN = _Rekord(2).ToString.Trim
                            Case "Kat_KontoSegmentMA".Trim.ToUpper : _Kategoria.KontoSegmentMA = _Rekord(2).ToString.Trim
                            Case "Kat_ElixirO1".Trim.ToUpper : _Kategoria.ElixirO1 = _Rekord(2).ToString.Trim
                            Case "Kat_ElixirO2".Trim.ToUpper : _Kategoria.ElixirO2 = _Rekord(2).ToString.Trim
                            Case "Kat_ElixirO3".Trim.ToUpper : _Kategoria.ElixirO3 = _Rekord(2).ToString.Trim
                            Case "Kat_ElixirO4".Trim.ToUpper : _Kategoria.ElixirO4 = _Rekord(2).ToString.Trim

                        End Select

                    Next

                    ' Save runs once, after every field is set. If an assignment throws partway
                    ' through the loop, control jumps to Catch and Save is never reached.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    ' Returns the record ID as JSON text, for example {"Kat_KatID":15}.
                    Return Return_OK_Tekst("{""Kat_KatID"":" & _Kategoria.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return Logowanie
            End If

        Else
            ' No login is attempted when the session key is no longer active.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Deletes the category with the same ID filter that edytuj_kategorie uses. Unlike the edit
    ''' function, this one writes no log entry and takes no JSON.
    ''' </summary>
    Public Function usun_kategorie(ByVal _Kat_KatID As Int32, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If Logowanie = _Odp_OK Then

                Try

                    Dim _Kategorie As Kategorie = Sesja.CreateObject("CDN.Kategorie")

                    ' Delete removes the record that matches the filter string, and Sesja.Save
                    ' then commits the deletion.
                    _Kategorie.Delete("Kat_KatID=" & _Kat_KatID)

                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    Return Return_OK()

                Catch ex As Exception

                    Wylogowanie_Z_Optimy(_form)
                    ' Any exception from Delete or Save is returned as its message text through
                    ' Return_Blad, after logout.
                    Return Return_Blad(ex.Message)

                End Try

            Else
                Return Logowanie
            End If

        Else

            Return Return_Blad("Sesja wygasła.")

        End If

    End Function


End Module
