' Holds the deserialized projects list response: a status and the project items.
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Namespace C2MProject
Public Class projects
    Public Property status As Integer
    Public Property projectList As List(Of project)

End Class
End Namespace
