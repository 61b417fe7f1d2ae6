' The author's helper library (JK_Bibliotekax_4): the library's SQL connection values, set by the host.
Public Module Module_JK_Tabele
    Public _Serwer As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Baza_Akronim As String = ""
End Module
