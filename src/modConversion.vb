Imports System.Data.SqlClient

''' <summary>
''' Lookups and small helpers shared by the conversion routines. Every lookup runs on the
''' destination connection it is given and answers 0 when nothing matches.
''' </summary>
Module modConversion

    ''' <summary>
    ''' Makes text safe inside a quoted T-SQL literal by doubling its single quotes.
    ''' </summary>
    Public Function SqlSafe(ByVal text As String) As String
        Return Replace(text & "", "'", "''")
    End Function

    ''' <summary>
    ''' Runs a one-value query with its parameters given as name, value pairs.
    ''' </summary>
    Private Function GetScalar(ByVal con As SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Dim cmd As New SqlCommand(sql, con)
        Dim i As Integer

        For i = 0 To values.Length - 1 Step 2
            cmd.Parameters.AddWithValue(values(i), values(i + 1))
        Next

        GetScalar = cmd.ExecuteScalar
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The destination DocID that ConversionKey links to a source document number.
    ''' </summary>
    Public Function GetKeyId(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        Return Val(GetScalar(con, "SELECT DocID FROM ConversionKey WHERE DocumentID = @docNumber", "@docNumber", docNumber & "") & "")
    End Function

    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        Return Val(GetScalar(con, "SELECT DocID FROM Documents WHERE DocNumber = @docNumber", "@docNumber", docNumber & "") & "")
    End Function

    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String, ByVal deptID As Integer) As Integer
        Return Val(GetScalar(con, "SELECT DocID FROM Documents WHERE DocNumber = @docNumber AND DepartmentID = @deptID", _
                             "@docNumber", docNumber & "", "@deptID", deptID) & "")
    End Function

    Public Function GetCityIDByCode(ByVal con As SqlConnection, ByVal code As String) As Integer
        Return Val(GetScalar(con, "SELECT CityID FROM Cities WHERE CityCode = @code", "@code", code & "") & "")
    End Function

    Public Function GetSubIDByCode(ByVal con As SqlConnection, ByVal code As String, ByVal cityID As Integer) As Integer
        Return Val(GetScalar(con, "SELECT SubdivisionID FROM Subdivisions WHERE SubCode = @code AND CityID = @cityID", _
                             "@code", code & "", "@cityID", cityID) & "")
    End Function

    Public Function GetInstIDByCode(ByVal con As SqlConnection, ByVal code As String) As Integer
        Return Val(GetScalar(con, "SELECT InstrumentID FROM Instruments WHERE Code = @code", "@code", code & "") & "")
    End Function

    Public Function GetUserID(ByVal con As SqlConnection, ByVal login As String) As Integer
        Return Val(GetScalar(con, "SELECT UserID FROM Users WHERE LoginName = @login", "@login", login & "") & "")
    End Function

    Public Function GetReceiptCount(ByVal con As SqlConnection) As Integer
        Return Val(GetScalar(con, "SELECT COUNT(*) FROM Receipts") & "")
    End Function

    ''' <summary>
    ''' Whether the destination already holds the ConversionKey table.
    ''' </summary>
    Public Function HasKeyTable(ByVal con As SqlConnection) As Boolean
        Return Val(GetScalar(con, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name", "@name", "ConversionKey") & "") > 0
    End Function

    ''' <summary>
    ''' The grantee (PartyType 2) of the document with the given sort order.
    ''' </summary>
    Public Function GetPartyID(ByVal con As SqlConnection, ByVal docID As Integer, ByVal grec As Integer) As Integer
        Return Val(GetScalar(con, "SELECT PartyID FROM Parties WHERE DocumentID = @docID AND PartyType = 2 AND SortOrder = @grec", _
                             "@docID", docID, "@grec", grec) & "")
    End Function

    Public Function GetRecordDate(ByVal con As SqlConnection, ByVal docID As Integer) As String
        Return GetScalar(con, "SELECT RecordDateTime FROM Documents WHERE DocID = @docID", "@docID", docID) & ""
    End Function

    Public Function GetDepartmentID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return Val(GetScalar(con, "SELECT DepartmentID FROM Departments WHERE DepartmentName = @name", "@name", name & "") & "")
    End Function

    Public Function GetStateID(ByVal con As SqlConnection, ByVal state As String) As Integer
        Return Val(GetScalar(con, "SELECT StateID FROM States WHERE Abbreviation = @state", "@state", state & "") & "")
    End Function

    Public Function GetEndReasonID(ByVal con As SqlConnection, ByVal reason As String) As Integer
        Return Val(GetScalar(con, "SELECT EndReasonID FROM MarriageEndReasons WHERE Reason = @reason", "@reason", reason & "") & "")
    End Function

    Public Function GetRaceID(ByVal con As SqlConnection, ByVal race As String) As Integer
        Return Val(GetScalar(con, "SELECT RaceID FROM MarriageRaces WHERE Race = @race", "@race", race & "") & "")
    End Function

    ''' <summary>
    ''' This computer's name, stored as the event log's workstation.
    ''' </summary>
    Public Function GetMachineName() As String
        Return Environment.MachineName
    End Function

End Module
