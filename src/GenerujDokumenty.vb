Imports ADODB
Imports System.Environment
Imports System.Web
Imports System.Linq
Imports System.Text.Encoding
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports System.Data.SqlClient

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Module-level ERP state shared by every function here: each login path replaces this instance
    ''' with a fresh CDNBase.ApplicationClass before calling Login, and Wylogowanie_Z_Optimy sets it
    ''' to Nothing. Anything that uses it, Login or Sesja must therefore run between a successful
    ''' login call and the next logout.
    ''' </summary>
    Public OPTApplication As CDNBase.Application = New CDNBase.ApplicationClass
    ''' <summary>
    ''' Set by both login functions. It holds no value after Wylogowanie_Z_Optimy, so code must not
    ''' keep a reference across calls.
    ''' </summary>
    Public Login As CDNBase.ILogin
    ''' <summary>
    ''' Filled only by Logowanie_Do_Optimy, through Login.CreateSession, after the HASP check
    ''' passes. Sprawdz_Haslo_OPT never sets it, because that function only checks credentials.
    ''' </summary>
    Public Sesja As CDNBase.AdoSession

    ''' <summary>
    ''' Checks an operator, password and company by logging in to the ERP and then logging out at
    ''' once. It returns the Return_OK string on success, or a Return_Blad message. No session is
    ''' created and nothing stays logged in, whichever path returns.
    ''' </summary>
    Function Sprawdz_Haslo_OPT(_form As Object, JK_OPT_Operator As String, JK_OPT_Haslo As String, JK_OPT_Firma As String) As String

        ' The password is written to the log as *** and never in plain text.
        _writeFileLOG("JK_Login(_Baza:=" & JK_OPT_Firma.Trim & " ; _User:=" & JK_OPT_Operator.Trim & " ; _Pass:=***)", _form)

        Try

            ' The ERP is taken like in Logowanie_Do_Optimy; every return below gives it back.
            Zablokuj_LicencjeOPT(_form)

            OPTApplication = New CDNBase.ApplicationClass

            ' The process directory and the My.Computer.FileSystem directory are both pointed at
            ' the ERP install folder. Relative paths resolved during Login then start from there.
            Environment.CurrentDirectory = "C:\Program Files (x86)\Comarch ERP Optima"
            My.Computer.FileSystem.CurrentDirectory = Environment.CurrentDirectory

            ' The HASP server command line is only overridden when the setting is non-empty; a
            ' blank setting keeps the application default.
            Dim HASP_Optima As String = My.Settings.Serwer_HASP.ToString.Trim
            If (HASP_Optima <> "") Then OPTApplication.HASPServerCommandLine = HASP_Optima

            ' Replace strips every "CDN_" in the name, not only a leading one, so "CDN_Demo" is
            ' passed to Login as "Demo". Logowanie_Do_Optimy strips the stored database name the
            ' same way.
            JK_OPT_Firma = Replace(JK_OPT_Firma.Trim, "CDN_", "").Trim

            Try
                If My.Settings.Wymagane_moduly_Optimy.ToString.Trim <> "" Then

                    ' The setting is trimmed and upper-cased as a whole, then split on ";". Tokens
                    ' are not trimmed one by one, so "KP; KH" yields " KH", which matches no Case
                    ' and requests nothing.
                    Dim wymagane_moduly_Optimy() As String = My.Settings.Wymagane_moduly_Optimy.ToString.Trim.ToUpper.Split(";"c)

                    Dim kasa_prose As Boolean = False
                    Dim kadry_place As Boolean = False
                    Dim KP__SRW_obliczany_brutto As Boolean = False
                    Dim KP__premie_MO As Boolean = False
                    Dim KP__powiadomienia_o_terminach_platnosci As Boolean = False
                    Dim KP__RoboczoGodzinyPlan As Boolean = False
                    Dim KP__RoboczoGodzinySkrot As Boolean = False
                    Dim analiza_biznesowa As Boolean = False
                    Dim crm As Boolean = False
                    Dim crm_plus As Boolean = False
                    Dim kasa_handlowe As Boolean = False
                    Dim kasa_detaliczne As Boolean = False
                    Dim kasa_bankowe_uproszczone As Boolean = False
                    Dim FA__SRW_obliczany_brutto As Boolean = False
                    Dim FA__powiazanie_dokumentow As Boolean = False
                    Dim KP__PC_Ksiegowy As Boolean = False
                    Dim kadry_biura_rachunkowe As Boolean = False
                    Dim HA__KadryBiuraRachunkowe As Boolean = False

                    ' Each token switches on one flag; unknown tokens are ignored and repeats
                    ' change nothing. Example: the setting "kp;ha;crm+" becomes KP, HA and CRM+,
                    ' which set kasa_prose, kasa_handlowe and crm_plus. "MAG" and "HA" both set
                    ' the same flag.
                    For Each moduly As String In wymagane_moduly_Optimy

                        Select Case moduly

                            Case "KP"
                                kasa_prose = True

                            Case "KH"
                                kadry_place = True

                            Case "ST"
                                KP__RoboczoGodzinySkrot = True

                            Case "FA"
                                FA__SRW_obliczany_brutto = True

                            Case "MAG", "HA"
                                kasa_handlowe = True

                            Case "PK"
                                KP__powiadomienia_o_terminach_platnosci = True

                            Case "PK+"
                                KP__RoboczoGodzinyPlan = True

                            Case "ANL"
                                analiza_biznesowa = True

                            Case "CRM"
                                crm = True

                            Case "CRM+"
                                crm_plus = True

                            Case "KH+"
                                kadry_biura_rachunkowe = True

                            Case "DET"
                                kasa_detaliczne = True

                            Case "BIU"
                                FA__powiazanie_dokumentow = True

                            Case "SRW"
                                KP__SRW_obliczany_brutto = True

                            Case "OBD"
                                KP__premie_MO = True

                            Case "KB"
                                kasa_bankowe_uproszczone = True

                            Case "KB+"
                                KP__PC_Ksiegowy = True

                            Case "HA+"
                                HA__KadryBiuraRachunkowe = True

                        End Select

                    Next

                    ' The 18 flags are passed by position, so the order of this argument list, not
                    ' the variable names, decides which module each token asks for. The list order
                    ' differs from the declaration order above, so keep it when editing.
                    Login = OPTApplication.Login(JK_OPT_Operator, JK_OPT_Haslo, JK_OPT_Firma,
                                                 kasa_prose,
                                                 kadry_place,
                                                 kadry_biura_rachunkowe,
                                                 KP__RoboczoGodzinySkrot,
                                                 FA__SRW_obliczany_brutto,
                                                 kasa_handlowe,
                                                 KP__powiadomienia_o_terminach_platnosci,
                                                 KP__RoboczoGodzinyPlan,
                                                 crm,
                                                 analiza_biznesowa,
                                                 kasa_detaliczne,
                                                 FA__powiazanie_dokumentow,
                                                 KP__SRW_obliczany_brutto,
                                                 KP__premie_MO,
                                                 kasa_bankowe_uproszczone,
                                                 KP__PC_Ksiegowy,
                                                 HA__KadryBiuraRachunkowe,
                                                 crm_plus
                                                 )

                Else

                    ' With no module setting, the three-argument overload is used, and the modules
                    ' come from the operator's own configuration in the ERP.
                    Login = OPTApplication.Login(JK_OPT_Operator, JK_OPT_Haslo, JK_OPT_Firma)

                End If
            Catch ex As Exception

                ' A failed module-specific login is retried with the three-argument overload after
                ' logging the error. If that retry also throws, the outer Catch turns it into a
                ' Return_Blad result.
                If Not IsNothing(ex.InnerException) Then
                    _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, _form)
                    Login = OPTApplication.Login(JK_OPT_Operator, JK_OPT_Haslo, JK_OPT_Firma)
                Else
                    _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message, _form)
                    Login = OPTApplication.Login(JK_OPT_Operator, JK_OPT_Haslo, JK_OPT_Firma)
                End If

            End Try

            ' A non-empty HASPErrorDesc means the licence key reported a problem even though Login
            ' itself did not throw. In that case the check counts as failed.
            If (OPTApplication.HASPErrorDesc.Trim <> "") Then

                Zwolnij_LicencjeOPT(_form)
                Wylogowanie_Z_Optimy(_form)

                Return Return_Blad("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & OPTApplication.HASPErrorDesc.Trim)

            End If

            ' On success the function still logs out straight away, because its only purpose is to
            ' test the credentials.
            Wylogowanie_Z_Optimy(_form)

            Return Return_OK()

        Catch ex As Exception

            ' Logout runs before the error text is built, so a failure anywhere above still clears
            ' the shared state. The inner exception message is added when one exists.
            Wylogowanie_Z_Optimy(_form)

            If Not IsNothing(ex.InnerException) Then
                Return Return_Blad("BŁĄD logowania do Optimy! " & "(funkcja: Sprawdz_Haslo_OPT; parametry: " & JK_OPT_Operator.Trim & " ; *** ; " & JK_OPT_Firma.Trim & ") " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
            Else
                Return Return_Blad("BŁĄD logowania do Optimy! " & "(funkcja: Sprawdz_Haslo_OPT; parametry: " & JK_OPT_Operator.Trim & " ; *** ; " & JK_OPT_Firma.Trim & ") " & vbNewLine & ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Opens an ERP session for the caller identified by _KEY. It takes the user, password and
    ''' database from the matching active JK_Session row, logs in with the configured modules, and
    ''' stores the result in Login and Sesja. On Return_OK the connection stays open, and the caller
    ''' must later call Wylogowanie_Z_Optimy. Every error path logs out before returning.
    ''' </summary>
    Function Logowanie_Do_Optimy(_Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " _KEY:=" & _KEY, _form)

        ' Czy_Sessja_Aktywna gates the call first. If it fails, nothing is taken and nothing needs
        ' releasing.
        If Czy_Sessja_Aktywna(_KEY) Then

            Try

                'pobieram dane ze wskazanej sesji
                'spr czy sesja jest aktywna JK_Session_Arch = 0 and JK_Session_Time >= GETDATE()

                Dim sesja_zadanie As DataTable

                ' The row must match the key, must not be archived, and must have JK_Session_Time
                ' at or after now. Quotes in the key are doubled so it stays a single SQL literal.
                ' The current time is sent as a "yyyy-MM-dd HH:mm:ss" string. If several rows
                ' match, only Rows(0) is used below.
                sesja_zadanie = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)

                If sesja_zadanie.Rows.Count > 0 Then

                    ' Zablokuj_LicencjeOPT is only reached after a valid row is found. The "Sesja
                    ' wygasła." return at the end of this If therefore has nothing to release.
                    Zablokuj_LicencjeOPT(_form)

                    Try

                        Environment.CurrentDirectory = "C:\Program Files (x86)\Comarch ERP Optima"
                        My.Computer.FileSystem.CurrentDirectory = Environment.CurrentDirectory

                        OPTApplication = New CDNBase.ApplicationClass

                        ' Token handling mirrors Sprawdz_Haslo_OPT. The credentials, however, come
                        ' from the stored session row rather than from parameters.
                        Try
                            If My.Settings.Wymagane_moduly_Optimy.ToString.Trim <> "" Then

                                Dim wymagane_moduly_Optimy() As String = My.Settings.Wymagane_moduly_Optimy.ToString.Trim.ToUpper.Split(";"c)

                                Dim kasa_prose As Boolean = False
                                Dim kadry_place As Boolean = False
                                Dim KP__SRW_obliczany_brutto As Boolean = False
                                Dim KP__premie_MO As Boolean = False
                                Dim KP__powiadomienia_o_terminach_platnosci As Boolean = False
                                Dim KP__RoboczoGodzinyPlan As Boolean = False
                                Dim KP__RoboczoGodzinySkrot As Boolean = False
                                Dim analiza_biznesowa As Boolean = False
                                Dim crm As Boolean = False
                                Dim crm_plus As Boolean = False
                                Dim kasa_handlowe As Boolean = False
                                Dim kasa_detaliczne As Boolean = False
                                Dim kasa_bankowe_uproszczone As Boolean = False
                                Dim FA__SRW_obliczany_brutto As Boolean = False
                                Dim FA__powiazanie_dokumentow As Boolean = False
                                Dim KP__PC_Ksiegowy As Boolean = False
                                Dim kadry_biura_rachunkowe As Boolean = False
                                Dim HA__KadryBiuraRachunkowe As Boolean = False

                                For Each moduly As String In wymagane_moduly_Optimy

                                    Select Case moduly

                                        Case "KP"
                                            kasa_prose = True

                                        Case "KH"
                                            kadry_place = True

                                        Case "ST"
                                            KP__RoboczoGodzinySkrot = True

                                        Case "FA"
                                            FA__SRW_obliczany_brutto = True

                                        Case "MAG", "HA"
                                            kasa_handlowe = True

                                        Case "PK"
                                            KP__powiadomienia_o_terminach_platnosci = True

                                        Case "PK+"
                                            KP__RoboczoGodzinyPlan = True

                                        Case "ANL"
                                            analiza_biznesowa = True

                                        Case "CRM"
                                            crm = True

                                        Case "CRM+"
                                            crm_plus = True

                                        Case "KH+"
                                            kadry_biura_rachunkowe = True

                                        Case "DET"
                                            kasa_detaliczne = True

                                        Case "BIU"
                                            FA__powiazanie_dokumentow = True

                                        Case "SRW"
                                            KP__SRW_obliczany_brutto = True

                                        Case "OBD"
                                            KP__premie_MO = True

                                        Case "KB"
                                            kasa_bankowe_uproszczone = True

                                        Case "KB+"
                                            KP__PC_Ksiegowy = True

                                        Case "HA+"
                                            HA__KadryBiuraRachunkowe = True

                                    End Select

                                Next

                                Login = OPTApplication.Login(sesja_zadanie.Rows(0).Item("JK_Session_User"),
                                                    sesja_zadanie.Rows(0).Item("JK_Session_Pass"),
                                                    Replace(CStr(sesja_zadanie.Rows(0).Item("JK_Session_Baza")), "CDN_", ""),
                                                    kasa_prose,
                                                    kadry_place,
                                                    kadry_biura_rachunkowe,
                                                    KP__RoboczoGodzinySkrot,
                                                    FA__SRW_obliczany_brutto,
                                                    kasa_handlowe,
                                                    KP__powiadomienia_o_terminach_platnosci,
                                                    KP__RoboczoGodzinyPlan,
                                                    crm,
                                                    analiza_biznesowa,
                                                    kasa_detaliczne,
                                                    FA__powiazanie_dokumentow,
                                                    KP__SRW_obliczany_brutto,
                                                    KP__premie_MO,
                                                    kasa_bankowe_uproszczone,
                                                    KP__PC_Ksiegowy,
                                                    HA__KadryBiuraRachunkowe,
                                                    crm_plus
                                                )

                            Else

                                Login = OPTApplication.Login(sesja_zadanie.Rows(0).Item("JK_Session_User"),
                                                             sesja_zadanie.Rows(0).Item("JK_Session_Pass"),
                                                             Replace(CStr(sesja_zadanie.Rows(0).Item("JK_Session_Baza")), "CDN_", ""))

                            End If
                        Catch ex As Exception
                            ' Unlike Sprawdz_Haslo_OPT, a failed module-specific login is not
                            ' retried with the operator's settings. It logs out and returns the
                            ' error.
                            Wylogowanie_Z_Optimy(_form)
                            If Not IsNothing(ex.InnerException) Then
                                Return Return_Blad("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
                            Else
                                Return Return_Blad("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message)
                            End If

                        End Try

                        If (OPTApplication.HASPErrorDesc.Trim <> "") Then
                            Wylogowanie_Z_Optimy(_form)
                            Return Return_Blad("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & OPTApplication.HASPErrorDesc.Trim)
                        End If

                        ' Sesja is created only after both the Login call and the HASP check
                        ' succeed, so a non-Nothing Sesja implies a logged-in application.
                        Sesja = Login.CreateSession

                        Return Return_OK()

                    Catch ex As Exception
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_Blad("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)
                    End Try

                Else
                    Return Return_Blad("Sesja wygasła.")
                End If

            Catch ex As Exception

                ' Reached mainly when the session query itself throws. Logout is still called so
                ' the shared fields are cleared before the error is returned.
                Wylogowanie_Z_Optimy(_form)

                Return Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
            End Try

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Clears Sesja and Login, unlocks and drops the application, and then calls
    ''' Zwolnij_LicencjeOPT. If OPTApplication is already Nothing, UnlockApp throws and the Catch
    ''' still calls Zwolnij_LicencjeOPT. This makes the release step run on both paths.
    ''' </summary>
    Public Sub Wylogowanie_Z_Optimy(_form As Object)

        Try

            Sesja = Nothing
            Login = Nothing
            OPTApplication.UnlockApp()
            OPTApplication = Nothing

            Zwolnij_LicencjeOPT(_form)

        Catch ex As Exception

            Zwolnij_LicencjeOPT(_form)

        End Try

    End Sub

    ''' <summary>
    ''' Updates values in cdn.Firma from a JSON list, once the session key is confirmed to still
    ''' open an ERP login. The writes go through Tabela_WykonajPolecenie_Local, not through Sesja;
    ''' the login only acts as a gate. The function logs out on every path that logged in, and
    ''' returns Return_OK or an error string.
    ''' </summary>
    Function edytuj_pieczatke_firmy(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then
            ' dekoduj_dane must yield an ArrayList whose items can be indexed, where item 1 is the
            ' Fir_Numer and item 2 the new value. Item 0 is not read.
            Dim Lista_stron As ArrayList = CType(dekoduj_dane(_JSON), ArrayList)

            Dim logowanie_db As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Compared with Module1._Odp_OK, because Logowanie_Do_Optimy reports success only
            ' through its returned string.
            If logowanie_db = Module1._Odp_OK Then

                Try

                    For Each tablica_pol As Object In Lista_stron

                        ' CLng forces the record number to be numeric, and a non-numeric value
                        ' throws into the Catch below. Quotes in the value are doubled. Example:
                        ' the item (x, " 12 ", "A'B") runs update cdn.Firma set Fir_Wartosc =
                        ' 'A''B' where Fir_Numer = 12.
                        Tabela_WykonajPolecenie_Local("update cdn.Firma set Fir_Wartosc = '" & Replace(tablica_pol(2).ToString.Trim, "'", "''") & "' where Fir_Numer = " & CLng(tablica_pol(1).ToString.Trim).ToString, False)

                    Next

                    Wylogowanie_Z_Optimy(_form)

                    Return Return_OK()

                Catch ex As Exception

                    Wylogowanie_Z_Optimy(_form)

                    Return Return_Blad(ex.Message)
                End Try

            Else
                ' A failed login has already logged out inside Logowanie_Do_Optimy. The second
                ' call is harmless, because Wylogowanie_Z_Optimy catches its own errors. The
                ' login's error string is returned unchanged.
                Wylogowanie_Z_Optimy(_form)
                Return logowanie_db
            End If

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module
