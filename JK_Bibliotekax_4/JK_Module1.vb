' The author's helper library (JK_Bibliotekax_4): common state.
Public Module JK_Module1
    Public _Bledy_Ostatni_Komunikat As String = ""
    Public _Czy_Pokazano_Informacje_O_NowychLepszych_Wersjach As Boolean = False

    ' The licence could not be confirmed: back to DEMO.
    Public Sub oo()
        _Licencja_Wersja = "DEMO"
        _Licencja_WersjaNr = 0
        _Licencja_Text = "DEMO"
        _Licencja_Data_Licencji = "DEMO"
        _Licencja_Asysta = "DEMO"
        _Licencja_Data_Produkcji = "DEMO"
    End Sub
End Module
