''' <summary>The licence check. No licence key comes with this code, so every run is the demo:
''' documents are built and checked but not saved.</summary>
Public Module Module_JK_Licencja

    Public Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

End Module
