''' <summary>
''' Połączenie z bazą firmy Optima na Microsoft SQL Server i polecenia SQL.
''' </summary>
Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean

    ''' <summary>
    ''' Parametry połączenia ustalone przez Ustal_Connection.
    ''' </summary>
    Public _Connection_String As String

    ''' <summary>
    ''' Otwiera bazę firmy z parametrów połączenia (logowanie SQL). Gdy się nie da, pokazuje
    ''' przyczynę w oknie opcji i po OK próbuje znowu. Anuluj zostawia _Form.Tag = False,
    ''' udane połączenie daje _Form.Tag = True.
    ''' </summary>
    ''' <param name="_Pokaz_Blad">Czy okno opcji ma podać przyczynę błędu.</param>
    ''' <param name="_Moduly">Moduły Optimy do logowania w samej Optimie; tu nieużywane.</param>
    ''' <param name="_Logowanie_Optima">Logowanie do samej Optimy; tu nieużywane.</param>
    Public Sub Ustal_Connection(_Form As Form, _Pokaz_Blad As Boolean, _Moduly As String, _Logowanie_Optima As Boolean)
        MyApp_Par_Dodatkowe.AddNew("Serwer SQL", "localhost\OPTIMA", "Połączenie")
        MyApp_Par_Dodatkowe.AddNew("Baza danych", "CDN_Firma", "Połączenie")
        MyApp_Par_Dodatkowe.AddNew("Użytkownik SQL", "sa", "Połączenie")
        MyApp_Par_Dodatkowe.AddNew("Hasło SQL", "", "Połączenie")
        Do
            Dim b As New SqlConnectionStringBuilder With {
                .DataSource = Rejestr_Odczytaj("Serwer SQL", False).ToString.Trim,
                .InitialCatalog = Rejestr_Odczytaj("Baza danych", False).ToString.Trim,
                .UserID = Rejestr_Odczytaj("Użytkownik SQL", False).ToString,
                .Password = Rejestr_Odczytaj("Hasło SQL", False).ToString}
            Try
                Using con As New SqlConnection(b.ConnectionString)
                    con.Open()
                End Using
                _Connection_String = b.ConnectionString
                _Form.Tag = True
                Exit Sub
            Catch ex As Exception
                Using opcje As New Form_Opcje
                    opcje.Label_Komunikat.Text = IIf(_Pokaz_Blad, "Brak połączenia z bazą: " & ex.Message, "")
                    If opcje.ShowDialog() <> DialogResult.OK Then
                        _Form.Tag = False
                        Exit Sub
                    End If
                End Using
            End Try
        Loop
    End Sub

    Public Class Module_SQL

        ''' <summary>
        ''' Wynik zapytania (ostatni zestaw wierszy). Przy błędzie bazy zapisuje go do
        ''' otwartego LOGu biblioteki, pokazuje, gdy _Pokaz_Blad, i zwraca pustą tabelę.
        ''' </summary>
        ''' <param name="_Timeout">CommandTimeout w sekundach, 0 bez limitu.</param>
        Public Shared Function Tabela_WykonajPolecenie_ExecuteReader(_Zapytanie As String, _Pokaz_Blad As Boolean, _Timeout As Integer) As DataTable
            Dim dt As New DataTable
            Try
                Using con As New SqlConnection(_Connection_String), cmd As New SqlCommand(_Zapytanie, con)
                    cmd.CommandTimeout = _Timeout
                    con.Open()
                    dt.Load(cmd.ExecuteReader())
                End Using
            Catch ex As SqlException
                If writeFileLOG IsNot Nothing Then
                    writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Błąd SQL: " & ex.Message)
                End If
                If _Pokaz_Blad Then MessageBox.Show(ex.Message, "Błąd SQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return New DataTable
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Zakłada lub zastępuje funkcję dbo.JK_DostepneMagTwr(data, magazyn, towar): ile
        ''' towaru jest dostępne w magazynie na dzień, czyli dostawy (TrS_TrSIdDost = TrS_TrSID)
        ''' bez tego, co z nich wydano.
        ''' </summary>
        ''' <param name="_Opcje">Program podaje ""; nieużywane.</param>
        Public Shared Sub Dodaj_Funkcje_SQL_JK_DostepneMagTwr(_Opcje As String)
            Tabela_WykonajPolecenie_ExecuteReader(
                "CREATE OR ALTER FUNCTION dbo.JK_DostepneMagTwr (@Data datetime, @MagId int, @TwrId int) RETURNS TABLE AS RETURN (" & vbNewLine &
                " SELECT ISNULL(SUM(CASE WHEN W.TrS_TrSID = W.TrS_TrSIdDost THEN W.TrS_Ilosc ELSE -W.TrS_Ilosc END), 0) AS Ilosc" & vbNewLine &
                " FROM CDN.TraSElem W INNER JOIN CDN.TraSElem D ON D.TrS_TrSID = W.TrS_TrSIdDost" & vbNewLine &
                " WHERE D.TrS_MagId = @MagId AND D.TrS_TwrId = @TwrId AND W.TrS_Data <= @Data )", True, 0)
        End Sub

    End Class

End Module
