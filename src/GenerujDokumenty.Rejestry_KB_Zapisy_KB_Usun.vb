' Edits and deletes bank/cash registers and deletes cash-bank entries through the COM objects of
' the shared session Sesja, each public function returning a response text. Every public function
' follows the same order: it checks the session key with Czy_Sessja_Aktywna, logs in with
' Logowanie_Do_Optimy, changes objects created by Sesja.CreateObject, calls Sesja.Save, then logs
' out. Logout happens on both the success and the exception path, so a failed change never leaves
' the login open. A failed login returns the login result text unchanged, and an expired key
' returns an error without logging in.
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports CDNBase
Imports ADODB

Imports CDNHeal
Imports CDNPlcfg
Imports OP_KASBOLib
Imports OP_KALBLib
Imports OP_KALB2Lib
Imports CDNWypb
Imports CDNHeal2

Imports CDNSrtb
Imports CDNHlmn
Imports CDNRVAT
Imports CDNKH

Partial Module GenerujDokumenty


    ''' <summary>
    ''' Logs the raw JSON before any session check. The register is looked up by a filter string, so
    ''' an ID of 5 gives "BRa_BRaID=5", and the reply echoes its ID as {"BRa_BRaID":5}.
    ''' </summary>
    Public Function edytuj_rejestr_KB(_BRa_BRaID As Integer, _JSON As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        Module1._writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim tresc As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim l As ArrayList

            l = dekoduj_dane(_JSON)


            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If wynik_logowania = _Odp_OK Then

                Try

                    Dim rachunki As OP_KASBOLib.Rachunki = Sesja.CreateObject("CDN.Rachunki")
                    Dim rachunek As OP_KASBOLib.Rachunek = rachunki("BRa_BRaID=" & _BRa_BRaID)

                    Rejestr_KB_Ustaw_Pola(rachunek, l)

                    ' Save comes before logout so the field changes are committed. If Save or any
                    ' field setter throws, the Catch below logs out and returns the exception
                    ' message instead.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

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

    ' The register's fields from the field/value pairs of _JSON, for edytuj_rejestr_KB and dodaj_rejestr_KB.
    Private Sub Rejestr_KB_Ustaw_Pola(rachunek As OP_KASBOLib.Rachunek, l As ArrayList)
        ' pętla po wartościach z JSON
        For Each wartość In l

            ' Element 1 of each pair is the field name and element 2 is its value. Both the name
            ' and the case labels are trimmed and upper-cased, so "bra_nazwa" matches "BRa_Nazwa".
            ' In every case a blank value leaves the field unchanged.
            Select Case wartość(1).ToString.Trim.ToUpper
                Case "BRa_Akronim".Trim.ToUpper
                    If wartość(2).ToString.Trim <> "" Then
                        ' The acronym is stored upper-cased, unlike the name and account number.
                        rachunek.Akronim = wartość(2).ToString.Trim.ToUpper
                    End If

                Case "BRa_Nazwa".Trim.ToUpper
                    If wartość(2).ToString.Trim <> "" Then
                        rachunek.Nazwa = wartość(2).ToString.Trim
                    End If

                Case "BRa_RachunekNr".Trim.ToUpper
                    If wartość(2).ToString.Trim <> "" Then
                        rachunek.RachunekNr = wartość(2).ToString.Trim
                    End If

                Case "BRa_BNaID".Trim.ToUpper
                    If wartość(2).ToString.Trim <> "" Then
                        ' CInt throws on a non-numeric value, and that exception reaches the
                        ' caller's Catch.
                        rachunek.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CInt(wartość(2).ToString.Trim))
                    End If

                Case "BNa_Numer".Trim.ToUpper
                    If wartość(2).ToString.Trim <> "" Then
                        ' Only digits may reach the filter string. A value such as "12a" aborts
                        ' the whole edit before anything is saved.
                        If Not Regex.IsMatch(wartość(2).ToString.Trim, "^[0-9]+$") Then
                            Throw New ArgumentException("Nieprawidłowy numer banku.")
                        End If
                        rachunek.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_Numer=" & wartość(2).ToString.Trim)
                    End If

                ' Field names that match no case are ignored silently.
                Case Else

            End Select
        Next
    End Sub


    ''' <summary>
    ''' Deletes the register selected by the "BRa_BRaID=" filter and returns a plain OK on success.
    ''' </summary>
    Public Function usun_rejestr_KB(_BRa_BRaID As Integer, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        Dim tresc As String
        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If wynik_logowania = _Odp_OK Then

                Try

                    Dim rachunki As OP_KASBOLib.Rachunki = Sesja.CreateObject("CDN.Rachunki")

                    rachunki.Delete("BRa_BRaID=" & _BRa_BRaID)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    tresc = Return_OK()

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
    ''' Deletes the cash-bank entry with the "BZp_BZpID=" filter. Its session, save and logout
    ''' handling is the same as usun_rejestr_KB.
    ''' </summary>
    Public Function usun_zapis_KB(_BZp_BZpID As Integer, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        Dim tresc As String
        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If wynik_logowania = _Odp_OK Then

                Try

                    Dim zapisy_KB As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")

                    zapisy_KB.Delete("BZp_BZpID=" & _BZp_BZpID)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    tresc = Return_OK()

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


End Module
