' Tests three mailing supports: reading a property's name and addresses from Rent Manager for a
' return address, moving or deleting a letter blob after a send, and saving, listing and deleting
' Address Wizard templates in SQL. Each test writes its own input first: a property through
' PostRentManager, PDF blobs through SaveBlob, or a user row through a SqlConnection. It then
' calls the helper under test and reads the outcome back from the same store. Blobs() is called
' anew where needed; each test's assertions depend only on data it wrote itself.
Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json.Linq

Public Class MailingSupportTests

    ' Job 21: "return address: this property" reads the property and its addresses from Rent
    ' Manager; a property Rent Manager does not have gives no name and no address.
    <Fact>
    Public Async Function ThisPropertyGivesTheReturnAddress() As Task
        ' PostRentManager returns the created record, and indexing it by "PropertyID" gives the
        ' new id the helper is built with. The single address is marked primary so Assert.Single
        ' below can take it.
        Dim propertyId As Integer = PostRentManager("Properties", New JObject From {
            {"Name", "Maple Court"}, {"ShortName", "MAPLE"}, {"IsActive", True},
            {"Addresses", New JArray(New JObject From {{"Street", "400 Maple Ave"}, {"City", "Peoria"}, {"State", "IL"}, {"PostalCode", "61602"}, {"IsPrimary", True}})}})("PropertyID")

        Dim found = Await New RentManagerReturnAddressThisPropertyHelper(RentManagerRestUrl, RentManagerApiToken, propertyId).GetThisPropertyAndAddresses()
        ' 987654 is an id this test never posts; the helper is expected to return an empty result
        ' rather than throw.
        Dim missing = Await New RentManagerReturnAddressThisPropertyHelper(RentManagerRestUrl, RentManagerApiToken, 987654).GetThisPropertyAndAddresses()

        Assert.Equal("Maple Court", found.propertyName)
        Dim address = Assert.Single(found.propertyAddresses)
        Assert.Equal(("400 Maple Ave", "Peoria", "IL", "61602"), (address.Street, address.City, address.State, address.PostalCode))
        ' Comparing one tuple checks both parts of the empty result in a single assertion:
        ' String.Empty for the name and zero addresses.
        Assert.Equal((String.Empty, 0), (missing.propertyName, missing.propertyAddresses.Count))
    End Function

    ' Job 21: after sending, a mailed letter is renamed to where the service looks for it by its
    ' send-mail id, send date and job id; a letter that was not mailed is deleted.
    <Fact>
    Public Async Function LettersAreKeptOnlyWhenMailed() As Task
        Dim sentOn As New DateTime(2026, 7, 8)
        ' The folder is yyyy/MM/dd of the send date, here "2026/07/08", so both source blobs sit
        ' under the same dated path.
        Dim folder = $"{sentOn:yyyy}/{sentOn:MM}/{sentOn:dd}"
        Dim mailed As New AzureFileDefinition("mailings", $"{folder}/{Guid.NewGuid()}.pdf")
        Dim failed As New AzureFileDefinition("mailings", $"{folder}/{Guid.NewGuid()}.pdf")
        Await SaveBlob("mailings", mailed.Blob, MakePdf(1))
        Await SaveBlob("mailings", failed.Blob, MakePdf(1))
        ' Both moves share one send-mail id and differ only in job id, 4242 against 4243, so the
        ' kept location below can belong only to the mailed letter.
        Dim sendMailId = Guid.NewGuid()

        ' True marks the letter as mailed, which moves it. False on the next call deletes the
        ' letter instead.
        Await LetterPersistenceHelper.MoveToMailingStorageStructure(Blobs(), mailed, True, sendMailId, 4242, NullLogger.Instance)
        Await LetterPersistenceHelper.MoveToMailingStorageStructure(Blobs(), failed, False, sendMailId, 4243, NullLogger.Instance)

        ' The expected location is computed by SendMailAzureOutputHelper from the same container,
        ' send-mail id, date and job id. The test therefore ties the move's destination to that
        ' helper's naming.
        Dim kept = SendMailAzureOutputHelper.AzureFileDefinition("mailings", sendMailId, sentOn, 4242)
        Assert.True(Await Blobs().ExistsAsync(New GetBlobRequest(kept), Nothing))
        ' The mailed blob must also be gone from its old path, so the operation is a move, not a
        ' copy.
        Assert.False(Await Blobs().ExistsAsync(New GetBlobRequest(mailed), Nothing))
        Assert.False(Await Blobs().ExistsAsync(New GetBlobRequest(failed), Nothing))
    End Function

    ' Job 21: an Address Wizard template is saved with its markers and thumbnail, listed for its
    ' client, and retired by a delete from that client only.
    <Fact>
    Public Sub AddressWizardTemplatesAreSavedListedAndRetired()
        ' A random client id between 10,000 and 999,999 keeps rows saved by earlier runs out of
        ' this client's listing, which Assert.Single relies on.
        Dim clientId = New Random().Next(10_000, 1_000_000)
        Dim userId = Guid.NewGuid().ToString()
        ' The user row is inserted first so the saved template's UserID resolves to the UserName
        ' "wizard.user", which the listing returns as CreatedBy.
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(SqlConnectionString), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "INSERT INTO [security].[AspNetUsers] (Id, UserName, Email) VALUES (@Id, @UserName, @Email)"
            command.Parameters.AddWithValue("@Id", userId)
            command.Parameters.AddWithValue("@UserName", "wizard.user")
            command.Parameters.AddWithValue("@Email", "wizard.user@example.com")
            command.ExecuteNonQuery()
        End Using
        Dim helper As New AddressWizardHelper
        ' The second marker has no CapturedText; the listing is expected to return it as an empty
        ' string.
        Dim template As New AddressWizardTemplate With {
            .UserID = userId, .ClientID = clientId, .Name = "Owner statements", .Description = "Address block top left",
            .PageOption = AddressWizardPageOption.FixedPageNum, .PageOptionNumPages = 2, .Thumbnail = {1, 2, 3},
            .Markers = {
                New AddressWizardTemplateMarker With {.Marker = New AddressWizardMarker With {.ID = 2}, .CapturedText = "Jane Owner", .X = 40, .Y1 = 100, .Y2 = 160, .Width = 250, .Height = 60},
                New AddressWizardTemplateMarker With {.Marker = New AddressWizardMarker With {.ID = 3}, .X = 400, .Y1 = 20, .Y2 = 40, .Width = 100, .Height = 20}}}

        Dim id = helper.SaveTemplate(SqlConnectionString, template)
        Dim listed = Assert.Single(helper.GetClientTemplates(SqlConnectionString, clientId, includeThumbnails:=True))
        ' A delete under clientId + 1 must return False and leave the template in place, so the
        ' next delete by the owning client still finds it.
        Dim deletedByOther = helper.DeleteTemplate(SqlConnectionString, clientId + 1, id)
        Dim deleted = helper.DeleteTemplate(SqlConnectionString, clientId, id)

        Assert.Equal((id, "wizard.user", AddressWizardPageOption.FixedPageNum, 2), (listed.ID, listed.CreatedBy, listed.PageOption, listed.PageOptionNumPages))
        Assert.Equal(New Byte() {1, 2, 3}, listed.Thumbnail)
        ' Marker ids 2 and 3 come back with the keys Address and CostCode. The rows are ordered by
        ' key so the comparison does not depend on the order the listing returns.
        Assert.Equal({(AddressWizardMarkerType.Address, "Jane Owner", 160), (AddressWizardMarkerType.CostCode, "", 40)},
                     listed.Markers.Select(Function(m) (m.Marker.Key, m.CapturedText, m.Y2)).OrderBy(Function(m) m.Key))
        Assert.Equal((False, True), (deletedByOther, deleted))
        ' After the owner's delete the client's listing is empty, without thumbnails asked for.
        Assert.Empty(helper.GetClientTemplates(SqlConnectionString, clientId))
    End Sub

End Class
