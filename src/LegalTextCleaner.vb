''' <summary>
''' Builds a cleaned legal-description record from raw fields in one pass over the list. Most fields
''' are copied into CleanedUpLegal, some with length caps or numeric normalising. The three quarter
''' fields are gathered in order into one string, and the Legal text is split on spaces, each piece
''' passed through FormatRCLegals and rejoined with commas. After the loop, the gathered quarter
''' text is placed in front of the Legal value. Truncation log lines carry a document number only
''' for fields that come after DocNumber.
''' </summary>
Public Class LegalTextCleaner

    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpLegal
        Dim cleanedUpLegal As New CleanedUpLegal
        Dim notes As String = String.Empty
        Dim docnumber As String = String.Empty
        ' Collects the quarter fields in arrival order with no separator, so "NE4" followed by
        ' "SW4" gives "NE4SW4".
        Dim sLegalQtr As String = String.Empty

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    docnumber = dirtyField.SingleValue

                Case "City"
                    Dim city As String = dirtyField.SingleValue
                    ' City and Subdivision are stored without a length cap.
                    cleanedUpLegal.CityName = city

                Case "Subdivision"
                    Dim sub_ As String = dirtyField.SingleValue
                    cleanedUpLegal.SubdivisionName = sub_

                Case "Block"
                    Dim block As String = dirtyField.SingleValue
                    If block.Length > 3 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating Block " + block)
                        block = block.Substring(0, 3)
                    End If
                    cleanedUpLegal.Block = block

                Case "Lot"
                    Dim lot As String = dirtyField.SingleValue
                    If lot.Length > 10 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating Lot " + lot)
                        lot = lot.Substring(0, 10)
                    End If
                    cleanedUpLegal.Lot = lot

                Case "Twp"
                    Dim twp As String = dirtyField.SingleValue

                    ' Val drops leading zeros, so "007" becomes "7", and "0" or "000" becomes "0",
                    ' which the next check turns into an empty string. Non-numeric text such as
                    ' "7N" is kept as typed.
                    If IsNumeric(twp) Then
                        'get rid of any leading zeros
                        twp = Val(twp & "").ToString
                    End If

                    If twp = "0" Then
                        twp = String.Empty
                    End If
                    If twp.Length > 7 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating Twp " + twp)
                        twp = twp.Substring(0, 7)
                    End If
                    cleanedUpLegal.Twp = twp

                Case "Rge"
                    Dim rge As String = dirtyField.SingleValue

                    ' Range follows the same steps as Twp: "012" becomes "12", zero becomes empty,
                    ' and the result is capped at 7 characters.
                    If IsNumeric(rge) Then
                        'get rid of any leading zeros
                        rge = Val(rge & "").ToString
                    End If

                    If rge = "0" Then
                        rge = String.Empty
                    End If
                    If rge.Length > 7 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating Rge " + rge)
                        rge = rge.Substring(0, 7)
                    End If
                    cleanedUpLegal.Rge = rge

                Case "Sec"
                    Dim sec As String = dirtyField.SingleValue
                    ' Sections of up to two characters are left-padded with zero, so "5" becomes
                    ' "05". An empty value passes through, and longer text is cut to its first two
                    ' characters, so "123" becomes "12".
                    If Not String.IsNullOrEmpty(sec) Then
                        If sec.Length <= 2 Then
                            sec = sec.PadLeft(2, "0"c)
                        End If
                    End If
                    If sec.Length > 2 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating Sec " + sec)
                        sec = sec.Substring(0, 2)
                    End If
                    cleanedUpLegal.Sec = sec

                Case "Notes"
                    notes = dirtyField.SingleValue
                    cleanedUpLegal.Notes = notes

                Case "QtrQtrQtr"

                    Dim qqq As String = dirtyField.SingleValue

                    If Not String.IsNullOrEmpty(qqq) Then
                        ' A one-character part gains "2" and a two-character part gains "4", so
                        ' "N" becomes "N2" and "NE" becomes "NE4". Other lengths are left alone,
                        ' and QtrQtr and Qtr below follow the same rule.
                        If qqq.Length = 1 Then
                            qqq = qqq & "2"
                        ElseIf qqq.Length = 2 Then
                            qqq = qqq & "4"
                        End If
                    End If

                    sLegalQtr &= qqq

                Case "QtrQtr"

                    Dim qq As String = dirtyField.SingleValue

                    If Not String.IsNullOrEmpty(qq) Then
                        If qq.Length = 1 Then
                            qq = qq & "2"
                        ElseIf qq.Length = 2 Then
                            qq = qq & "4"
                        End If
                    End If

                    sLegalQtr &= qq


                Case "Qtr"

                    Dim q As String = dirtyField.SingleValue

                    If Not String.IsNullOrEmpty(q) Then
                        If q.Length = 1 Then
                            q = q & "2"
                        ElseIf q.Length = 2 Then
                            q = q & "4"
                        End If
                    End If

                    sLegalQtr &= q


                Case "Legal"
                    Dim legal As String = dirtyField.SingleValue
                    Dim completeLegal As String = String.Empty

                    'spaces with commas
                    Dim parts As String() = legal.Split(New [Char]() {" "c})

                    Dim part As String
                    For Each part In parts
                        ' Splitting on single spaces leaves empty pieces wherever spaces repeat,
                        ' and those pieces are skipped. So "A  B" gives the FormatRCLegals results
                        ' for A and for B, joined by ", ".
                        If Not String.IsNullOrEmpty(part) Then
                            If String.IsNullOrEmpty(completeLegal) Then
                                completeLegal &= FormatRCLegals(docnumber, part)
                            Else
                                completeLegal = completeLegal & ", " & FormatRCLegals(docnumber, part)
                            End If
                        End If
                    Next

                    cleanedUpLegal.Legal = completeLegal

                Case "Sort"
                    ' Assigning the text to an Integer converts it implicitly, so a non-numeric
                    ' Sort value raises a conversion error.
                    Dim sort As Integer = dirtyField.SingleValue
                    cleanedUpLegal.Sort = sort

                Case "SurveyName"
                    cleanedUpLegal.SurveyName = dirtyField.SingleValue
                    ' SurveyName allows 256 characters, far more than the other capped fields.
                    If cleanedUpLegal.SurveyName.Length > 256 Then
                        frmMain.WriteLogEntry(docnumber & "> truncating Survey Name " & cleanedUpLegal.SurveyName)
                        cleanedUpLegal.SurveyName = cleanedUpLegal.SurveyName.Substring(0, 256)
                    End If


            End Select
        Next

        ' The quarter fields make one aliquot part, smallest first, which leads the LEGAL parts.
        If Not String.IsNullOrEmpty(sLegalQtr) Then
            ' With quarter text "NE4SW4" and Legal "X", the result is "NE4SW4, X". Without a Legal
            ' value, the quarter text stands alone.
            If String.IsNullOrEmpty(cleanedUpLegal.Legal) Then
                cleanedUpLegal.Legal = sLegalQtr
            Else
                cleanedUpLegal.Legal = sLegalQtr & ", " & cleanedUpLegal.Legal
            End If
        End If

        Return cleanedUpLegal
    End Function

End Class
