''' <summary>
''' Reads and updates client records in SQL Server, building each statement as text and running it
''' through a new SQLServerHelper with the caller's connection string. Both read methods join Client
''' to its Company and that company's State, so each returned row carries columns from all three
''' tables. Address changes are written to the Company row linked to the client, not to Client
''' itself, using the values carried by the nested Address class. The methods keep no state between
''' calls, so they can be called in any order.
''' </summary>
Public Class Client
    ''' <summary>
    ''' Carries the new values for UpdateClientAddress; Zip is written to the Company PostalCode
    ''' column and StateID is written as a bare number.
    ''' </summary>
    Public Class Address
        Public Property CompanyName As String
        Public Property Street1 As String
        Public Property City As String
        Public Property StateID As Integer
        Public Property Zip As String

    End Class
#Region "Properties"
    ''' <summary>
    ''' Declared without an As clause and holds the fixed text ClientID.
    ''' </summary>
    Public ReadOnly Property RegistryNameClientID = "ClientID"

#End Region
#Region "Methods"
    Public Function GetClient(ByVal ConnectionString As String,
                              ByVal ClientID As Integer) As DataTable

        Dim sh As New SQLServerHelper
        ' Inner joins drop a client whose company or company state has no matching row. ClientID
        ' is an Integer, so only its digits and sign enter the query text.
        Dim sql = "select * from Client C " &
                   "inner join Company CY On CY.CompanyID = C.CompanyID " &
                   "inner join State ST on CY.StateID = ST.StateID " &
                   "where C.ClientID = " & ClientID.ToString & " "
        Return sh.GetDataTable(ConnectionString, sql)

    End Function
    Public Function GetClients(ByVal ConnectionString As String,
                               Optional ByVal IntegrationPartnersOnly As Boolean = False) As DataTable

        Dim sh As New SQLServerHelper
        ' With the default False there is no where clause and every joined client is returned;
        ' True keeps only rows where IsIntegrationPartner = 1.
        Dim sql = "select * from Client C " &
                   "inner join Company CY On CY.CompanyID = C.CompanyID " &
                   "inner join State ST on CY.StateID = ST.StateID " & If(IntegrationPartnersOnly, "where C.IsIntegrationPartner = 1 ", String.Empty)
        Return sh.GetDataTable(ConnectionString, sql)

    End Function
    Public Function SetLastCreditCardReconcileIDBilled(ByVal ConnectionString As String,
                                                       ByVal ClientID As Integer,
                                                       ByVal LastCreditCardReconcileIDBilled As Integer) As Integer

        Dim sh As New SQLServerHelper
        ' Overwrites this one column for the given client and passes back whatever
        ' ExecuteSQLStatement returns.
        Dim sql = "update Client SET LastCreditCardReconcileIDBilled = " & LastCreditCardReconcileIDBilled.ToString & " " &
                  "WHERE ClientID = " & ClientID.ToString
        Return sh.ExecuteSQLStatement(ConnectionString, sql)

    End Function
    Public Function UpdateQBDesktopCustomerID(ByVal ConnectionString As String,
                                              ByVal ClientID As Integer,
                                              ByVal QBDesktopCustomerID As String) As Integer

        ' Nothing is stored as an empty string rather than NULL, and single quotes are doubled, so
        ' O'Neil becomes 'O''Neil' inside the literal.
        Dim sql = "Update Client Set QBDesktopCustomerID = '" & If(QBDesktopCustomerID, String.Empty).Replace("'", "''") & "' Where ClientID = " & ClientID.ToString

        Dim sh As New SQLServerHelper
        Return sh.ExecuteSQLStatement(ConnectionString, sql)

    End Function
    Public Function UpdateClientAddress(ByVal ConnectionString As String,
                                        ByVal ClientID As Integer,
                                        ByVal NewAddress As Client.Address) As PFDataResponse

        Dim sql As String
        Dim response As New PFDataResponse
        Dim sh As New SQLServerHelper

        ' The subquery finds the client's CompanyID; if no client has that ClientID it yields NULL
        ' and no Company row matches.
        sql = "Update Company Set " &
              "CompanyName = " & sh.PrepareStringNullOrEmpty(NewAddress.CompanyName) & "," &
              "Street1 = " & sh.PrepareStringNullOrEmpty(NewAddress.Street1) & "," &
              "City = " & sh.PrepareStringNullOrEmpty(NewAddress.City) & "," &
              "StateID = " & NewAddress.StateID & "," &
              "PostalCode = " & sh.PrepareStringNullOrEmpty(NewAddress.Zip) & " " &
              "Where CompanyID = " &
              "(Select CompanyID From Client CL Where CL.ClientID = " & ClientID.ToString & ")"

        ' Errors are not thrown to the caller: ReturnCode 0 means the statement ran without an
        ' exception, otherwise it holds the exception's HResult and ErrorMessage its text.
        Try
            sh.ExecuteSQLStatement(ConnectionString, sql)
            response.ReturnCode = 0
            response.ErrorMessage = String.Empty
        Catch ex As Exception
            response.ReturnCode = ex.HResult
            response.ErrorMessage = ex.Message
        End Try

        Return response

    End Function

#End Region

End Class
