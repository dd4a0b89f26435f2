''' <summary>
''' Funkcje wspólne programów: parametry w rejestrze, LOG, teksty, wersja DEMO.
''' </summary>
Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Kopia programu bez licencji jest wersją DEMO. Nic w bibliotece tego nie zmienia.
    ''' </summary>
    Public _Czy_Wersja_Demo As Boolean = True

    ''' <summary>
    ''' Otwarty plik LOG biblioteki: ostatni, do którego pisał LOG_Zapisz_do_LOGu.
    ''' </summary>
    Public writeFileLOG As TextWriter

    ''' <summary>
    ''' Klucz programu: HKCU\Software\nazwa programu.
    ''' </summary>
    Private Function Klucz_Programu() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
    End Function

    ''' <param name="_Wspolny">Nieużywany: każdy parametr leży w kluczu programu.</param>
    Public Sub Rejestr_Zapisz(_Nazwa As String, _Wartosc As Object, _Wspolny As Boolean)
        Using k = Klucz_Programu()
            k.SetValue(_Nazwa, CStr(_Wartosc))
        End Using
    End Sub

    ''' <summary>
    ''' Wartość parametru albo Nothing, gdy go nie zapisano.
    ''' </summary>
    Public Function Rejestr_Odczytaj(_Nazwa As String, _Wspolny As Boolean) As Object
        Using k = Klucz_Programu()
            Return k.GetValue(_Nazwa)
        End Using
    End Function

    Public Function Rejestr_Czy_jest(_Nazwa As String, _Wspolny As Boolean) As Boolean
        Return Rejestr_Odczytaj(_Nazwa, _Wspolny) IsNot Nothing
    End Function

    ''' <summary>
    ''' Tekst zakończony znakiem _Znak.
    ''' </summary>
    Public Function JK_LastChar(_Tekst As String, _Znak As String) As String
        If _Tekst.EndsWith(_Znak) Then Return _Tekst
        Return _Tekst & _Znak
    End Function

    ''' <summary>
    ''' Tekst ze strony kodowej Windows (1250) przeniesiony do UTF-8. Znaki spoza tej strony
    ''' stają się "?".
    ''' </summary>
    Public Function JK_Konwertuj_Tekst_WIN_UTF8(_Tekst As String) As String
        Dim win = Text.Encoding.GetEncoding(1250)
        Return Text.Encoding.UTF8.GetString(Text.Encoding.Convert(win, Text.Encoding.UTF8, win.GetBytes(_Tekst)))
    End Function

    ''' <summary>
    ''' Ukrywa tekst: bajty UTF-8 łączone (XOR) z kluczem, zapisane w Base64.
    ''' </summary>
    ''' <param name="_Koduj">Program koduje zawsze (True); odwrotnego kierunku tu nie ma.</param>
    Public Function JK_Kr(_Tekst As String, _Koduj As Boolean, _Klucz As String) As String
        Dim klucz = Text.Encoding.UTF8.GetBytes(_Klucz & "JK_Bibliotekax_4")
        Dim b = Text.Encoding.UTF8.GetBytes(_Tekst)
        For i = 0 To b.Length - 1
            b(i) = b(i) Xor klucz(i Mod klucz.Length)
        Next
        Return Convert.ToBase64String(b)
    End Function

    ''' <summary>
    ''' Mówi użytkownikowi o wersji DEMO w oknie, które nie czeka na kliknięcie, bo eksport
    ''' automatyczny biegnie bez obsługi.
    ''' </summary>
    Public Sub JK_Czy_Demo()
        Static okno As Form
        If okno Is Nothing OrElse okno.IsDisposed Then
            okno = New Form With {.Text = Application.ProductName, .Size = New Size(360, 110), .TopMost = True}
            okno.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                .Text = "Wersja DEMO: eksport obejmuje tylko 10 towarów."})
        End If
        okno.Show()
    End Sub

    ''' <summary>
    ''' Linia z datą w pliku _Plik ("" to JK_LOG_rrrrMMdd.txt) w katalogu z parametru
    ''' _Parametr_Katalogu. writeFileLOG zostaje otwarty.
    ''' </summary>
    Public Sub LOG_Zapisz_do_LOGu(_Tekst As String, _Plik As String, _Parametr_Katalogu As String)
        If _Plik = "" Then _Plik = "JK_LOG_" & Format(Now, "yyyyMMdd") & ".txt"
        If writeFileLOG IsNot Nothing Then writeFileLOG.Close()
        writeFileLOG = New StreamWriter(JK_LastChar(Rejestr_Odczytaj(_Parametr_Katalogu, False).ToString.Trim, "\") & _Plik, True)
        writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & _Tekst)
    End Sub

    ''' <summary>
    ''' Obsługuje zaległe komunikaty okien między krokami długiej pracy.
    ''' </summary>
    Public Sub oo()
        Application.DoEvents()
    End Sub

End Module
