Namespace JK_Struktury

    ''' <summary>
    ''' Parametry programu, które edytuje okno opcji. Wartości leżą w rejestrze pod nazwą
    ''' parametru.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Tekst
                Lista
            End Enum

            Public Nazwa As String
            Public Domyslna As String
            Public Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Elementy As String()
        End Class

        Public Lista As New List(Of Par_Dodatkowy)

        ''' <summary>
        ''' Rejestruje parametr (ponowna rejestracja tej samej nazwy go zastępuje). Wartość
        ''' domyślna trafia do rejestru tylko wtedy, gdy nie ma tam jeszcze żadnej.
        ''' </summary>
        Public Sub AddNew(_Nazwa As String, _Domyslna As String, Optional _Grupa As String = "",
                          Optional _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tekst,
                          Optional _Elementy As String() = Nothing)
            Lista.RemoveAll(Function(p) p.Nazwa = _Nazwa)
            Lista.Add(New Par_Dodatkowy With {.Nazwa = _Nazwa, .Domyslna = _Domyslna, .Grupa = _Grupa, .Typ = _Typ, .Elementy = _Elementy})
            If Not Rejestr_Czy_jest(_Nazwa, False) Then Rejestr_Zapisz(_Nazwa, _Domyslna, False)
        End Sub

    End Class

End Namespace

Public Module JK_Module1
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class
End Module
