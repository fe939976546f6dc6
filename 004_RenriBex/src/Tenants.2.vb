' Builds a flat table of current and future tenants for a set of properties, pairing each tenant
' with its property, lease, rent balance, six tenant UDF values and one chosen address. Properties
' (with rent charge types and owners), tenants, leases, charges not fully allocated up to
' AsOfDate, and UDF values are fetched through separate classes, then parsed as JArrays and joined
' in memory by one LINQ query. Empty property, tenant or lease data ends the method early with an
' empty table that still has every column. Rows can be filtered by rent balance and are returned
' sorted by owner, property and unit.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class Tenants


    ''' <summary>
    ''' Returns specified tenant delinquency information for each unit in a property and optional unit-level UDFs in a Data Table for use in Power BI's "Tenants" - "Tenant Payment Dashboard".
    ''' The dashboard displays address information, property and unit information, delinquency data and other UDFs
    ''' </summary>
    ''' <param name="RestURL">IxbeTix API root URL.</param>
    ''' <param name="APIToken">IxbeTix API Token.</param>
    ''' <param name="BalanceThreshold">Balance must be at or over this amount.</param>
    ''' <param name="AsOfDate">Include charges with an effective date on or before this date.</param>
    ''' <param name="AddressTypeID">Address Type ID for the address that will be included in the result. If 0, the primary address is included.</param>
    ''' <returns>Returns a <see cref="DataTable"/> containing data for the Tenant Payment Dashboard.</returns>
    Public Function GetDelinquentTenants(RestURL As String, APIToken As String, BalanceThreshold As Decimal, AsOfDate As Date, AddressTypeID As Integer, _
                                         TenantUDFIDDelinquencyStatus As Integer, TenantUDFIDPaymentAgreementDate As Integer, TenantUDFIDPaymentAgreementAmount As Integer, _
                                         TenantUDFIDNoticeDispatchedDate As Integer, TenantUDFIDNoticeDeliveredDate As Integer, TenantUDFIDNoticeSentToAttorneyDate As Integer, _
                                         PropertyIDs As List(Of Properties), _
                                         BalanceFilter As Tenants.BalanceFilterType _
                                        ) As DataTable
        ' The columns are defined before any data is fetched, so every early return still hands
        ' back the full schema. Columns a row never sets, such as UDF columns with no value, stay
        ' DBNull.
        Dim dtTenants = New DataTable()
        dtTenants.Columns.Add("Property", Type.GetType("System.String"))
        dtTenants.Columns.Add("Owner", Type.GetType("System.String"))
        dtTenants.Columns.Add("Unit", Type.GetType("System.String"))
        dtTenants.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dtTenants.Columns.Add("LastName", Type.GetType("System.String"))
        dtTenants.Columns.Add("FirstName", Type.GetType("System.String"))
        dtTenants.Columns.Add("Resident", Type.GetType("System.String"))
        dtTenants.Columns.Add("TotalBalance", Type.GetType("System.Decimal"))
        dtTenants.Columns.Add("RentBalance", Type.GetType("System.Decimal"))

        dtTenants.Columns.Add("DelinquencyStatus", Type.GetType("System.String"))
        dtTenants.Columns.Add("PaymentAgreementDate", Type.GetType("System.DateTime"))
        dtTenants.Columns.Add("PaymentAgreementAmount", Type.GetType("System.Decimal"))
        dtTenants.Columns.Add("DispatchedDate", Type.GetType("System.DateTime"))
        dtTenants.Columns.Add("DeliveredDate", Type.GetType("System.DateTime"))
        dtTenants.Columns.Add("SentToAttorneyDate", Type.GetType("System.DateTime"))

        'Address/Contact
        dtTenants.Columns.Add("Street", Type.GetType("System.String"))
        dtTenants.Columns.Add("City", Type.GetType("System.String"))
        dtTenants.Columns.Add("State", Type.GetType("System.String"))
        dtTenants.Columns.Add("ZIP", Type.GetType("System.String"))

        dtTenants.Columns.Add("OwnerID", Type.GetType("System.Int32"))
        dtTenants.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        dtTenants.Columns.Add("UnitID", Type.GetType("System.Int32"))


        Dim propertyClass = New Properties
        ' The property response must carry RentChargeTypeItems and PrimaryOwner, because the rent
        ' balance and owner columns are read from them below.
        Dim propertyPRCResponse = propertyClass.GetPropertiesRentChargeTypesOwnersForProperties(RestURL, APIToken, PropertyIDs, True)
        Dim tenantListingClass = New TenantListing(RestURL, APIToken, PropertyIDs, BalanceThreshold, -1)
        ' Only tenants with status Current or Future are requested.
        Dim tenantsResponse = tenantListingClass.GetTenantsForProperties(New Tenants.TenantStatus() {Tenants.TenantStatus.Current, Tenants.TenantStatus.Future})
        ' The same tenant JSON is deserialized here into typed objects for the lease, charge and
        ' UDF requests. It is parsed again below as a JArray for the in-memory joins.
        Dim tenantList = JsonConvert.DeserializeObject(Of List(Of Tenants))(tenantsResponse.ReturnDataAsJSON)
        Dim leasesClass = New Leases
        Dim leasesResponse = leasesClass.GetLeasesForTenants(RestURL, APIToken, tenantList, True)
        Dim chargeClass = New Charge
        Dim chargesResponse = chargeClass.GetChargesForTenants(RestURL, APIToken, tenantList, AsOfDate, Charge.ChargeAllocationStatus.NotFullyAllocated)
        ' All six UDF IDs go into one request. The join below splits the combined result back
        ' apart by UserDefinedFieldID.
        Dim udfIDList As New List(Of UserDefinedFields)
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDDelinquencyStatus})
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDPaymentAgreementDate})
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDPaymentAgreementAmount})
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDNoticeDispatchedDate})
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDNoticeDeliveredDate})
        udfIDList.Add(New UserDefinedFields With {.UserDefinedFieldID = TenantUDFIDNoticeSentToAttorneyDate})
        Dim tenantClass = New Tenants
        Dim tenantUDFResponse = tenantClass.GetUserDefinedValues(RestURL, APIToken, tenantList, udfIDList)

        Dim propertyPRC As JArray, tenantsJarray As JArray, leasesJarray As JArray, chargesArray As JArray = Nothing, tenantUDFValues As JArray = Nothing


        ' Property, tenant and lease data are required, and an empty response from any of them
        ' returns the empty table. Charges and UDF values are optional and stay Nothing when
        ' empty.
        If Not String.IsNullOrEmpty(propertyPRCResponse.ReturnDataAsJSON) Then
            propertyPRC = JArray.Parse(propertyPRCResponse.ReturnDataAsJSON)
        Else
            Return dtTenants
        End If
        If Not String.IsNullOrEmpty(tenantsResponse.ReturnDataAsJSON) Then
            tenantsJarray = JArray.Parse(tenantsResponse.ReturnDataAsJSON)
        Else
            Return dtTenants
        End If
        If Not String.IsNullOrEmpty(leasesResponse.ReturnDataAsJSON) Then
            leasesJarray = JArray.Parse(leasesResponse.ReturnDataAsJSON)
        Else
            Return dtTenants
        End If
        If Not String.IsNullOrEmpty(chargesResponse.ReturnDataAsJSON) Then
            chargesArray = JArray.Parse(chargesResponse.ReturnDataAsJSON)
        End If
        If Not String.IsNullOrEmpty(tenantUDFResponse.ReturnDataAsJSON) Then
            tenantUDFValues = JArray.Parse(tenantUDFResponse.ReturnDataAsJSON)
        End If

        ' The property and lease joins are inner joins. A tenant with no lease matching on both
        ' TenantID and PropertyID is dropped, and a tenant matching two leases yields two rows.
        ' Each Group Join with DefaultIfEmpty is a left outer join on the UDF's ParentID. A tenant
        ' without that value gets Nothing, and a tenant with two values for one field is repeated
        ' once per value.
        For Each ten In From tn In tenantsJarray
                         Join pr In propertyPRC On tn("PropertyID") Equals pr("PropertyID")
                         Join ls In leasesJarray On New With {
                             Key .TenantID = tn("TenantID"),
                             Key .PropertyID = tn("PropertyID")
                         } Equals New With {
                             Key .TenantID = ls("TenantID"),
                             Key .PropertyID = ls("PropertyID")}
                         Group Join DelinquencyStatus In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDDelinquencyStatus Select udSub) On tn("TenantID") Equals DelinquencyStatus("ParentID") Into DelStat = Group
                         From DS In DelStat.DefaultIfEmpty()
                         Group Join PaymentAgreementAmount In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDPaymentAgreementAmount Select udSub) On tn("TenantID") Equals PaymentAgreementAmount("ParentID") Into PAAmt = Group
                         From PAA In PAAmt.DefaultIfEmpty()
                         Group Join PaymentAgreementDate In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDPaymentAgreementDate Select udSub) On tn("TenantID") Equals PaymentAgreementDate("ParentID") Into PADate = Group
                         From PAD In PADate.DefaultIfEmpty()
                         Group Join DispatchedDate In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDNoticeDispatchedDate Select udSub) On tn("TenantID") Equals DispatchedDate("ParentID") Into DispDate = Group
                         From DSPD In DispDate.DefaultIfEmpty()
                         Group Join DeliveredDate In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDNoticeDeliveredDate Select udSub) On tn("TenantID") Equals DeliveredDate("ParentID") Into DelDate = Group
                         From DELD In DelDate.DefaultIfEmpty()
                         Group Join AttorneyDate In (From udSub In tenantUDFValues Where CInt(udSub("UserDefinedFieldID")) = TenantUDFIDNoticeSentToAttorneyDate Select udSub) On tn("TenantID") Equals AttorneyDate("ParentID") Into AttDate = Group
                         From ATTD In AttDate.DefaultIfEmpty()
                         Select tn, pr, ls, DS, PAA, PAD, DSPD, DELD, ATTD

            Dim newRow As DataRow = dtTenants.NewRow
            Dim tenant As JObject = ten.tn
            Dim prop As JObject = ten.pr
            Dim lease As JObject = ten.ls
            Dim ud_DS As JToken = If(Not IsNothing(ten.DS), ten.DS, Nothing)
            Dim ud_PAA As JToken = If(Not IsNothing(ten.PAA), ten.PAA, Nothing)
            Dim ud_PAD As JToken = If(Not IsNothing(ten.PAD), ten.PAD, Nothing)
            Dim ud_DSPD As JToken = If(Not IsNothing(ten.DSPD), ten.DSPD, Nothing)
            Dim ud_DELD As JToken = If(Not IsNothing(ten.DELD), ten.DELD, Nothing)
            Dim ud_ATTD As JToken = If(Not IsNothing(ten.ATTD), ten.ATTD, Nothing)

            'Get rent charge balance
            Dim rentChargeTypeItems As JArray = prop("RentChargeTypeItems")
            Dim rentTotal As Decimal = 0D

            ' When either array is missing, rentTotal stays 0 and RentBalance is written as 0.
            If Not IsNothing(rentChargeTypeItems) And Not IsNothing(chargesArray) Then
                rentTotal = (From rc In rentChargeTypeItems
                             Join ch In chargesArray On rc("ChargeTypeID") Equals ch("ChargeTypeID")
                             Where CInt(ch("AccountID")) = CInt(tenant("TenantID"))).Sum(Function(chg) Convert.ToDecimal(chg.ch("Amount")) - Convert.ToDecimal(chg.ch("AmountAllocated")))

                newRow("RentBalance") = rentTotal
            Else
                newRow("RentBalance") = 0
            End If

            ' This is the only place BalanceFilter is checked. With the Rent filter and a
            ' BalanceThreshold of 300, a tenant whose rentTotal is 250 gets no row. With any other
            ' filter value, every joined tenant is added.
            If Not (BalanceFilter = Tenants.BalanceFilterType.Rent And rentTotal < BalanceThreshold) Then
                'Get User defined fields
                If Not IsNothing(ud_DS) AndAlso Not IsNothing(ud_DS("Value")) Then
                    newRow("DelinquencyStatus") = ud_DS("Value")
                End If
                If Not IsNothing(ud_PAA) AndAlso Not IsNothing(ud_PAA("Value")) Then
                    newRow("PaymentAgreementAmount") = ud_PAA("Value")
                End If
                If Not IsNothing(ud_PAD) AndAlso Not IsNothing(ud_PAD("Value")) Then
                    newRow("PaymentAgreementDate") = ud_PAD("Value")
                End If
                If Not IsNothing(ud_DSPD) AndAlso Not IsNothing(ud_DSPD("Value")) Then
                    newRow("DispatchedDate") = ud_DSPD("Value")
                End If
                If Not IsNothing(ud_DELD) AndAlso Not IsNothing(ud_DELD("Value")) Then
                    newRow("DeliveredDate") = ud_DELD("Value")
                End If
                If Not IsNothing(ud_ATTD) AndAlso Not IsNothing(ud_ATTD("Value")) Then
                    newRow("SentToAttorneyDate") = ud_ATTD("Value")
                End If
                newRow("TenantID") = tenant("TenantID")
                newRow("FirstName") = tenant("FirstName")
                newRow("LastName") = tenant("LastName")
                ' Resident combines the names as "LastName, FirstName", for example "Smith, Ann".
                newRow("Resident") = tenant("LastName").ToString & ", " & tenant("FirstName").ToString

                ' TotalBalance is copied from the tenant record as returned. RentBalance, by
                ' contrast, is computed above from charges up to AsOfDate.
                newRow("TotalBalance") = tenant("Balance")
                newRow("PropertyID") = tenant("PropertyID")
                Dim addr As JToken

                ' A nonzero AddressTypeID counts as True here and selects the first address of
                ' that type. Zero falls back to the first address flagged IsPrimary.
                If AddressTypeID Then
                    addr = tenant("Addresses").FirstOrDefault(Function(x) CInt(x("AddressTypeID")) = AddressTypeID)
                Else
                    addr = tenant("Addresses").FirstOrDefault(Function(x) CBool(x("IsPrimary")))
                End If

                ' When no address matches, the address columns are set to empty strings rather
                ' than left DBNull.
                If Not IsNothing(addr) Then
                    newRow("Street") = addr("Street")
                    newRow("City") = addr("City")
                    newRow("State") = addr("State")
                    newRow("ZIP") = addr("PostalCode")
                Else
                    newRow("Street") = String.Empty
                    newRow("City") = String.Empty
                    newRow("State") = String.Empty
                    newRow("ZIP") = String.Empty
                End If
                If Not IsNothing(prop) Then
                    newRow("Property") = prop("ShortName")
                    newRow("OwnerID") = prop("PrimaryOwnerID")
                    newRow("Owner") = prop("PrimaryOwner")("Name")
                Else
                    newRow("Property") = String.Empty
                    newRow("OwnerID") = String.Empty
                    newRow("Owner") = String.Empty
                End If
                ' UnitID and the unit name come from the joined lease.
                If Not IsNothing(lease) Then
                    newRow("UnitID") = lease("UnitID")
                    newRow("Unit") = lease("Unit")("Name")
                Else
                    newRow("UnitID") = -1
                    newRow("Unit") = String.Empty
                End If
                dtTenants.Rows.Add(newRow)
            End If
        Next
        ' Sorting through a DataView and then calling ToTable returns a new table in that order.
        ' Unit is a string column, so unit names sort as text, and "10" comes before "2".
        Dim sorteddtTenants = New DataView(dtTenants)
        sorteddtTenants.Sort = "Owner, Property, Unit"
        Return sorteddtTenants.ToTable()
    End Function


End Class
