''' <summary>
''' Maps marriage license fields onto a CleanedUpMarriageLicense, checking its dates. Other field
''' names are ignored.
''' </summary>
Public Class MarriageLicenseTextCleaner

    ''' <summary>
    ''' Fields are applied in list order. A log entry carries the license number only if
    ''' DocNumber came earlier in the list.
    ''' </summary>
    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriageLicense
        Dim licensenumber As String = String.Empty
        Dim cleanedUpLicense As New CleanedUpMarriageLicense

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    licensenumber = dirtyField.SingleValue
                    cleanedUpLicense.LicenseNumber = licensenumber

                Case "ApplicationDate"
                    Dim appdate As String = dirtyField.SingleValue
                    ' An empty date stays Nothing. A date that is present but unparsable or not
                    ' after 1800 is logged and also left Nothing, as in DocumentTextCleaner.
                    If Not String.IsNullOrEmpty(appdate) Then
                        If IsDate(appdate) AndAlso Year(appdate) > 1800 Then
                            cleanedUpLicense.ApplicationDate = CDate(appdate)
                        Else
                            frmMain.WriteLogEntry(licensenumber + "> Invalid application date " & appdate)
                            cleanedUpLicense.ApplicationDate = Nothing
                        End If
                    End If

                Case "MarriageDate"
                    Dim marriagedate As String = dirtyField.SingleValue
                    ' Same date rule as ApplicationDate.
                    If Not String.IsNullOrEmpty(marriagedate) Then
                        If IsDate(marriagedate) AndAlso Year(marriagedate) > 1800 Then
                            cleanedUpLicense.MarriageDate = CDate(marriagedate)
                        Else
                            frmMain.WriteLogEntry(licensenumber + "> Invalid marriage date " & marriagedate)
                            cleanedUpLicense.MarriageDate = Nothing
                        End If
                    End If

                ' The issue date is matched and dropped: the license has no place for it.
                Case "IssueDate"

                Case "RecordedDate"
                    Dim recordeddate As String = dirtyField.SingleValue
                    ' Same date rule as ApplicationDate.
                    If Not String.IsNullOrEmpty(recordeddate) Then
                        If IsDate(recordeddate) AndAlso Year(recordeddate) > 1800 Then
                            cleanedUpLicense.RecordedDate = CDate(recordeddate)
                        Else
                            frmMain.WriteLogEntry(licensenumber + "> Invalid recorded date " & recordeddate)
                            cleanedUpLicense.RecordedDate = Nothing
                        End If
                    End If

                Case "CeremonyType"
                    cleanedUpLicense.CeremonyType = dirtyField.SingleValue

                Case "HowRelated"
                    Dim howrelated As String = dirtyField.SingleValue
                    ' Any non-empty relation marks the applicants as related. The caller has
                    ' already turned "NONE" into an empty value.
                    cleanedUpLicense.HowRelated = howrelated
                    cleanedUpLicense.AreApplicantsRelated = Not String.IsNullOrEmpty(howrelated)

                Case "CeremonyCounty"
                    ' The county the ceremony is in is the issuing county.
                    cleanedUpLicense.IssuedByCounty = dirtyField.SingleValue

                Case "CeremonyCity"
                    cleanedUpLicense.CeremonyCity = dirtyField.SingleValue

                Case "ResidenceStreet"
                    cleanedUpLicense.ResidenceStreet = dirtyField.SingleValue

                Case "ResidenceCity"
                    cleanedUpLicense.ResidenceCity = dirtyField.SingleValue

                Case "ResidenceState"
                    cleanedUpLicense.ResidenceState = dirtyField.SingleValue

                Case "ResidenceZip"
                    cleanedUpLicense.ResidenceZip = dirtyField.SingleValue

            End Select
        Next

        Return cleanedUpLicense

    End Function

End Class

''' <summary>
''' Maps one applicant's fields onto a CleanedUpMarriageParty. Other field names are ignored.
''' </summary>
Public Class MarriagePartyTextCleaner

    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriageParty
        Dim cleanedUpParty As New CleanedUpMarriageParty

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "ResidenceCounty"
                    cleanedUpParty.County = dirtyField.SingleValue

                Case "BirthPlace"
                    cleanedUpParty.BirthPlace = dirtyField.SingleValue

                Case "Race"
                    cleanedUpParty.Race = dirtyField.SingleValue

                Case "MarriageCount"
                    ' Converts the text implicitly, so non-numeric text throws.
                    Dim marriagecount As Integer = dirtyField.SingleValue
                    cleanedUpParty.MarriageCount = marriagecount

                Case "DateEnded"
                    Dim dateended As String = dirtyField.SingleValue
                    ' Same date rule as the license dates. The list carries no license number,
                    ' so the log entry has none.
                    If Not String.IsNullOrEmpty(dateended) Then
                        If IsDate(dateended) AndAlso Year(dateended) > 1800 Then
                            cleanedUpParty.DateEnded = CDate(dateended)
                        Else
                            frmMain.WriteLogEntry("Invalid previous marriage end date " & dateended)
                            cleanedUpParty.DateEnded = Nothing
                        End If
                    End If

                Case "EndReason"
                    cleanedUpParty.PreviousEndReason = dirtyField.SingleValue

                Case "PreviousMarriageLocation"
                    cleanedUpParty.PreviousMarriageLocation = dirtyField.SingleValue

                Case "PreviousLastName"
                    cleanedUpParty.PrevLastName = dirtyField.SingleValue

                Case "PreviousFirstName"
                    cleanedUpParty.PrevFirstName = dirtyField.SingleValue

                Case "PreviousMiddleName"
                    cleanedUpParty.PrevMiddleName = dirtyField.SingleValue

                Case "AltLastName"
                    cleanedUpParty.AltLastName = dirtyField.SingleValue

                Case "AltFirstName"
                    cleanedUpParty.AltFirstName = dirtyField.SingleValue

                Case "AltMiddleName"
                    cleanedUpParty.AltMiddleName = dirtyField.SingleValue

                Case "HasFelonyConviction"
                    ' The source holds Y or N. Only an exact "Y" counts as a conviction.
                    cleanedUpParty.HasFelonyConviction = (dirtyField.SingleValue = "Y")

                Case "FelonyLocation"
                    cleanedUpParty.FelonyLocation = dirtyField.SingleValue

                Case "Type"
                    Dim partytype As Integer = dirtyField.SingleValue
                    cleanedUpParty.PartyType = partytype

            End Select
        Next

        Return cleanedUpParty

    End Function

End Class

''' <summary>
''' A marriage license as MarriageLicenseTextCleaner leaves it. Dates stay Nothing when empty or
''' invalid; text starts empty.
''' </summary>
Public Class CleanedUpMarriageLicense
    Public Property LicenseNumber As String = String.Empty
    Public Property ApplicationDate As Nullable(Of Date)
    Public Property MarriageDate As Nullable(Of Date)
    Public Property RecordedDate As Nullable(Of Date)
    Public Property IssuedByCounty As String = String.Empty
    Public Property CeremonyType As String = String.Empty
    Public Property AreApplicantsRelated As Boolean
    Public Property HowRelated As String = String.Empty
    Public Property CeremonyCity As String = String.Empty
    ' No source field sets it.
    Public Property CeremonyState As String = String.Empty
    Public Property ResidenceStreet As String = String.Empty
    Public Property ResidenceCity As String = String.Empty
    Public Property ResidenceState As String = String.Empty
    Public Property ResidenceZip As String = String.Empty
End Class

''' <summary>
''' One applicant as MarriagePartyTextCleaner leaves it. DateEnded stays Nothing when empty or
''' invalid; text starts empty.
''' </summary>
Public Class CleanedUpMarriageParty
    Public Property County As String = String.Empty
    Public Property BirthPlace As String = String.Empty
    Public Property Race As String = String.Empty
    Public Property MarriageCount As Integer
    Public Property DateEnded As Nullable(Of Date)
    Public Property PreviousEndReason As String = String.Empty
    Public Property PreviousMarriageLocation As String = String.Empty
    Public Property PrevLastName As String = String.Empty
    Public Property PrevFirstName As String = String.Empty
    Public Property PrevMiddleName As String = String.Empty
    Public Property AltLastName As String = String.Empty
    Public Property AltFirstName As String = String.Empty
    Public Property AltMiddleName As String = String.Empty
    Public Property HasFelonyConviction As Boolean
    Public Property FelonyLocation As String = String.Empty
    Public Property PartyType As Integer
End Class
