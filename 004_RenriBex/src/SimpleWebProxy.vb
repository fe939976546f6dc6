' Provides a shared proxy object whose GetProxy returns the destination unchanged, so requests
' that use it go straight to their target.
Imports System.ComponentModel
Imports System.Net
Public Class SimpleWebProxy
    Implements IWebProxy

    Private newPropertyValue As String
    Private Shared _defaultProxy As New SimpleWebProxy
    Public Shared ReadOnly Property Instance As SimpleWebProxy
        Get
            Return _defaultProxy
        End Get
    End Property

    Public Property Credentials As ICredentials Implements IWebProxy.Credentials
    Public Function GetProxy(destination As Uri) As Uri Implements IWebProxy.GetProxy
        Return destination
    End Function
    ''' <summary>
    ''' Returning False sends every host through GetProxy, which then returns that same host.
    ''' </summary>
    Public Function IsBypassed(host As Uri) As Boolean Implements IWebProxy.IsBypassed
        Return False
    End Function

End Class
