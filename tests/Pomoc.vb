Imports Microsoft.Win32

''' <summary>
''' Settings of a test run: the SQL Server stand-in (run.sh starts it on 127.0.0.1:14330)
''' and the FTP server (127.0.0.1:2121, user ceneo, root /tmp/jk_ceneo).
''' </summary>
Module Pomoc

    ''' <summary>
    ''' Clears the program's parameters and points the connection at the stand-in.
    ''' </summary>
    Sub Wyczysc()
        Using klucz = Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
            For Each nazwa In klucz.GetValueNames
                klucz.DeleteValue(nazwa)
            Next
        End Using
        Rejestr_Zapisz("Serwer SQL", "127.0.0.1,14330", False)
    End Sub

    ''' <summary>
    ''' Clears the program's parameters, points the connection at the stand-in and the folders
    ''' and the FTP address at new folders under /tmp/jk_ceneo; returns that folder.
    ''' </summary>
    Function Przygotuj() As String
        Wyczysc()
        Dim nazwa = Guid.NewGuid.ToString("N")
        Dim k = "/tmp/jk_ceneo/" & nazwa & "/"
        For Each d In {"eksport", "wyslane", "log", "zdjecia", "ftp"}
            Directory.CreateDirectory(k & d)
        Next
        Rejestr_Zapisz("Katalog na dysku", k & "eksport", False)
        Rejestr_Zapisz("Katalog wysłanych na dysku", k & "wyslane", False)
        Rejestr_Zapisz("Katalog LOG na dysku", k & "log", False)
        Rejestr_Zapisz("Katalog na dysku dla zdjęć", k & "zdjecia", False)
        Rejestr_Zapisz("Adres FTP", "ftp://127.0.0.1:2121/" & nazwa & "/ftp/", False)
        Rejestr_Zapisz("Użytkownik FTP", "ceneo", False)
        Rejestr_Zapisz("Hasło FTP", "haslo", False)
        Return k
    End Function

    ''' <summary>
    ''' Form1 opened as the program opens it, one click on "Eksportuj teraz". Each test disposes
    ''' NotifyIcon1 itself: Mono's NotifyIcon(IContainer) does not join the form's components.
    ''' </summary>
    Sub Eksportuj()
        Using f As New Form1, ikona = f.NotifyIcon1
            f.Show()
            f.Button_Eksportuj.PerformClick()
        End Using
    End Sub

    ''' <summary>
    ''' Runs akcja on the options dialog once it shows: the test itself waits in ShowDialog.
    ''' </summary>
    Sub WOknieOpcji(akcja As Action(Of Form_Opcje))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim o = Application.OpenForms.OfType(Of Form_Opcje).FirstOrDefault(Function(x) x.Visible)
                               If o Is Nothing Then Exit Sub
                               t.Dispose()
                               akcja(o)
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Raises an event of a component the way the component raises it (Timer.OnTick, ...).
    ''' </summary>
    Sub Wywolaj(obiekt As Object, metoda As String, e As EventArgs)
        obiekt.GetType().GetMethod(metoda, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(obiekt, {e})
    End Sub

    Function Tekst(ParamArray czesci As String()) As String
        Return File.ReadAllText(Path.Combine(czesci))
    End Function

End Module
