' Holds one violation record and the calls that read violations and add history notes through a
' REST service. GetViolations turns a GetViolationsParms into a semicolon-joined filter, a field
' list and an embed list, and posts them to the search endpoint in a single request. It then fills
' in each current stage's letter template name from the enabled letters. The two listing methods
' turn the parameter's property IDs into Properties objects and pass the work to listing classes
' that return a table plus a dictionary of user-defined fields. AddViolationHistoryNotes requires
' every attachment to share one parent violation before it posts them to that violation's history
' notes.
Imports Alvinex.Core.BlobStorage

Public Class Violations
    Public Property ViolationID As Integer
    Public Property PropertyID As Integer
    Public Property [Property] As Properties
    Public Property UnitID As Integer
    Public Property Unit As Units
    Public Property TenantID As Integer
    Public Property Tenant As Tenants
    Public Property ViolationCodeID As Integer
    Public Property ViolationCode As ViolationCodes
    Public Property ViolationCategoryID As Integer
    Public Property ViolationCategory As ViolationCategories
    Public Property ViolationDate As DateTime
    Public Property CurrentStage As ViolationStage
    Public Property Description As String
    Public Property ResolveAction As String
    Public Property CCRReference As String
    Public Property InternalNotes As String
    Public Property CloseDate As DateTime?
    Public Property IsClosed As Boolean

    ''' <summary>
    ''' Wraps each requested property ID in a Properties object and lets ViolationContactListing
    ''' build the contact table. Parms.PropertyIDs must be set, because Select is called on it
    ''' directly. By default the contact type is -1, contact addresses are used and envelopes are
    ''' separate.
    ''' </summary>
    Public Function GetViolationContactsForProperties(RestURL As String, APIToken As String, Parms As GetViolationsParms, AddressTypeID As Integer, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey), Optional ContactTypeID As Integer = -1, Optional UseContactAddress As Boolean = True, Optional ContactEnvelopOption As ContactEnvelopOption = ContactEnvelopOption.Separate) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
        Dim CL As ViolationContactListing
        Dim PropertyList As List(Of Properties)
        'Translate PropertyIDs to a list of Property Objects
        PropertyList = Parms.PropertyIDs.Select(Function(x) New Properties With {.PropertyID = x}).ToList
        CL = New ViolationContactListing(RestURL, APIToken, PropertyList, AddressTypeID, ContactTypeID, UseContactAddress, ContactEnvelopOption)
        Return CL.GetViolations(Parms, IncludeUDFs)

    End Function
    ''' <summary>
    ''' Follows the same path as the contact version, but ViolationListing returns violation rows
    ''' without the contact and envelope options.
    ''' </summary>
    Public Function GetViolationsForProperties(RestURL As String, APIToken As String, Parms As GetViolationsParms, AddressTypeID As Integer, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
        Dim VL As ViolationListing
        Dim PropertyList As List(Of Properties)
        'Translate PropertyIDs to a list of Property Objects
        PropertyList = Parms.PropertyIDs.Select(Function(x) New Properties With {.PropertyID = x}).ToList
        VL = New ViolationListing(RestURL, APIToken, PropertyList, AddressTypeID)
        Return VL.GetViolations(Parms, IncludeUDFs)

    End Function

    ''' <summary>
    ''' A list that is Nothing or empty adds no filter. A date left at Nothing holds
    ''' DateTime.MinValue, which GetViolations treats as unset. An IsClosed of Nothing returns both
    ''' open and closed violations.
    ''' </summary>
    Public Class GetViolationsParms
        Public Property ViolationIDs As List(Of Integer)
        Public Property PropertyIDs As List(Of Integer)
        Public Property ViolationCategoryIDs As List(Of Integer)
        Public Property FromViolationDate As DateTime = Nothing
        Public Property ToViolationDate As DateTime = Nothing
        Public Property FromCurrentStageDueDate As DateTime = Nothing
        Public Property ToCurrentStageDueDate As DateTime = Nothing
        Public Property IncludeProperty As Boolean
        Public Property IncludeTenant As Boolean
        Public Property IncludeTenantAddresses As Boolean
        Public Property IncludeUnit As Boolean
        Public Property IncludeViolationCode As Boolean
        Public Property IncludeViolationCategory As Boolean
        Public Property IncludeCurrentStage As Boolean
        Public Property IsClosed As Boolean?

    End Class
    Public Function GetViolations(RestURL As String, APIToken As String, Parms As GetViolationsParms) As PFDataResponse(Of Violations)
        Dim Fields As String
        Dim FilterExpression As String
        Dim Embeds As String

#Region "Include other objects"
        ' The address fields and the Tenant.Addresses embed are only written inside the Tenant
        ' part, so addresses cannot come back without the tenant. This change is made to the
        ' caller's own Parms object.
        If Parms.IncludeTenantAddresses Then
            'If Tenant Addresses are required, we need the parent Tenant...
            Parms.IncludeTenant = True
        End If

#End Region

#Region "Build Filters"
        Dim ViolationIDFilter As String = String.Empty
        If Parms.ViolationIDs IsNot Nothing AndAlso Parms.ViolationIDs.Count > 0 Then
            ' For example, ViolationIDs {5, 9} gives "ViolationID,in,(5,9);". Each filter piece
            ' ends in a semicolon so the pieces can simply be joined.
            ViolationIDFilter = String.Format("ViolationID,in,({0});", String.Join(",", Parms.ViolationIDs.Select(Function(x) x.ToString).ToArray))
        End If

        Dim ViolationCategoryFilter As String = String.Empty
        If Parms.ViolationCategoryIDs IsNot Nothing AndAlso Parms.ViolationCategoryIDs.Count > 0 Then
            ViolationCategoryFilter = String.Format("ViolationCategoryID,in,({0});", String.Join(",", Parms.ViolationCategoryIDs.Select(Function(x) x.ToString).ToArray))
        End If

        Dim PropertyFilter As String = String.Empty
        If Parms.PropertyIDs IsNot Nothing AndAlso Parms.PropertyIDs.Count > 0 Then
            PropertyFilter = String.Format("PropertyID,in,({0});", String.Join(",", Parms.PropertyIDs.Select(Function(x) x.ToString).ToArray))
        End If

        Dim FromViolationDateFilter As String = String.Empty
        ' The date is sent as yyyy-MM-dd, so any time part of the value is dropped.
        If Parms.FromViolationDate <> Nothing Then
            FromViolationDateFilter = String.Format("ViolationDate,ge,{0};", Parms.FromViolationDate.ToString("yyyy-MM-dd"))
        End If

        Dim ToViolationDateFilter As String = String.Empty
        If Parms.ToViolationDate <> Nothing Then
            ' The upper bound is inclusive of the whole day. The date is moved one day on and
            ' compared with lt, so a violation at any time on the To day still matches.
            ToViolationDateFilter = String.Format("ViolationDate,lt,{0};", Parms.ToViolationDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        Dim FromDueDateFilter As String = String.Empty
        If Parms.FromCurrentStageDueDate <> Nothing Then
            ' The due date filters use the same date-only, inclusive scheme, applied to the nested
            ' CurrentStage.DueDate.
            FromDueDateFilter = String.Format("CurrentStage.DueDate,ge,{0};", Parms.FromCurrentStageDueDate.ToString("yyyy-MM-dd"))
        End If

        Dim ToDueDateFilter As String = String.Empty
        If Parms.ToCurrentStageDueDate <> Nothing Then
            ToDueDateFilter = String.Format("CurrentStage.DueDate,lt,{0};", Parms.ToCurrentStageDueDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        Dim IsClosedFilter As String = String.Empty
        If Not IsNothing(Parms.IsClosed) Then
            ' A set Boolean? prints as True or False, giving for example "IsClosed,eq,False".
            IsClosedFilter = String.Format("IsClosed,eq,{0};", Parms.IsClosed.ToString())
        End If

        ' The pieces are joined in a fixed order and the last semicolon is trimmed. PropertyIDs
        ' {3} with IsClosed False gives "PropertyID,in,(3);IsClosed,eq,False". If no filters are
        ' set, the expression is empty.
        FilterExpression = (ViolationIDFilter & ViolationCategoryFilter & PropertyFilter & FromViolationDateFilter & ToViolationDateFilter & FromDueDateFilter & ToDueDateFilter & IsClosedFilter).TrimEnd(";"c)

#End Region

#Region "Build Fields"
        ' The base columns are always requested. Each optional related object adds its column
        ' group with a trailing comma, and TrimEnd removes the final comma. Address columns are
        ' placed inside the Tenant(...) group.
        Fields = ("ViolationID,PropertyID,UnitID,TenantID,ViolationCodeID,ViolationCategoryID,ViolationDate,Description,ResolveAction,CCRReference,InternalNotes,CloseDate,IsClosed," &
                        If(Parms.IncludeProperty, "Property(PropertyID,Name,ShortName,IsActive),", String.Empty) &
                        If(Parms.IncludeUnit, "Unit(UnitID,Name,UnitTypeID),", String.Empty) &
                        If(Parms.IncludeTenant, $"Tenant(TenantID,TenantDisplayID,Name,FirstName,LastName,ColorID,Status,LastNameFirstName{If(Parms.IncludeTenantAddresses, ",Addresses.AddressID,Addresses.AddressTypeID,Addresses.Address,Addresses.Street,Addresses.City,Addresses.State,Addresses.PostalCode,Addresses.IsPrimary,Addresses.ParentID,Addresses.ParentType", String.Empty)}),", String.Empty) &
                        If(Parms.IncludeViolationCode, "ViolationCode(ViolationCodeID,ViolationCodeGroupID,Code,ViolationCategoryID,IsActive,LetterTemplateID,ChargeTypeID,CCRReference),", String.Empty) &
                        If(Parms.IncludeViolationCategory, "ViolationCategory(ViolationCategoryID,Name,Description,IsActive),", String.Empty) &
                        If(Parms.IncludeCurrentStage, "CurrentStage(ViolationStageID,ViolationID,Name,StageNumber,StageDate,DueDate,LetterTemplateID,IsCurrentStage,IsCommunicationSent),", String.Empty)
                        ).TrimEnd(","c)
#End Region

#Region "Embeded other Objects"

        ' The embed list mirrors the optional field groups, so each related object is both
        ' embedded and limited to its listed columns. Tenant becomes Tenant.Addresses when
        ' addresses are wanted.
        Embeds = (If(Parms.IncludeProperty, "Property,", String.Empty) &
                                     If(Parms.IncludeUnit, "Unit,", String.Empty) &
                                     If(Parms.IncludeTenant, $"Tenant{If(Parms.IncludeTenantAddresses, ".Addresses", String.Empty)},", String.Empty) &
                                     If(Parms.IncludeViolationCode, "ViolationCode,", String.Empty) &
                                     If(Parms.IncludeViolationCategory, "ViolationCategory,", String.Empty) &
                                     If(Parms.IncludeCurrentStage, "CurrentStage,", String.Empty)
                                     ).TrimEnd(","c)

#End Region

        Dim Endpoint As String = "/Violations/Search"

        Dim SO As New RentManagerAPIHelper.GetOptionsModel With {.Embeds = Embeds, .FilterExpression = FilterExpression, .Fields = Fields, .PageNumber = -1, .PageSize = -1}
        Dim RMA As New RentManagerAPIHelper
        Dim VL As PFDataResponse(Of Violations) = RMA.PostRentManagerData(Of Violations)(RestURL, APIToken, Endpoint, SO)


        ' An empty response is replaced by an empty list so the loop below and callers can always
        ' iterate it.
        If VL.ValueList Is Nothing Then
            VL.ValueList = New List(Of Violations)


        End If

        'Populate the LetterTemplate Name for the convenience of our Data Consumers
        Dim LetterTemplateType = Letters.LetterTemplateTypes.LetterTemplateTypeTenantAndViolation
        Dim LL As New Letters
        ' The enabled letter list is fetched once per call and searched for each violation, rather
        ' than fetched again for each row.
        Dim LetterList As DataTable = LL.GetEnabledLetters(RestURL, APIToken, LetterTemplateType)

        For Each V In VL.ValueList
            ' CurrentStage is filled only when IncludeCurrentStage was requested, so otherwise no
            ' template name is set.
            If V.CurrentStage IsNot Nothing Then
                ' The first letter row whose LetterTemplateID matches is used. When no enabled
                ' template matches, the name is set to "NONE".
                Dim LetterRow = LetterList.AsEnumerable.FirstOrDefault(Function(row) row.Field(Of Integer)("LetterTemplateID") = V.CurrentStage.LetterTemplateID)
                V.CurrentStage.LetterTemplateName = If(LetterRow IsNot Nothing, LetterRow.Field(Of String)("Name"), "NONE")
            End If
        Next

        Return VL

    End Function

    ''' <summary>
    ''' A list that is Nothing or empty returns an empty result without calling the service.
    ''' Otherwise the ParentID of the first attachment chooses the violation.
    ''' </summary>
    Public Async Function AddViolationHistoryNotes(ByVal BlobService As IBlobService, RestURL As String, APIToken As String, historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        If historyNoteAttachments Is Nothing OrElse Not historyNoteAttachments.Any Then
            Return New List(Of HistoryAttachmentResult)
        End If
        'get ViolationID from the first element
        Dim ViolationID As Integer = historyNoteAttachments.First().ParentID
        ' Mixed parents throw before any note or file is sent, because every attachment goes to a
        ' single violation's URL.
        If historyNoteAttachments.Any(Function(a) a.ParentID <> ViolationID) Then
            Throw New ArgumentException("All attachments must belong to the same violation")
        End If
        ' The embeds in the query ask for the attachments and their files to be included in the
        ' response to the created notes.
        Return Await New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken, $"/Violations/{ViolationID}/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File", historyNoteAttachments).AddNotesToHistory()
    End Function
End Class
