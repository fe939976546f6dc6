' Looks up one configured property through the property API, asking for its addresses, and returns
' the property's name together with its address list. The constructor stores the endpoint, token
' and property ID, and GetThisPropertyAndAddresses reads them on each call.
Imports System.Linq
Imports Alvinex.Core.Models.Common

Public Class RentManagerReturnAddressThisPropertyHelper
    Private ReadOnly _rentManagerRestURL As String
    Private ReadOnly _partnerToken As String
    Private ReadOnly _returnAddressThisPropertyId As Integer

    Public Sub New(rentManagerRestURL As String, partnerToken As String, returnAddressThisPropertyId As Integer)
        _rentManagerRestURL = rentManagerRestURL
        _partnerToken = partnerToken
        _returnAddressThisPropertyId = returnAddressThisPropertyId
    End Sub

    Public Async Function GetThisPropertyAndAddresses() As Task(Of (propertyName As String, propertyAddresses As IList(Of Address)))
        Dim propertyName As String = String.Empty
        Dim propertyAddresses As IList(Of Address) = New List(Of Address)
        Dim propertyFilter As New Properties.PropertyFilterParams With {
            .PropertyIDs = New List(Of Integer) From {
                _returnAddressThisPropertyId
            },
            .IncludeAddresses = True
        }

        ' The property call runs synchronously. Awaiting an already completed task below only
        ' satisfies the Async signature.
        Dim thisPropertyResponse = (New Properties) _
            .GetProperties(_rentManagerRestURL, _partnerToken, propertyFilter) _
            .ToCore()
        If thisPropertyResponse.ReturnCode = 0 Then
            Dim thisProperty = thisPropertyResponse.ValueList?.FirstOrDefault()
            ' Name and addresses are taken together. A property found with no addresses yields an
            ' empty name and an empty list, the same as a nonzero ReturnCode or an empty result.
            If thisProperty IsNot Nothing AndAlso thisProperty.Addresses IsNot Nothing AndAlso thisProperty.Addresses.Count > 0 Then
                propertyName = thisProperty.Name
                propertyAddresses = thisProperty.Addresses
            End If
        End If

        Await Task.CompletedTask

        Return (propertyName, propertyAddresses)

    End Function

End Class
