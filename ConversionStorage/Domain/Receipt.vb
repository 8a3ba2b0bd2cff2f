Namespace Domain

    ''' <summary>
    ''' One row of Receipts.
    ''' </summary>
    Public Class Receipt
        Public Property ReceiptNumber As String
        ''' <summary>
        ''' This must be set before storing, because the default of 1 January 0001 is outside what
        ''' the datetime parameter accepts.
        ''' </summary>
        Public Property ReceiptDateTime As Date
        Public Property Memo As String
        Public Property CustomerID As Integer
        Public Property CustomerName As String
        Public Property Amount As Decimal
    End Class

End Namespace
