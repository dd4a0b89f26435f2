''' <summary>
''' Okno bazowe programów: pasek górny z menu (opcje, autostart), pasek dolny ze stanem i
''' postępem. Paski są ukryte, dopóki program ich nie pokaże.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    ''' <summary>
    ''' Both strips start hidden. StartTests expects both to be visible once Form1 is shown, so the
    ''' derived window turns them on. The top strip carries only the Program drop-down.
    ''' </summary>
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel
    ''' <summary>
    ''' Marquee style animates without a value, so the bar can show that work is running but not how
    ''' far it has got.
    ''' </summary>
    Public TS_ProgressBar As New ToolStripProgressBar With {.Style = ProgressBarStyle.Marquee, .Visible = False}
    Public TSDDB_Program As New ToolStripDropDownButton("Program")
    Public WithEvents TSMI_Opcje As New ToolStripMenuItem("Opcje...")
    Public WithEvents TSMI_AutoStart As New ToolStripMenuItem("Uruchamiaj z systemem") With {.Visible = False}
    ''' <summary>
    ''' One options window lives as long as this form and is reused by every Opcje click. Closing a
    ''' dialog shown with ShowDialog only hides it, and its rows are reloaded each time it becomes
    ''' visible.
    ''' </summary>
    Public _Form_Opcje As New Form_Opcje

    Sub New()
        TSDDB_Program.DropDownItems.AddRange({TSMI_Opcje, TSMI_AutoStart})
        SS_Gorny.Items.Add(TSDDB_Program)
        SS_Dolny.Items.AddRange(New ToolStripItem() {TSL_Status, TS_ProgressBar})
        Controls.AddRange({SS_Gorny, SS_Dolny})
        ' The mark comes from whether the Run key holds a value named after the product. The menu
        ' therefore reflects the registry even if the value was changed outside the program.
        Using k = Klucz_Run()
            TSMI_AutoStart.Checked = k.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

    ''' <summary>
    ''' HKCU\Software\Microsoft\Windows\CurrentVersion\Run: programy startujące z systemem.
    ''' </summary>
    Private Function Klucz_Run() As RegistryKey
        ' CreateSubKey opens the key writable and creates it when it is missing, so SetValue and
        ' DeleteValue work on it. Each caller disposes the key.
        Return Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
    End Function

    Private Sub TSMI_Opcje_Click(sender As Object, e As EventArgs) Handles TSMI_Opcje.Click
        _Form_Opcje.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Dopisuje program do autostartu albo go z niego usuwa; znacznik pokazuje stan klucza.
    ''' </summary>
    Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
        Using k = Klucz_Run()
            If TSMI_AutoStart.Checked Then
                ' Checked means autostart is on, so a click on a checked item removes the value.
                ' False keeps DeleteValue from throwing when the value is already gone.
                k.DeleteValue(Application.ProductName, False)
            Else
                ' The path is quoted so that a path containing spaces stays one command.
                k.SetValue(Application.ProductName, """" & Application.ExecutablePath & """")
            End If
            ' The mark is read back rather than toggled, so it shows what the registry actually
            ' holds after the write.
            TSMI_AutoStart.Checked = k.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

End Class

''' <summary>
''' Okno opcji: każdy zarejestrowany parametr (MyApp_Par_Dodatkowe) z wartością z rejestru.
''' Parametr typu Lista daje do wyboru tylko swoje elementy. OK zapisuje wartości.
''' </summary>
Public Class Form_Opcje
    Inherits Form

    Public DGV_Parametry As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False,
        .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Public Label_Komunikat As New Label With {.Dock = DockStyle.Top, .AutoSize = True, .ForeColor = Color.Red}
    Public WithEvents Button_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
    Public Button_Anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}

    Sub New()
        Text = "Opcje"
        Size = New Size(640, 420)
        DGV_Parametry.Columns.Add("Grupa", "Grupa")
        DGV_Parametry.Columns.Add("Parametr", "Parametr")
        DGV_Parametry.Columns.Add("Wartosc", "Wartość")
        DGV_Parametry.Columns(0).ReadOnly = True
        DGV_Parametry.Columns(1).ReadOnly = True
        Controls.AddRange({DGV_Parametry, Label_Komunikat, Button_OK, Button_Anuluj})
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
    End Sub

    ''' <summary>
    ''' Przy każdym pokazaniu okna wiersze są czytane na nowo z rejestru.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Not Visible Then Exit Sub
        ' Rows are rebuilt on each showing, so a parameter replaced through AddNew appears once,
        ' with its current registry value.
        DGV_Parametry.Rows.Clear()
        For Each p In MyApp_Par_Dodatkowe.Lista
            Dim i = DGV_Parametry.Rows.Add(p.Grupa, p.Nazwa)
            If p.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista Then
                Dim lista As New DataGridViewComboBoxCell
                lista.Items.AddRange(p.Elementy)
                DGV_Parametry.Rows(i).Cells(2) = lista
            End If
            ' The value is set after the cell swap so a list value lands in the combo cell. A
            ' parameter with nothing stored shows an empty cell.
            DGV_Parametry.Rows(i).Cells(2).Value = CStr(Rejestr_Odczytaj(p.Nazwa, False))
        Next
    End Sub

    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        ' EndEdit commits the cell still being edited. Without it, the last typed value would not
        ' yet be in Value when the loop reads it.
        DGV_Parametry.EndEdit()
        For Each r As DataGridViewRow In DGV_Parametry.Rows
            Rejestr_Zapisz(r.Cells(1).Value, r.Cells(2).Value, False)
        Next
    End Sub

End Class
