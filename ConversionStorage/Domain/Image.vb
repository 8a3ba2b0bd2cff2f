Namespace Domain

    ''' <summary>
    ''' One row of Images.
    ''' </summary>
    Public Class Image
        Public Property DocID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class

End Namespace
