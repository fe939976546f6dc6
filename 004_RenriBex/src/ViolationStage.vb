''' <summary>
''' Holds one stage of a violation: its number, amount, dates, letter template, charge type, and
''' current and sent flags. EditViolationStages turns a list of stages into JSON and posts it to a
''' path built from the violation ID and the fields to save. It then lets the data response process
''' the reply and returns that response.
''' </summary>
Public Class ViolationStage
    Public Property ViolationStageID As Integer
    Public Property ViolationID As Integer
    Public Property Name As String
    Public Property StageNumber As Integer
    Public Property Amount As Decimal
    Public Property StageDate As Date
    Public Property StateInitiatedDate As Date
    Public Property DueDate As Date
    Public Property LetterTemplateID As Integer
    Public Property LetterTemplateName As String
    Public Property ChargeTypeID As Integer
    Public Property IsCurrentStage As Boolean
    Public Property IsCommunicationSent As Boolean

    ''' <summary>
    ''' Reads no property of this instance; the ViolationID in the path is the parameter, which
    ''' shadows the property of the same name.
    ''' </summary>
    Public Function EditViolationStages(ByVal RestURL As String, ByVal APIToken As String, ByVal ViolationID As Integer, ByVal ViolationStages As System.Collections.Generic.List(Of ViolationStage), ByVal FieldsToSave As List(Of String)) As PFDataResponse
        Dim dataresponse As New PFDataResponse()
        Dim jsonobjects As String
        Dim apiendpoint As String

        Dim api As New RentManagerAPIHelper
        'Convert object to JSON.
        Dim settings As New Newtonsoft.Json.JsonSerializerSettings With {.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified}
        jsonobjects = Newtonsoft.Json.JsonConvert.SerializeObject(ViolationStages, settings)

        'POST to RM API.
        apiendpoint = $"/Violations/{ViolationID}/ViolationStages?fields={ String.Join(",", FieldsToSave.ToArray)}"
        Dim postresponse As RMAPIResponse = api.PostRentManagerData(RestURL, APIToken, apiendpoint, jsonobjects, Nothing)

        dataresponse.ProcessRMAPIError(postresponse, False)

        Return dataresponse
    End Function

End Class
