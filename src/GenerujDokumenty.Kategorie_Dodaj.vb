' Adds one new category record through a COM session from a list of field name and value pairs
' decoded from JSON, and answers with the new record's id or an error text. The call runs in a
' fixed order: log the request, check the session key, decode the JSON, log in, fill a new
' category, save, log out. The logout runs on both the success path and the exception path. It
' does not run when the session check or the login fails.
Imports System
Imports System.Collections
Imports System.Windows.Forms
Imports CDNHeal
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Returns the helper's success text with the new id, the login helper's own reply when login
    ''' does not succeed, or an error text. Each row's field name is matched without regard to case
    ''' or surrounding spaces, and names that match no case are ignored.
    ''' </summary>
    Public Function dodaj_kategorie(ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        'odbierz json
        _writeFileLOG(_Funkcja_Wolajaca + " (_JSON = " + _JSON + ")", _form)
        ' An inactive key stops the call before any decoding or login happens, and the caller gets
        ' the session expired error.
        If Czy_Sessja_Aktywna(_KEY) Then
            Dim odebrany_JSON As ArrayList = dekoduj_dane(_JSON)

            ' Any reply other than _Odp_OK is passed back unchanged, and no logout is attempted
            ' because login did not succeed.
            Dim _wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _wynik = _Odp_OK Then
                Try

                    Dim KategoriaNowa As CDNHeal.Kategoria
                    Dim KategorieNowe As CDNHeal.Kategorie
                    ' The new category is taken from the collection object with AddNew, so it
                    ' becomes part of what the session stores when Sesja.Save runs.
                    KategorieNowe = Sesja.CreateObject("CDN.Kategorie")
                    KategoriaNowa = KategorieNowe.AddNew
                    ' Each row is read by index, with the field name at 1 and the value at 2. If a
                    ' name appears twice, the later row's value is the one kept.
                    For Each wiersz_JSON In odebrany_JSON
                        ' Both sides are trimmed and uppercased, so a row named " kat_opis " with
                        ' value " Fuel " ends up as Opis = "Fuel".
                        Select Case wiersz_JSON(1).ToString.Trim.ToUpper

                            Case "Kat_Typ".Trim.ToUpper
                                ' For numeric and typed fields, an empty or blank value is skipped
                                ' and the property keeps the default it got from AddNew.
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Typ = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Poziom".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    ' The trimmed text is assigned to a typed property and
                                    ' converted implicitly. Text that cannot be converted raises
                                    ' an exception, which the Catch below turns into an error
                                    ' reply.
                                    KategoriaNowa.Poziom = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_KodOgolny".Trim.ToUpper 'String
                                ' Text fields have no blank check, so an empty value is written as
                                ' an empty string.
                                KategoriaNowa.KodOgolny = wiersz_JSON(2).ToString.Trim

                            Case "Kat_KodSzczegol".Trim.ToUpper 'String
                                KategoriaNowa.Kod = wiersz_JSON(2).ToString.Trim

                            Case "Kat_Opis".Trim.ToUpper 'String
                                KategoriaNowa.Opis = wiersz_JSON(2).ToString.Trim

                            Case "Kat_KolumnaKPIR".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.KolumnaKPIR = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_KolumnaRycz".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.KolumnaRycz = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_WzID".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.WzID = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Stawka".Trim.ToUpper 'Decimal
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Stawka = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Flaga".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Flaga = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Zrodlowa".Trim.ToUpper 'Decimal
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Zrodlowa = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Odliczenia".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Odliczenia = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_RodzajZakupu".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.RodzajZakupu = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Fiskalny".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Fiskalny = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Detal".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Detal = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Kwota".Trim.ToUpper 'Decimal
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Kwota = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Udzial".Trim.ToUpper 'Decimal
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Udzial = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Budzet".Trim.ToUpper 'Decimal
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Budzet = wiersz_JSON(2).ToString.Trim
                                End If

                            Case "Kat_Nieaktywny".Trim.ToUpper 'Integer
                                If wiersz_JSON(2).ToString.Trim <> "" Then
                                    KategoriaNowa.Nieaktywny = wiersz_JSON(2).ToString.Trim
                                End If

                            '' KATEGORIE WALUTOWE
                            Case "Kat_KontoSegmentWN".Trim.ToUpper 'String
                                ' These are plain text properties and are handled the same way as
                                ' the other text fields above, with no blank check.
                                KategoriaNowa.KontoSegmentWN = wiersz_JSON(2).ToString.Trim

                            Case "Kat_KontoSegmentMA".Trim.ToUpper 'String
                                KategoriaNowa.KontoSegmentMA = wiersz_JSON(2).ToString.Trim

                            ''EKSPORT DO ELIXIRA
                            Case "Kat_ElixirO1".Trim.ToUpper 'String
                                ' The four Elixir text fields are each set directly from the
                                ' trimmed value, and a blank value is written as-is.
                                KategoriaNowa.ElixirO1 = wiersz_JSON(2).ToString.Trim

                            Case "Kat_ElixirO2".Trim.ToUpper 'String
                                KategoriaNowa.ElixirO2 = wiersz_JSON(2).ToString.Trim

                            Case "Kat_ElixirO3".Trim.ToUpper 'String
                                KategoriaNowa.ElixirO3 = wiersz_JSON(2).ToString.Trim

                            Case "Kat_ElixirO4".Trim.ToUpper 'String
                                KategoriaNowa.ElixirO4 = wiersz_JSON(2).ToString.Trim


                        End Select
                    Next

                    ' The session is saved only after all rows are applied, so a failed conversion
                    ' in any row means nothing is saved.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' The id is read after Save and written without quotes, so an id of 57
                    ' produces the text {"Kat_KatID":57}.
                    Return Return_OK_Tekst("{""Kat_KatID"":" & KategoriaNowa.ID & "}")

                Catch ex As Exception
                    ' The session is logged out here as well, so an exception during filling or
                    ' saving does not leave the login open. The exception message then becomes the
                    ' error text returned.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message())
                End Try
            Else
                Return _wynik
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function
End Module
