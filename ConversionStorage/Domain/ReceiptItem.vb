Namespace Domain

    ''' <summary>
    ''' One row of ReceiptItems.
    ''' </summary>
    Public Class ReceiptItem
        Public Property ReceiptID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property ChargeTotal As Decimal
    End Class

End Namespace
