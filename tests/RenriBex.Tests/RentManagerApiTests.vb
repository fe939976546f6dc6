Imports System.Collections.Concurrent
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class RentManagerApiTests

    Public Class Item
        Public Property ID As Integer
    End Class

    ' Pages are read while the reply's link header names a next page and x-total-results is above
    ' one page; 5003 records come as a full first page and a second page of three.
    <Fact>
    Public Sub GetRentManagerDataFollowsTheNextLinkOverAllPages()
        Const total As Integer = 5003
        Const pageSize As Integer = 5000
        Dim requestedPages As New List(Of Integer)
        Dim server As LocalHttpServer = Nothing
        server = New LocalHttpServer(
            Sub(ctx)
                Dim page = Integer.Parse(ctx.Request.QueryString("pagenumber"))
                requestedPages.Add(page)
                Dim first = (page - 1) * pageSize + 1
                Dim last = Math.Min(page * pageSize, total)
                Dim link = $"<{server.BaseUrl}/Items?pagenumber=1>; rel=""first"""
                If last < total Then link &= $", <{server.BaseUrl}/Items?pagenumber={page + 1}>; rel=""next"""
                link &= $", <{server.BaseUrl}/Items?pagenumber=2>; rel=""last"""
                ctx.Response.Headers("x-total-results") = total.ToString()
                ctx.Response.Headers("link") = link
                LocalHttpServer.Reply(ctx, "[" & String.Join(",", Enumerable.Range(first, last - first + 1).Select(Function(i) $"{{""ID"":{i}}}")) & "]")
            End Sub)

        Dim result As PFDataResponse(Of Item)
        Using server
            result = New RentManagerAPIHelper().GetRentManagerData(Of Item)(server.BaseUrl, "token-1|1", "/Items?fields=ID")
        End Using

        Assert.Equal(0, result.ReturnCode)
        Assert.Equal({1, 2}, requestedPages)
        Assert.Equal(Enumerable.Range(1, total), result.ValueList.Select(Function(i) i.ID))
    End Sub

    ' A violation letter is run for the violation (AlternateEntityID) when the recipient has one,
    ' otherwise for the recipient itself; recipients are sent in batches.
    <Fact>
    Public Sub ViolationLettersRunForTheViolationRecord()
        Dim bodies As New ConcurrentBag(Of JObject)
        Using server As New LocalHttpServer(
            Sub(ctx)
                Using reader As New StreamReader(ctx.Request.InputStream)
                    bodies.Add(JObject.Parse(reader.ReadToEnd()))
                End Using
                LocalHttpServer.Reply(ctx, "[]")
            End Sub)

            Dim recipients = {
                New RentManagerExtendedLetterRecipients With {.LetterRecipientID = 11},
                New RentManagerExtendedLetterRecipients With {.LetterRecipientID = 12},
                New RentManagerExtendedLetterRecipients With {.LetterRecipientID = 13}}
            recipients(0).RecipientInfo.AlternateEntityID = 901
            recipients(1).RecipientInfo.AlternateEntityID = 0

            Dim results = New Letters().RunLetterTemplates(server.BaseUrl, "token-1", recipients, 5,
                RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl, Guid.NewGuid(), batchSize:=2, LetterTemplateType:="Violation")

            Assert.Equal(2, results.Count)
            Assert.All(results, Sub(r) Assert.Equal(0, r.ReturnCode))
        End Using

        Assert.Equal({12, 13, 901}, bodies.SelectMany(Function(b) b("EntityKeyIDs").Values(Of Integer)()).OrderBy(Function(i) i))
    End Sub

    ' Rent Manager's reply status becomes the response's ReturnCode: -1 for a partial page the
    ' caller did not page through, -2 for an error (with the API's own message), -3 when the token
    ' is refused.
    <Fact>
    Public Sub ErrorRepliesBecomeReturnCodes()
        Dim partial206 As New PFDataResponse
        partial206.ProcessRMAPIError(New RMAPIResponse With {.HttpStatus = Net.HttpStatusCode.PartialContent, .ReturnData = "[]"}, False)
        Dim failed As New PFDataResponse
        failed.ProcessRMAPIError(New RMAPIResponse With {.HttpStatus = Net.HttpStatusCode.BadRequest, .ReturnData = "{""ErrorCode"":12,""UserMessage"":""Unit not found""}"})
        Dim refused As New PFDataResponse
        refused.ProcessRMAPIError(New RMAPIResponse With {.HttpStatus = Net.HttpStatusCode.Unauthorized, .ReturnData = "Invalid token"})

        Assert.Equal(-1, partial206.ReturnCode)
        Assert.Equal(-2, failed.ReturnCode)
        Assert.Contains("Error Code: 12", failed.ErrorMessage)
        Assert.Contains("User Message: Unit not found", failed.ErrorMessage)
        Assert.Equal((-3, "Invalid token"), (refused.ReturnCode, refused.ErrorMessage))
    End Sub

End Class
