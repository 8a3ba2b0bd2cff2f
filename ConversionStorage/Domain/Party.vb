Namespace Domain

    ''' <summary>
    ''' One row of Parties.
    ''' </summary>
    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

End Namespace
