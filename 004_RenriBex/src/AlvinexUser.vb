''' <summary>
''' Reads and creates rows of the [User] table by building SQL text and running it through
''' SQLServerHelper. The two lookups filter on ClientID alone or on ClientID plus UserName. AddUser
''' first calls the UserName lookup to refuse a duplicate, then inserts the row and reads back the
''' new identity. Text values pass through SqlEscape before they are placed inside quotes, and
''' results come back as a DataTable or as a PFDataResponse carrying a return code.
''' </summary>
Public Class AlvinexUser

    Public Function GetUsersForClient(ConnectionString As String, ClientID As Integer) As DataTable
        ' ClientID is an Integer, so only digits reach the SQL text; a client with no users yields
        ' an empty table, not Nothing.
        Dim strsql As String = "select U.ClientID, U.UserID, U.IsActive, U.IsAdmin, U.UserName, U.EncryptedPassword, U.Salutation, U.FirstName, U.MiddleName, U.LastName, U.Suffix, U.Email " &
            "From [User] U " &
            "where U.ClientID = " & ClientID.ToString & " "
        Dim sqlh As New SQLServerHelper
        Return sqlh.GetDataTable(ConnectionString, strsql)
    End Function

    Public Function GetUserForClientAndUserName(ConnectionString As String, ClientID As Integer, UserName As String) As DataTable
        Dim strsql As String = "select U.ClientID, U.UserID, U.IsActive, U.IsAdmin, U.UserName, U.EncryptedPassword, U.Salutation, U.FirstName, U.MiddleName, U.LastName, U.Suffix, U.Email " &
            "From [User] U " &
            "where U.ClientID = " & ClientID.ToString & " and U.UserName = '" & SqlEscape(UserName) & "' "
        Dim sqlh As New SQLServerHelper
        Return sqlh.GetDataTable(ConnectionString, strsql)
    End Function

    Public Function AddUser(ConnectionString As String, ClientID As Integer, FirstName As String, MiddleName As String, LastName As String,
                             Suffix As String, Salutation As String, Email As String, UserName As String, Password As String, IsAdmin As Boolean,
                               IsActive As Boolean) As PFDataResponse

        ' Uniqueness is checked within one client only, so the same UserName may exist under
        ' another ClientID.
        Dim dtExists As DataTable = GetUserForClientAndUserName(ConnectionString, ClientID, UserName)
        Dim PFDataResponse As New PFDataResponse
        If dtExists.Rows.Count > 0 Then
            ' A return code of -1 marks a duplicate name; -2 below marks an insert that returned
            ' no numeric identity.
            PFDataResponse.ReturnCode = -1
            PFDataResponse.ReturnDataAsInteger = -1
            PFDataResponse.ErrorMessage = "The UserName '" & UserName & "' already exists."
            Return PFDataResponse
        End If
        ' With no column list, the values must follow the table's column order. SQL Server hashes
        ' the password with HASHBYTES SHA2_256, and the trailing SELECT @@IDENTITY returns the new
        ' key as the first cell.
        Dim strsql As String = "insert into [User] values (" & ClientID.ToString & ", '" & SqlEscape(FirstName) & "', '" & SqlEscape(MiddleName) & "', '" & SqlEscape(LastName) & "', '" & SqlEscape(Suffix) & "', '" & SqlEscape(Salutation) & "', '" _
            & SqlEscape(Email) & "', '" & SqlEscape(UserName) & "', HASHBYTES('SHA2_256', '" & SqlEscape(Password) & "'), " & If(IsAdmin, "1", "0") & ", " & If(IsActive, "1", "0") & ") SELECT @@IDENTITY "
        Dim sqlh As New SQLServerHelper
        dtExists = sqlh.GetDataTable(ConnectionString, strsql)
        If IsNumeric(dtExists(0)(0)) Then
            PFDataResponse.ReturnCode = 0
            ' Example: an identity of 42 gives ReturnCode 0 and ReturnDataAsInteger 42.
            PFDataResponse.ReturnDataAsInteger = Int(dtExists(0)(0))
        Else
            PFDataResponse.ReturnCode = -2
            PFDataResponse.ReturnDataAsInteger = -1
            PFDataResponse.ErrorMessage = "Error creating User in database."
        End If
        Return PFDataResponse
    End Function

    Private Function SqlEscape(ByVal value As String) As String
        ' Doubling each single quote is how T-SQL writes a quote inside a string literal.
        Return Replace(value, "'", "''")
    End Function

End Class
