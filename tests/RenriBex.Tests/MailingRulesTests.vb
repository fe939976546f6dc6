' Tests the send rules that need no database or host: the request validators, run against a
' settable token provider; the splitting of contact names over envelope lines; and the camel-case
' JSON round trip of a tenant request. Each validator call builds its validator from fixed
' arguments and checks the success flag and the messages of the results.
Imports Alvinex.Core.Models.SendMail
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Public Class MailingRulesTests

    ''' <summary>
    ''' The validator gets its billing token only through this provider, so setting Token to an
    ''' empty string makes token generation fail.
    ''' </summary>
    Private Class TokenProvider
        Implements IRentManagerAlvinexTokenProvider
        Public Property Token As String
        Public ReadOnly Property TokenInstance As String Implements IRentManagerAlvinexTokenProvider.TokenInstance
            Get
                Return Token
            End Get
        End Property
    End Class

    <Fact>
    Public Sub RentManagerValidatorPassesAGoodRequestAndListsEveryMissingSetting()
        Dim client As New ClientInfo With {.ClientID = 7, .CompanyName = "Acme Property Management"}
        ' The bad call differs by an empty token, -1 instead of 5 in the fifth argument, and no
        ' client.
        Dim good = New RentManagerValidator(Of RentManagerTenantRecipient)(New TokenProvider With {.Token = "tok|1"}, "Failed", 40, 5, False, -1, False, -1, client).Validate()

        Assert.True(good.IsSuccess)
        Assert.Empty(good.Value)

        Dim bad = New RentManagerValidator(Of RentManagerTenantRecipient)(New TokenProvider With {.Token = ""}, "Failed", 40, -1, False, -1, False, -1, Nothing).Validate()

        Assert.False(bad.IsSuccess)
        ' The bad call yields three results, in this order. The third has no ConclusionMessage.
        Assert.Equal({"Unable to generate a billing authentication token.", "'Alvinex Vendor' must be set in the Administration Settings.", Nothing},
                     bad.Value.Select(Function(r) r.ConclusionMessage))
        ' Every result carries the text passed as the second constructor argument.
        Assert.All(bad.Value, Sub(r) Assert.Equal("Failed", r.ApiResponse))
    End Sub

    ' "This Property" needs the property's address; the other return address methods do not.
    <Fact>
    Public Sub ManageAmericaValidatorNeedsThePropertyAddressForThisProperty()
        Dim tokens As New TokenProvider With {.Token = "tok"}
        Dim client As New ClientInfo With {.ClientID = 7}

        ' Both calls pass Nothing as the last argument; only the return address method differs.
        Dim withoutAddress = New ManageAmericaRecipientValidator(Of ManageAmericaRecipient)(tokens, "Failed", client, ReturnAddressMethod.ThisProperty, Nothing).Validate()
        Dim custom = New ManageAmericaRecipientValidator(Of ManageAmericaRecipient)(tokens, "Failed", client, ReturnAddressMethod.Custom, Nothing).Validate()

        Assert.False(withoutAddress.IsSuccess)
        Assert.Equal("Could not get ""This Property"" information for return address.", Assert.Single(withoutAddress.Value).ItemMessage)
        Assert.True(custom.IsSuccess)
    End Sub

    ' Names go onto two envelope lines of under 40 characters each, one separator charged per name.
    <Fact>
    Public Sub ContactNamesAreSplitOverTwoEnvelopeLines()
        Dim contacts = New List(Of JToken) From {
            JObject.Parse("{""FirstName"":""John"",""LastName"":""Smith""}"),
            JObject.Parse("{""FirstName"":""Mary"",""LastName"":""Jones""}"),
            JObject.Parse("{""FirstName"":""Robert"",""LastName"":""Brown-Johnson""}")}

        ' The first two names with their commas take 23 characters. Adding a space and the
        ' 20-character third name would reach 44, so the third name starts the second line. The
        ' last name of the set gets no comma.
        Assert.Equal(("John Smith, Mary Jones,", "Robert Brown-Johnson"), ContactEnvelopeNameHelper.MergeContactNames(contacts))
        ' A single name gets no comma, and the second line stays empty.
        Assert.Equal(("Jo Lee", ""), ContactEnvelopeNameHelper.MergeContactNames(New List(Of JToken) From {JObject.Parse("{""FirstName"":""Jo"",""LastName"":""Lee""}")}))
    End Sub

    ' The send audit keeps the request as camel-case JSON; its listings read the options back with
    ' OPENJSON under these names, and a resumed send reads the whole request back.
    <Fact>
    Public Sub StoredRequestJsonCarriesTheNamesTheListingsReadAndReadsBack()
        Dim settings As New JsonSerializerSettings With {.ContractResolver = New CamelCasePropertyNamesContractResolver()}
        Dim request As New SendMailRentManagerTenantRequest With {
            .DocumentClassText = "Letter 8.5 x 11", .MailClassText = "First Class", .IncludeConfirmationOfMailing = True,
            .LetterTemplateText = "Late notice", .ChargeOwner = True, .ChargeOwnerAmount = 2.5D,
            .Recipients = New List(Of RentManagerTenantRecipient) From {
                New RentManagerTenantRecipient With {.TenantID = 42, .FirstName = "Ann", .LastName = "Lee", .Street = "1 Main St", .City = "Troy", .State = "NY", .Zip = "12180"}}}

        Dim json = JsonConvert.SerializeObject(request, settings)
        Dim stored = JObject.Parse(json)
        Assert.Equal("Letter 8.5 x 11", CStr(stored("documentClassText")))
        Assert.Equal("First Class", CStr(stored("mailClassText")))
        Assert.True(CBool(stored("includeConfirmationOfMailing")))
        Assert.Equal("Late notice", CStr(stored("letterTemplateText")))
        Assert.Equal(2.5D, CDec(stored("chargeOwnerAmount")))

        Dim resumed = JsonConvert.DeserializeObject(Of SendMailRentManagerTenantRequest)(json, settings)
        Dim recipient = Assert.Single(resumed.Recipients)
        Assert.Equal(request.Recipients(0), recipient)
        Assert.Equal(42, recipient.TenantID)
        ' ExternalRecipientID reads back as the tenant ID in text form: 42 gives "42".
        Assert.Equal("42", recipient.ExternalRecipientID)
        Assert.Equal(("1 Main St", "Troy", "NY", "12180"), (recipient.Street, recipient.City, recipient.State, recipient.Zip))
        ' FullNameWithComma puts the last name first: last name, a comma, then the first name.
        Assert.Equal("Lee, Ann", recipient.FullNameWithComma)
    End Sub

End Class
