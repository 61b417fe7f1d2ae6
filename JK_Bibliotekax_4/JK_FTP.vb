' The author's helper library (JK_Bibliotekax_4): licence and usage exchange with the licence server
' named by the host's appSettings key JK_Bibliotekax_4.Serwer_Licencji.
Imports System.Configuration
Imports System.Net
Imports System.Text

Public Module JK_FTP
    Public Pobrany_Publiczny_Adres_IP As String = ""

    Private Function Zadanie(_plik As String, _metoda As String) As FtpWebRequest
        Dim serwer As String = ConfigurationManager.AppSettings("JK_Bibliotekax_4.Serwer_Licencji")
        If String.IsNullOrWhiteSpace(serwer) Then Throw New ConfigurationErrorsException("Brak ustawienia JK_Bibliotekax_4.Serwer_Licencji")
        Dim req = CType(WebRequest.Create("ftp://" & serwer.Trim & "/" & _plik), FtpWebRequest)
        req.Method = _metoda
        req.Timeout = 3000
        req.ReadWriteTimeout = 3000
        Return req
    End Function

    ' Asks the licence server for the licence of this NIP and program. The licence's format and key
    ' belong to the server and are not known here, so whatever happens the values stay DEMO.
    Public Sub FTP_Licencja_Bez_Okien(_NIP As String, _Program As String, _Pokaz_Bledy As Boolean)
        Try
            Zadanie(_Program & "/" & _NIP, WebRequestMethods.Ftp.DownloadFile).GetResponse().Close()
        Catch ex As Exception
            If _Pokaz_Bledy Then _Bledy_Ostatni_Komunikat = ex.Message
        End Try
        oo()
    End Sub

    ' Uploads the usage line; any failure is ignored.
    Public Sub FTP_Update_Uzycie_Aplikacji(_Tekst As String, _Nazwa_Pliku As String)
        Try
            Dim req = Zadanie(_Nazwa_Pliku, WebRequestMethods.Ftp.UploadFile)
            Dim dane = Encoding.UTF8.GetBytes(_Tekst)
            Using s = req.GetRequestStream()
                s.Write(dane, 0, dane.Length)
            End Using
            req.GetResponse().Close()
        Catch
        End Try
    End Sub
End Module
