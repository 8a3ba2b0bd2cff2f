''' <summary>
''' Builds a cleaned instrument record from raw fields, keeping only InstrumentName (capped at 50
''' characters) and InstrumentCode (capped at 15). Over-long values keep their leading characters
''' and are logged in full through frmMain.WriteLogEntry, with no record prefix. Other field names
''' are skipped, and a later duplicate overwrites an earlier one.
''' </summary>
Public Class InstrumentTextCleaner

    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpInstrument
        Dim cleanedUpInstrument As New CleanedUpInstrument

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "InstrumentName"
                    Dim instName As String = dirtyField.SingleValue
                    If instName.Length > 50 Then
                        frmMain.WriteLogEntry("Truncating Instrument name " + instName)
                        instName = instName.Substring(0, 50)
                    End If
                    cleanedUpInstrument.InstName = instName

                Case "InstrumentCode"
                    Dim instcode As String = dirtyField.SingleValue
                    If instcode.Length > 15 Then
                        frmMain.WriteLogEntry("Truncating instrument code " + instcode)
                        instcode = instcode.Substring(0, 15)
                    End If
                    cleanedUpInstrument.InstCode = instcode

            End Select
        Next

        Return cleanedUpInstrument

    End Function
End Class
