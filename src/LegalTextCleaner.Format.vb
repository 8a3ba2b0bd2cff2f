Partial Public Class LegalTextCleaner

    ''' <summary>
    ''' Writes one part of the LEGAL column in aliquot notation, with the suffix rule of the Qtr
    ''' fields: read left to right, a quarter (NE, NW, SE, SW) gains "4" and a half (N, S, E, W)
    ''' gains "2". A quarter is taken whenever the next two letters make one, so "NENW" becomes
    ''' "NE4NW4" and "NSE" becomes "N2SE4". A part holding anything else, such as "NE4" or
    ''' "LOT", is returned as it is and logged.
    ''' </summary>
    Public Shared Function FormatRCLegals(docNumber As String, part As String) As String
        If String.IsNullOrEmpty(part) Then
            Return part
        End If

        Dim formatted As String = String.Empty
        Dim pos As Integer = 0

        While pos < part.Length
            Dim two As String = If(pos + 2 <= part.Length, part.Substring(pos, 2), String.Empty)
            Dim one As String = part.Substring(pos, 1)

            If two = "NE" OrElse two = "NW" OrElse two = "SE" OrElse two = "SW" Then
                formatted &= two & "4"
                pos += 2
            ElseIf one = "N" OrElse one = "S" OrElse one = "E" OrElse one = "W" Then
                formatted &= one & "2"
                pos += 1
            Else
                ' The comparison is case-sensitive, so lower-case letters land here too.
                frmMain.WriteLogEntry(docNumber + "> legal part not in quarter notation, kept as is " + part)
                Return part
            End If
        End While

        Return formatted
    End Function

End Class
