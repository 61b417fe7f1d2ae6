' Deletes one KPiR entry by its ID through the shared Sesja object and returns the outcome as a
' status string. The key is checked first, then Logowanie_Do_Optimy opens a session, and Sesja is
' used only after that succeeds. Wylogowanie_Z_Optimy runs on both the success and the error path.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Net.Json
Imports ADODB

Imports CDNBase
Imports CDNHeal
Imports CDNKH
Imports CDNPrac
Imports CDNSrtb
Imports CDNSlow
Imports CDNWypb
Imports CDNHlmn
Imports CDNHeal2
Imports CDNDeklaracje
Imports CDNKPRR


Partial Module GenerujDokumenty


#Region "Deklaracje PIT - KPiR"
    'Usuwanie zapisu KPiR
    Public Function usun_zapis_KPiR(ByVal _KPR_KPRID As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) Then
            'Musimy to zrobić żeby odciążyć sesję - dzięki temu mogą być dokumenty dodawane pojedyńczo
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)            'Otwieramy sesję
            If _Odp = _Odp_OK Then
                Try

                    '------------------------------------------------------------------
                    'Treść właściwej funkcji
                    '------------------------------------------------------------------

                    Dim _ZapisyKPR As ZapisyKPR = Sesja.CreateObject("CDN.ZapisyKPR")
                    ' The ID is joined into the filter text, so an ID of 15 gives the filter
                    ' KPR_KPRID=15.
                    _ZapisyKPR.Delete("KPR_KPRID=" & _KPR_KPRID)
                    ' The deletion is saved only by this call. If Delete throws, Save is skipped
                    ' and control goes to the Catch block.
                    Sesja.Save()

                    'Dziękujemy za skorzystanie z biblioteki - zamykamy sesję
                    '------------------------------------------------------------------
                    Wylogowanie_Z_Optimy(_form)

                    Return Return_OK()
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                ' A failed login returns its own response unchanged, without logging out.
                Return _Odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region


End Module
