Namespace Domain

    ''' <summary>
    ''' One row of Transactions.
    ''' </summary>
    Public Class Transaction
        Public Property ReceiptID As Integer
        ''' <summary>
        ''' An unset link, here or in DocID and AccountID, is written as 0 rather than NULL.
        ''' </summary>
        Public Property ReceiptItemID As Integer
        Public Property DocID As Integer
        Public Property AccountID As Integer
        ''' <summary>
        ''' Being a Decimal, it is sent as a decimal parameter.
        ''' </summary>
        Public Property Amount As Decimal
        Public Property PaymentType As String
    End Class

End Namespace
