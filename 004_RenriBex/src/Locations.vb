Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads locations from the API into a three-column table. Each parameterless overload returns a
''' single fixed "Default" row without calling the API.
''' </summary>
Public Class Locations

#Region "ReadData"
    Public Function GetLocation() As PFDataResponse

        ' A new instance is created only to reach the private table definition.
        Dim Locations As New Locations

        Dim L_ReturnTable As DataTable
        L_ReturnTable = Locations.GetLocationDataTableDef

        Dim L_NewRow As DataRow
        L_NewRow = L_ReturnTable.NewRow
        ' Values follow the column order of GetLocationDataTableDef: ID -1, with both name and
        ' friendly name set to "Default".
        L_NewRow.ItemArray = {-1, "Default", "Default"}
        L_ReturnTable.Rows.Add(L_NewRow)

        '   Return the information

        GetLocation = New PFDataResponse With {.ReturnDataAsDataTable = L_ReturnTable}

    End Function

    Public Function GetLocation(RestURL As String, APIToken As String, LocationID As Integer) As PFDataResponse

        Dim LocationsAPI As New RentManagerAPIHelper
        Dim endpoint As String
        Dim RMAPIOutput As RMAPIResponse
        '   Instantiate the class to return
        Dim PFDataResponse As New PFDataResponse

        ' This endpoint returns one object, so it is parsed as a JObject rather than an array.
        endpoint = "/Locations/" + LocationID.ToString
        RMAPIOutput = LocationsAPI.GetRentManagerData(RestURL, APIToken, endpoint)

        PFDataResponse.ProcessRMAPIError(RMAPIOutput, False)

        '   Variable to catch returned JSON in
        Dim RMAPIJsonObject As JObject
        '   Variable to catch returning data and convert into datatable
        Dim ReturnTable As DataTable

        ReturnTable = GetLocationDataTableDef()

        ' On failure ReturnDataAsDataTable is left unset, so callers check ReturnCode before
        ' reading it.
        If PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIOutput.ReturnData) Then
            '   Convert the JSON result into the JSON object variable

            RMAPIJsonObject = JObject.Parse(RMAPIOutput.ReturnData)
            Dim NewRow As DataRow
            NewRow = ReturnTable.NewRow
            NewRow.Item("LocationID") = RMAPIJsonObject.Item("LocationID")
            NewRow.Item("LocationName") = RMAPIJsonObject.Item("Name")
            NewRow.Item("LocationFriendlyName") = RMAPIJsonObject.Item("FriendlyName")
            ReturnTable.Rows.Add(NewRow)

            '   Put the dataTable into the PFDataResponse class to return to the caller
            PFDataResponse.ReturnDataAsDataTable = ReturnTable

        End If

        '   Return the information
        GetLocation = PFDataResponse

    End Function

    ''' <summary>
    ''' Same fixed one-row table as GetLocation(). The API is not called.
    ''' </summary>
    Public Function GetEnabledLocations() As DataTable


        Return GetLocation().ReturnDataAsDataTable

    End Function
    ''' <summary>
    ''' Returns a list of all enabled locations
    ''' </summary>
    ''' <param name="RestURL">Base URL of the Rent Manager API</param>
    ''' <param name="APIToken">API token used to authenticate the call</param>
    ''' <returns>A DataTable of the locations</returns>
    Public Function GetEnabledLocations(RestURL As String, APIToken As String) As DataTable

        '   Instantiate the classes to use
        Dim LocationsAPI As New RentManagerAPIHelper
        Dim RM_API_Response As New PFDataResponse
        Dim endpoint As String
        Dim RMAPIOutput As RMAPIResponse


        ' The /Current prefix limits the list to enabled locations. GetLocations uses /Locations
        ' to get all of them.
        endpoint = "/Current/Locations"
        RMAPIOutput = LocationsAPI.GetRentManagerData(RestURL, APIToken, endpoint)

        RM_API_Response.ProcessRMAPIError(RMAPIOutput, False)

        '   Variable to catch returning data and convert into datatable
        Dim ReturnTable As DataTable

        ReturnTable = GetLocationDataTableDef()

        '   Variable to catch returned JSON in
        Dim JsonArray As JArray
        Dim NewRow As DataRow

        ' A failed call or an empty body returns the table with columns and no rows. The caller
        ' cannot tell this apart from having no locations.
        If RM_API_Response.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIOutput.ReturnData) Then

            JsonArray = JArray.Parse(RMAPIOutput.ReturnData)

            ' Every array element must be a JSON object, or the cast throws.
            For Each LocationJO As JObject In JsonArray

                NewRow = ReturnTable.NewRow
                NewRow.Item("LocationID") = LocationJO.Item("LocationID")
                ' The API's Name and FriendlyName fields map to LocationName and
                ' LocationFriendlyName.
                NewRow.Item("LocationName") = LocationJO.Item("Name")
                NewRow.Item("LocationFriendlyName") = LocationJO.Item("FriendlyName")
                ReturnTable.Rows.Add(NewRow)

            Next

        End If

        '   Return the information
        GetEnabledLocations = ReturnTable

    End Function


    Public Function GetLocations() As DataTable
        Return GetLocation().ReturnDataAsDataTable
    End Function
    ''' <summary>
    ''' Returns a list of all locations
    ''' </summary>
    ''' <param name="RestURL">Base URL of the Rent Manager API</param>
    ''' <param name="APIToken">API token used to authenticate the call</param>
    ''' <returns>A DataTable of the locations</returns>
    Public Function GetLocations(RestURL As String, APIToken As String) As DataTable

        '   Instantiate the classes to use
        Dim LocationsAPI As New RentManagerAPIHelper
        Dim RM_API_Response As New PFDataResponse
        Dim endpoint As String
        Dim RMAPIOutput As RMAPIResponse

        ' Unlike GetEnabledLocations, there is no /Current prefix here.
        endpoint = "/Locations"
        RMAPIOutput = LocationsAPI.GetRentManagerData(RestURL, APIToken, endpoint)

        RM_API_Response.ProcessRMAPIError(RMAPIOutput, False)

        '   Variable to catch returning data and convert into datatable
        Dim ReturnTable As DataTable

        ReturnTable = GetLocationDataTableDef()

        '   Variable to catch returned JSON in
        Dim JsonArray As JArray
        Dim NewRow As DataRow

        If RM_API_Response.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIOutput.ReturnData) Then

            JsonArray = JArray.Parse(RMAPIOutput.ReturnData)

            For Each LocationJO As JObject In JsonArray

                NewRow = ReturnTable.NewRow
                NewRow.Item("LocationID") = LocationJO.Item("LocationID")
                NewRow.Item("LocationName") = LocationJO.Item("Name")
                NewRow.Item("LocationFriendlyName") = LocationJO.Item("FriendlyName")
                ReturnTable.Rows.Add(NewRow)

            Next

        End If

        '   Return the information
        GetLocations = ReturnTable

    End Function

    Public Function GetCurrentLocation() As DataTable
        Return GetLocation().ReturnDataAsDataTable
    End Function

    ''' <summary>
    ''' Returns the current location
    ''' </summary>
    ''' <param name="RestURL">Base URL of the Rent Manager API</param>
    ''' <param name="APIToken">API token used to authenticate the call</param>
    ''' <returns>A DataTable of the current location</returns>
    Public Function GetCurrentLocation(RestURL As String, APIToken As String) As DataTable

        '   Instantiate the classes to use
        Dim LocationsAPI As New RentManagerAPIHelper
        Dim RM_API_Response As New PFDataResponse
        Dim endpoint As String
        Dim RMAPIOutput As RMAPIResponse

        ' Returns a single object, so it is parsed as a JObject.
        endpoint = "/Locations/CurrentLocation"
        RMAPIOutput = LocationsAPI.GetRentManagerData(RestURL, APIToken, endpoint)

        RM_API_Response.ProcessRMAPIError(RMAPIOutput, False)

        '   Variable to catch returning data and convert into datatable
        Dim ReturnTable As DataTable

        ReturnTable = GetLocationDataTableDef()

        '   Variable to catch returned JSON in
        Dim JsonObject As JObject
        Dim NewRow As DataRow

        If RM_API_Response.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIOutput.ReturnData) Then

            JsonObject = JObject.Parse(RMAPIOutput.ReturnData)

            NewRow = ReturnTable.NewRow
            NewRow.Item("LocationID") = JsonObject.Item("LocationID")
            NewRow.Item("LocationName") = JsonObject.Item("Name")
            NewRow.Item("LocationFriendlyName") = JsonObject.Item("FriendlyName")
            ReturnTable.Rows.Add(NewRow)

        End If

        '   Return the information
        GetCurrentLocation = ReturnTable

    End Function

#End Region


    ''' <summary>
    ''' The ItemArray assignment in GetLocation() relies on this column order. Reordering the
    ''' columns would move the default values into the wrong columns.
    ''' </summary>
    Private Function GetLocationDataTableDef() As DataTable

        Dim LocationTable As New DataTable
        LocationTable.Columns.Add("LocationID", Type.GetType("System.Int32"))
        LocationTable.Columns.Add("LocationName", Type.GetType("System.String"))
        LocationTable.Columns.Add("LocationFriendlyName", Type.GetType("System.String"))

        Return LocationTable

    End Function

End Class
