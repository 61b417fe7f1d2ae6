' Adds one or more employee absences to the accounting system from a JSON list of field/value
' rows. The session key is checked first, the rows are decoded, and the login helper opens a
' session. Each PNB_PraId row looks up an employee and starts a new absence in that employee's
' working-time collection, and the following rows set fields on that absence. The session is saved
' once after all rows, the helper logs out on both success and failure, and the caller gets either
' the new absence ID as JSON or an error string.
Imports CDNBase
Imports System.Reflection
Imports System.IO.File
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports Microsoft.Win32

Partial Module GenerujDokumenty


   ''' <summary>
   ''' Dodaje nieobecność pracownika
   ''' </summary>
   ''' <param name="_JSON">Dane</param>
   ''' <param name="_Funkcja_Wolajaca">Nazwa funkcji logowania dla wpisu do pliku logów</param>
   ''' <param name="_form">Identyfikator formatki</param>
   ''' <param name="_KEY">Klucz sesji</param>
   ''' <returns>String - String z odpowiedzią klucz; pole</returns>
   ''' <remarks>Zakodowany, poprawny format JSON</remarks>
   Public Function dodaj_nieobecnosc(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

      ' The call is logged with the full JSON before any check, so rejected and expired-session
      ' calls also leave a trace.
      _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

      Dim _Odpowiedz As String
      ' Each decoded row is read by position: index 1 holds the field name and index 2 holds the
      ' value.
      Dim j As System.Collections.ArrayList

      ' An inactive session key returns an error at once, before decoding or logging in.
      If Czy_Sessja_Aktywna(_KEY) Then

         'Rozkodowanie datasetu
         j = DirectCast(dekoduj_dane(_JSON), System.Collections.ArrayList)
         'Logowanie

         _Odpowiedz = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

         ' Any login result other than OK is passed back to the caller unchanged.
         If _Odpowiedz = _Odp_OK Then

            ' Only the work after a successful login is guarded, so a bad number, a bad date or an
            ' unknown ID always ends in logout and an error message.
            Try

               Dim CzasPracy As OP_KALBLib.CzasPracy
               Dim Nieobecnosci_Obj As Object
               ' This is the single target that every field case writes into, and only the
               ' PNB_PraId case assigns it. A PNB_PraId row must therefore come before the field
               ' rows it should apply to.
               Dim nieobecnosc_Kalend As OP_KALBLib.INieobecnosc
               Dim Nieobecnosc_row As Object
               Dim pracownik As CDNPrac.IPracownik

               ' Rows are handled strictly in input order. Field rows belong to the most recent
               ' PNB_PraId row before them.
               For Each Nieobecnosc_row In j

                  ' Both the incoming name and the case labels are trimmed and uppercased, so "
                  ' pnb_praid" matches "PNB_PRAID". Names that match no case are ignored without
                  ' error.
                  Select Case Nieobecnosc_row(1).ToString.Trim.ToUpper
                     Case "PNB_PraId".Trim.ToUpper
                        ' Empty or whitespace-only values are skipped in every case, so the field
                        ' keeps whatever value AddNew gave it.
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then

                           ' The trimmed value goes through CInt and into a filter string, so " 15
                           ' " becomes "PRA_PraId = 15". A value that is not numeric throws, and
                           ' control moves to the Catch block.
                           pracownik = DirectCast(Sesja.CreateObject("CDN.Pracownicy").Item("PRA_PraId = " & CInt(Nieobecnosc_row(2).ToString.Trim)), CDNPrac.IPracownik)

                           CzasPracy = DirectCast(pracownik.CzasPracy, OP_KALBLib.CzasPracy)

                           Nieobecnosci_Obj = CzasPracy.Nieobecnosci

                           ' Each PNB_PraId row starts a new absence. With two such rows, two
                           ' absences are created, and later field rows fill only the second one.
                           nieobecnosc_Kalend = Nieobecnosci_Obj.AddNew()

                        End If
                     Case "PNB_TnbId".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' The absence type is resolved by ID the same way as the employee and
                           ' assigned as an object, not as a plain number.
                           nieobecnosc_Kalend.Typ = Sesja.CreateObject("CDNKalend.TypyNieobecnosci").Item("TNB_TnbId  = " & CInt(Nieobecnosc_row(2).ToString.Trim))
                        End If
                     Case "PNB_TyuId".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' The TyUb4 reference is also looked up from its own collection by a
                           ' numeric ID filter.
                           nieobecnosc_Kalend.TyUb4 = Sesja.CreateObject("CDN.TyUb4Coll").Item("TYU_TyuId = " & CInt(Nieobecnosc_row(2).ToString.Trim))
                        End If
                     Case "PNB_Tryb".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Tryb = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_NaPodstPoprzNB".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.NaPodstPoprzNB = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If


                     Case "PNB_OkresOd".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' CDate parses with the current culture, so the date format sent must
                           ' match the machine's regional settings.
                           nieobecnosc_Kalend.Okres.Od = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_Seria".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Seria = Nieobecnosc_row(2).ToString.Trim
                        End If

                     Case "PNB_Numer".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Numer = Nieobecnosc_row(2).ToString.Trim
                        End If

                     Case "PNB_OkresDo".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' The start and end of the period are set separately, so their rows may
                           ' come in any order after PNB_PraId.
                           nieobecnosc_Kalend.Okres.Do = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_Opis".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Opis = Nieobecnosc_row(2).ToString.Trim
                        End If

                     Case "PNB_RozliczWDniu".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.RozliczWDniu = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_RozliczData".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.RozliczData = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_KodNieobecnosci".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.KodNieobecnosci = Nieobecnosc_row(2).ToString.Trim
                        End If

                     Case "PNB_ZwolnWystawione".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' The date the sick note was issued and the date it was delivered are
                           ' both parsed with CDate, with the same culture rule as the period
                           ' dates.
                           nieobecnosc_Kalend.ZwolnWystawione = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_ZwolnDostarczone".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.ZwolnDostarczone = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_PomnZasilek".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.PomnZasilek = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_PrzedluzenieOZ".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.PrzedluzenieOZ = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_KontynuacjaOZ".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.KontynuacjaOZ = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_PierwszyDzienChor".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.PierwszyDzienChor = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_UrlopNaZadanie".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.UrlopNaZadanie = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_Przyczyna".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Przyczyna = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_DniPracy".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.DniPracy = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_DniKalend".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.DniKalend = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_Calodzienna".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.Calodzienna = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_Godz".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' Hours are parsed with CDate, so this field expects a time-of-day
                           ' string rather than a number.
                           nieobecnosc_Kalend.Godz = CDate(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_WymiarL".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.WymiarL = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_WymiarM".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           nieobecnosc_Kalend.WymiarM = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                     Case "PNB_ZlecZasilekPIT".Trim.ToUpper
                        If Not Nieobecnosc_row(2).ToString.Trim = "" Then
                           ' This is the last mapped field. Any other PNB_ name is dropped by the
                           ' Select.
                           nieobecnosc_Kalend.ZlecZasilekPIT = CInt(Nieobecnosc_row(2).ToString.Trim)
                        End If

                  End Select


               Next

               ' All absences built in the loop are committed by this one Save. If a row fails
               ' earlier, Save is never reached.
               Sesja.Save()

               'Wylogowanie z Optimy
               Wylogowanie_Z_Optimy(_form)

               ' The ID is read after Save from the last absence object only. For example, the
               ' output is {"PNB_PnbId":123}, wrapped as an OK reply.
               Return Return_OK_Tekst("{""PNB_PnbId"":" & CStr(nieobecnosc_Kalend.ID) & "}")

            Catch ex As Exception

               ' The session is logged out on failure too, so a failed call does not leave the
               ' login open.
               Wylogowanie_Z_Optimy(_form)

               ' Only the exception message reaches the caller. The stack trace is dropped.
               Return Return_Blad(ex.Message)

            End Try

         Else

            Return _Odpowiedz

         End If


      Else

         ' The Polish text means the session has expired.
         Return Return_Blad("Sesja wygasła.")

      End If

   End Function


End Module
