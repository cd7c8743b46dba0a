' Stand-in for Optima's COM API (OP_KASBOLib), not Optima itself: a document's numerator.
Namespace OP_KASBOLib

    Public Class NumeratorClass
        ''' <summary>The definition whose Numeracja pattern numbers the document.</summary>
        Public Property DefinicjaDokumentu As CDNHeal.DefinicjaDokumentu
        ''' <summary>The number itself; 0 lets Optima take the next free one when saving.</summary>
        Public Property NumerNr As Integer
    End Class

End Namespace
