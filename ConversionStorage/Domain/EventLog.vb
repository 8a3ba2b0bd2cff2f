Namespace Domain

    ''' <summary>
    ''' One row of EventLog. WorkStation is stored in Workstation.
    ''' </summary>
    Public Class EventLog
        Public Property Title As String
        Public Property Details As String
        Public Property ItemType As ItemTypeEnum
        Public Property EventDateTime As Date
        Public Property UserID As Integer
        Public Property ItemID As Integer
        Public Property WorkStation As String
    End Class

End Namespace
