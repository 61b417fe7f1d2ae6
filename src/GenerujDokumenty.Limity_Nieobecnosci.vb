' Adds, edits and recalculates one absence limit of one employee through the Optima COM session.
' Each function checks the session key, logs in to Optima, finds the employee by PRA_PraId and
' works on one element of that employee's Limity collection. It then saves the session, logs out
' and returns JSON holding the limit's ID. Once login has succeeded, both success and failure end
' with a logout. A failed login returns the login result unchanged, and an expired key returns an
' error text without logging in.
Option Explicit On

Imports System.Web.Services
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports CDNBase
Imports CDNKsiag
Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Module GenerujDokumenty

#Region "Zmienne Globalne"
#End Region

#Region "Limity nieobecności"

    ''' <summary>
    ''' Creates a new limit element and fills it from name/value pairs decoded from _JSON. Item 1 of
    ''' each pair is the field name and item 2 is its text value. Pairs with empty values are
    ''' skipped, so those fields keep whatever AddNew gave them. Names with no matching Case are
    ''' ignored without error.
    ''' </summary>
    Function dodaj_limit_nieobecnosci_per_pracownik(ByVal _PLN_PraId As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As System.Object, ByVal _KEY As String) As String
        ' The request and its raw JSON are logged before the session check, so calls with an
        ' expired key are logged too.
        _writeFileLOG(_Funkcja_Wolajaca + " (_JSON = " + _JSON + ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then
            Dim _ListaParametrow As Collections.ArrayList = dekoduj_dane(_JSON)
            Dim _wynik_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _wynik_Logowanie = _Odp_OK Then
                Try
                    Dim _Pracownicy As CDNPrac.Pracownicy = CType(Sesja.CreateObject("CDN.Pracownicy"), CDNPrac.Pracownicy)
                    ' The employee is picked with a filter string built from the id, for example
                    ' PraId 15 gives "PRA_PraId=15".
                    Dim _Pracownik As CDNPrac.Pracownik = CType(CType(_Pracownicy, CDNBase.IAdoCollection)("PRA_PraId=" & _PLN_PraId), CDNPrac.Pracownik)
                    Dim _Limity As CDNBase.ICollection = _Pracownik.Limity
                    ' The new element belongs to the employee's collection, but it reaches the
                    ' database only at Sesja.Save below.
                    Dim _oOPTIMAPracLimityElem As OP_KALB2Lib.PracLimityElem = CType(_Limity.AddNew(), OP_KALB2Lib.PracLimityElem)
                    For Each _parametr In _ListaParametrow
                        ' Both the incoming name and each Case literal are trimmed and
                        ' upper-cased, so matching ignores case and surrounding spaces: " pln_rok"
                        ' matches PLN_Rok.
                        Select Case _parametr(1).ToString.Trim.ToUpper
                            Case "PLN_LnbId".Trim.ToUpper
                                ' A bad limit-type id, like a bad value for any other field, throws to
                                ' the outer Catch, so nothing is saved.
                                If _parametr(2).ToString.Trim <> "" Then
                                    Try
                                        Dim _LnbId As Integer = CType(_parametr(2).ToString.Trim, Integer)
                                        ' The limit type is loaded with a filter on its id, for
                                        ' example "Lnb_LnbId = 3".
                                        _oOPTIMAPracLimityElem.TypLimitu = CType(Sesja.CreateObject("CDNKalend.LimityNieobecnosci", "Lnb_LnbId = " & _LnbId), OP_KALBLib.LimitNieobecnosci)
                                    Catch ex As Exception
                                        Throw
                                    End Try
                                End If
                            ' Several names here have no PLN_ prefix (NaZadanie,
                            ' KorektaPomniejszajaca, EkwiwalentF), while edit expects
                            ' PLN_NaZadanie and the others with the prefix. Callers must use the
                            ' spelling of the function they call.
                            Case "NaZadanie".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.NaZadanie = CType(_parametr(2).ToString.Trim, Integer)
                            Case "KorektaPomniejszajaca".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaPomniejszajaca = CType(_parametr(2).ToString.Trim, Integer)
                            Case "KorektaRecznaCzas".Trim.ToUpper
                                ' Any value that cannot be converted throws into the outer Catch.
                                ' Nothing is saved then, and the message is returned.
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaRecznaCzas = CType(_parametr(2).ToString.Trim, Date)
                            Case "PLN_KorektaRecznaF".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaRecznaF = CType(_parametr(2).ToString.Trim, Double)
                            Case "EkwiwalentF".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.EkwiwalentF = CType(_parametr(2).ToString.Trim, Double)
                            Case "PLN_WaznyOd".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.WaznyOd = CType(_parametr(2).ToString.Trim, DateTime)
                            Case "PLN_OkresOd".Trim.ToUpper
                                ' The start and end of the validity period are set separately on
                                ' the element's Okres object, so either one can be sent alone.
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.Okres.Od = CType(_parametr(2).ToString.Trim, DateTime)
                            Case "PLN_OkresDo".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.Okres.Do = CType(_parametr(2).ToString.Trim, DateTime)
                            Case "PLN_Rok".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.Rok = CType(_parametr(2).ToString.Trim, Integer)
                        End Select
                    Next

                    ' All fields are written by this single Save, after the whole parameter list
                    ' has been applied.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The ID is read after Save and joined unquoted, giving a JSON number such as
                    ' {"PLN_PlnId":42}.
                    Return Return_OK_Tekst("{""PLN_PlnId"":" & _oOPTIMAPracLimityElem.ID & "}")
                Catch ex As Exception
                    ' Logging out here as well means no path leaves the login open after it has
                    ' succeeded.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _wynik_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Loads an existing limit from the employee's collection with the filter "PLN_PlnId = " plus
    ''' the id. It then applies the same name/value loop as the add function, using a different set
    ''' of accepted names. The limit type, period, year and start date cannot be changed here.
    ''' </summary>
    Function edytuj_limit_nieobecnosci_per_pracownik(ByVal _PLN_PraId As Integer, ByVal _PLN_PlnId As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As System.Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca + " (_JSON = " + _JSON + ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then
            Dim _ListaParametrow As Collections.ArrayList = dekoduj_dane(_JSON)
            Dim _wynik_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _wynik_Logowanie = _Odp_OK Then
                Try
                    Dim _Pracownicy As CDNPrac.Pracownicy = CType(Sesja.CreateObject("CDN.Pracownicy"), CDNPrac.Pracownicy)
                    Dim _Pracownik As CDNPrac.Pracownik = CType(CType(_Pracownicy, CDNBase.IAdoCollection)("PRA_PraId=" & _PLN_PraId), CDNPrac.Pracownik)
                    Dim _Limity As CDNBase.ClientCollection = CType(_Pracownik.Limity, CDNBase.ClientCollection)
                    Dim _oOPTIMAPracLimityElem As OP_KALB2Lib.PracLimityElem = CType(_Limity("PLN_PlnId = " & _PLN_PlnId), OP_KALB2Lib.PracLimityElem)

                    For Each _parametr In _ListaParametrow
                        Select Case _parametr(1).ToString.Trim.ToUpper
                            Case "P_PLN_KorektaRecznaCzas".Trim.ToUpper
                                ' P_ names take a number of hours rather than a date. The hours
                                ' are added to 1899-12-30, the zero of OLE Automation dates, so
                                ' "7.5" becomes 07:30 on that day and is stored as a pure
                                ' duration.
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaRecznaCzas = CType("1899-12-30 00:00:00", DateTime).AddHours(_parametr(2).ToString.Trim)
                            Case "P_PLN_EkwiwalentCzas".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.EkwiwalentCzas = CType("1899-12-30 00:00:00", DateTime).AddHours(_parametr(2).ToString.Trim)
                            Case "PLN_NaZadanie".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.NaZadanie = CType(_parametr(2).ToString.Trim, Integer)
                            Case "PLN_KorektaPomniejszajaca".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaPomniejszajaca = CType(_parametr(2).ToString.Trim, Integer)
                            ' This name sets the same property as P_PLN_KorektaRecznaCzas but
                            ' expects a date/time text. If both names are sent, the later one in
                            ' the list wins.
                            Case "PLN_KorektaRecznaCzas".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaRecznaCzas = CType(_parametr(2).ToString.Trim, Date)
                            Case "PLN_KorektaRecznaF".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.KorektaRecznaF = CType(_parametr(2).ToString.Trim, Double)
                            Case "PLN_EkwiwalentF".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.EkwiwalentF = CType(_parametr(2).ToString.Trim, Double)
                            Case "PLN_EkwiwalentCzas".Trim.ToUpper
                                If _parametr(2).ToString.Trim <> "" Then _oOPTIMAPracLimityElem.EkwiwalentCzas = CType(_parametr(2).ToString.Trim, Date)
                        End Select
                    Next

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""PLN_PlnId"":" & _oOPTIMAPracLimityElem.ID & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _wynik_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Recalculates one existing limit and saves it. It takes no JSON and writes no log entry of
    ''' its own before the session check.
    ''' </summary>
    Function przelicz_limity_nieobecnosci_per_pracownik(ByVal _PLN_PraId As Integer, ByVal _PLN_PlnId As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As System.Object, ByVal _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY) Then
            Dim _wynik_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _wynik_Logowanie = _Odp_OK Then
                Try
                    Dim _Pracownicy As CDNPrac.Pracownicy = CType(Sesja.CreateObject("CDN.Pracownicy"), CDNPrac.Pracownicy)
                    Dim _Pracownik As CDNPrac.Pracownik = CType(CType(_Pracownicy, CDNBase.IAdoCollection)("PRA_PraId=" & _PLN_PraId), CDNPrac.Pracownik)
                    Dim _Limity As CDNBase.ClientCollection = CType(_Pracownik.Limity, CDNBase.ClientCollection)
                    ' The element is found in the same way as in edit, so the PlnId is looked up
                    ' only among this employee's limits.
                    Dim _oOPTIMAPracLimityElem As OP_KALB2Lib.PracLimityElem = CType(_Limity("PLN_PlnId = " & _PLN_PlnId), OP_KALB2Lib.PracLimityElem)
                    _oOPTIMAPracLimityElem.Przelicz(0)

                    ' Save is needed to persist the values that Przelicz computed.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' On success the response holds the same PlnId the caller passed in, as a JSON
                    ' number.
                    Return Return_OK_Tekst("{""PLN_PlnId"":" & _oOPTIMAPracLimityElem.ID & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _wynik_Logowanie
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

End Module
