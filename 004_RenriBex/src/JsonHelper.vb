Option Strict On
Option Explicit On

Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class JsonHelper


    ''' <summary>
    ''' Returns the distinct list of values for a provided JToken from a list of JSON objects
    ''' </summary>
    ''' <param name="Json"></param>
    ''' <param name="Token"></param>
    ''' <param name="t"></param>
    ''' <returns></returns>
    ''' <remarks>This method looks at the provided JObject list and returns the distinct list of values for the provided JToken as a list(Of Integer)</remarks>
    Public Function GetDistinctIDs(Json As String, Token As String, t As Type) As List(Of Integer)

        ' Reads Token from each array element as Int32 and keeps the first occurrence of each
        ' value, in order. For example, ids 3, 3, 5 give 3, 5. A missing token converts to 0.
        Return JArray.Parse(Json).Select(Function(tn) Convert.ToInt32(tn.SelectToken(Token))).Distinct.ToList


    End Function
End Class
