''' <summary>
''' Maps grantor and grantee fields onto a CleanedUpParty, cutting the name to 100 characters.
''' Other field names are ignored.
''' </summary>
Public Class PartyTextCleaner

    ''' <summary>
    ''' Fields are applied in list order. A log entry carries the document number only if
    ''' DocNumber came earlier in the list.
    ''' </summary>
    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpParty
        Dim docnumber As String = String.Empty
        Dim cleanedUpParty As New CleanedUpParty

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    docnumber = dirtyField.SingleValue

                Case "PartyName"
                    Dim partyname As String = dirtyField.SingleValue
                    ' SingleValue must not be Nothing. The log keeps the uncut name.
                    If partyname.Length > 100 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating party name " + partyname)
                        partyname = partyname.Substring(0, 100)
                    End If
                    cleanedUpParty.PartyName = partyname

                Case "SortOrder"
                    ' Converts the text implicitly, so non-numeric text throws.
                    Dim sortorder As Integer = dirtyField.SingleValue
                    cleanedUpParty.SortOrder = sortorder

                Case "PartyType"
                    Dim partytype As Integer = dirtyField.SingleValue
                    cleanedUpParty.PartyType = partytype

            End Select
        Next

        Return cleanedUpParty

    End Function

End Class
