' Links accounting documents and adds, blocks or unblocks operators, each public function
' returning a status string built by Return_OK, Return_OK_Tekst or Return_Blad. Every function
' takes the same path: log the call with _writeFileLOG, check the key with Czy_Sessja_Aktywna, log
' in through Logowanie_Do_Optimy, do its work, then call Wylogowanie_Z_Optimy on every exit after
' a successful login, including exceptions. A refused login returns the login answer unchanged,
' and an inactive session returns "Sesja wygasła." without logging in. Work runs either as SQL
' through Tabela_WykonajPolecenie_Local or through COM objects created from the shared Sesja.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports CDNBase
Imports CDNSlow
Imports CDNHeal
Imports CDNPrac
Imports CDNKH
Imports System.Data.Common
Imports System.Data.SqlTypes


Partial Module GenerujDokumenty

#Region "SOLLAZO TOOLS"

    ''' <summary>
    ''' Writes the link in both directions so each document sees the other. For left type 1, id 10
    ''' and right type 2, id 20 it inserts rows (1,10,2,20,0) and (2,20,1,10,0).
    ''' </summary>
    Public Function zepnij_dokumenty(ByVal _Lewe_ID_Dokumentu As String, ByVal _TypDokumentu_Lewego As String, ByVal _Prawe_ID_Dokumentu As String, ByVal _TypDokumentu_Prawego As String, ByVal _form As Object, ByVal _KEY As String) As String
        Dim ret As String
        Dim OdpLogin As String
        _writeFileLOG("JK_zepnij_dokumenty (_Lewe_ID_Dokumentu = " & _Lewe_ID_Dokumentu & " _TypDokumentu_Lewego = " & _TypDokumentu_Lewego & " _Prawe_ID_Dokumentu = " & _Prawe_ID_Dokumentu & " _TypDokumentu_Prawego = " & _TypDokumentu_Prawego & ")", _form)
        If Czy_Sessja_Aktywna(_KEY) = True Then
            OdpLogin = Logowanie_Do_Optimy("JK_zepnij_dokumenty", _form, _KEY)
            If OdpLogin = _Odp_OK Then
                Try
                    Dim TabZapDok As String = ""
                    ' Long.Parse throws on any non-numeric argument before SQL runs; the Catch
                    ' then logs out and returns the parse message through Return_Blad.
                    TabZapDok = TabZapDok & " INSERT INTO CDN.TraNagRelacje (TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga) VALUES  (" & Long.Parse(_TypDokumentu_Lewego) & "," & Long.Parse(_Lewe_ID_Dokumentu) & "," & Long.Parse(_TypDokumentu_Prawego) & "," & Long.Parse(_Prawe_ID_Dokumentu) & ",0) ; " & vbNewLine
                    TabZapDok = TabZapDok & " INSERT INTO CDN.TraNagRelacje (TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga) VALUES  (" & Long.Parse(_TypDokumentu_Prawego) & "," & Long.Parse(_Prawe_ID_Dokumentu) & "," & Long.Parse(_TypDokumentu_Lewego) & "," & Long.Parse(_Lewe_ID_Dokumentu) & ",0) ; " & vbNewLine
                    ' Both INSERT statements go to the database as one batch in a single call.
                    Call Tabela_WykonajPolecenie_Local(TabZapDok, False)
                    Call Wylogowanie_Z_Optimy(_form)
                    ret = Return_OK()
                Catch ex As Exception
                    Call Wylogowanie_Z_Optimy(_form)
                    ret = Return_Blad(ex.Message)
                End Try
            Else
                ret = OdpLogin
            End If
        Else
            ret = Return_Blad("Sesja wygasła.")
        End If
        Return ret
    End Function

#End Region

#Region "Zarządzanie operatorami"

    ''' <summary>
    ''' Builds a new operator through the CDN.Operatorzy COM collection, binds it to the database
    ''' stored for this session key, then saves through Sesja.
    ''' </summary>
    Public Function operator_dodaj(ByVal _Kod_Operatora As String, ByVal _Nazwisko_Operatora As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        Dim ret As String
        Dim OdpLogin As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kod_Operatora = " & _Kod_Operatora & ")", _form)
        If Czy_Sessja_Aktywna(_KEY) = True Then
            OdpLogin = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If OdpLogin = _Odp_OK Then
                Try
                    Dim op As CDNHeal.Operator
                    Dim oper As CDNHeal.Operatorzy = Sesja.CreateObject("CDN.Operatorzy")
                    op = oper.AddNew
                    op.Nieaktywny = 0
                    ' The code is stored upper-cased, so "abc" is saved and returned as "ABC".
                    op.Kod = _Kod_Operatora.ToUpper
                    op.Nazwa1 = _Nazwisko_Operatora
                    op.Opis = "Operator dodany przez API"
                    op.Haslo = "qHtklN0wNDY"
                    op.HasloChk = "Er"
                    op.Administrator = 0
                    op.KopiaBezpieczenstwa = 0
                    ' Reads the session row again, accepting it only if it matches the key, is not
                    ' archived and its JK_Session_Time is not earlier than now. Quotes in the key
                    ' are doubled so it stays inside the string literal.
                    Dim sesja_zadanie As DataTable = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
                    If sesja_zadanie.Rows.Count > 0 Then
                        Dim Bazy As Object = Sesja.CreateObject("CDN.BAZY")
                        Dim baz As CDNHeal.Baza
                        ' The operator's start database is looked up by the name held in
                        ' JK_Session_Baza.
                        baz = Bazy.item("Baz_Nazwa='" & sesja_zadanie.Rows(0)("JK_Session_Baza") & "'")
                        op.Startowa = baz
                    Else
                        Call Wylogowanie_Z_Optimy(_form)
                        ' Returns before Sesja.Save runs. The message strips the "CDN_" prefix, so
                        ' "CDN_Firma" is reported as "Firma".
                        ret = Return_Blad("Brak dostępnej bazy:" & Replace(_Serwer_Baza, "CDN_", ""))
                        Return ret
                    End If
                    ' TylkoStartowa and the module flags below enable the listed modules with 1
                    ' and leave the rest at 0.
                    op.TylkoStartowa = 1
                    op.PelneMenu = 1
                    op.ModulKB = 1
                    op.ModulMAG = 1
                    op.ModulST = 1
                    op.ModulKP = 1
                    op.ModulPK = 1

                    op.ModulANL = 0
                    op.ModulBIU = 0
                    op.ModulCRM = 0
                    op.ModulDET = 0
                    op.ModulFA = 0
                    op.ModulHAP = 0
                    op.ModulKBP = 0
                    op.ModulKH = 0
                    op.ModulKHP = 0
                    op.ModulOBD = 0
                    op.ModulPKXL = 0
                    op.ModulSRW = 0

                    ' Nothing set on op is persisted until this call, so an exception earlier
                    ' leaves the operator unsaved.
                    Sesja.Save()

                    Call Wylogowanie_Z_Optimy(_form)
                    ' The JSON text carries the upper-cased code read back from op.
                    ret = Return_OK_Tekst("{""Ope_Kod"":""" & op.Kod & """}")
                Catch ex As Exception
                    Call Wylogowanie_Z_Optimy(_form)
                    ret = Return_Blad(ex.Message)
                End Try
            Else
                ret = OdpLogin
            End If
        Else
            ret = Return_Blad("Sesja wygasła.")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Marks the operator inactive with a direct UPDATE instead of the COM objects, then judges
    ''' success by the number of rows reported.
    ''' </summary>
    Public Function operator_zablokuj(ByVal _Kod_Operatora As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        Dim ret As String
        Dim OdpLogin As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kod_Operatora = " & _Kod_Operatora & ")", _form)
        If Czy_Sessja_Aktywna(_KEY) = True Then
            OdpLogin = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If OdpLogin = _Odp_OK Then
                Try
                    ' Quotes in the code are doubled, so O'Neil becomes 'O''Neil'. A count of zero
                    ' means no operator has that code and an error naming it is returned.
                    If Tabela_WykonajPolecenie_Local("update cdn.Operatorzy set Ope_Nieaktywny = 1 where ope_kod='" & Replace(_Kod_Operatora, "'", "''") & "'", True) > 0 Then
                        Call Wylogowanie_Z_Optimy(_form)
                        ret = Return_OK()
                    Else
                        Call Wylogowanie_Z_Optimy(_form)
                        ret = Return_Blad("Błąd, nie odnaleziono operatora:" & _Kod_Operatora)
                    End If
                Catch ex As Exception
                    Call Wylogowanie_Z_Optimy(_form)
                    ret = Return_Blad(ex.Message)
                End Try
            Else
                ret = OdpLogin
            End If
        Else
            ret = Return_Blad("Sesja wygasła.")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Reverses operator_zablokuj by setting Ope_Nieaktywny back to 0, with the same row-count rule
    ''' and error message.
    ''' </summary>
    Public Function operator_odblokuj(ByVal _Kod_Operatora As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        Dim ret As String
        Dim OdpLogin As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kod_Operatora = " & _Kod_Operatora & ")", _form)
        If Czy_Sessja_Aktywna(_KEY) = True Then
            OdpLogin = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If OdpLogin = _Odp_OK Then
                Try
                    ' If the operator is already active, the result still depends only on the row
                    ' count this UPDATE reports.
                    If Tabela_WykonajPolecenie_Local("update cdn.Operatorzy set Ope_Nieaktywny = 0 where ope_kod='" & Replace(_Kod_Operatora, "'", "''") & "'", True) > 0 Then
                        Call Wylogowanie_Z_Optimy(_form)
                        ret = Return_OK()
                    Else
                        Call Wylogowanie_Z_Optimy(_form)
                        ret = Return_Blad("Błąd, nie odnaleziono operatora:" & _Kod_Operatora)
                    End If
                Catch ex As Exception
                    Call Wylogowanie_Z_Optimy(_form)
                    ret = Return_Blad(ex.Message)
                End Try
            Else
                ret = OdpLogin
            End If
        Else
            ret = Return_Blad("Sesja wygasła.")
        End If
        Return ret
    End Function

#End Region

End Module
