' Stand-in for the maker's legal-description library (DocuPro.LegalUtil), which can't be had
' here. It turns a cleaned legal into the 64-bit value stored as Legals.LegalCompare.

''' <summary>
''' Reads a cleaned legal: aliquot parts joined by ", ", each a chain of quarters (NE4, NW4,
''' SE4, SW4) and halves (N2, S2, E2, W2), smallest first, so "SW4NE4" is the south-west
''' quarter of the north-east quarter.
''' </summary>
Public Class PatternProvider

    ''' <summary>
    ''' The sixty-fourths of the section (an 8 x 8 grid) that the parts cover. A part that can't
    ''' be read adds nothing, and an empty or Nothing legal covers nothing.
    ''' </summary>
    Public Function GetPattern(text As String) As Pattern
        Dim cells As Long = 0
        If String.IsNullOrEmpty(text) Then
            Return New Pattern(cells)
        End If

        For Each part In text.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Region in grid units: rows from north (0) to south (8), columns from west (0) to east (8).
            Dim top As Double = 0, bottom As Double = 8, west As Double = 0, east As Double = 8
            Dim steps As New List(Of String)
            Dim pos As Integer = 0
            Dim readable As Boolean = True

            While pos < part.Length AndAlso readable
                If pos + 3 <= part.Length AndAlso "NE4 NW4 SE4 SW4".Split(" "c).Contains(part.Substring(pos, 3)) Then
                    steps.Add(part.Substring(pos, 2))
                    pos += 3
                ElseIf pos + 2 <= part.Length AndAlso "N2 S2 E2 W2".Split(" "c).Contains(part.Substring(pos, 2)) Then
                    steps.Add(part.Substring(pos, 1))
                    pos += 2
                Else
                    readable = False
                End If
            End While
            If Not readable OrElse steps.Count = 0 Then
                Continue For
            End If

            ' The largest division is last, so it is applied first.
            For i = steps.Count - 1 To 0 Step -1
                Dim midRow As Double = (top + bottom) / 2, midCol As Double = (west + east) / 2
                If steps(i).Contains("N") Then bottom = midRow
                If steps(i).Contains("S") Then top = midRow
                If steps(i).Contains("W") Then east = midCol
                If steps(i).Contains("E") Then west = midCol
            Next

            ' A region finer than one cell marks every cell it touches.
            For row = CInt(Math.Floor(top)) To CInt(Math.Ceiling(bottom)) - 1
                For col = CInt(Math.Floor(west)) To CInt(Math.Ceiling(east)) - 1
                    cells = cells Or (1L << (row * 8 + col))
                Next
            Next
        Next

        Return New Pattern(cells)
    End Function

End Class

''' <summary>
''' The covered cells, bit row * 8 + col (row 0 north, col 0 west).
''' </summary>
Public Class Pattern
    Private ReadOnly _cells As Long

    Public Sub New(cells As Long)
        _cells = cells
    End Sub

    Public Function ToInt64() As Long
        Return _cells
    End Function
End Class
