' One store per destination table. Each column takes its member's name unless a pair of
' member name and column name is passed to InsertRows.

Public Class InstrumentStore
    ''' <summary>
    ''' Wraps the single instrument in an array, so InsertRows opens a connection for this one row
    ''' and commits it before returning.
    ''' </summary>
    Public Sub StoreInstrument(instrument As Domain.Instrument)
        InsertRows("Instruments", {instrument})
    End Sub
End Class

Public Class ReceiptStore
    Public Sub StoreReceipt(receipt As Domain.Receipt)
        InsertRows("Receipts", {receipt})
    End Sub
End Class

Public Class DocumentStore
    Public Sub StoreDocument(document As Domain.Document)
        ' Each pair gives the member name, then the column name; all other members keep their own
        ' names.
        InsertRows("Documents", {document},
                   "DocNum", "DocNumber",
                   "DeptID", "DepartmentID",
                   "RecDateTime", "RecordDateTime",
                   "DateCreated", "CreateDateTime")
    End Sub
End Class

Public Class EventLogStore
    ''' <summary>
    ''' The whole list shares one connection, and ItemType is written as its number, so Document is
    ''' stored as 2.
    ''' </summary>
    Public Sub StoreEventLogs(eventLogs As List(Of Domain.EventLog))
        InsertRows("EventLog", eventLogs, "WorkStation", "Workstation")
    End Sub
End Class

''' <summary>
''' IsPrimary is not a member, so a stored link takes the column's default.
''' </summary>
Public Class DocumentInstrumentStore
    Public Sub StoreDocumentInstrument(documentInstrument As Domain.DocumentInstrument)
        ' The second pair changes only the case of the name.
        InsertRows("DocInstruments", {documentInstrument},
                   "DocumentId", "DocID",
                   "InstrumentId", "InstrumentID")
    End Sub
End Class

Public Class ReceiptItemStore
    Public Sub StoreReceiptItems(receiptItems As List(Of Domain.ReceiptItem))
        InsertRows("ReceiptItems", receiptItems)
    End Sub
End Class

Public Class TransactionStore
    ''' <summary>
    ''' Each transaction becomes a row of its own, written in list order.
    ''' </summary>
    Public Sub StoreTransactions(transactions As List(Of Domain.Transaction))
        InsertRows("Transactions", transactions)
    End Sub
End Class

Public Class LegalStore
    Public Sub StoreLegal(legal As Domain.Legal)
        InsertRows("Legals", {legal}, "LegalSort", "Sort")
    End Sub
End Class

Public Class PartyStore
    Public Sub StoreParty(party As Domain.Party)
        InsertRows("Parties", {party})
    End Sub
End Class

Public Class MarriageLicenseStore
    ''' <summary>
    ''' An empty list still opens a connection but writes no row.
    ''' </summary>
    Public Sub StoreLicenses(licenses As List(Of Domain.MarriageLicense))
        InsertRows("MarriageLicenses", licenses)
    End Sub
End Class

Public Class MarriagePartyStore
    Public Sub StoreMarriageParties(parties As List(Of Domain.MarriageParty))
        InsertRows("MarriageParties", parties)
    End Sub
End Class

Public Class ImageStore
    ''' <summary>
    ''' ConvertImagesCyririoWY calls this once per page after the file is moved; like the other
    ''' stores, it returns no key for the new row.
    ''' </summary>
    Public Sub StoreImage(image As Domain.Image)
        InsertRows("Images", {image})
    End Sub
End Class
