''' <summary>
''' Checks a user's access against Rent Manager: it signs users in, loads role assignments and role
''' lists through RentManagerAPIHelper, resolves user IDs by name, and reads a client's module list
''' from SQL Server. GetUserRoles and GetRoles build a query path, fetch the data, run
''' PFResponse.ProcessRMAPIError, and convert the JSON array into a DataTable with fixed columns,
''' leaving the table empty unless ReturnCode is 0 and a body came back. HasRole and HasModule only
''' read the UserRoles and ClientModules properties, so callers must fill those tables first;
''' nothing in this class assigns them.
''' </summary>
Public Class Security
    Public Property CurrentUserID As Integer
    Public Property CurrentUserName As String
    Public Property CurrentPassword As String
    Public Property APIToken As String
    ' These hold the roles for the currently logged in user. Not the search capability.
    Public Property UserRoles As DataTable
    ' These hold the list of modules for the given client.
    Public Property ClientModules As DataTable


    ''' <summary>
    ''' Copies the arguments into an authorization model and returns AuthorizeUser's string result
    ''' unchanged; the non-async counterpart of AuthenticateRentManagerUserAsync.
    ''' </summary>
    Public Function AuthenticateRentManagerUser(ByVal RestURL As String, ByVal RentManagerLocationID As Integer, ByVal UserID As String, ByVal Password As String) As String
        Dim AuthorizationModel As New RentManagerUserAuthorizationModel
        Dim RMAPIHelper As New RentManagerAPIHelper

        AuthorizationModel.UserName = UserID
        AuthorizationModel.Password = Password
        AuthorizationModel.LocationID = RentManagerLocationID

        Return RMAPIHelper.AuthorizeUser(RestURL, AuthorizationModel)
    End Function

    Public Function GetUserRoles(ByVal RestURL As String, ByVal APIToken As String, ByVal UserID As Integer) As DataTable
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFResponse As New PFDataResponse
        Dim FinalQuery As String
        Dim RMResponse As RMAPIResponse
        Dim ReturnTable As New DataTable

        ' The embeds pull the related Role and User objects into each row so Role.Name and
        ' User.Username can be selected in the same call.
        FinalQuery = "/Users/" & UserID.ToString() & "/UserRoles?embeds=Role,User&fields=Role.Name,RoleID,User.Username,UserID,UserRoleID"
        RMResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, FinalQuery)

        PFResponse.ProcessRMAPIError(RMResponse, False)

        ReturnTable.Columns.Add("UserID", Type.GetType("System.Int32"))
        ReturnTable.Columns.Add("UserName", Type.GetType("System.String"))
        ReturnTable.Columns.Add("UserRoleID", Type.GetType("System.Int32"))
        ReturnTable.Columns.Add("RoleID", Type.GetType("System.Int32"))
        ' This column receives the embedded role's Name, not a person's surname.
        ReturnTable.Columns.Add("LastName", Type.GetType("System.String"))

        If PFResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMResponse.ReturnData) Then
            Dim ResultArray As Newtonsoft.Json.Linq.JArray
            Dim ResultRow As Newtonsoft.Json.Linq.JObject
            Dim UserObject As Newtonsoft.Json.Linq.JObject
            Dim RoleObject As Newtonsoft.Json.Linq.JObject
            Dim NewDataRow As DataRow


            ResultArray = Newtonsoft.Json.Linq.JArray.Parse(RMResponse.ReturnData)

            For Each ResultRow In ResultArray
                NewDataRow = ReturnTable.NewRow()
                NewDataRow("UserID") = ResultRow("UserID")
                NewDataRow("UserRoleID") = ResultRow("UserRoleID")
                NewDataRow("RoleID") = ResultRow("RoleID")
                ' When the User or Role embed is absent the lookup is Nothing and the matching
                ' cell stays DBNull instead of failing.
                UserObject = ResultRow("User")
                If Not IsNothing(UserObject) Then
                    NewDataRow("UserName") = UserObject("Username")
                End If
                RoleObject = ResultRow("Role")
                If Not IsNothing(RoleObject) Then
                    NewDataRow("LastName") = RoleObject("Name")
                End If
                ReturnTable.Rows.Add(NewDataRow)
            Next
        End If

        Return ReturnTable
    End Function
    Public Function GetUserIDForUserName(ByVal RestURL As String, ByVal APIToken As String, ByVal UserName As String) As Integer
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFResponse As New PFDataResponse
        Dim FinalQuery As String
        Dim RMResponse As RMAPIResponse
        Dim ResultArray As Newtonsoft.Json.Linq.JArray
        Dim ResultRow As Newtonsoft.Json.Linq.JObject

        ' The user name is appended as given, with no quoting or encoding in this method.
        FinalQuery = "/Users?filters=Username,eq," & UserName
        RMResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, FinalQuery)

        PFResponse.ProcessRMAPIError(RMResponse, False)

        ' Returns -1 when the call reports an error or the body is empty; otherwise only the first
        ' matching user's ID is used.
        If PFResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMResponse.ReturnData) Then
            ResultArray = Newtonsoft.Json.Linq.JArray.Parse(RMResponse.ReturnData)
            ResultRow = ResultArray(0)
            Return CInt(ResultRow("UserID"))
        End If

        Return -1

    End Function
    ''' <summary>
    ''' Counts matching rows in the cached UserRoles table; e.g. with roles 3 and 7 loaded,
    ''' HasRole(7) counts 1 and returns True while HasRole(5) counts 0 and returns False. UserRoles
    ''' must be assigned before calling.
    ''' </summary>
    Public Function HasRole(ByVal RoleID As Integer) As Boolean

        If CInt(UserRoles.Compute("Count(RoleID)", "RoleID = " & RoleID.ToString())) <= 0 Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Unlike HasRole, this fetches a fresh role list on each call, so a failed API request gives
    ''' an empty table and returns False.
    ''' </summary>
    Public Function HasRoleForUser(ByVal RestURL As String, ByVal APIToken As String, ByVal UserID As Integer, ByVal RoleID As Integer) As Boolean

        If CInt(GetUserRoles(RestURL, APIToken, UserID).Compute("Count(RoleID)", "RoleID = " & RoleID.ToString())) <= 0 Then
            Return False
        End If

        Return True
    End Function
    Public Function GetClientModules(ByVal ConnectionString As String, ByVal ClientID As Integer) As DataTable
        Dim SQLServerHelper As New SQLServerHelper
        Dim SQLQuery As String

        ' Returns ClientID and ModuleID columns, the shape HasModule expects when the result is
        ' stored in ClientModules.
        SQLQuery = "select CM.ClientID, CM.ModuleID From ClientModule CM Where CM.ClientID = " & ClientID.ToString() & " "

        Return SQLServerHelper.GetDataTable(ConnectionString, SQLQuery)
    End Function
    Public Function HasModule(ByVal ModuleID As Integer) As Boolean

        ' Same counting rule as HasRole, over ClientModules, which must be assigned first.
        If CInt(ClientModules.Compute("Count(ModuleID)", "ModuleID = " & ModuleID.ToString())) <= 0 Then
            Return False
        End If

        Return True
    End Function
    Public Function GetRoles(ByVal RestURL As String, ByVal APIToken As String, Optional ByVal ActiveOnly As Boolean = True) As DataTable
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFResponse As New PFDataResponse
        Dim FinalQuery As String
        Dim RMResponse As RMAPIResponse
        Dim ReturnTable As New DataTable

        ' With ActiveOnly False the filter is dropped and inactive roles are listed too.
        FinalQuery = "/Roles/Search?fields=Name,RoleID" & If(ActiveOnly, "&filterExpression=IsActive,eq,true", String.Empty)
        RMResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, FinalQuery)

        PFResponse.ProcessRMAPIError(RMResponse, False)

        ReturnTable.Columns.Add("RoleID", Type.GetType("System.Int32"))
        ReturnTable.Columns.Add("RoleName", Type.GetType("System.String"))

        If PFResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMResponse.ReturnData) Then
            Dim ResultArray As Newtonsoft.Json.Linq.JArray
            Dim ResultRow As Newtonsoft.Json.Linq.JObject
            Dim NewDataRow As DataRow

            ResultArray = Newtonsoft.Json.Linq.JArray.Parse(RMResponse.ReturnData)

            For Each ResultRow In ResultArray
                NewDataRow = ReturnTable.NewRow()
                NewDataRow("RoleID") = ResultRow("RoleID")
                NewDataRow("RoleName") = ResultRow("Name")
                ReturnTable.Rows.Add(NewDataRow)
            Next
        End If

        Return ReturnTable

    End Function
    ''' <summary>
    ''' Same steps as AuthenticateRentManagerUser but awaits AuthorizeUserAsync and returns its
    ''' string as the task result.
    ''' </summary>
    Public Async Function AuthenticateRentManagerUserAsync(ByVal RestURL As String, ByVal RentManagerLocationID As Integer, ByVal UserID As String, ByVal Password As String) As Task(Of String)
        Dim AuthorizationModel As New RentManagerUserAuthorizationModel
        Dim RMAPIHelper As New RentManagerAPIHelper

        AuthorizationModel.UserName = UserID
        AuthorizationModel.Password = Password
        AuthorizationModel.LocationID = RentManagerLocationID

        Return Await RMAPIHelper.AuthorizeUserAsync(RestURL, AuthorizationModel)
    End Function
End Class
