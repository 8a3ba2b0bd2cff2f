Namespace Domain

    ''' <summary>
    ''' One row of Legals. LegalSort is stored in Sort.
    ''' </summary>
    Public Class Legal
        ''' <summary>
        ''' An unset ID here, in CityID or in SubdivisionID is written as 0 rather than NULL, so 0
        ''' must not name a real city or subdivision.
        ''' </summary>
        Public Property DocID As Integer
        Public Property CityID As Integer
        Public Property SubdivisionID As Integer
        Public Property Lot As String
        Public Property Block As String
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property Legal As String
        Public Property Notes As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property LegalSort As Integer
        ''' <summary>
        ''' A SurveyName left Nothing, like any Nothing string here, is written as NULL.
        ''' </summary>
        Public Property SurveyName As String
        Public Property AbstractNumber As Integer
        Public Property Page As Integer
        ''' <summary>
        ''' Being a Long, it is sent as a 64-bit parameter.
        ''' </summary>
        Public Property LegalCompare As Long
    End Class

End Namespace
