Namespace Domain

    ''' <summary>
    ''' One row of MarriageParties. State, FatherPOB and MotherPOB hold StateIDs.
    ''' </summary>
    Public Class MarriageParty
        ''' <summary>
        ''' MarriagePartyTextCleaner gives this no value; if left unset it is written as 0.
        ''' </summary>
        Public Property LicenseID As Integer
        Public Property Type As Integer
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        ''' <summary>
        ''' Spelled MarrigeCount, and so is the column it is written to.
        ''' </summary>
        Public Property MarrigeCount As Integer
        Public Property CourtType As String
        Public Property ResidenceCounty As String
        Public Property BirthPlace As String
        ''' <summary>
        ''' RaceID is a number, while CleanedUpMarriageParty holds race only as text in Race.
        ''' </summary>
        Public Property RaceID As Integer
        ''' <summary>
        ''' Nothing is written as NULL, as when MarriagePartyTextCleaner left an empty or invalid
        ''' end date.
        ''' </summary>
        Public Property DateEnded As Nullable(Of Date)
        Public Property EndReasonID As Integer
        Public Property MaidenName As String
        Public Property MaritalStatus As String
        Public Property ProofDescription As String
        Public Property MaritalStatusID As Integer
        ''' <summary>
        ''' Written as text just as given; an unset value is written as NULL.
        ''' </summary>
        Public Property SSN As String
        Public Property PreviousMarriageLocation As String
        Public Property FatherBirthLocation As String
        Public Property FatherName As String
        Public Property FatherPOB As Integer
        Public Property MotherBirthLocation As String
        Public Property MotherName As String
        Public Property MotherPOB As Integer
        Public Property Street As String
        Public Property City As String
        ''' <summary>
        ''' These are state IDs, so an unset one is written as 0, as for FatherPOB and MotherPOB.
        ''' </summary>
        Public Property State As Integer
        Public Property Zip As String
        Public Property AltCity As String
        Public Property AltCounty As String
        Public Property BirthName As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property AltLastName As String
        Public Property FelonyLocation As String
        ''' <summary>
        ''' Sent as a bit; false when left unset.
        ''' </summary>
        Public Property HasFelonyConviction As Boolean
    End Class

End Namespace
