Imports Microsoft.Win32

Public Class WindowTests

    <Fact>
    Public Sub EksportAutomatyczny_OdliczaIEksportuje()
        Dim k = Przygotuj()
        Using f As New Form1, ikona = f.NotifyIcon1
            f.Show()
            f.CheckBox_Automat.Checked = True
            f.NumericUpDown1.Value = 2
            ' Changing the check box and the interval writes Automat and Interwal to the registry
            ' at once, as "1" and "2".
            Assert.Equal({"1", "2"}, {Rejestr_Odczytaj("Automat", False), Rejestr_Odczytaj("Interwal", False)})
            Assert.True(f.Timer1.Enabled)
            ' Wywolaj calls the protected OnTick, so each call is one tick without waiting. With
            ' interval 2, the first two ticks only count down; the third exports and restarts the
            ' countdown at 2.
            Wywolaj(f.Timer1, "OnTick", EventArgs.Empty)
            Wywolaj(f.Timer1, "OnTick", EventArgs.Empty)
            Assert.Equal("Kojejny eksport za 1 min.", f.Label_kolejne.Text)
            Assert.Empty(Directory.GetFiles(k & "ftp"))
            Wywolaj(f.Timer1, "OnTick", EventArgs.Empty)
            Assert.Equal("Kojejny eksport za 2 min.", f.Label_kolejne.Text)
            Assert.True(File.Exists(k & "ftp/Eksport_.xml"))
            Assert.True(f.Timer1.Enabled)
            ' A failed export still closes its log and leaves the countdown running.
            Directory.Delete(k & "eksport")
            Wywolaj(f.Timer1, "OnTick", EventArgs.Empty)
            ' The first tick after the delete only counts down. The second one exports, and its
            ' DirectoryNotFoundException arrives wrapped by reflection.
            Dim blad = Assert.Throws(Of Reflection.TargetInvocationException)(Sub() Wywolaj(f.Timer1, "OnTick", EventArgs.Empty))
            Assert.IsType(Of DirectoryNotFoundException)(blad.InnerException)
            Assert.True(f.Timer1.Enabled)
            For Each plik In Directory.GetFiles(k & "log", "LOG_*")
                ' Opening a log with FileShare.None fails while any writer still holds it. Success
                ' here shows that the failed export closed its log.
                File.Open(plik, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
            Next
        End Using
        ' A new window reads the check box state and the interval back from the registry.
        Using f As New Form1, ikona = f.NotifyIcon1
            f.Show()
            Assert.True(f.CheckBox_Automat.Checked)
            Assert.Equal(2D, f.NumericUpDown1.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ZminimalizowaneWZasobniku_DwuklikPrzywraca()
        Przygotuj()
        Using f As New Form1, ikona = f.NotifyIcon1
            f.WindowState = FormWindowState.Minimized
            ' A left double-click on the tray icon restores a minimized window to Normal.
            Wywolaj(f.NotifyIcon1, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
            Assert.Equal(FormWindowState.Normal, f.WindowState)
            f.Show()
            Dim wPasku As New List(Of Boolean)
            AddHandler f.SizeChanged, Sub() wPasku.Add(f.ShowInTaskbar)
            f.WindowState = FormWindowState.Minimized
            For i = 1 To 10
                ' Pumps messages so the SizeChanged raised by minimizing is delivered. The first
                ' recorded value must show the window already out of the taskbar.
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Next
            Assert.False(wPasku.First)
        End Using
    End Sub

    <Fact>
    Public Sub Opcje_ZapisaneICzytanePrzezEksport()
        Dim k = Przygotuj()
        Dim lista As DataGridViewComboBoxCell = Nothing
        ' TSMI_Opcje.PerformClick blocks in ShowDialog, so the edits run from the timer once the
        ' dialog is visible.
        WOknieOpcji(Sub(o)
                        For Each r As DataGridViewRow In o.DGV_Parametry.Rows
                            If r.Cells(1).Value = "ID eSklepu do eksportu" Then r.Cells(2).Value = "3"
                            ' This row holds a combo cell because the parameter is of type Lista.
                            If r.Cells(1).Value = "Rodzaj pliku < Mały / Duży >" Then lista = r.Cells(2) : lista.Value = "Mały"
                        Next
                        o.Button_OK.PerformClick()
                    End Sub)
        Using f As New Form1, ikona = f.NotifyIcon1
            f.Show()
            f.TSMI_Opcje.PerformClick()
            Assert.Equal({"Mały", "Duży"}, lista.Items.Cast(Of String))
            Assert.Equal("3", Rejestr_Odczytaj("ID eSklepu do eksportu", False))
            f.Button_Eksportuj.PerformClick()
        End Using
        Dim xml = Tekst(k, "ftp", "Eksport_.xml")
        Assert.Contains("<o KodTowaru=""PATELNIA-07"" id=""7""", xml)
        ' With ID eSklepu 3 only product 7 is exported, and the small file type leaves out <cat>.
        Assert.Equal(1, xml.Split({"<o "}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain("<cat>", xml)
    End Sub

    <Fact>
    Public Sub Autostart_WlaczaIWylacza()
        Przygotuj()
        Dim run = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run"
        Using f As New Form1, ikona = f.NotifyIcon1
            ' Starts from autostart off, whatever an earlier run left.
            If f.TSMI_AutoStart.Checked Then f.TSMI_AutoStart.PerformClick()
            Assert.Null(Registry.GetValue(run, Application.ProductName, Nothing))
            f.TSMI_AutoStart.PerformClick()
            Assert.True(f.TSMI_AutoStart.Checked)
            Assert.Equal("""" & Application.ExecutablePath & """", Registry.GetValue(run, Application.ProductName, Nothing))
            f.TSMI_AutoStart.PerformClick()
            Assert.False(f.TSMI_AutoStart.Checked)
        End Using
    End Sub

End Class
