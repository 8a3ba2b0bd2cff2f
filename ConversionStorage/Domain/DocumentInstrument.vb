Namespace Domain

    ''' <summary>
    ''' One row of DocInstruments. DocumentId and InstrumentId are stored in DocID and
    ''' InstrumentID; IsPrimary is left to its column default.
    ''' </summary>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
    End Class

End Namespace
