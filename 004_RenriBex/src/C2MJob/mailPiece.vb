' Plain data holder for one tracked mail piece, filled from the tracking XML response.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Namespace C2MJob
Public Class mailPiece
    Public Property barCode As String
    Public Property address As String
    Public Property status As String
    Public Property dateTime As String
    Public Property statusLocation As String
End Class
End Namespace
