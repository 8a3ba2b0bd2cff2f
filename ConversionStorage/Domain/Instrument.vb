Namespace Domain

    ''' <summary>
    ''' One row of Instruments.
    ''' </summary>
    Public Class Instrument
        ''' <summary>
        ''' Every property here, Party1 and Party2 included, is written to a column of the same
        ''' name.
        ''' </summary>
        Public Property Name As String
        Public Property Code As String
        Public Property BookTypeID As Integer
        Public Property Party1 As String
        Public Property Party2 As String
    End Class

End Namespace
