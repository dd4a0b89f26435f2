''' <summary>
''' Checks start-up and connection handling after Wyczysc or Przygotuj clear the program's registry
''' values. A new Form1 has Tag True, and each parameter outside Połączenie gets its default unless
''' a value was stored. dbo.JK_DostepneMagTwr answers, and the shown window has both strips,
''' interval 60 and automatic export off. A refused server port makes Ustal_Connection show the
''' error in the options dialog, where Anuluj leaves Tag False. A query on a missing column returns
''' an empty table.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_ParametryPolaczenieOkno()
        Wyczysc()
        Rejestr_Zapisz("Numer ceny", "3", False)
        Using f As New Form1, ikona = f.NotifyIcon1
            Assert.Equal(True, f.Tag)
            Assert.Equal(20, MyApp_Par_Dodatkowe.Lista.Count)
            For Each p In MyApp_Par_Dodatkowe.Lista.Where(Function(x) x.Grupa <> "Połączenie" AndAlso x.Nazwa <> "Numer ceny")
                Assert.Equal(p.Domyslna, Rejestr_Odczytaj(p.Nazwa, False))
            Next
            Assert.Equal("3", Rejestr_Odczytaj("Numer ceny", False))
            Assert.Equal("c:\JK_Eksport_Ceneo\Wyslane", Rejestr_Odczytaj("Katalog wysłanych na dysku", False))
            Dim dt = Tabela_WykonajPolecenie_ExecuteReader("SELECT Ilosc FROM dbo.JK_DostepneMagTwr(GETDATE(), 1, 1) AS x", False, 0)
            Assert.Equal(7.0, CDbl(dt.Rows(0)(0)))
            f.Show()
            Assert.True(f.SS_Gorny.Visible And f.SS_Dolny.Visible)
            Assert.Equal(60D, f.NumericUpDown1.Value)
            Assert.False(f.CheckBox_Automat.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub BrakPolaczenia_AnulujZostawiaTagFalse()
        Przygotuj()
        Rejestr_Zapisz("Serwer SQL", "127.0.0.1,1", False)
        Dim komunikat = ""
        WOknieOpcji(Sub(o)
                        komunikat = o.Label_Komunikat.Text
                        o.Button_Anuluj.PerformClick()
                    End Sub)
        Using f As New Form
            Ustal_Connection(f, True, "KB;KP", True)
            Assert.Equal(False, f.Tag)
        End Using
        Assert.StartsWith("Brak połączenia z bazą: ", komunikat)
    End Sub

    <Fact>
    Public Sub BladSQL_DajePustaTabele()
        Przygotuj()
        Using f As New Form
            Ustal_Connection(f, True, "KB;KP", True)
        End Using
        Dim dt = Tabela_WykonajPolecenie_ExecuteReader("SELECT Brak_Kolumny FROM CDN.Towary", False, 0)
        Assert.Equal(0, dt.Rows.Count + dt.Columns.Count)
    End Sub

End Class
