''' <summary>A tree of status entries.</summary>
Public Class JK_TreeView
    Inherits TreeView

    Public Enum _TN_Status
        OK
        Błąd
    End Enum

    Public Enum _TN_Poziom
        Poziom_0 = 0
        Poziom_2 = 2
        Poziom_4 = 4
    End Enum

End Class
