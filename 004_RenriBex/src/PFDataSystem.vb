' Gathers system-level settings and helpers behind the IPFDataSystem contract: it reads and writes
' constants in SQL Server through SQLServerHelper, reads and updates Rent Manager data through
' RentManagerAPIHelper, and offers pay-period, date-status and flag conversions. Each SQL method
' builds its statement as a string and creates its own helper, so the methods share no state
' beyond the constants declared here. Constant values resolve in layers: a ClientLocationConstant
' row wins, otherwise the Constant default is used, and SystemConstant rows are appended under
' ClientID 0. Rent Manager calls pass each response through PFDataResponse.ProcessRMAPIError and
' treat ReturnCode 0 as success before parsing the JSON array.
Imports System.ComponentModel
Imports System.Linq
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class PFDataSystem
    Implements Alvinex.Core.Settings.IPFDataSystem

#Region "Fields"
    ''' <summary>
    ''' SetControlInteger always targets the Control row with this ID.
    ''' </summary>
    Private Const OnlyControlID As Integer = 1
    ''' <summary>
    ''' Used by GetFirstDateOfPayPeriod to build a month/day/year string.
    ''' </summary>
    Const DateSeparator As String = "/"
    ''' <summary>
    ''' Holds the default Date value, which is midnight on 1 January of year 1.
    ''' </summary>
    Public Const NothingDate As Date = Nothing
#End Region

#Region "Properties"
    ''' <summary>
    ''' UpdateUserDefinedField serializes these two properties on a fresh instance as its JSON body,
    ''' so renaming them changes the posted field names.
    ''' </summary>
    Public Property UserDefinedFieldID As Integer
    Public Property Value As String
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns a two-column string table of Name/Value pairs, or an empty table with no columns
    ''' when the call fails. PreferenceList must not be Nothing because its Length is read.
    ''' </summary>
    Public Function GetRentManagerSystemPreferences(RestURL As String, APIToken As String, Optional PreferenceList As String = "", Optional logger As ILogger = Nothing) As DataTable Implements Alvinex.Core.Settings.IPFDataSystem.GetRentManagerSystemPreferences
        If logger Is Nothing Then logger = NullLogger.Instance
        Dim RestControl As New RentManagerAPIHelper
        Dim QueryResponse As RMAPIResponse
        Dim RMAPIData As PFDataResponse = New PFDataResponse
        Dim dtSystemPreferences As DataTable = New DataTable
        Dim QueryString As String

        ' An empty PreferenceList adds no filter and asks for every preference. Otherwise the list
        ' is placed inside the in filter, for example "A,B" gives ?filters=Name,in,(A,B).
        QueryString = "/SystemPreferences" + If(PreferenceList.Length > 0, "?filters=Name,in,(" + PreferenceList + ")", String.Empty)
        QueryResponse = RestControl.GetRentManagerData(RestURL, APIToken, QueryString)
        RMAPIData.ProcessRMAPIError(QueryResponse, False)
        If RMAPIData.ReturnCode = 0 Then
            dtSystemPreferences.Columns.Add("Preference", System.Type.GetType("System.String"))
            dtSystemPreferences.Columns.Add("PreferenceValue", System.Type.GetType("System.String"))
            Dim jArray = Newtonsoft.Json.Linq.JArray.Parse(QueryResponse.ReturnData)
            For Each jrow As Newtonsoft.Json.Linq.JObject In jArray
                Dim NewRow As DataRow = dtSystemPreferences.NewRow
                NewRow("Preference") = jrow("Name")
                NewRow("PreferenceValue") = jrow("Value")
                dtSystemPreferences.Rows.Add(NewRow)
            Next
        Else
            ' On failure the caller gets no exception, only these log entries and the empty table.
            If logger IsNot Nothing Then
                logger.LogError("Error retrieving SystemPreferences from RentManager.")
                logger.LogError("ReturnCode [{0}]", RMAPIData.ReturnCode)
                logger.LogError("HttpStatus [{0}]", RMAPIData.HttpStatus)
                logger.LogError("ErrorMessage [{0}]", RMAPIData.ErrorMessage)
            End If
        End If

        Return dtSystemPreferences
    End Function

    ''' <summary>
    ''' Reads every SystemConstant row. ReturnCode is set to 0 without checking the query result.
    ''' </summary>
    Public Function GetSystemConstants(ConnectionString As String) As PFDataResponse
        Dim PFData As New PFDataResponse
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper
        SQLStatement = "Select SC.SystemConstantCode, SC.SystemConstantDescription, SC.SystemConstantValue from SystemConstant SC "
        PFData.ReturnDataAsDataTable = SQL.GetDataTable(ConnectionString, SQLStatement)
        PFData.ReturnCode = 0
        Return PFData
    End Function

    ''' <summary>
    ''' Obsolete with error set to True, so any call to it fails to compile.
    ''' </summary>
    <Obsolete("Constants are currently per client and location, this method has been replaced by GetConstantValuesForClientAndLocation", True)>
    Public Function GetConstantValuesForClient(ConnectionString As String, ClientID As Integer) As PFDataResponse
        Dim PFData As New PFDataResponse
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper
        SQLStatement = "Select CC.ClientID, C.ConstantCode, C.ConstantDescription, CC.ConstantValue from ClientConstant CC inner join Constant C on CC.ConstantCode = C.ConstantCode" &
                            " where CC.ClientID = " & ClientID.ToString &
                            " UNION ALL " &
                            "Select 0, SC.SystemConstantCode, SC.SystemConstantDescription, SC.SystemConstantValue from SystemConstant SC "

        PFData.ReturnDataAsDataTable = SQL.GetDataTable(ConnectionString, SQLStatement)
        PFData.ReturnCode = 0
        Return PFData
    End Function

    ''' <summary>
    ''' Returns every defined constant resolved for one client and location, plus the system
    ''' constants. Any row that is still on its default value is stored for that client and location
    ''' by a background insert, so later edits have a row to update.
    ''' </summary>
    Public Function GetOrCreateConstantValuesForClientAndLocation(ConnectionString As String, ClientID As Integer, LocationID As Integer) As PFDataResponse
        Dim response As New PFDataResponse
        Dim sql As New SQLServerHelper

        ' Left join keeps constants with no stored value. ISNULL falls back to
        ' ConstantDefaultValue, and IsDefaultValue is 1 exactly when no ClientLocationConstant row
        ' was found.
        Dim clientConstantsSql = $"
Select {ClientID} As ClientID, C.ConstantCode, C.ConstantDescription,
	ISNULL(CLC.ConstantValue, C.ConstantDefaultValue) As ConstantValue,
	Cast(IIF(CLC.ConstantValue IS NULL, 1, 0) as bit) As IsDefaultValue
From Constant C
	Left Join ClientLocationConstant CLC On CLC.ConstantCode = C.ConstantCode And CLC.ClientID = {ClientID} And CLC.LocationID = {LocationID}"

        ' System rows carry ClientID 0 and a non-null bit of 0 in IsDefaultValue. That keeps
        ' Field(Of Boolean) below from meeting a null value, and keeps these rows out of the
        ' insert.
        Dim constantValuesSql = $"{clientConstantsSql}
UNION ALL
Select 0, SC.SystemConstantCode, SC.SystemConstantDescription, SC.SystemConstantValue, Cast(0 as bit) As IsDefaultValue
From SystemConstant SC
"
        response.ReturnDataAsDataTable = sql.GetDataTable(ConnectionString, constantValuesSql)
        response.ReturnCode = 0

        ' The insert is only queued when at least one row came back flagged as a default.
        If response.ReturnDataAsDataTable IsNot Nothing AndAlso
                response.ReturnDataAsDataTable.Rows.Count > 0 AndAlso
                response.ReturnDataAsDataTable.AsEnumerable().Any(Function(row) row.Field(Of Boolean)("IsDefaultValue")) Then

            ' Runs without being awaited, so the response is returned at once with the default
            ' values. A call made right after may still see IsDefaultValue = 1 until the insert
            ' finishes.
            Task.Run(
                Sub()
                    Dim sqlTask = New SQLServerHelper

                    Try
                        ' Reuses the same lookup as a subquery, so only constants that still lack
                        ' a stored row are inserted, each with its current default value.
                        Dim insertSql = $"
Insert Into ClientLocationConstant (ClientID, LocationID, ConstantCode, ConstantValue)
Select {ClientID}, {LocationID}, A.ConstantCode, A.ConstantValue
From (
    {clientConstantsSql}
) A
Where A.IsDefaultValue = 1
"

                        Call sqlTask.ExecuteSQLStatement(ConnectionString, insertSql)
                    Finally
                        sqlTask = Nothing
                    End Try
                End Sub)
        End If

        Return response
    End Function

    ''' <summary>
    ''' Explicit interface members forward to the public methods so that interface callers get the
    ''' same results.
    ''' </summary>
    Private Function IPFDataSystem_GetSystemConstants(ConnectionString As String) As Alvinex.Core.Models.Common.IPFDataResponse Implements Alvinex.Core.Settings.IPFDataSystem.GetSystemConstants
        Return GetSystemConstants(ConnectionString)
    End Function

    Private Function IPFDataSystem_GetOrCreateConstantValuesForClientAndLocation(ConnectionString As String, ClientID As Integer, LocationID As Integer) As Alvinex.Core.Models.Common.IPFDataResponse Implements Alvinex.Core.Settings.IPFDataSystem.GetOrCreateConstantValuesForClientAndLocation
        Return GetOrCreateConstantValuesForClientAndLocation(ConnectionString, ClientID, LocationID)
    End Function

    ''' <summary>
    ''' Obsolete with error set to True, so any call to it fails to compile.
    ''' </summary>
    <Obsolete("Use GetClientLocationConstant", True)>
    Public Function GetConstant(ConnectionString As String, ClientID As Integer, ConstantCode As String) As DataTable
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper
        SQLStatement = "Select CC.ClientID," &
                            " C.ConstantCode, C.ConstantDescription," &
                            " CC.ConstantValue" &
                            " from ClientConstant CC inner join Constant C" &
                            " on CC.ConstantCode = C.ConstantCode" &
                            " WHERE CC.ClientID = " & ClientID.ToString & " AND CC.ConstantCode = '" & SQL.PrepareStringForSQL(ConstantCode) & "' "
        Return SQL.GetDataTable(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Returns at most one row for the code, with the same default fallback and IsDefaultValue flag
    ''' as the bulk lookup. The code is escaped with PrepareStringForSQL. An unknown code gives an
    ''' empty table, and unlike GetOrCreateConstantValuesForClientAndLocation nothing is inserted.
    ''' </summary>
    Public Function GetClientLocationConstant(ConnectionString As String, ClientID As Integer, LocationID As Integer, ConstantCode As String) As DataTable Implements Alvinex.Core.Settings.IPFDataSystem.GetClientLocationConstant
        Dim SQL As New SQLServerHelper
        Dim SQLStatement = $"
Select {ClientID} As ClientID, C.ConstantCode, C.ConstantDescription,
	ISNULL(CLC.ConstantValue, C.ConstantDefaultValue) As ConstantValue,
	Cast(IIF(CLC.ConstantValue IS NULL, 1, 0) as bit) As IsDefaultValue
From Constant C
	Left Join ClientLocationConstant CLC On CLC.ConstantCode = C.ConstantCode And CLC.ClientID = {ClientID} And CLC.LocationID = {LocationID}
Where C.ConstantCode = '" + SQL.PrepareStringForSQL(ConstantCode) + "' "

        Return SQL.GetDataTable(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Inserts only code and description, leaving ConstantDefaultValue to the table definition. It
    ''' returns whatever ExecuteSQLStatement reports.
    ''' </summary>
    Public Function AddConstant(ConnectionString As String, Code As String, Description As String) As Integer
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper
        SQLStatement = "insert into Constant (ConstantCode, ConstantDescription)" &
                            " Values ('" & SQL.PrepareStringForSQL(Code) & "', '" & SQL.PrepareStringForSQL(Description) & "') "
        Return SQL.ExecuteSQLStatement(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Obsolete with error set to True, so any call to it fails to compile.
    ''' </summary>
    <Obsolete("Use EditConstantClientLocationValue", True)>
    Public Function EditConstantValue(ConnectionString As String, ClientID As Integer, Code As String, Value As String) As Integer
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper
        SQLStatement = "Update ClientConstant set ConstantValue = '" & SQL.PrepareStringForSQL(Value) & "'" &
                            " Where ClientID = " & ClientID.ToString &
                            " And ConstantCode = '" & SQL.PrepareStringForSQL(Code) & "' "
        Return SQL.ExecuteSQLStatement(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Updates only an existing ClientLocationConstant row and never inserts one. Such rows are
    ''' created by GetOrCreateConstantValuesForClientAndLocation.
    ''' </summary>
    Public Function EditConstantClientLocationValue(ConnectionString As String, ClientID As Integer, LocationID As Integer, Code As String, Value As String) As Integer
        Dim SQLStatement As String
        Dim SQL As New SQLServerHelper

        SQLStatement = "Update ClientLocationConstant set ConstantValue = '" & SQL.PrepareStringForSQL(Value) & "'" &
                            " Where ClientID = " & ClientID.ToString &
                            " And LocationID = " & LocationID.ToString &
                            " And ConstantCode = '" & SQL.PrepareStringForSQL(Code) & "' "
        Return SQL.ExecuteSQLStatement(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Lists constant definitions with their defaults and no client or location values.
    ''' </summary>
    Public Function GetConstants(ConnectionString As String) As DataTable
        Dim SQL As New SQLServerHelper
        Dim SQLStatement = "Select C.ConstantCode, C.ConstantDescription, C.ConstantDefaultValue from Constant C "
        Return SQL.GetDataTable(ConnectionString, SQLStatement)
    End Function

    ''' <summary>
    ''' Reads the whole Control table and expects exactly one row. It returns -1 when there are zero
    ''' or several rows, or when the column value is not numeric, which includes DBNull. An unknown
    ''' ColumnName throws from the DataRow indexer.
    ''' </summary>
    Public Function GetControlInteger(ConnectionString As String, ColumnName As String) As Integer
        Dim sql As New SQLServerHelper()
        Dim sqlStatement = "Select * from Control "

        Dim control = sql.GetDataTable(ConnectionString, sqlStatement)
        If control.Rows.Count <> 1 Then Return -1
        If Not IsNumeric(control(0)(ColumnName)) Then Return -1

        Return CInt(control(0)(ColumnName))
    End Function

    Public Function SetControlInteger(ConnectionString As String, ColumnName As String, ColumnValue As Integer) As Integer
        Dim SQL As New SQLServerHelper
        Dim SQLStatement As String
        ' The column name is bracketed with any "]" doubled, so a name such as a]b becomes [a]]b]
        ' and stays a single identifier.
        SQLStatement = "update Control SET [" & Replace(ColumnName, "]", "]]") & "] = " & ColumnValue.ToString & " WHERE ControlID = " & OnlyControlID.ToString
        Return SQL.ExecuteSQLStatement(ConnectionString, SQLStatement)
    End Function


    ''' <summary>
    ''' Returns the last day of the half-month period before SubjectDate. Day 16 or later gives the
    ''' 15th of the same month, for example 20 Mar 2023 gives 15 Mar 2023. Otherwise it gives the
    ''' last day of the previous month, for example 10 Mar 2024 gives 29 Feb 2024 and 5 Jan 2023
    ''' gives 31 Dec 2022.
    ''' </summary>
    Public Function GetLastDateOfPayPeriod(SubjectDate As Date) As Date
        Dim PayPeriodStartDay As Integer = Microsoft.VisualBasic.Day(SubjectDate)
        Dim PayPeriodStartMonth As Integer = Microsoft.VisualBasic.Month(SubjectDate)
        Dim PayPeriodStartYear As Integer = Microsoft.VisualBasic.Year(SubjectDate)
        'roll to the last day of the previous pay period
        '   System pay periods are always the Nth to the end of the Nth month
        '     and the 1st thru the 15th of the (Nth+1) month
        If PayPeriodStartDay >= 16 Then
            PayPeriodStartDay = 15
        Else
            If PayPeriodStartMonth = 1 Then
                PayPeriodStartMonth = 12
                PayPeriodStartYear -= 1
            Else
                PayPeriodStartMonth -= 1
            End If
            Select Case PayPeriodStartMonth
                Case 1, 3, 5, 7, 8, 10, 12
                    PayPeriodStartDay = 31
                Case 2 'February!!!
                    If IsLeapYear(PayPeriodStartYear) Then
                        PayPeriodStartDay = 29
                    Else
                        PayPeriodStartDay = 28
                    End If
                Case 4, 6, 9, 11
                    PayPeriodStartDay = 30
            End Select
        End If
        ' The string is built month first and is parsed under the current culture, so the result
        ' depends on that culture reading month/day/year.
        Return Convert.ToDateTime(PayPeriodStartMonth.ToString & "/" & PayPeriodStartDay.ToString & "/" & PayPeriodStartYear.ToString)
    End Function

    ''' <summary>
    ''' Returns the start of a half-month period: the 1st of the same month for day 16 or later,
    ''' otherwise the 16th of the previous month. For example, 10 Jan 2024 gives 16 Dec 2023 and 20
    ''' Jan 2024 gives 1 Jan 2024.
    ''' </summary>
    Public Function GetFirstDateOfPayPeriod(SubjectDate As Date) As Date
        Dim PayPeriodStartDay As Integer = Microsoft.VisualBasic.Day(SubjectDate)
        Dim PayPeriodStartMonth As Integer = Microsoft.VisualBasic.Month(SubjectDate)
        Dim PayPeriodStartYear As Integer = Microsoft.VisualBasic.Year(SubjectDate)
        'roll to the 1st day of the current pay period
        '   System pay periods are always the Nth to the end of the Nth month
        '     and the 1st thru the 15th of the (N+1)th month
        If PayPeriodStartDay >= 16 Then
            PayPeriodStartDay = 1
        Else
            PayPeriodStartDay = 16
            If PayPeriodStartMonth = 1 Then
                PayPeriodStartMonth = 12
                PayPeriodStartYear -= 1
            Else
                PayPeriodStartMonth -= 1
            End If
        End If
        ' CDate parses this month/day/year string under the current culture.
        Return CDate(PayPeriodStartMonth & DateSeparator & PayPeriodStartDay & DateSeparator & PayPeriodStartYear)
    End Function


    ''' <summary>
    ''' Applies the Gregorian rule: divisible by 4, except centuries unless divisible by 400. So
    ''' 2024 and 2000 are leap years, and 1900 and 2023 are not.
    ''' </summary>
    Public Function IsLeapYear(iYear As Integer) As Boolean
        If iYear Mod 4 = 0 Then
            If iYear Mod 100 = 0 Then
                If iYear Mod 400 = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Posts one user-defined value and returns the PFDataResponse as filled by ProcessRMAPIError,
    ''' without parsing any returned data.
    ''' </summary>
    Public Function UpdateUserDefinedField(RestURL As String, APIToken As String, UserDefinedFieldID As Integer, UserDefinedValue As String) As PFDataResponse
        Dim RestControl As New RentManagerAPIHelper
        Dim QueryString As String
        Dim JSONPost As String
        Dim QueryResponse As RMAPIResponse
        Dim UserDefinedData As New PFDataSystem
        Dim PFData As New PFDataResponse
        QueryString = "/System/UserDefinedValues"
        UserDefinedData.UserDefinedFieldID = UserDefinedFieldID
        UserDefinedData.Value = UserDefinedValue
        ' Json.NET writes public instance properties and skips the constants, so the body carries
        ' only UserDefinedFieldID and Value.
        JSONPost = Newtonsoft.Json.JsonConvert.SerializeObject(UserDefinedData)
        QueryResponse = RestControl.PostRentManagerData(RestURL, APIToken, QueryString, JSONPost, Nothing)
        PFData.ProcessRMAPIError(QueryResponse, False)

        Return PFData
    End Function
    Public Enum OwnershipLevel
        Ownership = 1
        EntirePortfolioPerBank = 2
    End Enum

    Public Enum DateStatus
        DateStatusPast = 0
        DateStatusCurrent = 1
        DateStatusFuture = 2
    End Enum

    ''' <summary>
    ''' Read through the two DoesOwnerOverdraft... methods below, which split each choice into
    ''' deposit and reserve parts.
    ''' </summary>
    Public Enum OwnerBalanceWhereOverdraftOccurs
        Zero = 1
        SecurityDeposit = 2
        ReserveAmount = 3
        SecurityDepositPlusReserveAmount = 4
    End Enum

    ''' <summary>
    ''' Both bounds are inclusive, so a date equal to FromDate or ToDate is current. A date before
    ''' FromDate maps to DateStatusFuture and one after ToDate maps to DateStatusPast.
    ''' </summary>
    Public Function GetDateStatus(ByVal SubjectDate As Date, ByVal FromDate As Date, ByVal ToDate As Date) As DateStatus
        If SubjectDate < FromDate Then
            Return DateStatus.DateStatusFuture
        ElseIf SubjectDate > ToDate Then
            Return DateStatus.DateStatusPast
        Else
            Return DateStatus.DateStatusCurrent
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive "T" or "TRUE", or exactly "1", give True. Anything else gives False, for
    ''' example "Y", "0", "yes", Nothing, or DBNull, whose ToString is empty. Boolean True works
    ''' because its text is "True".
    ''' </summary>
    Public Function ConvertToBoolean(Value As Object) As Boolean
        If Value Is Nothing Then Return False

        Dim s As String = Value.ToString
        If s.ToUpper = "T" Or s.ToUpper = "TRUE" Or s = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fetches the items of one Rent Manager enumeration as Name, Int32 Value and Description rows.
    ''' The name is appended to the query string unencoded. On failure it returns an empty table
    ''' with no columns and logs nothing.
    ''' </summary>
    Public Function GetRentManagerAPIInformation(ByVal RestURL As String, ByVal APIToken As String, Enumeration As String) As DataTable
        Dim RestControl As New RentManagerAPIHelper
        Dim QueryString As String
        Dim QueryResponse As RMAPIResponse
        Dim dtEnumItems As DataTable = New DataTable
        Dim PFData As New PFDataResponse

        QueryString = "/APIInformation/EnumerationInformation?name=" & Enumeration
        QueryResponse = RestControl.GetRentManagerData(RestURL, APIToken, QueryString)
        PFData.ProcessRMAPIError(QueryResponse, False)
        If PFData.ReturnCode = 0 Then
            dtEnumItems.Columns.Add("Name", System.Type.GetType("System.String"))
            dtEnumItems.Columns.Add("Value", System.Type.GetType("System.Int32"))
            dtEnumItems.Columns.Add("Description", System.Type.GetType("System.String"))
            Dim jArray = Newtonsoft.Json.Linq.JArray.Parse(QueryResponse.ReturnData)
            For Each jrow As Newtonsoft.Json.Linq.JObject In jArray
                Dim NewRow As DataRow = dtEnumItems.NewRow
                NewRow("Name") = jrow("Name")
                NewRow("Value") = jrow("Value")
                NewRow("Description") = jrow("Description")
                dtEnumItems.Rows.Add(NewRow)
            Next
        End If

        Return dtEnumItems
    End Function

    ''' <summary>
    ''' True only for SecurityDeposit and SecurityDepositPlusReserveAmount. Zero, ReserveAmount and
    ''' any undefined value give False.
    ''' </summary>
    Public Function DoesOwnerOverdraftIncludeSecurityDeposits(BalanceWhereOverdraftOccurs As OwnerBalanceWhereOverdraftOccurs) As Boolean
        Select Case BalanceWhereOverdraftOccurs
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.SecurityDepositPlusReserveAmount
                Return True
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.ReserveAmount
                Return False
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.SecurityDeposit
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True only for ReserveAmount and SecurityDepositPlusReserveAmount. Zero, SecurityDeposit and
    ''' any undefined value give False.
    ''' </summary>
    Public Function DoesOwnerOverdraftIncludeSecurityReserves(BalanceWhereOverdraftOccurs As OwnerBalanceWhereOverdraftOccurs) As Boolean
        Select Case BalanceWhereOverdraftOccurs
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.SecurityDepositPlusReserveAmount
                Return True
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.ReserveAmount
                Return True
            Case PFDataSystem.OwnerBalanceWhereOverdraftOccurs.SecurityDeposit
                Return False
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class
