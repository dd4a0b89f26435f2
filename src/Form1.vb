' Exports products from an SQL Server database into an XML offers file and uploads it by FTP,
' either on demand or on a timer. The constructor declares the settings with their defaults, and
' later code reads them back with Rejestr_Odczytaj under the very same caption strings, so a
' caption and its readers must change together. Eksport drives one run. Przygotuj_Plik_CENEO
' writes product images to disk and has the database assemble the whole XML text; Eksport saves
' that text, uploads every .xml file in the export folder and moves each uploaded file to the sent
' folder. Timer1_Tick counts __czas down and starts Eksport at zero, while _load keeps the event
' handlers from saving settings until Form1_Load has finished.
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Tabele.Module_SQL
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4
Imports System.IO
Imports System.IO.File
Imports JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class
Imports System.Net

Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Ticks left before the next automatic export. Timer1_Tick exports when it finds 0 and lowers
    ''' it after every tick. It is reset to the NumericUpDown1 value on load, on a value change, and
    ''' after each run while automatic export is on.
    ''' </summary>
    Public __czas As Int64
    ''' <summary>
    ''' Stays True until the end of Form1_Load, so that filling the controls from stored values
    ''' neither writes them back nor lets timer ticks count down.
    ''' </summary>
    Public _load As Boolean = True

    Sub New()
        InitializeComponent()

        ' Eksport passes this address through JK_LastChar with "/" and then appends bare file
        ' names, so it is meant to name the remote folder.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres FTP", "ftp://ftp.example", "FTP")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP", "xxx", "FTP")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Hasło FTP", "xxx", "FTP")
        ' Only the answer "Tak", trimmed and compared without case, switches the upload to active
        ' mode. Any other value, blank included, keeps passive mode.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP active <Tak/Nie>", "Nie", "FTP", Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista, {"Tak", "Nie"})
        ' Read again for every file in Eksport and converted with CInt, so a non-numeric value
        ' fails each upload inside its own Try rather than the whole run.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP Timeout (ms)", "120000", "FTP")

        ' The value "1" gives the fixed name Eksport_.xml, which is replaced on every run. Any
        ' other value adds a yyyy-MM-dd_HH.mm.ss stamp, so runs keep separate files.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "1", "Podstawowe", Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista, {"1", "2"})
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog na dysku", "c:\JK_Eksport_Ceneo", "Podstawowe")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog wysłanych na dysku", "c:\JK_Eksport_Ceneo\Wyslane", "Podstawowe")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog LOG na dysku", "c:\JK_Eksport_Ceneo\LOG", "Podstawowe")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres URL zdjęć towarów", "Http://witryna.pl/image/", "Podstawowe")
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog na dysku dla zdjęć", "c:\JK_Eksport_Ceneo\Zdjecia", "Podstawowe")

        ' Attribute definition id whose binary values are taken as product images, both when they
        ' are written to disk and when the feed lists their URLs.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("ID atrybutu zdjęć", "49", "Podstawowe")

        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Kod magazynu do wysyłki", "Magazyn", "Podstawowe")
        ' Matched against TwC_TwCNumer. A listed product with no price under this number gets a
        ' NULL price, which turns the whole feed text NULL.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Numer ceny", "5", "Podstawowe")
        ' Unlike the other settings, this one is added without a group argument.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("ID eSklepu do eksportu", "2")
        ' Only "Mały", in any case, produces the small feed of bare offer lines; every other value
        ' produces the full one.
        Call JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Rodzaj pliku < Mały / Duży >", "Duży", "Podstawowe", Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista, {"Mały", "Duży"})

        TSMI_AutoStart.Visible = True

        Module_JK_Tabele._Wspolpraca_Z_Optima = True
        Module_JK_Tabele._Sprawdzac_Wersje = False
        ' When the form's Tag reads False after the connection setup, End stops the whole process
        ' here, before the form is ever shown.
        Call Ustal_Connection(Me, True, "KB;KP", True)
        If Me.Tag = False Then End

        ' The offer query in Przygotuj_Plik_CENEO calls dbo.JK_DostepneMagTwr, the function this
        ' call is named for, so the call is made at start-up before any export can run.
        Call Dodaj_Funkcje_SQL_JK_DostepneMagTwr("")

    End Sub

    Private Sub NumericUpDown1_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown1.ValueChanged

        ' While Form1_Load assigns the stored interval, this exits, so the value is not saved
        ' back.
        If _load Then Exit Sub

        __czas = Convert.ToInt64(NumericUpDown1.Value)
        ' A change restarts the countdown from the full new value and stores it under "Interwal"
        ' for the next start.
        Rejestr_Zapisz("Interwal", NumericUpDown1.Value, False)
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        Label_kolejne.Visible = True

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        ' On a first start there is no stored interval, so 60 is saved here before the next line
        ' reads it back.
        If Not Rejestr_Czy_jest("Interwal", False) Then Rejestr_Zapisz("Interwal", 60, False)

        NumericUpDown1.Value = Rejestr_Odczytaj("Interwal", False)

        __czas = Convert.ToInt64(NumericUpDown1.Value)

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."

        ' Setting Checked fires CheckBox_Automat_CheckedChanged. That handler enables Timer1 and
        ' GroupBox1 even now, but it skips saving because _load is still True.
        CheckBox_Automat.Checked = IIf(Rejestr_Odczytaj("Automat", False) = 1, True, False)

        ' From here on, the handlers save changes and timer ticks count down.
        _load = False
    End Sub

    Private Sub Button_Eksportuj_Click(sender As Object, e As EventArgs) Handles Button_Eksportuj.Click

        Eksport()

    End Sub

    ''' <summary>
    ''' Runs one export. The XML is rebuilt and saved only when the database returns text, but the
    ''' upload loop runs regardless, so .xml files left from failed uploads are sent again on every
    ''' run until they succeed. The log file is named by the start time to the second and opened for
    ''' appending, so two runs within the same second share one log file.
    ''' </summary>
    Public Sub Eksport()

        'LOG
        Dim __writeFileLOG As TextWriter = New StreamWriter(JK_LastChar(Rejestr_Odczytaj("Katalog LOG na dysku", False).ToString.Trim, "\") & "LOG_" & Format(Now, "yyyyMMdd_HHmmss") & ".txt", True)

        ' The Finally part below closes the log and re-arms the timer even when a step throws
        ' (a missing folder, a non-numeric setting); the exception still reaches the caller.
        Try
            Refresh()
            TS_ProgressBar.Visible = True
            TSL_Status.Text = "Eksportuję ..."
            TSL_Status.Visible = True

            ' The timer is stopped for the whole run so that Application.DoEvents below cannot let
            ' a tick start a second export. It is re-armed at the end, also after an error, only
            ' when automatic export is checked.
            Timer1.Enabled = False

            Label_kolejne.Visible = False

            ' In the demo build, the library's demo check runs and the log notes the limit. The
            ' query itself caps the offers with top(10).
            If _Czy_Wersja_Demo Then
                Call JK_Czy_Demo()
                TS_ProgressBar.Visible = False
                TSL_Status.Visible = False
                __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Wersja DEMO eksportuje 10 towarów!")
                __writeFileLOG.Flush()
            End If

            ' Lets the form repaint the status text before the long database work. Timer1 is
            ' already off, so no tick can re-enter.
            Application.DoEvents()

            Dim _Katalog_Dysk = JK_LastChar(Rejestr_Odczytaj("Katalog na dysku", False).ToString.Trim, "\")
            Dim _Adres_FTP = JK_LastChar(Rejestr_Odczytaj("Adres FTP", False).ToString.Trim, "/")
            Dim _Uzytkownik_FTP = Rejestr_Odczytaj("Użytkownik FTP", False).ToString.Trim
            Dim _Haslo_FTP = Rejestr_Odczytaj("Hasło FTP", False).ToString.Trim
            Dim FTP_UsePassive = IIf(Rejestr_Odczytaj("FTP active <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", False, True)
            Dim _Katalog_Dysk_Wysłane = JK_LastChar(Rejestr_Odczytaj("Katalog wysłanych na dysku", False).ToString.Trim, "\")

            __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Generowanie pliku XML...")
            __writeFileLOG.Flush()
            ' The setting is converted implicitly to Integer and later concatenated into the SQL
            ' text as a number.
            Dim _ID_eSklepu As Integer = Rejestr_Odczytaj("ID eSklepu do eksportu", False).ToString.Trim

            Dim _Maly_Plik As Boolean = IIf(Rejestr_Odczytaj("Rodzaj pliku < Mały / Duży >", False).ToString.Trim.ToUpper = "Mały".ToUpper, True, False)
            Dim Twr_XML As String = Przygotuj_Plik_CENEO(_Maly_Plik, Rejestr_Odczytaj("Kod magazynu do wysyłki", False).ToString.Trim, CInt(Rejestr_Odczytaj("Numer ceny", False).ToString.Trim), _ID_eSklepu)

            ' An empty result, meaning no rows or a NULL feed, writes no file, yet the FTP stage
            ' below still runs.
            If Not Twr_XML.Trim = "" Then
                Dim UTF As New System.Text.UTF8Encoding()
                ' Because append is False, the file is overwritten. Under the fixed name, only the
                ' latest feed is kept locally until it is uploaded.
                Dim writeToFile As New StreamWriter(_Katalog_Dysk & "Eksport_" & IIf(Rejestr_Odczytaj("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", False).ToString.Trim = "1", "", Format(Now, "yyyy-MM-dd_HH.mm.ss")) & ".xml", False, UTF)
                Twr_XML = JK_Konwertuj_Tekst_WIN_UTF8(Twr_XML)
                writeToFile.Write(Twr_XML)
                writeToFile.Flush()
                writeToFile.Close()
            End If

            __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Wysyłka na FTP...")
            __writeFileLOG.Flush()

            ' Picks up every .xml file in the folder, not only the one just written, including
            ' older timestamped files whose upload failed before.
            Dim Pliki As String() = IO.Directory.GetFiles(_Katalog_Dysk, "*.xml")

            If Pliki.Length > 0 Then
                For Each __plik In Pliki
                    ' Keeps only the bare file name. It is appended both to the FTP address, so
                    ' the remote file has the same name, and to the local folders.
                    __plik = Mid(__plik, InStrRev(__plik, "\") + 1)

                    Dim wiadomosc As String = "Eksport przebiegł pomyślnie."

                    ' Each file has its own Try, so a failed upload is logged and shown and the
                    ' loop carries on with the next file.
                    Try

                        Dim reqFTP As FtpWebRequest
                        reqFTP = DirectCast(FtpWebRequest.Create(_Adres_FTP & __plik), FtpWebRequest)

                        reqFTP.Credentials = New NetworkCredential(_Uzytkownik_FTP, _Haslo_FTP)

                        reqFTP.Method = WebRequestMethods.Ftp.UploadFile

                        reqFTP.Timeout = CInt(Rejestr_Odczytaj("FTP Timeout (ms)", False).ToString.Trim)

                        ' With no proxy, the request goes straight to the FTP server instead of
                        ' through a configured proxy.
                        reqFTP.Proxy = Nothing

                        reqFTP.UsePassive = FTP_UsePassive

                        ' The whole file is read into memory and written to the request stream in
                        ' a single call.
                        Dim b() As Byte = File.ReadAllBytes(_Katalog_Dysk & __plik)

                        ' The move below runs only when this block ends without an exception. A
                        ' file whose upload failed therefore stays in the export folder and is
                        ' tried again on the next run.
                        Using S As Stream = reqFTP.GetRequestStream()

                            S.Write(b, 0, b.Length)

                            S.Flush()
                        End Using

                        'Move_File
                        FileIO.FileSystem.MoveFile(_Katalog_Dysk & __plik, _Katalog_Dysk_Wysłane & __plik, overwrite:=True)

                        ' The message names the file, so a run with several files gives one
                        ' balloon and one log line per file.
                        wiadomosc = wiadomosc & " [" & __plik & "]"

                        NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & wiadomosc, ToolTipIcon.Info)

                        __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych." & wiadomosc)
                        __writeFileLOG.Flush()

                    Catch ex As Exception
                        ' Replaces the success text. A failure of the move after a finished upload
                        ' also lands here and leaves the file to be uploaded again on the next
                        ' run.
                        wiadomosc = "Eksport z błędami! [" & __plik & "] " & vbCrLf & ex.Message
                        ' The error balloon is given a far longer display time than the 1500 ms of
                        ' the success balloon.
                        NotifyIcon1.ShowBalloonTip(150000, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & wiadomosc, ToolTipIcon.Info)

                        __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych." & wiadomosc)
                        __writeFileLOG.Flush()
                    End Try

                    ' Keeps the window responsive between files during a long run.
                    Application.DoEvents()
                Next

            Else
                ' Reached only when the export folder holds no .xml file at all, which happens
                ' when the feed was empty and no older file was left.
                NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & "Brak danych do eksportu.", ToolTipIcon.Info)

                __writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych." & "Brak danych do eksportu.")
                __writeFileLOG.Flush()
            End If
        Finally
            __writeFileLOG.Flush()
            __writeFileLOG.Close()

            Timer1.Enabled = CheckBox_Automat.Checked
            If CheckBox_Automat.Checked Then
                ' Restarts the countdown from the full interval, so a manual export also resets
                ' the time to the next automatic one.
                __czas = Convert.ToInt64(NumericUpDown1.Value)
                Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
                Label_kolejne.Visible = True
            End If

            TS_ProgressBar.Visible = False
            TSL_Status.Visible = True
            TSL_Status.Text = "Oczekiwanie na eksport..."
        End Try

    End Sub

    ''' <summary>
    ''' Each tick shows the current __czas and then lowers it by one. Eksport sets it back to the
    ''' full interval during the tick that finds 0.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Ticks that arrive before Form1_Load ends are ignored.
        If _load Then Exit Sub

        ' With an interval of 3, the ticks show 3, 2 and 1 and leave 0, so the fourth tick
        ' exports. That tick resets the value to 3, shows 3 and leaves 2, making one cycle 4
        ' ticks.
        If __czas = 0 Then
            Eksport()
        End If

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."

        __czas = __czas - 1
        Label_kolejne.Refresh()
    End Sub

    Private Sub CheckBox_Automat_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Automat.CheckedChanged

        ' These run before the _load check, so the stored state applied in Form1_Load also
        ' switches the timer and GroupBox1 on or off.
        GroupBox1.Enabled = CheckBox_Automat.Checked
        Timer1.Enabled = CheckBox_Automat.Checked

        If _load Then Exit Sub

        ' Stored as 1 or 0, which Form1_Load compares with 1 on the next start.
        Rejestr_Zapisz("Automat", IIf(CheckBox_Automat.Checked = True, 1, 0), False)

    End Sub

    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged

        ' While minimized, the window leaves the taskbar, so a double click on the tray icon,
        ' handled below, brings it back.
        If Me.WindowState = FormWindowState.Minimized Then

            Me.ShowInTaskbar = False

        Else

            Me.ShowInTaskbar = True

        End If

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        Me.WindowState = FormWindowState.Normal
        ' Under Mono the window that ShowInTaskbar recreated reports Normal while it is still
        ' minimized, so setting the state alone does not bring it back; Activate does.
        Me.Activate()

    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Przygotowywuje plik pod serwis Ceneo
    ''' </summary>
    ''' <param name="_Symbol_Magazynu">Kod magazynu dostepnego w sklepie</param>
    ''' <param name="_CenaLP1">Numer ceny sprzedaży </param>
    ''' <param name="_TwrJ_eSklepID">ID eSklepu</param>
    Private Function Przygotuj_Plik_CENEO(_czy_Maly_Plik As Boolean, _Symbol_Magazynu As String, _CenaLP1 As Integer, _TwrJ_eSklepID As Integer) As String

        LOG_Zapisz_do_LOGu("Start zapytania SQL...", "", "Katalog LOG na dysku")
        writeFileLOG.Flush()

        ' Both values are concatenated with generated file names: the URL inside the SQL text, and
        ' the folder for the image files.
        Dim __adres_URL_Zdjęć As String = JK_LastChar(Rejestr_Odczytaj("Adres URL zdjęć towarów", False).ToString.Trim, "/")
        Dim __Katalog_Zdjęć As String = JK_LastChar(Rejestr_Odczytaj("Katalog na dysku dla zdjęć", False).ToString.Trim, "\")

        ' Converted implicitly to Integer and placed into both image queries as a number.
        Dim ID_Atrybutu_Zdjęcia As Integer = Rejestr_Odczytaj("ID atrybutu zdjęć", False).ToString.Trim

        Dim zapytanie As String

        zapytanie = ""
        ' Each image is saved as "<product id>#<number>.jpg", numbered within its product in
        ' TwA_TwAId order, the same names the feed uses for its image URLs.
        zapytanie = zapytanie & " SELECT CDN.DaneBinarne.DAB_Wartosc, cast(Twr_TwrID as nvarchar(max)) + '#' + cast(ROW_NUMBER() OVER( PARTITION BY Twr_TwrID ORDER BY TwA_TwAId ) as nvarchar(max)) + '.jpg' AS Towar " & vbNewLine
        ' Joins each attribute of the image definition to its binary value and its product.
        zapytanie = zapytanie & " FROM   CDN.DefAtrybuty INNER JOIN CDN.TwrAtrybuty ON CDN.DefAtrybuty.DeA_DeAId = CDN.TwrAtrybuty.TwA_DeAId INNER JOIN CDN.DaneBinarne ON CDN.TwrAtrybuty.TwA_DABID = CDN.DaneBinarne.DAB_DABID INNER JOIN CDN.Towary ON CDN.TwrAtrybuty.TwA_TwrId = CDN.Towary.Twr_TwrId " & vbNewLine
        zapytanie = zapytanie & " WHERE   twa_deaid = " & ID_Atrybutu_Zdjęcia & " and twa_twrid in ( " & vbNewLine

        ' Restricts images to active products that are shared with the given e-shop id, have a
        ' non-blank HTML name and have rows in the given warehouse where TrS_TrSIdDost equals
        ' TrS_TrSID.
        zapytanie = zapytanie & " SELECT Twr_TwrID  " & vbNewLine
        zapytanie = zapytanie & " FROM  CDN.Towary INNER JOIN CDN.TraSElem ON CDN.Towary.Twr_TwrId = CDN.TraSElem.TrS_TwrId INNER JOIN CDN.Magazyny ON CDN.TraSElem.TrS_MagId = CDN.Magazyny.Mag_MagId INNER JOIN  " & vbNewLine
        zapytanie = zapytanie & "                       CDN.TwrESklep ON CDN.Towary.Twr_TwrId = CDN.TwrESklep.Twes_TwrID INNER JOIN CDN.TwrJezykObcy ON CDN.Towary.Twr_TwrId = CDN.TwrJezykObcy.TwrJ_TwrID  " & vbNewLine
        zapytanie = zapytanie & " WHERE (CDN.TraSElem.TrS_TrSIdDost = CDN.TraSElem.TrS_TrSID) and Twr_NieAktywny = 0  " & vbNewLine
        zapytanie = zapytanie & " and  rtrim(ltrim(TwrJ_NazwaHTML)) <> ''   and Twes_Udostepnij =1  and TwrJ_eSklepID = " & _TwrJ_eSklepID & "  " & vbNewLine
        ' The warehouse code goes into the SQL as a literal with each quote doubled, and both
        ' sides are trimmed before they are compared.
        zapytanie = zapytanie & " and (rtrim(ltrim(Mag_Symbol)) = rtrim(ltrim('" & Strings.Replace(_Symbol_Magazynu, "'", "''") & "' )))  " & vbNewLine
        zapytanie = zapytanie & " GROUP BY   Twr_TwrId, Twr_Kod )"

        Dim dt As DataTable = Tabela_WykonajPolecenie_ExecuteReader(zapytanie, False, 0)

        ' Each image is written to the image folder with FileMode.Create, so a file of the same
        ' name from an earlier run is replaced.
        For Each Row As DataRow In dt.Rows
            Dim fs As New FileStream(__Katalog_Zdjęć & Row.Item("Towar"), FileMode.Create)
            Dim data As Byte() = DirectCast(Row.Item("DAB_Wartosc"), Byte())
            fs.Write(data, 0, data.Length)
            fs.Close()
            fs = Nothing
        Next

        oo()

        zapytanie = ""

        ' This second batch builds the entire XML document inside SQL Server, in the variable
        ' @Wiersze, and returns it as one value.
        zapytanie = zapytanie & " declare  @Symbol_Magazynu nvarchar(max), @Cena1LP as int " & vbNewLine
        zapytanie = zapytanie & " set @Symbol_Magazynu = '" & Strings.Replace(_Symbol_Magazynu, "'", "''") & "' " & vbNewLine
        zapytanie = zapytanie & " set @Cena1LP = " & _CenaLP1 & " " & vbNewLine

        ' Lines are separated by CR LF, that is char(13) + char(10).
        zapytanie = zapytanie & " declare @Wiersze nvarchar(max) = '<?xml version=""1.0"" encoding=""utf-8""?>' + char(13) + char(10) " & vbNewLine & vbNewLine

        zapytanie = zapytanie & " select @Wiersze = @Wiersze + '<offers xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" version=""1"">' + char(13) + char(10) " & vbNewLine
        zapytanie = zapytanie & " DECLARE @Grupa as nvarchar(max) , @TwrJ_NazwaHTML as NVARCHAR(255), @TwrJ_OpisHTML as nvarchar(max) , @Twr_URL as NVARCHAR(254), @Twr_Nazwa as NVARCHAR(255), @Cena1 as decimal(17,4), @Twr_EAN as VARCHAR(40), @Twr_NumerKat as VARCHAR(40), @Twr_TwrId as int, @Twr_Kod as nvarchar(20), @Ilosc as decimal(18,4), @Cena as decimal(18,2), @Twr_Opis as nvarchar(max) , @Twr_JM as nvarchar(20) , @Twr_Producent as nvarchar(250) , @Twr_WagaKG as decimal(18,2)" & vbNewLine

        zapytanie = zapytanie & " DECLARE GenerujWiersz CURSOR FOR  " & vbNewLine
        ' Demo builds list at most 10 offers. In the group path from CDN.TwrGrupa, backslashes
        ' become slashes first, so a " \ " separator is then removed together with its spaces, and
        ' "/ " shrinks to "/".
        zapytanie = zapytanie & " SELECT  " & IIf(_Czy_Wersja_Demo, " top(10) ", "") & " replace( replace(replace((select [CDN].[TwrGrupa] ( Twes_TwGGIDNumer, 0 )),'\','/'),' / ',''),'/ ','/') as Grupa, " & vbNewLine
        zapytanie = zapytanie & " TwrJ_NazwaHTML, TwrJ_OpisHTML, Twr_TwrID, Twr_URL, Twr_NumerKat, Twr_Nazwa, Twr_EAN, Twr_Kod,  " & vbNewLine
        ' Stock per product and warehouse comes from dbo.JK_DostepneMagTwr at the current time;
        ' when no row is found, the stock is 0.
        zapytanie = zapytanie & " ISNULL((SELECT Ilosc FROM dbo.JK_DostepneMagTwr(GETDATE(), CDN.Magazyny.Mag_MagId, CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1), 0) AS Ilosc,  " & vbNewLine
        zapytanie = zapytanie & " SUM(CDN.TraSElem.TrS_Wartosc) / SUM(CDN.TraSElem.TrS_Ilosc) AS Cena, " & vbNewLine
        ' The price under the configured price number. When the product has no such price row, it
        ' is NULL.
        zapytanie = zapytanie & " (SELECT TwC_Wartosc FROM CDN.TwrCeny AS TwrCeny_1 WHERE (TwC_TwCNumer = @Cena1LP ) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) AS Cena1,  " & vbNewLine
        ' The producer name and the weight fall back to '' and 0, so they cannot empty the feed;
        ' the other appended fields have no such fallback.
        zapytanie = zapytanie & " Twr_Opis, Twr_JM , isnull((select Prd_Nazwa from CDN.Producenci where Prd_PrdId = Twr_PrdID),''), isnull(Twr_WagaKG ,0) as Twr_WagaKG " & vbNewLine
        zapytanie = zapytanie & " FROM         CDN.Towary INNER JOIN " & vbNewLine
        zapytanie = zapytanie & "                       CDN.TraSElem ON CDN.Towary.Twr_TwrId = CDN.TraSElem.TrS_TwrId INNER JOIN " & vbNewLine
        zapytanie = zapytanie & "                       CDN.Magazyny ON CDN.TraSElem.TrS_MagId = CDN.Magazyny.Mag_MagId INNER JOIN " & vbNewLine
        zapytanie = zapytanie & "                       CDN.TwrESklep ON CDN.Towary.Twr_TwrId = CDN.TwrESklep.Twes_TwrID INNER JOIN " & vbNewLine
        zapytanie = zapytanie & "                       CDN.TwrJezykObcy ON CDN.Towary.Twr_TwrId = CDN.TwrJezykObcy.TwrJ_TwrID " & vbNewLine
        zapytanie = zapytanie & " WHERE (CDN.TraSElem.TrS_TrSIdDost = CDN.TraSElem.TrS_TrSID) and Twr_NieAktywny = 0 " & vbNewLine
        zapytanie = zapytanie & " and Twes_Udostepnij =1  and TwrJ_eSklepID = " & _TwrJ_eSklepID & vbNewLine

        ' The warehouse is part of the grouping, and HAVING keeps only the configured warehouse
        ' after grouping.
        zapytanie = zapytanie & " GROUP BY Twes_TwGGIDNumer, TwrJ_NazwaHTML, TwrJ_OpisHTML, Twr_URL, Twr_NumerKat, Twr_Nazwa, Twr_TwrId, Twr_Kod, Mag_Symbol, Mag_MagId, Twr_EAN, Twr_Opis , Twr_WagaKG , Twr_JM , Twr_PrdID " & vbNewLine
        zapytanie = zapytanie & " HAVING      (rtrim(ltrim(Mag_Symbol)) = rtrim(ltrim(@Symbol_Magazynu))) " & vbNewLine

        zapytanie = zapytanie & " OPEN GenerujWiersz " & vbNewLine
        zapytanie = zapytanie & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        zapytanie = zapytanie & " 	INTO  @Grupa, @TwrJ_NazwaHTML, @TwrJ_OpisHTML, @Twr_TwrID, @Twr_URL, @Twr_NumerKat, @Twr_Nazwa, @Twr_EAN, @Twr_Kod, @Ilosc, @Cena, @Cena1, @Twr_Opis , @Twr_JM , @Twr_Producent, @Twr_WagaKG " & vbNewLine
        zapytanie = zapytanie & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
        zapytanie = zapytanie & " 			BEGIN " & vbNewLine

        zapytanie = zapytanie & " 	select @Wiersze = @Wiersze  " & vbNewLine
        ' Opens one <o> element. avail is always 3, and commas in the cast numbers become dots.
        ' Under SQL Server's default null concatenation, any NULL appended here or below, such as
        ' a missing URL or price, turns all of @Wiersze NULL.
        zapytanie = zapytanie & " +'  <o KodTowaru=""' + @Twr_Kod + '"" id=""' + CAST(@Twr_TwrId as nvarchar(max)) + '"" url=""' + @Twr_URL + '"" price=""' + REPLACE(cast(@Cena1 as nvarchar(max)),',', '.') + '"" avail=""3"" stock=""' + REPLACE(cast(@Ilosc as nvarchar(max)),',', '.') + '"" weight=""' + REPLACE(cast(isnull(@Twr_WagaKG,0) as nvarchar(max)),',', '.') + '"">'  + char(13) + char(10) " & vbNewLine

        ' The small feed skips straight from the opening line to the closing </o>. The large feed
        ' adds category, name, images, description and attributes.
        If Not _czy_Maly_Plik Then

            zapytanie = zapytanie & " +'      <cat> <![CDATA[' + @Grupa + ']]> </cat>'  + char(13) + char(10) " & vbNewLine
            ' A blank or NULL HTML name falls back to the plain product name.
            zapytanie = zapytanie & " +'      <name> <![CDATA[' + case when ltrim(rtrim(isnull(@TwrJ_NazwaHTML,''))) = '' then @Twr_Nazwa else @TwrJ_NazwaHTML end + ']]> </name>'  + char(13) + char(10) " & vbNewLine

            zapytanie = zapytanie & " +'      <imgs>'  + char(13) + char(10) " & vbNewLine

            ' @Foto1 marks whether the main image of the current product has been written yet.
            zapytanie = zapytanie & " DECLARE @Towar as nvarchar(max) " & vbNewLine
            zapytanie = zapytanie & " DECLARE @Foto1 as int = 0 " & vbNewLine
            ' The image cursor is declared inside the outer loop and deallocated at the end of
            ' each pass, because a cursor of the same name cannot be declared again while it still
            ' exists.
            zapytanie = zapytanie & " DECLARE GenerujWierszFoto CURSOR FOR  " & vbNewLine

            ' Numbering by TwA_TwAId within this one product gives the same names as the
            ' partitioned numbering of the first query, so each URL points at a file written to
            ' disk earlier.
            zapytanie = zapytanie & " SELECT cast(Twr_TwrId as nvarchar(max)) + '#' + cast(ROW_NUMBER() OVER( ORDER BY TwA_TwAId ) as nvarchar(max)) + '.jpg' AS Towar " & vbNewLine
            zapytanie = zapytanie & " FROM   CDN.DefAtrybuty INNER JOIN CDN.TwrAtrybuty ON CDN.DefAtrybuty.DeA_DeAId = CDN.TwrAtrybuty.TwA_DeAId INNER JOIN CDN.DaneBinarne ON CDN.TwrAtrybuty.TwA_DABID = CDN.DaneBinarne.DAB_DABID INNER JOIN CDN.Towary ON CDN.TwrAtrybuty.TwA_TwrId = CDN.Towary.Twr_TwrId " & vbNewLine
            zapytanie = zapytanie & " WHERE   twa_deaid = " & ID_Atrybutu_Zdjęcia & " and twa_twrid = @Twr_TwrId  " & vbNewLine

            zapytanie = zapytanie & " OPEN GenerujWierszFoto " & vbNewLine
            zapytanie = zapytanie & " FETCH NEXT FROM GenerujWierszFoto " & vbNewLine
            zapytanie = zapytanie & " 	INTO  @Towar " & vbNewLine
            zapytanie = zapytanie & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
            zapytanie = zapytanie & " 			BEGIN " & vbNewLine

            ' The first image is emitted as <main> and then, by the unconditional part below, also
            ' as <i>. For two images the output is main 1, i 1, i 2.
            zapytanie = zapytanie & " if @Foto1 = 0   " & vbNewLine
            zapytanie = zapytanie & "   begin " & vbNewLine
            zapytanie = zapytanie & " 	select @Wiersze = @Wiersze  " & vbNewLine
            ' The base URL is placed into a T-SQL literal, so its quotes are doubled.
            zapytanie = zapytanie & " +'          <main url=""" & Strings.Replace(__adres_URL_Zdjęć, "'", "''") & "' + @Towar + '""/>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & "   set @Foto1 = 1 " & vbNewLine
            zapytanie = zapytanie & "   end " & vbNewLine

            zapytanie = zapytanie & " 	select @Wiersze = @Wiersze  " & vbNewLine
            zapytanie = zapytanie & " +'          <i url=""" & Strings.Replace(__adres_URL_Zdjęć, "'", "''") & "' + @Towar + '""/> '  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " FETCH NEXT FROM GenerujWierszFoto " & vbNewLine
            zapytanie = zapytanie & " 	INTO  @Towar " & vbNewLine
            zapytanie = zapytanie & " 		END  " & vbNewLine
            zapytanie = zapytanie & " CLOSE GenerujWierszFoto; DEALLOCATE GenerujWierszFoto; " & vbNewLine

            zapytanie = zapytanie & " 	select @Wiersze = @Wiersze  " & vbNewLine
            zapytanie = zapytanie & " +'      </imgs>'  + char(13) + char(10) " & vbNewLine

            zapytanie = zapytanie & " +'      <desc>'  + char(13) + char(10) " & vbNewLine
            ' The HTML description is wrapped in CDATA, so its markup is not parsed as feed
            ' elements.
            zapytanie = zapytanie & " +'          <![CDATA[' + @TwrJ_OpisHTML + ']]> '  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'      </desc>'  + char(13) + char(10) " & vbNewLine

            zapytanie = zapytanie & " +'      <attrs>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'          <a name=""EAN""> <![CDATA[' + @Twr_EAN + ']]> </a>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'          <a name=""Kod producenta""> <![CDATA[' + @Twr_NumerKat + ']]> </a>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'          <a name=""Producent""> <![CDATA[' + @Twr_Producent + ']]> </a>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'          <a name=""Jednostka""> <![CDATA[' + @Twr_JM + ']]> </a>'  + char(13) + char(10) " & vbNewLine
            zapytanie = zapytanie & " +'      </attrs>'  + char(13) + char(10) " & vbNewLine

        End If

        ' Every offer is closed here, in both the small and the large feed.
        zapytanie = zapytanie & " select @Wiersze = @Wiersze +'  </o>'  + char(13) + char(10) " & vbNewLine

        zapytanie = zapytanie & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        zapytanie = zapytanie & " 	INTO  @Grupa, @TwrJ_NazwaHTML, @TwrJ_OpisHTML, @Twr_TwrID, @Twr_URL, @Twr_NumerKat, @Twr_Nazwa, @Twr_EAN, @Twr_Kod, @Ilosc, @Cena, @Cena1, @Twr_Opis , @Twr_JM , @Twr_Producent, @Twr_WagaKG " & vbNewLine
        zapytanie = zapytanie & " 		END  " & vbNewLine
        zapytanie = zapytanie & " CLOSE GenerujWiersz; DEALLOCATE GenerujWiersz; " & vbNewLine
        ' The final select returns the document as a single-row, single-column result.
        zapytanie = zapytanie & " select @Wiersze = @Wiersze + '</offers>' " & vbNewLine
        zapytanie = zapytanie & " select @Wiersze " & vbNewLine

        Dim dt_Oferty As DataTable = Tabela_WykonajPolecenie_ExecuteReader(zapytanie, False, 0)

        LOG_Zapisz_do_LOGu("Koniec zapytania SQL.", "", "Katalog LOG na dysku")
        writeFileLOG.Flush()

        ' No row and a NULL value both end in an empty string, which Eksport treats as nothing to
        ' save.
        If dt_Oferty.Rows.Count > 0 Then
            If IsDBNull(dt_Oferty.Rows(0).Item(0)) Then
                LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL zwrócił NULL!", "", "Katalog LOG na dysku")
                writeFileLOG.Flush()
                Return ""
            Else
                LOG_Zapisz_do_LOGu("Wynik zapytania SQL dane pobrane.", "", "Katalog LOG na dysku")
                writeFileLOG.Flush()
                Return dt_Oferty.Rows(0).Item(0)
            End If
        Else
            LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL brak danych do wysyłki (Rows.Count = 0) !", "", "Katalog LOG na dysku")
            writeFileLOG.Flush()
            Return ""
        End If

    End Function

End Class
