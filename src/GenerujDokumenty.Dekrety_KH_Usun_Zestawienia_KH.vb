Imports System.Xml.Serialization
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Deletes the booking with this DeN_DeNId, using the same order as the adding functions:
    ''' session check, Optima login, work, save, logout. The result is returned through the function
    ''' name.
    ''' </summary>
    Public Function usun_dekret_KH(ByVal _DeN_DeNId As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) Then
            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_Logowania = _Odp_OK Then
                Try
                    Dim Dekrety As CDNKH.Dekrety = CType(Sesja.CreateObject("CDN.DEKRETY"), CDNKH.Dekrety)
                    ' The filter is built from an Integer, so it needs no quoting, and the
                    ' deletion only takes effect at Sesja.Save.
                    Dekrety.Delete("DeN_DeNId=" & _DeN_DeNId)
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    usun_dekret_KH = Return_OK()
                Catch ex As Exception
                    ' Logging out here too means a failure at any step still ends the Optima
                    ' login.
                    Wylogowanie_Z_Optimy(_form)
                    usun_dekret_KH = Return_Blad(ex.Message)
                End Try
            Else
                usun_dekret_KH = Wynik_Logowania
            End If
        Else
            usun_dekret_KH = Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Recalculates one KH statement chosen by _ZKN_ZKNId and saves it, following the same session,
    ''' login and logout order.
    ''' </summary>
    Public Function przelicz_Zestawienie_KH(ByVal _ZKN_ZKNId As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) Then
            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_Logowania = _Odp_OK Then
                Try
                    Dim Zestawienia As Object = Sesja.CreateObject("CDN.ZestawieniaKH")
                    ' Zestawienia is declared As Object, so Item and Przelicz are resolved at run
                    ' time, and any failure from them ends in the handler below.
                    Zestawienia.Item("ZKN_ZKNId=" & _ZKN_ZKNId).Przelicz()
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    przelicz_Zestawienie_KH = Return_OK()
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    przelicz_Zestawienie_KH = Return_Blad(ex.Message)
                End Try
            Else
                przelicz_Zestawienie_KH = Wynik_Logowania
            End If
        Else
            przelicz_Zestawienie_KH = Return_Blad("Sesja wygasła.")
        End If
    End Function
End Module
