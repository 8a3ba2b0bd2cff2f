''' <summary>
''' Turns lists of named raw field values into cleaned customer and document records. Each Clean
''' method walks the DirtyFieldData list once, picks a branch by FieldName, and copies SingleValue
''' into the matching property of a new result object. Text longer than the column width is cut, and
''' the full original is logged through frmMain.WriteLogEntry. Field order matters: log lines use
''' the customer name or document number only when that field came earlier in the list, and a
''' repeated field name overwrites the earlier value. Names with no branch are skipped, and
''' properties never reached keep the result type's defaults.
''' </summary>
Public Class CustomerTextCleaner

    ''' <summary>
    ''' Field names must match the Case strings exactly. SingleValue must not be Nothing for any
    ''' handled text field, because its Length is read directly. Each cap keeps the leading
    ''' characters, so a 53-character city keeps its first 50.
    ''' </summary>
    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpCustomer
        Dim cleanedUpCust As New CleanedUpCustomer

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "CustomerName"
                    Dim custname As String = dirtyField.SingleValue
                    If custname.Length > 50 Then
                        ' The customer name is logged before it is truncated and without a prefix,
                        ' because it becomes the prefix for the other fields' log lines.
                        frmMain.WriteLogEntry("Truncating customer " + custname)
                        custname = custname.Substring(0, 50)
                    End If
                    cleanedUpCust.CustName = custname

                Case "Address1"
                    Dim address1 As String = dirtyField.SingleValue
                    If address1.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating address1 " + address1)
                        address1 = address1.Substring(0, 50)
                    End If
                    cleanedUpCust.Address1 = address1

                Case "Address2"
                    Dim address2 As String = dirtyField.SingleValue
                    If address2.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating address2 " + address2)
                        address2 = address2.Substring(0, 50)
                    End If
                    cleanedUpCust.Address2 = address2

                Case "City"
                    Dim city As String = dirtyField.SingleValue
                    If city.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating city " + city)
                        city = city.Substring(0, 50)
                    End If
                    cleanedUpCust.City = city

                Case "State"
                    Dim state As String = dirtyField.SingleValue
                    ' State keeps two characters: "TX" passes unchanged, while "Texas" becomes
                    ' "Te".
                    If state.Length > 2 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating state " + state)
                        state = state.Substring(0, 2)
                    End If
                    cleanedUpCust.State = state

                Case "Zip"
                    Dim zip As String = dirtyField.SingleValue
                    ' Zip allows 10 characters, which fits "12345-6789"; anything longer keeps its
                    ' first 10.
                    If zip.Length > 10 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncting zip " + zip)
                        zip = zip.Substring(0, 10)
                    End If
                    cleanedUpCust.Zip = zip

                Case "Phone"
                    Dim phone As String = dirtyField.SingleValue
                    If phone.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating phone number " + phone)
                        phone = phone.Substring(0, 50)
                    End If
                    cleanedUpCust.Phone = phone

                Case "Fax"
                    Dim fax As String = dirtyField.SingleValue
                    If fax.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating fax " + fax)
                        fax = fax.Substring(0, 50)
                    End If
                    cleanedUpCust.Fax = fax

                Case "Email"
                    Dim email As String = dirtyField.SingleValue
                    If email.Length > 50 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating e-mail " + email)
                        email = email.Substring(0, 50)
                    End If
                    cleanedUpCust.Email = email

                ' Visual Basic cases do not fall through. Credit, Debit, Limit, Active,
                ' AccountType and PrintReturnLabels each match an empty case and are dropped, and
                ' only ExternalID reaches the code below.
                Case "Credit"
                Case "Debit"
                Case "Limit"
                Case "Active"
                Case "AccountType"
                Case "PrintReturnLabels"
                Case "ExternalID"
                    Dim extid As String = dirtyField.SingleValue
                    ' ExternalID is capped at 20 characters instead of 50.
                    If extid.Length > 20 Then
                        frmMain.WriteLogEntry(cleanedUpCust.CustName + "> truncating ExternalID " + extid)
                        extid = extid.Substring(0, 20)
                    End If
                    cleanedUpCust.ExternalID = extid

                ' Contact and Notes are matched but set nothing on the result.
                Case "Contact"
                Case "Notes"

            End Select
        Next

        Return cleanedUpCust

    End Function

End Class

''' <summary>
''' Holds one raw field: its name, a type tag, and either a single text value or a list of values.
''' The cleaners here read only FieldName and SingleValue.
''' </summary>
Public Class DirtyFieldData

    Public Sub New()
        ' Values starts as an empty list, so callers can add to it without a null check unless the
        ' setter replaces it with Nothing.
        _values = New List(Of String)
    End Sub

    Public Property FieldName() As String
        Get
            Return _fieldName
        End Get
        Set(value As String)
            _fieldName = value
        End Set
    End Property
    Private _fieldName As String

    Public Property DataType() As ConvertedDataType
        Get
            Return _dataType
        End Get
        Set(value As ConvertedDataType)
            _dataType = value
        End Set
    End Property
    Private _dataType As ConvertedDataType


    Public Property SingleValue() As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
        End Set
    End Property
    Private _value As String

    Public Property Values() As List(Of String)
        Get
            Return _values
        End Get
        Set(value As List(Of String))
            _values = value
        End Set
    End Property
    Private _values As List(Of String)

    ''' <summary>
    ''' Maps a one-letter code to ConvertedDataType: "n" gives Numeric, "d" gives Date and "x" gives
    ''' Null. "s", any other text and Nothing all give String. It returns the value without setting
    ''' DataType, so the caller must assign it.
    ''' </summary>
    Public Function ConvertDataType(dataType As String) As ConvertedDataType

        Select Case dataType

            Case "s"
                Return ConvertedDataType.String
            Case "n"
                Return ConvertedDataType.Numeric
            Case "d"
                Return ConvertedDataType.Date
            Case "x"
                Return ConvertedDataType.Null
            Case Else
                Return ConvertedDataType.String
        End Select

    End Function


End Class


Public Class DocumentTextCleaner

    Public Shared Function Clean(dirtyFields As List(Of DirtyFieldData)) As CleanedUpDocument
        ' Holds the DocNumber value once that field is seen and prefixes every later log line.
        ' Before that the prefix is empty, because Visual Basic concatenates Nothing as an empty
        ' string.
        Dim docnumber As String = Nothing
        Dim cleanedupdoc As New CleanedUpDocument

        For Each dirtyfield In dirtyFields
            Dim dirtyFieldName As String = dirtyfield.FieldName
            Select Case dirtyFieldName

                Case "DocNumber"
                    docnumber = dirtyfield.SingleValue
                    cleanedupdoc.DocNumber = docnumber

                Case "InstrumentCode"
                    Dim inst As String = dirtyfield.SingleValue
                    ' Appending String.Empty turns a Nothing code into an empty string, so this
                    ' branch never leaves Instrument as Nothing.
                    cleanedupdoc.Instrument = inst + String.Empty

                Case "InstrumentName"
                    Dim instname As String = dirtyfield.SingleValue
                    cleanedupdoc.InstrumentName = instname

                Case "DocumentDate"
                    ' A Nothing document date skips the branch and leaves DocDate at its default.
                    ' A date that is present but invalid sets DocDate to Nothing explicitly.
                    If dirtyfield.SingleValue IsNot Nothing Then
                        Dim docdate As String = dirtyfield.SingleValue.ToString

                        ' IsDate and Year parse the text as a date, and the year must be above
                        ' 1800: 1/1/1800 is rejected, while 1/1/1801 is kept.
                        If IsDate(docdate) AndAlso Year(docdate) > 1800 Then
                            cleanedupdoc.DocDate = dirtyfield.SingleValue
                        Else
                            frmMain.WriteLogEntry(docnumber + "> Invalid document date " & docdate)
                            cleanedupdoc.DocDate = Nothing
                        End If

                    End If

                Case "RecordDate"
                    ' A RecordDate field must carry a value, because ToString is called on it
                    ' directly. Unparsable dates and dates before 1801 fall back to 1/1/1900
                    ' instead of Nothing.
                    Dim recordDate As String = dirtyfield.SingleValue.ToString

                    If IsDate(recordDate) AndAlso Year(recordDate) > 1800 Then
                        cleanedupdoc.RecordDateTime = dirtyfield.SingleValue
                    Else
                        frmMain.WriteLogEntry(docnumber + "> Invalid record date " & recordDate & ". Defaulting to 1/1/1900.")
                        ' The text 1/1/1900 reads as January 1 in both month-first and day-first
                        ' cultures, so DateValue gives the same date either way.
                        cleanedupdoc.RecordDateTime = DateValue("1/1/1900")
                    End If

                Case "ReturnTo"
                    Dim returnto As String = dirtyfield.SingleValue
                    If returnto.Length > 50 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating return name " & returnto)
                        returnto = returnto.Substring(0, 50)
                    End If
                    cleanedupdoc.ReturnTo = returnto

                Case "ReturnAdd1"
                    Dim returnadd1 As String = dirtyfield.SingleValue
                    If returnadd1.Length > 50 Then
                        frmMain.WriteLogEntry(docnumber + "> trunating return address 1 " & returnadd1)
                        returnadd1 = returnadd1.Substring(0, 50)
                    End If
                    cleanedupdoc.ReturnAdd1 = returnadd1

                Case "ReturnAdd2"
                    Dim returnadd2 As String = dirtyfield.SingleValue
                    If returnadd2.Length > 50 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating return address 2 " & returnadd2)
                        returnadd2 = returnadd2.Substring(0, 50)
                    End If
                    cleanedupdoc.ReturnAdd2 = returnadd2

                Case "ReturnCity"
                    Dim returncity As String = dirtyfield.SingleValue
                    If returncity.Length > 50 Then
                        frmMain.WriteLogEntry(docnumber + "> truncating city " + returncity)
                        returncity = returncity.Substring(0, 50)
                    End If
                    cleanedupdoc.ReturnCity = returncity

                ' ReturnState is copied with no length cap, unlike the customer State field.
                Case "ReturnState"
                    Dim returnstate As String = dirtyfield.SingleValue
                    cleanedupdoc.ReturnState = returnstate

                Case "ReturnZip"
                    Dim returnzip As String = dirtyfield.SingleValue
                    ' Only a zip of exactly nine characters is reshaped, and its digits are not
                    ' checked: "123456789" becomes "12345-6789". "12345" and "12345-6789" pass
                    ' unchanged, and Nothing or empty is stored as is.
                    If Not String.IsNullOrEmpty(returnzip) Then
                        If returnzip.Length = 9 Then
                            returnzip = Left(returnzip, 5) + "-" + Right(returnzip, 4)
                        End If
                    End If
                    cleanedupdoc.ReturnZip = returnzip

                ' The next four fields ignore their incoming value. Their presence alone sets
                ' Consideration to 0, Notes to empty, ReturnDate to Nothing and UserID to 1. If a
                ' field is absent, the result keeps its default.
                Case "Consideration"
                    cleanedupdoc.Consideration = 0


                Case "Notes"
                    cleanedupdoc.Notes = String.Empty

                Case "ReturnDate"
                    cleanedupdoc.ReturnDate = Nothing

                Case "UserID"
                    cleanedupdoc.UserID = 1

            End Select
        Next

        Return cleanedupdoc

    End Function

End Class

Public Class DocumentXmlCleaner

End Class
