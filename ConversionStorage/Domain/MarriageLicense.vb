Namespace Domain

    ''' <summary>
    ''' One row of MarriageLicenses. ResidenceState holds a StateID.
    ''' </summary>
    Public Class MarriageLicense
        Public Property DocID As Integer
        Public Property ReceiptID As Integer
        Public Property LicenseNumber As String
        Public Property IssuedBy As Integer
        ''' <summary>
        ''' Nothing here, in MarriageDate or in RecordedDate is written as NULL, which matches
        ''' CleanedUpMarriageLicense leaving empty or invalid dates Nothing.
        ''' </summary>
        Public Property ApplicationDate As Nullable(Of Date)
        Public Property IssuedByCounty As String
        Public Property CeremonyCounty As String
        Public Property CeremonyType As String
        Public Property RecordedDocID As Integer
        ''' <summary>
        ''' Sent as a bit; MarriageLicenseTextCleaner sets its source value from whether HowRelated
        ''' is empty.
        ''' </summary>
        Public Property AreApplicantsRelated As Boolean
        Public Property HowRelated As String
        Public Property IssuedByTitle As String
        Public Property MarriageLocation As String
        Public Property CeremonyCity As String
        Public Property CeremonyState As String
        ''' <summary>
        ''' Written to a column spelled RecordeByTitle.
        ''' </summary>
        Public Property RecordeByTitle As String
        Public Property MarriageDate As Nullable(Of Date)
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        ''' <summary>
        ''' CleanedUpMarriageLicense carries the residence state as text, so it has to become a
        ''' number before this is set.
        ''' </summary>
        Public Property ResidenceState As Integer
        Public Property ResidenceZip As String
        Public Property RecordedDate As Nullable(Of Date)
    End Class

End Namespace
