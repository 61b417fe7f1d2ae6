' The author's helper library (JK_Bibliotekax_4): licence values.
' "DEMO" means no licence was confirmed; the host's checks let DEMO through.
Public Module Module_JK_Licencja
    Public _Licencja_Wersja As String = "DEMO"
    Public _Licencja_WersjaNr As Integer = 0
    Public _Licencja_Text As String = "DEMO"
    Public _Licencja_Data_Licencji As String = "DEMO"
    Public _Licencja_Asysta As String = "DEMO"
    Public _Licencja_Data_Produkcji As String = "DEMO"
    Public _Licencja_NIP As String = ""
End Module
