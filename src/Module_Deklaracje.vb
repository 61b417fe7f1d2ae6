''' <summary>
''' Three declaration operations, each run inside a session opened by
''' GenerujDokumenty.Logowanie_Do_Optimy: first the caller's key must name an active session, then
''' login must return _Odp_OK, then the work runs and Wylogowanie_Z_Optimy is called on both success
''' and exception. Each returns a status string built by Return_OK, Return_OK_Tekst or Return_Blad.
''' </summary>
Module Module_Deklaracje

    Public Function Deklaracja_Zablokuj(_DkN_DkNID As Integer, _Zablokuj As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        If Module1.Czy_Sessja_Aktywna(_KEY) Then

            Dim _Odp As String = GenerujDokumenty.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Any login reply other than _Odp_OK is returned to the caller unchanged, without a
            ' logout call.
            If _Odp = _Odp_OK Then
                Try
                    ' Writes the flag straight into cdn.deklnag rather than through the
                    ' declarations object, so no Sesja.Save is needed; _Zablokuj 1 and id 42 give
                    ' "update cdn.deklnag set DkN_Zablokowana = 1 where DkN_DkNID = 42".
                    Tabela_WykonajPolecenie_Local("update cdn.deklnag set DkN_Zablokowana = " & _Zablokuj & " where DkN_DkNID = " & _DkN_DkNID, False)
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst(_Last_Error)
                Catch ex As Exception
                    ' Logout also runs on failure, so the session is closed on either path.
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If


        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    Public Function usun_deklaracje(_DkN_DkNID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        If Module1.Czy_Sessja_Aktywna(_KEY) Then

            Dim _Odp As String = GenerujDokumenty.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _Odp = _Odp_OK Then
                Try
                    Dim deklaracja = CType(GenerujDokumenty.Sesja.CreateObject("CDNDeklaracje.Deklaracje"), CDNDeklaracje.Deklaracje)
                    ' Delete takes a filter expression, and the removal is persisted only by the
                    ' following Sesja.Save, which must come before logout.
                    deklaracja.Delete("DkN_DkNID=" & _DkN_DkNID)
                    GenerujDokumenty.Sesja.Save()
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_OK()
                Catch ex As Exception
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If


        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    Public Function usun_deklaracje_rokmiesiac(_DkN_RokMiesiac As Integer, _DkN_TypDeklar As Integer,
                                                          _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        If Module1.Czy_Sessja_Aktywna(_KEY) Then

            Dim _Odp As String = GenerujDokumenty.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _Odp = _Odp_OK Then
                Try
                    Dim deklaracja = CType(GenerujDokumenty.Sesja.CreateObject("CDNDeklaracje.Deklaracje"), CDNDeklaracje.Deklaracje)
                    ' Both conditions must match: values 5 and 7 give "DkN_RokMiesiac=5 and
                    ' DkN_TypDeklar=7", deleting every declaration with that pair.
                    deklaracja.Delete("DkN_RokMiesiac=" & _DkN_RokMiesiac & " and DkN_TypDeklar=" & _DkN_TypDeklar)
                    GenerujDokumenty.Sesja.Save()
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_OK()
                Catch ex As Exception
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If


        Else
            ' An inactive key fails before any login is attempted.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module
