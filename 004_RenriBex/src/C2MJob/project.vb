' Data holder pairing a project name with its list of jobs.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Namespace C2MJob
Public Class project
    Public Property name As String
    Public Property jobs As List(Of job)
    
End Class
End Namespace
