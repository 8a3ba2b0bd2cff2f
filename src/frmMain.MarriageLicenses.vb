' Copies marriage license records from a source database read through OleDb into a SQL Server
' destination, one source row at a time. Each row of the custom marriage table is split into lists
' of DirtyFieldData: one for the license and one for each of the two applicants. The text cleaners
' turn each list into a typed object, and the typed objects are stored. The license is stored
' first and its new identity is read back, because both applicants, the witnesses and the official
' all point to that ID. Each applicant's identity is read back the same way before that
' applicant's parents are written. Race and previous-marriage end-reason lookup rows are created
' on demand when the destination has no row for the cleaned value.
Option Explicit On

Imports Brateno.LegalUtil
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Both connections must already be open, because the reader and the direct inserts run on them
    ''' as given. Every quoted column name used below must exist in the joined source rows, or Item
    ''' throws on the first row. Nothing here wraps the writes in a transaction, so any license,
    ''' party, parent or witness row written before an exception stays in the destination.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(conSrc As OleDbConnection, conDest As SqlClient.SqlConnection)
        ' cmdSrc drives the main reader. cmdIns is a second command on the same source connection,
        ' used through daSrc for the parent lookups. cmdDest carries every direct statement
        ' against the destination, and its CommandText is replaced before each execution.
        Dim cmdSrc As New OleDbCommand
        Dim cmdIns As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim daSrc As New OleDbDataAdapter
        Dim drSrc As OleDbDataReader
        Dim dt As New DataTable

        cmdSrc.Connection = conSrc
        cmdIns.Connection = conSrc
        cmdDest.Connection = conDest

        ' The LEFT JOINs keep every VS_Marriage_Custom row even when VS_Marriage or DOC has no
        ' matching doc_no; the joined columns then come back NULL and end up as empty strings
        ' below. A doc_no with several matching rows in VS_Marriage or DOC yields one reader row
        ' per combination, and each of those rows is converted as a separate license.
        Dim qry As String = "SELECT VS_Marriage_Custom.*, " & _
                            "VS_Marriage.ApplDate, " & _
                            "VS_Marriage.IssueDate, " & _
                            "VS_Marriage.ExpireDate, " & _
                            "VS_Marriage.EffectDate, " & _
                            "user_doc_no, " & _
                            "recorded_date " & _
                            "FROM VS_Marriage_Custom " & _
                            "LEFT JOIN VS_Marriage " & _
                            "ON VS_Marriage_Custom.doc_no = VS_Marriage.doc_no " & _
                            "LEFT JOIN DOC " & _
                            "ON VS_Marriage_Custom.doc_no = DOC.doc_no"

        cmdSrc.CommandText = qry
        ' The reader stays open for the whole loop, and every field below is read from its current
        ' row; it is closed only after the last row.
        drSrc = cmdSrc.ExecuteReader

        ' drecv and dmarr are reused for every field: dmarr holds the source column name to read,
        ' and drecv is replaced by a new object each time.
        Dim drecv As DirtyFieldData

        Dim dmarr As String

        ' iDocNo keeps the numeric document number of the current row so that the parent lookups
        ' in VS_PARTY_PARENTS can filter on it.
        Dim iDocNo As Integer

        ' Each pass converts one source row completely. It writes the license, then the first
        ' applicant and that applicant's parents, then the second applicant and that applicant's
        ' parents, then the witnesses and the official.
        Do While drSrc.Read
            Dim dfd_recv As New List(Of DirtyFieldData)

            ' endReasonID and raceID are shared by both applicants of a row and are reassigned by
            ' a lookup before each use, so no value leaks from one applicant to the other.
            Dim endReasonID As Integer
            Dim raceID As Integer
            Dim applicant_1_number_of_marriages As Integer
            Dim applicant_2_number_of_marriages As Integer

            Dim licID As Integer

            ' Appending an empty string turns a DBNull doc_no into "" so Val returns 0 instead of
            ' throwing. Val also stops at the first non-numeric character, so " 42 " gives 42 and
            ' "42A" gives 42.
            iDocNo = Val(drSrc.Item("doc_no") & "")

            dmarr = "user_doc_no"
            Dim docNumber As String = String.Empty
            ' dmarr always holds a literal column name at this point, so the outer check passes.
            ' The inner IsDBNull check is what leaves docNumber as the empty string when the
            ' column is NULL.
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    docNumber = Trim(drSrc.Item(dmarr))
                End If
            End If
            ' A fresh DirtyFieldData is created for every field because the list stores
            ' references. Refilling one shared object would leave every list entry showing the
            ' last field's name and value.
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "DocNumber"
            drecv.SingleValue = docNumber
            dfd_recv.Add(drecv)

            ' Dates are passed as trimmed raw text tagged ConvertedDataType.Date; any parsing
            ' happens in the cleaner. A missing VS_Marriage match gives an empty string here.
            dmarr = "ApplDate"
            Dim app_date As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    app_date = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.Date
            drecv.FieldName = "ApplicationDate"
            drecv.SingleValue = app_date
            dfd_recv.Add(drecv)

            ' The source EffectDate column is sent as MarriageDate and IssueDate as IssueDate.
            dmarr = "EffectDate"
            Dim effect_date As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    effect_date = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.Date
            drecv.FieldName = "MarriageDate"
            drecv.SingleValue = effect_date
            dfd_recv.Add(drecv)

            dmarr = "IssueDate"
            Dim issue_date As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    issue_date = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.Date
            drecv.FieldName = "IssueDate"
            drecv.SingleValue = issue_date
            dfd_recv.Add(drecv)

            dmarr = "recorded_date"
            Dim recorded As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    recorded = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.Date
            drecv.FieldName = "RecordedDate"
            drecv.SingleValue = recorded
            dfd_recv.Add(drecv)

            dmarr = "Ceremony: Type (Religious or Civil)"
            Dim ceremonyType As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    ceremonyType = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "CeremonyType"
            drecv.SingleValue = ceremonyType
            dfd_recv.Add(drecv)

            dmarr = "Relationship"
            Dim relationship As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    relationship = Trim(drSrc.Item(dmarr))
                End If
            End If
            ' A relationship of "NONE" is treated the same as a missing one and sent as an empty
            ' string; any other text passes through unchanged.
            If String.IsNullOrEmpty(relationship) = True Or relationship = "NONE" Then
                relationship = String.Empty
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "HowRelated"
            drecv.SingleValue = relationship
            dfd_recv.Add(drecv)

            '''''''' LEGACY CHANGES '''''''''
            dmarr = "Ceremony: County"
            Dim ceremonyCounty As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    ceremonyCounty = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "CeremonyCounty"
            drecv.SingleValue = ceremonyCounty
            dfd_recv.Add(drecv)

            dmarr = "Ceremony: City, Village, or Town"
            Dim CeremonyCity As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    CeremonyCity = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "CeremonyCity"
            drecv.SingleValue = CeremonyCity
            dfd_recv.Add(drecv)


            dmarr = "Post Marriage: Street Address"
            Dim resStreet As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    resStreet = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "ResidenceStreet"
            drecv.SingleValue = resStreet
            dfd_recv.Add(drecv)

            dmarr = "Post Marriage: City"
            Dim resCity As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    resCity = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "ResidenceCity"
            drecv.SingleValue = resCity
            dfd_recv.Add(drecv)

            dmarr = "Post Marriage: State"
            Dim resState As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    resState = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "ResidenceState"
            drecv.SingleValue = resState
            dfd_recv.Add(drecv)

            dmarr = "Post Marriage: Zipcode"
            Dim resZip As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    resZip = Trim(drSrc.Item(dmarr))
                End If
            End If
            drecv = New DirtyFieldData
            drecv.DataType = ConvertedDataType.String
            drecv.FieldName = "ResidenceZip"
            drecv.SingleValue = resZip
            dfd_recv.Add(drecv)

            ' The status text uses the raw docNumber, which is empty when the row had no DOC
            ' match.
            UpdateStatus("Converting marriage license " & docNumber, False)

            ' Every license value assigned below is taken from this cleaned object rather than
            ' from the local strings gathered above.
            Dim cleanedUpLicense = MarriageLicenseTextCleaner.Clean(dfd_recv)

            Dim licenses As New List(Of MarriageLicense)

            ' DocID is looked up in the destination by the cleaned license number, and
            ' ResidenceState is turned into a state ID by GetStateID. ReceiptID, IssuedBy and
            ' RecordedDocID are fixed at 0, and the title and location texts are fixed as empty
            ' strings. Both IssuedByCounty and CeremonyCounty take the cleaner's IssuedByCounty
            ' value.
            Dim licTemp As New MarriageLicense With {
                .DocID = GetDocID(conDest, cleanedUpLicense.LicenseNumber),
                .ReceiptID = 0,
                .LicenseNumber = cleanedUpLicense.LicenseNumber,
                .IssuedBy = 0,
                .ApplicationDate = cleanedUpLicense.ApplicationDate,
                .IssuedByCounty = cleanedUpLicense.IssuedByCounty,
                .CeremonyCounty = cleanedUpLicense.IssuedByCounty,
                .CeremonyType = cleanedUpLicense.CeremonyType,
                .RecordedDocID = 0,
                .AreApplicantsRelated = cleanedUpLicense.AreApplicantsRelated,
                .HowRelated = cleanedUpLicense.HowRelated,
                .IssuedByTitle = String.Empty,
                .MarriageLocation = String.Empty,
                .CeremonyCity = cleanedUpLicense.CeremonyCity,
                .CeremonyState = cleanedUpLicense.CeremonyState,
                .RecordeByTitle = String.Empty,
                .MarriageDate = cleanedUpLicense.MarriageDate,
                .ResidenceStreet = cleanedUpLicense.ResidenceStreet,
                .ResidenceCity = cleanedUpLicense.ResidenceCity,
                .ResidenceState = GetStateID(conDest, cleanedUpLicense.ResidenceState),
                .ResidenceZip = cleanedUpLicense.ResidenceZip,
                .RecordedDate = cleanedUpLicense.RecordedDate
            }

            ' StoreLicenses takes a list, so the single license of this row is wrapped in a
            ' one-item list.
            licenses.Add(licTemp)

            ConversionStorage.DataController.MarriageLicenses.StoreLicenses(licenses)

            ' IDENT_CURRENT reports the last identity generated for the named table regardless of
            ' session or scope, so it can reach the row that StoreLicenses wrote outside cmdDest.
            ' The query must run after the store call so that the ID refers to this row's license,
            ' because both parties and all witness rows are linked through licID.
            qry = "SELECT IDENT_CURRENT('MarriageLicenses')"
            cmdDest.CommandText = qry

            ' If the scalar comes back NULL, appending "" makes it an empty string and Val yields
            ' 0.
            licID = Val(cmdDest.ExecuteScalar & "")

            ' The columns prefixed "Bride:" are collected into the first applicant's field list,
            ' using the same field names as the second applicant's list further down.
            Dim dfd_applicant1 As New List(Of DirtyFieldData)
            Dim dd_applicant1 As DirtyFieldData

            dmarr = "Bride: Residence County"
            Dim partyResidenceCounty As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    partyResidenceCounty = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "ResidenceCounty"
            dd_applicant1.SingleValue = partyResidenceCounty
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Birth City"
            Dim partyBirthPlace As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    partyBirthPlace = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "BirthPlace"
            dd_applicant1.SingleValue = partyBirthPlace
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Race"

            Dim partyRace As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    partyRace = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "Race"
            dd_applicant1.SingleValue = partyRace
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Number of Previous Marriages (1,2,3,...)"
            ' The reset is needed because a variable declared with Dim and no initializer inside a
            ' VB loop keeps its value between iterations; without it, a NULL count would inherit
            ' the previous row's number.
            applicant_1_number_of_marriages = 0
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    applicant_1_number_of_marriages = Val(drSrc.Item(dmarr) & "")
                End If
            End If
            ' The stored count is the number of previous marriages plus one. For example, a source
            ' value of 2 becomes 3, and a NULL or non-numeric value becomes 0 and then 1.
            applicant_1_number_of_marriages = applicant_1_number_of_marriages + 1
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.Numeric
            dd_applicant1.FieldName = "MarriageCount"
            dd_applicant1.SingleValue = applicant_1_number_of_marriages
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Last Marriage: End Date (MM/DD/YYYY)"
            Dim dateEnded As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    dateEnded = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.Date
            dd_applicant1.FieldName = "DateEnded"
            dd_applicant1.SingleValue = dateEnded
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Last Marriage: Death, Dissolution or Invalidity"
            Dim endReason As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    endReason = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "EndReason"
            dd_applicant1.SingleValue = endReason
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Last Marriage: County"
            Dim LastMarriageCounty As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    LastMarriageCounty = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "PreviousMarriageLocation"
            dd_applicant1.SingleValue = LastMarriageCounty
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Previous Last Name"
            Dim prevLast As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevLast = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "PreviousLastName"
            dd_applicant1.SingleValue = prevLast
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Previous First Name"
            Dim prevFirst As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevFirst = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "PreviousFirstName"
            dd_applicant1.SingleValue = prevFirst
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Previous Middle Name"
            Dim prevMiddle As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevMiddle = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "PreviousMiddleName"
            dd_applicant1.SingleValue = prevMiddle
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Post Marriage: Bride: Last Name"
            Dim AltLast As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltLast = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "AltLastName"
            dd_applicant1.SingleValue = AltLast
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Post Marriage: Bride: First Name"
            Dim AltFirst As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltFirst = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "AltFirstName"
            dd_applicant1.SingleValue = AltFirst
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Post Marriage: Bride: Middle Name"
            Dim AltMiddle As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltMiddle = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "AltMiddleName"
            dd_applicant1.SingleValue = AltMiddle
            dfd_applicant1.Add(dd_applicant1)

            'FELONY
            dmarr = "Bride: Felon Indicator (Y/N)"
            Dim felonyconviction As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    felonyconviction = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "HasFelonyConviction"
            dd_applicant1.SingleValue = felonyconviction
            dfd_applicant1.Add(dd_applicant1)

            dmarr = "Bride: Felony Jurisdiction"
            Dim FelonyLocation As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    FelonyLocation = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.String
            dd_applicant1.FieldName = "FelonyLocation"
            dd_applicant1.SingleValue = FelonyLocation
            dfd_applicant1.Add(dd_applicant1)

            ' The numeric Type field is 2 for this applicant's list and 1 for the second
            ' applicant's list. The stored party Type is taken from the cleaner's PartyType.
            dd_applicant1 = New DirtyFieldData
            dd_applicant1.DataType = ConvertedDataType.Numeric
            dd_applicant1.FieldName = "Type"
            dd_applicant1.SingleValue = 2
            dfd_applicant1.Add(dd_applicant1)

            Dim parties As New List(Of MarriageParty)

            Dim cleanedupParty = MarriagePartyTextCleaner.Clean(dfd_applicant1)


            ' GetEndReasonID returning 0 is handled as "not found". The cleaned reason is then
            ' inserted as an active row after passing through SqlSafe, and it is looked up again
            ' to obtain its new ID.
            endReasonID = GetEndReasonID(conDest, cleanedupParty.PreviousEndReason)

            If endReasonID = 0 Then
                qry = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES ('" & SqlSafe(cleanedupParty.PreviousEndReason) & "', 1)"
                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()

                endReasonID = GetEndReasonID(conDest, cleanedupParty.PreviousEndReason)
            End If

            ' Races follow the same lookup-or-insert pattern as end reasons, so each distinct
            ' cleaned race text is added at most once per lookup miss.
            raceID = GetRaceID(conDest, cleanedupParty.Race)

            If raceID = 0 Then
                qry = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES ('" & SqlSafe(cleanedupParty.Race) & "', 1)"
                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()

                raceID = GetRaceID(conDest, cleanedupParty.Race)
            End If
            ' Only the name, count, county, birthplace, race, previous-marriage, alternate-name
            ' and felony fields come from the cleaned party. The parent, address, marital-status
            ' and SSN fields are fixed at empty strings or 0.
            Dim partyTemp As New MarriageParty
            With partyTemp
                .LicenseID = licID
                .Type = cleanedupParty.PartyType
                ' The previous name wins when present, and the post-marriage name fills in
                ' otherwise. For example, a PrevLastName of "Smith" gives Smith, while an empty
                ' PrevLastName with AltLastName "Jones" gives Jones. Each name part is chosen
                ' independently.
                .LastName = If(String.IsNullOrEmpty(cleanedupParty.PrevLastName), cleanedupParty.AltLastName, cleanedupParty.PrevLastName)
                .FirstName = If(String.IsNullOrEmpty(cleanedupParty.PrevFirstName), cleanedupParty.AltFirstName, cleanedupParty.PrevFirstName)
                .MiddleName = If(String.IsNullOrEmpty(cleanedupParty.PrevMiddleName), cleanedupParty.AltMiddleName, cleanedupParty.PrevMiddleName)
                .MarrigeCount = cleanedupParty.MarriageCount
                .CourtType = String.Empty
                .ResidenceCounty = cleanedupParty.County
                .BirthPlace = cleanedupParty.BirthPlace
                .RaceID = raceID
                .DateEnded = cleanedupParty.DateEnded
                .EndReasonID = endReasonID
                .MaidenName = String.Empty
                .MaritalStatus = String.Empty
                .ProofDescription = String.Empty
                .MaritalStatusID = 0
                .SSN = String.Empty
                .PreviousMarriageLocation = cleanedupParty.PreviousMarriageLocation
                .FatherBirthLocation = String.Empty
                .FatherName = String.Empty
                .FatherPOB = 0
                .MotherBirthLocation = String.Empty
                .MotherName = String.Empty
                .MotherPOB = 0
                .Street = String.Empty
                .City = String.Empty
                .State = 0
                .Zip = String.Empty
                .AltCity = String.Empty
                .AltCounty = String.Empty
                .BirthName = String.Empty
                .AltFirstName = cleanedupParty.AltFirstName
                .AltMiddleName = cleanedupParty.AltMiddleName
                .AltLastName = cleanedupParty.AltLastName
                .FelonyLocation = cleanedupParty.FelonyLocation
                .HasFelonyConviction = cleanedupParty.HasFelonyConviction
            End With

            parties.Add(partyTemp)
            ' The one-item list follows the same pattern as the license store above.
            ConversionStorage.DataController.MarriageParties.StoreMarriageParties(parties)

            ' The party identity is read back right after the store call because the parent rows
            ' below must carry this party's ID.
            qry = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = qry

            Dim partyID As Integer = Val(cmdDest.ExecuteScalar & "")


            Dim dtAppParentSrc As New DataTable
            Dim drAppParentSrc As DataRow

            ' Section 2 holds the parents of the "Bride:" applicant, matching that applicant's
            ' Type 2. Rows with rec_type 'F' are stored with parent Type 1.
            qry = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & iDocNo & " AND section = 2 and rec_type = 'F'"
            cmdIns.CommandText = qry
            ' Each lookup fills its own new DataTable; filling one table again would append to the
            ' rows already in it.
            daSrc.SelectCommand = cmdIns
            daSrc.Fill(dtAppParentSrc)

            For Each drAppParentSrc In dtAppParentSrc.Rows

                Dim fName As String = ""
                Dim mName As String = ""
                Dim lName As String = ""

                If Not IsDBNull(drAppParentSrc.Item("FirstName")) Then
                    fName = Trim(drAppParentSrc.Item("FirstName"))
                End If

                If Not IsDBNull(drAppParentSrc.Item("MiddleName")) Then
                    mName = Trim(drAppParentSrc.Item("MiddleName"))
                End If

                If Not IsDBNull(drAppParentSrc.Item("LastName")) Then
                    lName = Trim(drAppParentSrc.Item("LastName"))
                End If

                ' A parent row is written only when it has a last name; a row with just a first or
                ' middle name is skipped.
                If Not String.IsNullOrEmpty(lName) Then
                    qry = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & partyID & ", '" & SqlSafe(fName) & "', '" & SqlSafe(mName) & "', '" & SqlSafe(lName) & "', " & 1 & ")"
                    cmdDest.CommandText = qry
                    cmdDest.ExecuteNonQuery()
                End If
            Next

            Dim dtAppMomParentSrc As New DataTable
            Dim drAppMomParentSrc As DataRow

            ' Rows with rec_type 'M' for the same section are stored with parent Type 2.
            qry = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & iDocNo & " AND section = 2 and rec_type = 'M'"
            cmdIns.CommandText = qry
            daSrc.SelectCommand = cmdIns
            daSrc.Fill(dtAppMomParentSrc)

            For Each drAppMomParentSrc In dtAppMomParentSrc.Rows

                Dim fName As String = ""
                Dim mName As String = ""
                Dim lName As String = ""

                If Not IsDBNull(drAppMomParentSrc.Item("FirstName")) Then
                    fName = Trim(drAppMomParentSrc.Item("FirstName"))
                End If

                If Not IsDBNull(drAppMomParentSrc.Item("MiddleName")) Then
                    mName = Trim(drAppMomParentSrc.Item("MiddleName"))
                End If

                If Not IsDBNull(drAppMomParentSrc.Item("LastName")) Then
                    lName = Trim(drAppMomParentSrc.Item("LastName"))
                End If

                If Not String.IsNullOrEmpty(lName) Then
                    qry = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & partyID & ", '" & SqlSafe(fName) & "', '" & SqlSafe(mName) & "', '" & SqlSafe(lName) & "', " & 2 & ")"
                    cmdDest.CommandText = qry
                    cmdDest.ExecuteNonQuery()
                End If
            Next

            ' The "Groom:" columns build the second applicant's list with exactly the field names
            ' used for the first, so the same cleaner applies.
            Dim dfd_applicant2 As New List(Of DirtyFieldData)
            Dim dd_applicant2 As DirtyFieldData

            dmarr = "Groom: Residence County"
            Dim groomCounty As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    groomCounty = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "ResidenceCounty"
            dd_applicant2.SingleValue = groomCounty
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Birth City"
            Dim partyBirthCity As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    partyBirthCity = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "BirthPlace"
            dd_applicant2.SingleValue = partyBirthCity
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Race"
            Dim groomRace As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    groomRace = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "Race"
            dd_applicant2.SingleValue = groomRace
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Number of Previous Marriages (1,2,3,...)"
            ' This reset is needed for the same loop-carried reason as for the first applicant,
            ' and the count is likewise stored as the source value plus one.
            applicant_2_number_of_marriages = 0
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    applicant_2_number_of_marriages = Val(drSrc.Item(dmarr) & "")
                End If
            End If
            applicant_2_number_of_marriages = applicant_2_number_of_marriages + 1
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.Numeric
            dd_applicant2.FieldName = "MarriageCount"
            dd_applicant2.SingleValue = applicant_2_number_of_marriages
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Last Marriage: End Date (MM/DD/YYYY)"
            Dim dateEnded2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    dateEnded2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.Date
            dd_applicant2.FieldName = "DateEnded"
            dd_applicant2.SingleValue = dateEnded2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Last Marriage: Death, Dissolution or Invalidity"
            Dim endReason2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    endReason2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "EndReason"
            dd_applicant2.SingleValue = endReason2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Last Marriage: County"
            Dim groomLastCounty As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    groomLastCounty = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "PreviousMarriageLocation"
            dd_applicant2.SingleValue = groomLastCounty
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Previous Last Name"
            Dim prevLast2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevLast2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "PreviousLastName"
            dd_applicant2.SingleValue = prevLast2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Previous First Name"
            Dim prevFirst2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevFirst2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "PreviousFirstName"
            dd_applicant2.SingleValue = prevFirst2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Previous Middle Name"
            Dim prevMiddle2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    prevMiddle2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "PreviousMiddleName"
            dd_applicant2.SingleValue = prevMiddle2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Post Marriage: Groom: Last Name"
            Dim AltLast2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltLast2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "AltLastName"
            dd_applicant2.SingleValue = AltLast2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Post Marriage: Groom: First Name"
            Dim AltFirst2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltFirst2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "AltFirstName"
            dd_applicant2.SingleValue = AltFirst2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Post Marriage: Groom: Middle Name"
            Dim AltMiddle2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    AltMiddle2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "AltMiddleName"
            dd_applicant2.SingleValue = AltMiddle2
            dfd_applicant2.Add(dd_applicant2)

            'FELONY                
            dmarr = "Groom: Felon Indicator (Y/N)"
            Dim felonyconviction2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    felonyconviction2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "HasFelonyConviction"
            dd_applicant2.SingleValue = felonyconviction2
            dfd_applicant2.Add(dd_applicant2)

            dmarr = "Groom: Felony Jurisdiction"
            Dim FelonyLocation2 As String = String.Empty
            If Not String.IsNullOrEmpty(dmarr) Then
                If Not IsDBNull(drSrc.Item(dmarr)) Then
                    FelonyLocation2 = Trim(drSrc.Item(dmarr))
                End If
            End If
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.String
            dd_applicant2.FieldName = "FelonyLocation"
            dd_applicant2.SingleValue = FelonyLocation2
            dfd_applicant2.Add(dd_applicant2)

            ' Type 1 here corresponds to section 1 in the parent lookups for this applicant below.
            dd_applicant2 = New DirtyFieldData
            dd_applicant2.DataType = ConvertedDataType.Numeric
            dd_applicant2.FieldName = "Type"
            dd_applicant2.SingleValue = 1
            dfd_applicant2.Add(dd_applicant2)

            Dim parties2 As New List(Of MarriageParty)

            Dim cleanedupParty2 = MarriagePartyTextCleaner.Clean(dfd_applicant2)

            ' endReasonID and raceID are overwritten here with the second applicant's lookups,
            ' after the first applicant's values have already been stored.
            endReasonID = GetEndReasonID(conDest, cleanedupParty2.PreviousEndReason)

            If endReasonID = 0 Then
                qry = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES ('" & SqlSafe(cleanedupParty2.PreviousEndReason) & "', 1)"
                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()

                endReasonID = GetEndReasonID(conDest, cleanedupParty2.PreviousEndReason)
            End If

            raceID = GetRaceID(conDest, cleanedupParty2.Race)

            If raceID = 0 Then
                qry = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES ('" & SqlSafe(cleanedupParty2.Race) & "', 1)"
                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()

                raceID = GetRaceID(conDest, cleanedupParty2.Race)
            End If

            ' The field layout matches the first applicant's party exactly, including the
            ' preference for previous names over post-marriage names.
            Dim partyTemp2 As New MarriageParty
            With partyTemp2
                .LicenseID = licID
                .Type = cleanedupParty2.PartyType
                .LastName = If(String.IsNullOrEmpty(cleanedupParty2.PrevLastName), cleanedupParty2.AltLastName, cleanedupParty2.PrevLastName)
                .FirstName = If(String.IsNullOrEmpty(cleanedupParty2.PrevFirstName), cleanedupParty2.AltFirstName, cleanedupParty2.PrevFirstName)
                .MiddleName = If(String.IsNullOrEmpty(cleanedupParty2.PrevMiddleName), cleanedupParty2.AltMiddleName, cleanedupParty2.PrevMiddleName)
                .MarrigeCount = cleanedupParty2.MarriageCount
                .CourtType = String.Empty
                .ResidenceCounty = cleanedupParty2.County
                .BirthPlace = cleanedupParty2.BirthPlace
                .RaceID = raceID
                .DateEnded = cleanedupParty2.DateEnded
                .EndReasonID = endReasonID
                .MaidenName = String.Empty
                .MaritalStatus = String.Empty
                .ProofDescription = String.Empty
                .MaritalStatusID = 0
                .SSN = String.Empty
                .PreviousMarriageLocation = cleanedupParty2.PreviousMarriageLocation
                .FatherBirthLocation = String.Empty
                .FatherName = String.Empty
                .FatherPOB = 0
                .MotherBirthLocation = String.Empty
                .MotherName = String.Empty
                .MotherPOB = 0
                .Street = String.Empty
                .City = String.Empty
                .State = 0
                .Zip = String.Empty
                .AltCity = String.Empty
                .AltCounty = String.Empty
                .BirthName = String.Empty
                .AltFirstName = cleanedupParty2.AltFirstName
                .AltMiddleName = cleanedupParty2.AltMiddleName
                .AltLastName = cleanedupParty2.AltLastName
                .FelonyLocation = cleanedupParty2.FelonyLocation
                .HasFelonyConviction = cleanedupParty2.HasFelonyConviction
            End With

            parties2.Add(partyTemp2)
            ConversionStorage.DataController.MarriageParties.StoreMarriageParties(parties2)

            qry = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = qry

            ' This identity links the section 1 parent rows below to the second applicant.
            Dim partyID2 As Integer = Val(cmdDest.ExecuteScalar & "")


            Dim dtGrmParentSrc As New DataTable
            Dim drGrmParentSrc As DataRow

            ' Section 1 rows are the parents of the "Groom:" applicant; fathers ('F') are stored
            ' as Type 1.
            qry = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & iDocNo & " AND section = 1 and rec_type = 'F'"
            cmdIns.CommandText = qry
            daSrc.SelectCommand = cmdIns
            daSrc.Fill(dtGrmParentSrc)

            For Each drGrmParentSrc In dtGrmParentSrc.Rows

                Dim fName As String = ""
                Dim mName As String = ""
                Dim lName As String = ""

                If Not IsDBNull(drGrmParentSrc.Item("FirstName")) Then
                    fName = Trim(drGrmParentSrc.Item("FirstName"))
                End If

                If Not IsDBNull(drGrmParentSrc.Item("MiddleName")) Then
                    mName = Trim(drGrmParentSrc.Item("MiddleName"))
                End If

                If Not IsDBNull(drGrmParentSrc.Item("LastName")) Then
                    lName = Trim(drGrmParentSrc.Item("LastName"))
                End If

                If Not String.IsNullOrEmpty(lName) Then
                    qry = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & partyID2 & ", '" & SqlSafe(fName) & "', '" & SqlSafe(mName) & "', '" & SqlSafe(lName) & "', " & 1 & ")"
                    cmdDest.CommandText = qry
                    cmdDest.ExecuteNonQuery()
                End If
            Next


            Dim dtGrmMomParentSrc As New DataTable
            Dim drGrmMomParentSrc As DataRow

            ' Mothers ('M') of the same section are stored as Type 2, matching the first
            ' applicant's parent handling.
            qry = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & iDocNo & " AND section = 1 and rec_type = 'M'"
            cmdIns.CommandText = qry
            daSrc.SelectCommand = cmdIns
            daSrc.Fill(dtGrmMomParentSrc)

            For Each drGrmMomParentSrc In dtGrmMomParentSrc.Rows

                Dim fName As String = ""
                Dim mName As String = ""
                Dim lName As String = ""

                If Not IsDBNull(drGrmMomParentSrc.Item("FirstName")) Then
                    fName = Trim(drGrmMomParentSrc.Item("FirstName"))
                End If

                If Not IsDBNull(drGrmMomParentSrc.Item("MiddleName")) Then
                    mName = Trim(drGrmMomParentSrc.Item("MiddleName"))
                End If

                If Not IsDBNull(drGrmMomParentSrc.Item("LastName")) Then
                    lName = Trim(drGrmMomParentSrc.Item("LastName"))
                End If

                If Not String.IsNullOrEmpty(lName) Then
                    qry = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & partyID2 & ", '" & SqlSafe(fName) & "', '" & SqlSafe(mName) & "', '" & SqlSafe(lName) & "', " & 2 & ")"
                    cmdDest.CommandText = qry
                    cmdDest.ExecuteNonQuery()
                End If
            Next


            'WITNESS
            Dim witness1 As String = String.Empty
            Dim witness2 As String = String.Empty
            ' The witness columns are read without the dmarr guard, but NULL handling is the same:
            ' a NULL leaves the empty string.
            If Not IsDBNull(drSrc.Item("Witness 1")) Then
                witness1 = Trim(drSrc.Item("Witness 1"))
            End If

            If Not IsDBNull(drSrc.Item("Witness 2")) Then
                witness2 = Trim(drSrc.Item("Witness 2"))
            End If

            ' Each witness is inserted only when its name is non-empty, so a blank first witness
            ' does not stop the second. Both are stored with Type 1 against the current licID.
            If Not String.IsNullOrEmpty(witness1) Then
                qry = "INSERT INTO MarriageWitnesses ([Name],[LicenseID], [Type]) VALUES ('" & SqlSafe(witness1) & "', " & _
                                                        licID & ", " & _
                                                        1 & ")"

                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()
            End If

            If Not String.IsNullOrEmpty(witness2) Then
                qry = "INSERT INTO MarriageWitnesses ([Name], [LicenseID], [Type]) VALUES ('" & SqlSafe(witness2) & "', " & _
                                                        licID & ", " & _
                                                        1 & ")"

                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()
            End If

            ' The official's name, title, address and credentials location are gathered first and
            ' then written together as one witness row.
            Dim name1 As String = String.Empty
            If Not IsDBNull(drSrc.Item("Official 1: Name")) Then
                name1 = Trim(drSrc.Item("Official 1: Name"))
            End If

            Dim title1 As String = String.Empty
            If Not IsDBNull(drSrc.Item("Official 1: Title")) Then
                title1 = Trim(drSrc.Item("Official 1: Title"))
            End If

            Dim address1 As String = String.Empty
            If Not IsDBNull(drSrc.Item("Official 1: Address")) Then
                address1 = Trim(drSrc.Item("Official 1: Address"))
            End If

            Dim creds1 As String = String.Empty
            If Not IsDBNull(drSrc.Item("Official 1: Credentials Stored At")) Then
                creds1 = Trim(drSrc.Item("Official 1: Credentials Stored At"))
            End If

            ' The official row is written when any of address, name or title is non-empty. A row
            ' with only a credentials location is not written. The official is stored with Type 4,
            ' and the credentials text goes into CredentialsRecorded.
            If Not String.IsNullOrEmpty(address1) Or Not String.IsNullOrEmpty(name1) Or Not String.IsNullOrEmpty(title1) Then
                qry = "INSERT INTO MarriageWitnesses ([LicenseID], [Name], [Title], [Street], [Type], [CredentialsRecorded]) VALUES (" & licID & ", '" & SqlSafe(name1) & "', '" & SqlSafe(title1) & "', '" & SqlSafe(address1) & "', " & 4 & ", '" & SqlSafe(creds1) & "')"
                cmdDest.CommandText = qry
                cmdDest.ExecuteNonQuery()
            End If

        Loop

        ' The reader is closed only after the last row, because the loop reads every field from
        ' it. The three commands are disposed afterwards, and both connections are left open for
        ' the caller.
        drSrc.Close()
        cmdSrc.Dispose()
        cmdIns.Dispose()
        cmdDest.Dispose()
    End Sub

End Class
