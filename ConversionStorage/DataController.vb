''' <summary>
''' The conversion's way into the destination database. The program sets ConnectionString before
''' a conversion; every store call then opens its own connection on it, inserts its rows and
''' closes it, so each row is committed before the call returns.
''' </summary>
Public Class DataController

    Public Shared Property ConnectionString As String

    Public Shared ReadOnly Property Instruments As New InstrumentStore
    Public Shared ReadOnly Property Receipts As New ReceiptStore
    Public Shared ReadOnly Property Documents As New DocumentStore
    Public Shared ReadOnly Property EventLogProvider As New EventLogStore
    Public Shared ReadOnly Property DocumentInstruments As New DocumentInstrumentStore
    Public Shared ReadOnly Property ReceiptItems As New ReceiptItemStore
    Public Shared ReadOnly Property Transactions As New TransactionStore
    Public Shared ReadOnly Property Legals As New LegalStore
    Public Shared ReadOnly Property Parties As New PartyStore
    Public Shared ReadOnly Property MarriageLicenses As New MarriageLicenseStore
    Public Shared ReadOnly Property MarriageParties As New MarriagePartyStore
    Public Shared ReadOnly Property Images As New ImageStore

End Class
