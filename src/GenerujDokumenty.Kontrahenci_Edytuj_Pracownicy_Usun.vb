' Two functions change records through the shared Sesja COM session: one applies field updates to
' a contractor (kontrahent), the other deletes an employee. Both run the same sequence: check the
' session key with Czy_Sessja_Aktywna, log in with Logowanie_Do_Optimy, work through Sesja, call
' Sesja.Save, then log out with Wylogowanie_Z_Optimy on both success and exception. Each returns a
' string: Module1.Return_OK, a Return_Blad message, or the login reply passed back unchanged.
Imports System.Runtime.Serialization.Json
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Services
Imports CDNBase
Imports CDNHeal

Partial Module GenerujDokumenty


    Function edytuj_kontrahenta(_KnT_KnTID As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The raw JSON is logged before the session check, so rejected calls are logged too.
        Module1._writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then
            ' Decoding happens before login. Each decoded item is read below with index 1 as the
            ' field name and index 2 as the value.
            Dim lista_JSON As System.Collections.ArrayList = dekoduj_dane(_JSON)
            Dim _odp_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_Logowanie = _Odp_OK Then
                Try
                    Dim pKontr As Kontrahent = Nothing
                    ' The record is found by a filter string. For example, an id of 42 gives
                    ' "Knt_KnTid=42".
                    pKontr = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & _KnT_KnTID)

                    For Each it In lista_JSON
                        ' Matching ignores case and surrounding spaces because the name and every
                        ' Case label are trimmed and upper-cased, so " knt_email" matches
                        ' "Knt_Email". Unknown names are silently skipped. If a name repeats, the
                        ' later value is the one kept.
                        Dim nazwaPola As String = it(1).ToString.Trim.ToUpper
                        Select Case nazwaPola
                            Case "Knt_Kod".Trim.ToUpper
                                pKontr.Akronim = it(2).ToString.Trim
                            Case "Knt_Nazwa1".Trim.ToUpper
                                pKontr.Nazwa1 = it(2).ToString.Trim
                            Case "Knt_Nazwa2".Trim.ToUpper
                                pKontr.Nazwa2 = it(2).ToString.Trim
                            Case "Knt_Nazwa3".Trim.ToUpper
                                pKontr.Nazwa3 = it(2).ToString.Trim
                            Case "Knt_NipE".Trim.ToUpper
                                pKontr.NumerNIP.NipE = it(2).ToString.Trim
                            Case "Knt_NipKraj".Trim.ToUpper
                                pKontr.NumerNIP.NIPKraj = it(2).ToString.Trim
                            Case "Knt_Pesel".Trim.ToUpper
                                pKontr.Pesel = it(2).ToString.Trim
                            Case "Knt_Email".Trim.ToUpper
                                pKontr.Email = it(2).ToString.Trim
                            Case "Knt_Telefon1".Trim.ToUpper
                                pKontr.Telefon = it(2).ToString.Trim
                            Case "Knt_OsNazwisko".Trim.ToUpper
                                pKontr.OsNazwisko = it(2).ToString.Trim
                            Case "Knt_Finalny".Trim.ToUpper
                                pKontr.Finalny = it(2).ToString.Trim
                            Case "Knt_Export".Trim.ToUpper
                                pKontr.Export = it(2).ToString.Trim

                            ' Address fields are set on the nested Adres object rather than on the
                            ' contractor itself.
                            Case "Knt_Kraj".Trim.ToUpper
                                pKontr.Adres.Kraj = it(2).ToString.Trim
                            Case "Knt_Miasto".Trim.ToUpper
                                pKontr.Adres.Miasto = it(2).ToString.Trim
                            Case "Knt_Wojewodztwo".Trim.ToUpper
                                pKontr.Adres.Wojewodztwo = it(2).ToString.Trim
                            Case "Knt_Poczta".Trim.ToUpper
                                pKontr.Adres.Poczta = it(2).ToString.Trim
                            Case "Knt_KodPocztowy".Trim.ToUpper
                                pKontr.Adres.KodPocztowy = it(2).ToString.Trim
                            Case "Knt_Ulica".Trim.ToUpper
                                pKontr.Adres.Ulica = it(2).ToString.Trim
                            Case "Knt_NrDomu".Trim.ToUpper
                                pKontr.Adres.NrDomu = it(2).ToString.Trim
                            Case "Knt_NrLokalu".Trim.ToUpper
                                pKontr.Adres.NrLokalu = it(2).ToString.Trim
                            Case "Knt_PowiazanyUoV".Trim.ToUpper
                                pKontr.PowiazanyUoV = it(2).ToString.Trim
                        End Select
                    Next

                    ' All the assignments above are persisted together here. If any assignment
                    ' throws, control jumps to Catch and Save is never reached.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    Return Module1.Return_OK
                Catch ex As Exception
                    ' Logout is repeated here so the login opened above is closed on failure as
                    ' well.
                    Wylogowanie_Z_Optimy(_form)
                    Return Module1.Return_Blad(ex.Message)
                End Try
            Else
                ' When login fails, its reply is returned unchanged, and no logout is attempted.
                Return _odp_Logowanie
            End If
        Else
            ' An inactive key returns this error without logging in.
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    Function usun_pracownika(_PRA_PraId As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim _odp_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_Logowanie = _Odp_OK Then
                Try
                    Dim pPracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    ' The employee is selected by a filter string. For example, an id of 7 gives
                    ' "PRA_PraId=7". The Save call on the next line is what commits the deletion.
                    pPracownicy.Delete("PRA_PraId=" & _PRA_PraId)
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    Return Module1.Return_OK
                Catch ex As Exception
                    ' As in the edit function, a failed delete still logs out before the error
                    ' message is returned.
                    Wylogowanie_Z_Optimy(_form)
                    Return Module1.Return_Blad(ex.Message)
                End Try
            Else
                Return _odp_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

End Module
