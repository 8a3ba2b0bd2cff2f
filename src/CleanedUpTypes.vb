''' <summary>
''' The kind of value a DirtyFieldData holds. DirtyFieldData.ConvertDataType maps the export's
''' one-letter codes onto it.
''' </summary>
Public Enum ConvertedDataType
    [String]
    Numeric
    [Date]
    Null
End Enum

''' <summary>
''' A document as DocumentTextCleaner leaves it. DocDate and ReturnDate stay Nothing when no
''' valid date was given.
''' </summary>
Public Class CleanedUpDocument
    Public Property DocNumber As String
    Public Property Instrument As String
    Public Property InstrumentName As String
    Public Property DocDate As Nullable(Of Date)
    Public Property RecordDateTime As Date
    Public Property ReturnTo As String
    Public Property ReturnAdd1 As String
    Public Property ReturnAdd2 As String
    Public Property ReturnCity As String
    Public Property ReturnState As String
    Public Property ReturnZip As String
    Public Property Consideration As Decimal
    Public Property Notes As String
    Public Property ReturnDate As Nullable(Of Date)
    Public Property UserID As Integer
End Class

''' <summary>
''' A customer as CustomerTextCleaner leaves it. Fields not in the list stay Nothing.
''' </summary>
Public Class CleanedUpCustomer
    Public Property CustName As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Phone As String
    Public Property Fax As String
    Public Property Email As String
    Public Property ExternalID As String
End Class

''' <summary>
''' An instrument as InstrumentTextCleaner leaves it.
''' </summary>
Public Class CleanedUpInstrument
    Public Property InstName As String
    Public Property InstCode As String
End Class

''' <summary>
''' A legal description as LegalTextCleaner leaves it. Legal holds the aliquot parts joined with
''' ", ".
''' </summary>
Public Class CleanedUpLegal
    Public Property DocNumber As String
    Public Property CityName As String
    Public Property SubdivisionName As String
    Public Property Block As String
    Public Property Lot As String
    Public Property Twp As String
    Public Property Rge As String
    Public Property Sec As String
    Public Property Notes As String
    Public Property Legal As String
    Public Property Sort As Integer
    Public Property SurveyName As String
End Class

''' <summary>
''' A grantor or grantee as PartyTextCleaner leaves it. PartyType 1 is a grantor, 2 a grantee.
''' </summary>
Public Class CleanedUpParty
    Public Property PartyName As String
    Public Property PartyType As Integer
    Public Property SortOrder As Integer
End Class
