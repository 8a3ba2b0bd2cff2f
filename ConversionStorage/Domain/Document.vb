Namespace Domain

    ''' <summary>
    ''' One row of Documents. DocNum, DeptID, RecDateTime and DateCreated are stored in
    ''' DocNumber, DepartmentID, RecordDateTime and CreateDateTime.
    ''' </summary>
    Public Class Document
        Public Property DocNum As String
        ''' <summary>
        ''' Stays Nothing when no valid date was found, and is then written as NULL.
        ''' </summary>
        Public Property DocDate As Nullable(Of Date)
        ''' <summary>
        ''' This is not nullable, so it is always sent as a value; if left unset it would be 1
        ''' January 0001, which a SQL datetime parameter does not accept.
        ''' </summary>
        Public Property RecDateTime As Date
        ''' <summary>
        ''' Unset Integer fields such as DeptID, CustID and ReceiptID are written as 0, not NULL.
        ''' </summary>
        Public Property DeptID As Integer
        Public Property Consideration As Decimal
        Public Property Notes As String
        Public Property CreatorID As Integer
        Public Property DateCreated As Date
        Public Property DateModified As Date
        ''' <summary>
        ''' Nothing here, as in DateValidated, is written as NULL.
        ''' </summary>
        Public Property DateReturned As Nullable(Of Date)
        Public Property DateValidated As Nullable(Of Date)
        Public Property Pages As Integer
        Public Property CustID As Integer
        Public Property UCCDesc As String
        Public Property ReturnTo As String
        Public Property ReturnAddress1 As String
        Public Property ReturnAddress2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property FileNumber As String
        Public Property OldDocNumber As String
        Public Property Paid As Boolean
        ''' <summary>
        ''' Written to a column named eVendorID, spelled as it stands.
        ''' </summary>
        Public Property eVendorID As Integer
        Public Property ReceivedFrom As String
        Public Property TitleNumber As String
        Public Property ReleasedBy As String
        Public Property ReceiptID As Integer
    End Class

End Namespace
