''' <summary>
''' Holds one technician time entry (issue, user, check-in and check-out times, hours, comment) and
''' gathers the reporting queries over such entries. Every query function follows one pattern: it
''' builds a SQL string from its arguments, runs it through MySQLHelper.GetDataTable with the
''' caller's connection string, and returns the DataTable. Two of them then add computed Percent and
''' Amount columns. Rates and vendor links come from UserDefinedValues rows chosen by field IDs the
''' caller passes in, and owner splits come from OwnerContracts percentages. DeleteTechTime and
''' EditTechTime instead act on the instance's own property values through RentManagerAPIHelper, so
''' those properties must be filled before either is called.
''' </summary>
Public Class ServiceManagerTechTimes

    ''' <summary>
    ''' Backing fields for the public properties. EditTechTime serializes those properties and
    ''' DeleteTechTime reads only the ID, while the query functions never touch this state.
    ''' </summary>
    Private _ServiceManagerTechTimeID As Integer
    Private _ServiceManagerIssueID As Integer
    Private _UserID As Integer
    Private _CheckInTime As DateTime
    Private _CheckOutTime As DateTime
    Private _Hours As Decimal
    Private _Comment As String

    Public Property ServiceManagerTechTimeID() As Integer
        Get
            Return _ServiceManagerTechTimeID
        End Get
        Set(value As Integer)
            _ServiceManagerTechTimeID = value
        End Set
    End Property
    Public Property ServiceManagerIssueID() As Integer
        Get
            Return _ServiceManagerIssueID
        End Get
        Set(value As Integer)
            _ServiceManagerIssueID = value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return _UserID
        End Get
        Set(value As Integer)
            _UserID = value
        End Set
    End Property
    Public Property CheckInTime() As DateTime
        Get
            Return _CheckInTime
        End Get
        Set(value As DateTime)
            _CheckInTime = value
        End Set
    End Property
    Public Property CheckOutTime() As DateTime
        Get
            Return _CheckOutTime
        End Get
        Set(value As DateTime)
            _CheckOutTime = value
        End Set
    End Property
    Public Property Hours() As Decimal
        Get
            Return _Hours
        End Get
        Set(value As Decimal)
            _Hours = value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
        End Set
    End Property


    ''' <summary>
    ''' Summarizes hours and billed amount per vendor account for entries that check in from the
    ''' start day and check out by the end day, leaving out the account
    ''' PropertyManagementCompanyVendorID. A tech's vendor is found through the user-defined value
    ''' whose field is UserUDFIDVendorID, and the tech's rate through the one whose field is
    ''' UserUDFIDBillRate.
    ''' </summary>
    Public Function GetTechTimesForDateRangeByVendor(ByVal ConnectionString As String, ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal UserUDFIDBillRate As Decimal, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper

        ' UserDefinedValues is joined twice on the same user: UDV2 gives the rate and UDV3 the
        ' vendor account, each narrowed by its field ID in WHERE, so a user lacking either value
        ' drops out. Rate times hours is cast to two decimals per entry and then summed, so 2.5
        ' hours at 25 contributes 62.50. CheckInTime is compared to a bare date string, which
        ' means from the start of that day, while CheckOutTime is cast to a date so the whole end
        ' day counts.
        SQL = "SELECT A.AccountID as VendorID, A.Name as Vendor, sum(TT.Hours) as Hours, sum(Cast(UDV2.UDFValue * TT.Hours as Decimal(7,2))) AS Amount " _
                & "From ServiceManagerTechTimes TT " _
                & " INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID" _
                & " INNER Join Users U ON TT.UserID = U.UserID" _
                & " INNER Join UserDefinedValues UDV2 ON U.UserID = UDV2.EntityKeyID" _
                & " INNER Join UserDefinedValues UDV3 ON U.UserID = UDV3.EntityKeyID" _
                & " INNER Join Accounts A ON UDV3.UDFValue = A.AccountID " _
                & "WHERE TT.CheckInTime >= '" & StartDate.ToString("yyyy-MM-dd") & "' And Cast(TT.CheckOutTime As Date) <= '" & EndDate.ToString("yyyy-MM-dd") & "' " _
                & "And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " And A.AccountID <> " & PropertyManagementCompanyVendorID.ToString _
                & " GROUP BY A.AccountID, A.NAME " _
                & "ORDER BY A.Name "

        ' Runs the built statement on the given connection and returns its rows as they come back.
        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Breaks one vendor's time down by user, property, unit and issue. It uses the same date, rate
    ''' and vendor filters as GetTechTimesForDateRangeByVendor, plus A.AccountID = VendorID. Vendors
    ''' is inner-joined, so an account with no Vendors row yields nothing, while SubEntities is an
    ''' outer join so issues with no unit still appear with a null unit.
    ''' </summary>
    Public Function GetTechTimesForDateRangeAndVendor(ByVal ConnectionString As String, ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal VendorID As Integer, ByVal UserUDFIDBillRate As Decimal, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper

        ' Unlike the by-vendor query, rate times hours is summed first and the group total is cast
        ' to two decimals once. Rows are ordered by user name, then property, then unit.
        SQL = "SELECT A.AccountID as VendorID, V.Is1099, U.UserID, U.UserName AS User, E.EntityID as PropertyID, E.ShortName AS Property, s.SubEntityID as UnitID, s.NAME As Unit, I.ServiceManagerIssueID, I.Title As Issue, I.ServiceManagerCategoryID, " _
                & "sum(TT.Hours) As Hours, Cast(sum(UDV2.UDFValue * TT.Hours) as Decimal(7,2)) As Amount " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join Users U ON TT.UserID = U.UserID " _
                & "INNER Join UserDefinedValues UDV2 ON U.UserID = UDV2.EntityKeyID " _
                & "INNER Join UserDefinedValues UDV3 ON U.UserID = UDV3.EntityKeyID " _
                & "INNER Join Accounts A ON UDV3.UDFValue = A.AccountID " _
                & "INNER Join Vendors V ON A.AccountID = V.VendorID " _
                & "INNER Join Entities E ON E.EntityID = I.EntityID " _
                & "Left OUTER JOIN SubEntities S ON S.SubentityID = I.SubEntityID " _
                & "WHERE TT.CheckInTime >= '" & StartDate.ToString("yyyy-MM-dd") & "' And Cast(TT.CheckOutTime As Date) <= '" & EndDate.ToString("yyyy-MM-dd") & "' " _
                & "AND A.AccountID = " & VendorID.ToString _
                & " And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " And A.AccountID <> " & PropertyManagementCompanyVendorID.ToString _
                & " Group By A.AccountID, U.UserID, U.UserName, E.EntityID, E.ShortName, s.SubEntityID, s.NAME, I.ServiceManagerIssueID, I.Title " _
                & "ORDER BY U.UserName, E.ShortName, s.Name "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Totals hours and pay per user and issue title for issues in category
    ''' MaintenanceSupervisionCategoryID, using the user-defined value with field VendorPayRateUDFID
    ''' as the hourly rate. Both ends of the range compare calendar dates only, so an entry counts
    ''' when it checks in on or after FromDate and checks out on or before ToDate.
    ''' </summary>
    Public Function GetMaintenanceSupervisionTimeForDateRange(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal MaintenanceSupervisionCategoryID As Integer, ByVal VendorPayRateUDFID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper

        ' Amount is the sum of hours times rate, cast to two decimals after summing; for example 3
        ' hours and 1.5 hours at 40 give 180.00. Users with no value for the pay-rate field are
        ' dropped by the inner join.
        SQL = "SELECT U.UserName, I.ServiceManagerIssueID, I.Title, SUM(TT.Hours) AS Hours, Cast(SUM(TT.Hours * UDV.UDFValue) as Decimal(7,2)) AS Amount " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join Users U ON TT.UserID = U.UserID " _
                & "INNER Join UserDefinedValues UDV ON UDV.EntityKeyID = U.UserID " _
                & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "And Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And I.ServiceManagerCategoryID = " & MaintenanceSupervisionCategoryID.ToString _
                & " And UDV.UserDefinedFieldID = " & VendorPayRateUDFID.ToString _
                & " GROUP BY U.UserName, I.Title "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Splits TotalMaintenanceSupervisionDollars among owners in proportion to the maintenance-tech
    ''' hours worked on their properties. Only users holding role MaintenanceTechRoleID count, the
    ''' property PropertyManagementPropertyID is skipped, and hours are weighted by each owner's
    ''' contract percentage.
    ''' </summary>
    Public Function GetMaintenanceTechTimeByOwnerForDateRange(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal TotalMaintenanceSupervisionDollars As Decimal, ByVal MaintenanceTechRoleID As Integer, ByVal PropertyManagementPropertyID As Integer) As DataTable

        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        ' Joining OwnerContracts on the property repeats each entry once per owner contract, and
        ' Percentage / 100 scales the hours, so a 50 percent owner of a property with 4 tech hours
        ' gets 2. A contract counts only when ContractTo is null or falls on or after the entry's
        ' check-in date.
        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, SUM(OC.Percentage / 100 * TT.Hours) AS Hours " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join UserRoles UR ON TT.UserID = UR.UserID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "And Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UR.RoleID = " & MaintenanceTechRoleID.ToString _
                & " And I.EntityID <> " & PropertyManagementPropertyID.ToString _
                & " AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY OC.OwnerID " _
                & "ORDER BY A.Name "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        ' Percent and Amount are not produced by the SQL; they are added here and filled in by the
        ' loop below.
        DT.Columns.Add("Percent", System.Type.GetType("System.Decimal"))
        DT.Columns.Add("Amount", System.Type.GetType("System.Decimal"))

        Dim Percent As Decimal
        ' The denominator is the sum of the owner-weighted hours over all returned rows, so the
        ' Percent values of one call add up to 1.
        Dim TotalHours As Decimal = DSH.GetColumnSum(DT, "Hours")

        ' With no rows the loop does nothing, and the result is an empty table carrying the two
        ' extra columns.
        For Each DR In DT.Rows

            ' Percent is a fraction, not a number out of 100: an owner with 30 of 120 hours gets
            ' 0.25.
            Percent = DR("Hours") / TotalHours
            DR("Percent") = Percent
            ' Each owner's share is rounded to cents separately, so with 1000 dollars the 0.25
            ' owner gets 250.00. Math.Round on a Decimal rounds midpoints to even, and the rounded
            ' amounts can differ from the total by a cent or so.
            DR("Amount") = Math.Round(Percent * TotalMaintenanceSupervisionDollars, 2)

        Next

        Return DT

    End Function
    ''' <summary>
    ''' Breaks one owner's weighted tech hours down by property, unit and issue, using the same
    ''' filters as GetMaintenanceTechTimeByOwnerForDateRange plus OC.OwnerID = OwnerID. The
    ''' denominator comes from the caller as TotalMaintenanceTechHours rather than from these rows.
    ''' Passing the overall total hours and dollars used for the owner-level split therefore makes
    ''' the issue amounts add up, within rounding, to that owner's amount.
    ''' </summary>
    Public Function GetMaintenanceTechTimeByPropertyUnitForDateRangeAndOwner(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal OwnerID As Integer, ByVal TotalMaintenanceSupervisionDollars As Decimal, ByVal TotalMaintenanceTechHours As Decimal, ByVal MaintenanceTechRoleID As Integer, ByVal PropertyManagementCompanyPropertyID As Integer) As DataTable

        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        ' Grouping is by owner name, property name, unit name and issue. No ORDER BY is given, so
        ' rows come back in whatever order the database produces.
        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, E.EntityID AS PropertyID, E.ShortName AS PropertyShortName, SE.SubEntityID AS UnitID, SE.NAME AS Unit, I.ServiceManagerIssueID, I.Title as Issue, SUM(OC.Percentage / 100 * TT.Hours) AS Hours " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join UserRoles UR ON TT.UserID = UR.UserID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "AND Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UR.RoleID = " & MaintenanceTechRoleID.ToString _
                & " And I.EntityID <> " & PropertyManagementCompanyPropertyID.ToString _
                & " And OC.OwnerID = " & OwnerID.ToString _
                & " AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY A.NAME, E.ShortName, SE.Name, I.ServiceManagerIssueID "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        DT.Columns.Add("Percent", System.Type.GetType("System.Decimal"))
        DT.Columns.Add("Amount", System.Type.GetType("System.Decimal"))

        Dim Percent As Decimal

        For Each DR In DT.Rows

            ' Example: an issue with 6 weighted hours against a total of 120 gives 0.05, and with
            ' 1000 supervision dollars an amount of 50.00. TotalMaintenanceTechHours must be
            ' non-zero whenever rows come back.
            Percent = DR("Hours") / TotalMaintenanceTechHours
            DR("Percent") = Percent
            DR("Amount") = Math.Round(Percent * TotalMaintenanceSupervisionDollars, 2)

        Next

        Return DT

    End Function
    ''' <summary>
    ''' Per owner, computes the markup on time logged by techs whose vendor is not
    ''' PropertyManagementCompanyVendorID, on properties whose maintenance rate (field
    ''' PropertyUDFIDMaintenanceRate) is above zero. The markup is the property rate minus the
    ''' tech's bill rate, times the owner-weighted hours.
    ''' </summary>
    Public Function GetPMMaintenanceUpChargeDollarsByOwner(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal UserUDFIDBillRate As Decimal, ByVal PropertyUDFIDMaintenanceRate As Integer, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        ' Worked PMPay: a 50 percent owner, 4 hours, property rate 65 and tech rate 45 give 0.5
        ' times 4 times 20 = 40.00, and a property rate below the tech rate makes it negative.
        ' VendorPaid multiplies the unweighted hours by the tech rate and rounds each entry to
        ' cents before summing. All three UserDefinedValues joins are inner, so a property or user
        ' lacking any of the three values is left out.
        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, sum(OC.Percentage / 100 * TT.Hours) AS Hours, " _
                & "SUM(Cast(TT.Hours * UDV2.UDFValue as Decimal(7,2))) AS VendorPaid, " _
                & "Cast(SUM(OC.Percentage / 100 * TT.Hours * (UDV.UDFValue - UDV2.UDFValue)) as Decimal(7,2)) As PMPay " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "INNER Join Users U ON U.UserID = TT.UserID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "INNER Join UserDefinedValues UDV ON UDV.EntityKeyID = E.EntityID " _
                & "INNER Join UserDefinedValues UDV2 On UDV2.EntityKeyID = U.UserID " _
                & "INNER Join UserDefinedValues UDV3 On UDV3.EntityKeyID = U.UserID " _
                & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "AND Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceRate.ToString _
                & " And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " And UDV3.UDFValue <> " & PropertyManagementCompanyVendorID _
                & " And UDV.UDFValue > 0 " _
                & "AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY OC.OwnerID "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Applies the markup calculation of GetPMMaintenanceUpChargeDollarsByOwner to a single owner,
    ''' itemized by property, unit, user and issue. It also returns the tech and property rates
    ''' themselves as VendorRate and PMRate.
    ''' </summary>
    Public Function GetPMMaintenanceUpChargeDollarsByServiceIssue(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal OwnerID As Integer, ByVal UserUDFIDBillRate As Decimal, ByVal PropertyUDFIDMaintenanceRate As Integer, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        ' Here VendorPaid is weighted by the owner percentage like Hours and PMPay, and each sum
        ' is cast to two decimals only after summing. The rates are cast to Decimal(9,6). Rows are
        ' grouped and sorted by owner, property, unit, user and issue.
        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, U.UserName, " _
                & "E.EntityID AS PropertyID, E.ShortName AS PropertyShortName, SE.SubEntityID AS UnitID, SE.NAME As Unit, " _
                & "I.ServiceManagerIssueID, I.Title As Issue, I.ServiceManagerCategoryID, " _
                & "sum(OC.Percentage / 100 * TT.Hours) As Hours, " _
                & "Cast(UDV2.UDFValue as Decimal(9,6)) As VendorRate, " _
                & "Cast(SUM(OC.Percentage / 100 * TT.Hours * UDV2.UDFValue) as Decimal(7,2)) As VendorPaid, " _
                & "Cast(UDV.UDFValue as Decimal(9,6)) AS PMRate, " _
                & "Cast(SUM(OC.Percentage / 100 * TT.Hours * (UDV.UDFValue - UDV2.UDFValue)) as Decimal(7,2)) AS PMPay " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "INNER Join Users U ON U.UserID = TT.UserID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "INNER Join UserDefinedValues UDV ON UDV.EntityKeyID = E.EntityID " _
                & "INNER Join UserDefinedValues UDV2 On UDV2.EntityKeyID = U.UserID " _
                & "INNER Join UserDefinedValues UDV3 On UDV3.EntityKeyID = U.UserID " _
                & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "AND Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceRate.ToString _
                & " And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " And UDV3.UDFValue <> " & PropertyManagementCompanyVendorID.ToString _
                & " And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " And UDV.UDFValue > 0 " _
                & "AND OC.OwnerID = " & OwnerID.ToString _
                & " AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY A.Name, E.ShortName, SE.Name, U.UserName, I.ServiceManagerIssueID " _
                & "Order By A.Name, E.ShortName, SE.Name, U.UserName, I.ServiceManagerIssueID "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Per owner, prices time logged by techs whose vendor is PropertyManagementCompanyVendorID,
    ''' leaving out the property PropertyManagementCompanyPropertyID. The charge rate is the
    ''' property's maintenance rate when it has one, and otherwise the tech's bill rate.
    ''' </summary>
    Public Function GetPMMaintenanceDollarsByOwner(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal UserUDFIDBillRate As Decimal, ByVal PropertyUDFIDMaintenanceRate As Integer, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer, ByVal PropertyManagementCompanyPropertyID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        ' The field-ID conditions sit in the ON clauses, which for the outer join on UDV keeps
        ' properties with no maintenance rate; a WHERE condition on UDV would drop them. A missing
        ' value gives NULL and an empty one gives length 0, and both make if() return NULL, so
        ' Coalesce falls back to UDV2. Example: a 50 percent owner with 4 hours, no property rate
        ' and tech rate 40 gets 80.00, while a property rate of 55 would give 110.00. Each entry
        ' is cast to cents before summing.
        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, sum(OC.Percentage / 100 * TT.Hours) AS Hours, " _
                & "SUM(Cast(OC.Percentage / 100 * TT.Hours * Coalesce(if(Length(UDV.UDFValue) > 0, UDV.UDFValue, NULL), UDV2.UDFValue) as Decimal(7,2))) AS Amount " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "INNER Join Users U ON U.UserID = TT.UserID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "Left Outer Join UserDefinedValues UDV ON UDV.EntityKeyID = E.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceRate.ToString _
                & " INNER Join UserDefinedValues UDV2 On UDV2.EntityKeyID = U.UserID And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " INNER Join UserDefinedValues UDV3 On UDV3.EntityKeyID = U.UserID And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "And Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UDV3.UDFValue = " & PropertyManagementCompanyVendorID.ToString _
                & " And E.EntityID <> " & PropertyManagementCompanyPropertyID.ToString _
                & " AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY OC.OwnerID " _
                & "Order By A.Name "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Itemized form of GetPMMaintenanceDollarsByOwner for one owner, broken down by property,
    ''' unit, user and issue, with the same rate fallback. Here the weighted amount is summed first
    ''' and then cast to two decimals once.
    ''' </summary>
    Public Function GetPMMaintenanceDollarsByServiceIssue(ByVal ConnectionString As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal OwnerID As Integer, ByVal UserUDFIDBillRate As Decimal, ByVal PropertyUDFIDMaintenanceRate As Integer, ByVal UserUDFIDVendorID As Integer, ByVal PropertyManagementCompanyVendorID As Integer, ByVal PropertyManagementCompanyPropertyID As Integer) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper
        Dim DSH As New DataStructureHelper

        SQL = "SELECT OC.OwnerID, A.NAME AS Owner, U.UserName, " _
                & "E.EntityID AS PropertyID, E.ShortName AS PropertyShortName, SE.SubEntityID AS UnitID, SE.NAME As Unit, " _
                & "I.ServiceManagerIssueID, I.Title As Issue, I.ServiceManagerCategoryID, " _
                & "sum(OC.Percentage / 100 * TT.Hours) AS Hours, " _
                & "Cast(SUM(OC.Percentage / 100 * TT.Hours * Coalesce(if(Length(UDV.UDFValue) > 0, UDV.UDFValue, NULL), UDV2.UDFValue)) as Decimal(7,2)) AS Amount " _
                & "From ServiceManagerTechTimes TT " _
                & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
                & "INNER Join OwnerContracts OC ON I.EntityID = OC.PropertyID " _
                & "INNER Join Accounts A ON OC.OwnerID = A.AccountID " _
                & "INNER Join Users U ON U.UserID = TT.UserID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities SE ON I.SubEntityID = SE.SubEntityID " _
                & "Left Outer Join UserDefinedValues UDV ON UDV.EntityKeyID = E.EntityID And UDV.UserDefinedFieldID = " & PropertyUDFIDMaintenanceRate.ToString _
                & " INNER Join UserDefinedValues UDV2 On UDV2.EntityKeyID = U.UserID And UDV2.UserDefinedFieldID = " & UserUDFIDBillRate.ToString _
                & " INNER Join UserDefinedValues UDV3 On UDV3.EntityKeyID = U.UserID And UDV3.UserDefinedFieldID = " & UserUDFIDVendorID.ToString _
                & " WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "And Date(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And UDV3.UDFValue = " & PropertyManagementCompanyVendorID.ToString _
                & " And E.EntityID <> " & PropertyManagementCompanyPropertyID.ToString _
                & " AND OC.OwnerID = " & OwnerID.ToString _
                & " AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(TT.CheckInTime)) " _
                & "GROUP BY A.Name, E.ShortName, SE.Name, U.UserName, I.ServiceManagerIssueID " _
                & "Order By A.Name, E.ShortName, SE.Name, U.UserName, I.ServiceManagerIssueID "

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Returns an issue's notes and time entries as one list in the same eight columns, sorted by
    ''' start time. Notes have null amount, hours and end, and time entries have null Pics and an
    ''' empty Note. SelectTime and SelectNotes choose which parts are included.
    ''' </summary>
    Public Function GetNotesAndTechTimesForServiceIssue(ByVal ConnectionString As String, ByVal ServiceManagerIssueID As Integer, ByVal UserUDFIDBillRate As Decimal, Optional ByVal SelectTime As Boolean = True, Optional ByVal SelectNotes As Boolean = True) As DataTable
        Dim SQL As String = ""

        Dim MySQLHelper As New MySQLHelper


        ' A history row counts as a note only when it has text or at least one attachment, and
        ' Pics is its attachment count. It is tied to the issue through EntityKeyID together with
        ' the fixed EntityTypeID filter.
        If SelectNotes Then
            SQL &= "Select H.HistoryID as ID, U.UserName as User, NULL as Amount, NULL as Hours, H.HistoryDate as Start, NULL as End, (select count(*)  from HistoryAttachments HA  where HA.HistoryID = H.HistoryID) AS Pics, H.notetext as Note " _
            & "FROM History H INNER JOIN Users U On H.createuserid = U.userid " _
            & "WHERE H.EntityKeyID = " & ServiceManagerIssueID.ToString & " And H.EntityTypeID = 22 And (Length(H.NoteText) > 0 Or " _
            & "(SELECT COUNT(*) From historyattachments HA Where HA.HistoryID = H.HistoryID) > 0) "
        End If

        If SelectTime Then
            If SelectNotes Then
                ' UNION ALL is added only when a notes part already comes before, so either part
                ' can stand alone. Both parts must keep the same column count and order for the
                ' union to work.
                SQL &= "UNION ALL "
            End If
            ' Amount is hours times the user's bill-rate value rounded to cents, so 1.5 hours at
            ' 42 gives 63.00. Time entries of users with no bill-rate value are dropped by the
            ' inner join.
            SQL &= "Select TT.ServiceManagerTechTimeID as ID, U.UserName as User, ROUND((TT.Hours * UDV.UDFValue),2) as Amount, TT.Hours, TT.checkintime as Start, TT.CheckOutTime as End, NULL as Pics, '' as Note " _
            & "From servicemanagertechtimes TT INNER JOIN Users U ON TT.UserID = U.userid " _
            & "INNER JOIN UserDefinedValues UDV On U.UserID = UDV.EntityKeyID " _
            & "Where TT.ServiceManagerIssueID = " & ServiceManagerIssueID.ToString & " " _
            & "And UDV.UserDefinedFieldID = " & UserUDFIDBillRate.ToString & " "
        End If

        ' Order By 5 refers to the fifth column, Start, and sorts the combined union, so notes and
        ' time entries interleave by time. Adding or reordering columns changes what it sorts by.
        If SelectTime Or SelectNotes Then
            SQL &= "Order By 5 "
        Else
            ' With both flags off the built string is empty, so an always-false query runs
            ' instead. It yields an empty table with the servicemanagertechtimes columns rather
            ' than the eight columns above.
            SQL = "select * from servicemanagertechtimes where 1 = 2"
        End If

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Lists one user's time entries in the date range, plus their issue notes unless TechTimeOnly
    ''' is set, with the issue, property and unit each row belongs to. TN is 'T' for a time entry
    ''' and 'N' for a note, and ID holds the tech-time or history ID to match.
    ''' </summary>
    Public Function GetNotesAndTechTimesForDateRangeAndUser(ByVal ConnectionString As String, FromDate As DateTime, ToDate As DateTime, ByVal UserID As Integer, Optional ByVal TechTimeOnly As Boolean = False) As DataTable
        Dim DT As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper

        ' TotHrs is the issue's total hours across all users and all dates, not just this user's
        ' range. For example, entries of 2 and 3 hours on the issue give 5 on every row for it.
        SQL = "Select 'T' as TN, TT.ServiceManagerTechTimeID as ID, I.ServiceManagerIssueID, I.Title, E.ShortName as PropertyShortName, S.NAME as Unit, U.UserName as User, I.CloseDate, " _
            & "(Select sum(TT2.Hours) from ServiceManagerTechTimes TT2 WHERE TT2.ServiceManagerIssueID = TT.ServiceManagerIssueID) as TotHrs, " _
            & "TT.Hours, TT.checkintime as Start, TT.CheckOutTime as End, NULL as Pics, '' as Note, U.UserID, I.EntityID as PropertyID, I.SubEntityID as UnitID, I.ServiceManagerCategoryID " _
            & "From ServiceManagerTechTimes TT INNER Join Users U ON TT.UserID = U.UserID " _
            & "INNER Join ServiceManagerIssues I ON TT.ServiceManagerIssueID = I.ServiceManagerIssueID " _
            & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
            & "Left OUTER JOIN SubEntities S ON I.SubEntityID = S.SubEntityID " _
            & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' And DATE(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
            & "AND U.Userid = " & UserID.ToString & " "

        ' Notes are filtered on the history date alone and count when they have text or a FileID
        ' above zero. This branch repeats the first part's eighteen columns in the same order, as
        ' UNION ALL requires.
        If Not TechTimeOnly Then
            SQL &= "UNION ALL " _
                & "Select 'N' as TN, H.HistoryID as ID, I.ServiceManagerIssueID, I.Title, E.ShortName as PropertyShortName, S.Name as Unit, U.UserName as User, I.closeDate, " _
                & "NULL as TotHrs, NULL as Hours, H.HistoryDate as Start, NULL as End, (select count(*)  from HistoryAttachments HA  where HA.HistoryID = H.HistoryID) AS Pics, H.NoteText as Note, U.UserID, " _
                & "I.EntityID as PropertyID, I.SubEntityID as UnitID, I.ServiceManagerCategoryID " _
                & "From History H INNER Join Users U On H.CreateUserID = U.UserID " _
                & "INNER Join ServiceManagerIssues I ON H.EntityKeyId = I.ServiceManagerIssueID " _
                & "Left OUTER JOIN Entities E ON I.EntityID = E.EntityID " _
                & "Left OUTER JOIN SubEntities S ON I.SubEntityID = S.SubEntityID " _
                & "WHERE Date(H.HistoryDate) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
                & "And DATE(H.HistoryDate) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
                & "And H.EntityTypeID = 22 And (Length(H.NoteText) > 0 Or H.FileID > 0) " _
                & "AND U.Userid = " & UserID.ToString & " "
        End If

        ' Columns 7 and 11 are User and Start, so the combined rows sort by user name and then by
        ' time.
        SQL &= "Order BY 7, 11 "

        DT = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Lists each user with time in the range, one row per user, with their total hours. Order By 3
    ''' sorts on the third column, FirstName, and FullName is built as last name, comma, first name.
    ''' </summary>
    Public Function GetUsersForTechTimeDateRange(ByVal ConnectionString As String, FromDate As DateTime, ToDate As DateTime) As DataTable
        Dim SQL As String

        Dim MySQLHelper As New MySQLHelper

        SQL = "Select U.UserID, U.UserName, U.FirstName, U.LastName, U.Email, CONCAT(U.LastName, ', ', U.FirstName) AS FullName, Sum(TT.Hours) as Hours " _
            & "From ServiceManagerTechTimes TT INNER Join Users U ON TT.UserID = U.UserID " _
            & "WHERE Date(TT.CheckInTime) >= '" & FromDate.ToString("yyyy-MM-dd") & "' " _
            & "And DATE(TT.CheckOutTime) <= '" & ToDate.ToString("yyyy-MM-dd") & "' " _
            & "Group By U.UserID " _
            & "Order By 3"

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function
    ''' <summary>
    ''' Deletes the time entry whose ID is in this instance's ServiceManagerTechTimeID, so that
    ''' property must be set first. The API result is passed into the returned PFDataResponse
    ''' through ProcessRMAPIError.
    ''' </summary>
    Public Function DeleteTechTime(ByVal RestURL As String, ByVal APIToken As String) As PFDataResponse

        Dim DR As New PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim RMR As RMAPIResponse
        Dim URI As String

        ' The ID is appended to the resource path, so an ID of 57 gives
        ' /ServiceManagerTechTimes/57.
        URI = "/ServiceManagerTechTimes/" & ServiceManagerTechTimeID.ToString

        RMR = RMAPI.DeleteRentManagerData(RestURL, APIToken, URI)

        DR.ProcessRMAPIError(RMR, False)

        Return DR

    End Function
    ''' <summary>
    ''' Sends this instance as JSON to the ServiceManagerTechTimes resource through
    ''' PostRentManagerData and returns a PFDataResponse carrying the result.
    ''' </summary>
    Public Function EditTechTime(ByVal RestURL As String, ByVal APIToken As String) As PFDataResponse

        Dim JSON As String
        Dim URI As String
        Dim RMAPI As New RentManagerAPIHelper
        Dim DR As New PFDataResponse
        Dim RMR As RMAPIResponse

        Dim JSONSettings As New Newtonsoft.Json.JsonSerializerSettings
        ' Ignoring default values leaves out any property still at its type's default, such as 0,
        ' Nothing or DateTime.MinValue. An entry whose ServiceManagerTechTimeID is 0 is therefore
        ' sent without an ID, and an Hours value of 0 is not sent at all.
        JSONSettings.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore

        ' The public properties are written under their own names; the private backing fields are
        ' not serialized.
        JSON = Newtonsoft.Json.JsonConvert.SerializeObject(Me, JSONSettings)

        ' Unlike the path in DeleteTechTime, this URI carries no ID; any ID travels in the JSON
        ' body.
        URI = "/ServiceManagerTechTimes/"

        RMR = RMAPI.PostRentManagerData(RestURL, APIToken, URI, JSON, Nothing)

        DR.ProcessRMAPIError(RMR, False)

        Return DR

    End Function
    ''' <summary>
    ''' Works like GetNotesAndTechTimesForServiceIssue, but gathers notes and time entries for every
    ''' issue linked to make-ready post MakeReadyPostID through MakeReadyPostItems. Each row is
    ''' prefixed with the issue's ID and title.
    ''' </summary>
    Public Function GetNotesAndTechTimesForMakeReady(ByVal ConnectionString As String, ByVal MakeReadyPostID As Integer, ByVal UserUDFIDBillRate As Decimal, Optional ByVal SelectTime As Boolean = True, Optional ByVal SelectNotes As Boolean = True) As DataTable
        Dim SQL As String = ""

        Dim MySQLHelper As New MySQLHelper

        If SelectNotes Then
            SQL &= "Select I.ServiceManagerIssueID, I.Title, H.HistoryID as ID, U.UserName as User, NULL as Amount, NULL as Hours, H.HistoryDate as Start, NULL as End, (select count(*)  from HistoryAttachments HA  where HA.HistoryID = H.HistoryID) AS Pics, H.notetext as Note " _
                & "FROM History H INNER JOIN Users U On H.createuserid = U.userid " _
                & "INNER JOIN MakeReadyPostItems MI on H.EntityKeyID = MI.ServiceIssueID " _
                & "INNER JOIN ServiceManagerIssues I on MI.ServiceIssueID = I.ServiceManagerIssueID " _
                & "WHERE MI.MakeReadyPostID = " & MakeReadyPostID.ToString & " And H.EntityTypeID = 22 And (Length(H.NoteText) > 0 Or " _
                & "(SELECT COUNT(*) From historyattachments HA Where HA.HistoryID = H.HistoryID) > 0) "
        End If

        If SelectTime Then
            If SelectNotes Then
                SQL &= "UNION ALL "
            End If
            ' Time-entry amounts use the same bill-rate rounding as the single-issue version, and
            ' users without a bill-rate value are dropped the same way.
            SQL &= "Select I.ServiceManagerIssueID, I.Title, TT.ServiceManagerTechTimeID as ID, U.UserName as User, ROUND((TT.Hours * UDV.UDFValue),2) as Amount, TT.Hours, TT.checkintime as Start, TT.CheckOutTime as End, NULL as Pics, '' as Note " _
                & "From servicemanagertechtimes TT INNER JOIN Users U ON TT.UserID = U.userid " _
                & "INNER JOIN UserDefinedValues UDV On U.UserID = UDV.EntityKeyID " _
                & "INNER JOIN MakeReadyPostItems MI ON TT.ServiceManagerIssueID = MI.ServiceIssueID " _
                & "INNER JOIN ServiceManagerIssues I on MI.ServiceIssueID = I.ServiceManagerIssueID " _
                & "Where MI.MakeReadyPostID = " & MakeReadyPostID.ToString & " " _
                & "And UDV.UserDefinedFieldID = " & UserUDFIDBillRate.ToString & " "
        End If

        If SelectTime Or SelectNotes Then
            ' The two extra leading columns move Start to position 7, so Order By 7 sorts the
            ' combined rows by start time here.
            SQL &= "Order By 7 "
        Else
            ' With both flags off, an always-false query returns an empty table with the
            ' servicemanagertechtimes columns.
            SQL = "select * from servicemanagertechtimes where 1 = 2"
        End If

        Dim DT As DataTable = MySQLHelper.GetDataTable(ConnectionString, SQL)

        Return DT

    End Function

End Class
