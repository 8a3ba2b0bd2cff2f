Namespace Domain

    ''' <summary>
    ''' What kind of item an EventLog row is about. Stored as its number.
    ''' </summary>
    Public Enum ItemTypeEnum
        Document = 2
    End Enum

End Namespace
