' Deletes one contract of one employee through the login held in `Sesja`. The path is: the `_KEY`
' session check, then `Logowanie_Do_Optimy`, then the employee lookup, the delete, `Sesja.Save`
' and logout. The method returns the OK marker, the login's own answer, or a `Return_Blad` error
' text.
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Json
Imports System.Math
Imports JK_Bibliotekax_4.clsKontrahent
Imports JK_Bibliotekax_4.clsPlatnosci
Imports JK_Bibliotekax_4.clsWartosc
Imports JK_Bibliotekax_4.clsPozycja
Imports JK_Bibliotekax_4.clsPlatnosc_eCommerce
Imports JK_Bibliotekax_4.clsDostawa
Imports ADODB
Imports System.Data.SqlClient

Imports System.Data.OleDb

Partial Module GenerujDokumenty

#Region "Zmienne Modułowe"

#End Region


#Region "Umowa Cywilno Prawna"

    Public Function usun_umowe_C_P(ByVal _PRA_PraId As Integer, _
                                                 ByVal _UMW_UmwId As Integer, _
                                                 ByVal _Funkcja_Wolajaca As String, _
                                                 ByVal _form As Object, _
                                                 ByVal _KEY As String) As String

        Dim odp As String

        ' A failed key check skips login, so this path needs no logout.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim odp_log As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Any login answer other than the OK marker is returned unchanged.
            If odp_log = Global.JK_API_Optima.Module1._Odp_OK Then

                Try

                    Dim Pracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    Dim Pracownik As CDNPrac.Pracownik = Pracownicy("PRA_PraId=" & _PRA_PraId)

                    Dim listaUmow As Object = Pracownik.Umowy

                    ' The delete filters this employee's contract list by `_UMW_UmwId` and takes
                    ' effect only at `Sesja.Save`.
                    listaUmow.delete("UMW_UmwId = " & _UMW_UmwId)

                    Sesja.Save()
                    ' Logout follows `Save`, so the deletion is saved before the login closes.
                    Wylogowanie_Z_Optimy(_form)

                    odp = Global.JK_API_Optima.Module1.Return_OK

                Catch ex As Exception
                    ' The logout is repeated here so that a failure also closes the login.
                    Wylogowanie_Z_Optimy(_form)
                    odp = Module1.Return_Blad(ex.Message)
                End Try


            Else
                odp = odp_log
            End If

        Else
            odp = Module1.Return_Blad("Sesja wygasła.")
        End If

        Return odp
    End Function


#End Region


End Module
