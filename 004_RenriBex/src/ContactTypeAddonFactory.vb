' Maps an integer contact type to a shared IContactTypeAddon instance. GetContactTypeAddon looks
' the number up in a thread-safe static dictionary. On the first request for a number, it builds
' the matching subclass, which passes its own constant, display name and RentManagerKey to
' ContactTypeAddonBase. Later calls for the same number return the stored instance, so every
' caller shares one object per type.
Imports System.Collections.Concurrent

Public Class ContactTypeAddonFactory
    ''' <summary>
    ''' These constants are both the dictionary keys and the IDs the subclasses hand to the base, so
    ''' changing one value changes both.
    ''' </summary>
    Public Const ShowOnStatement As Integer = 1000000
    Public Const Primary As Integer = 1001000
    Public Const Active As Integer = 1002000
    Private Shared ReadOnly _factoryMap As New ConcurrentDictionary(Of Integer, IContactTypeAddon)

    Public Shared Function GetContactTypeAddon(contactType As Integer) As IContactTypeAddon
        Return _factoryMap.GetOrAdd(contactType, Function(ct)
                                                     Dim addon As IContactTypeAddon
                                                     Select Case contactType
                                                         Case ShowOnStatement
                                                             addon = New ShowOnStatement()
                                                         Case Primary
                                                             addon = New Primary()
                                                         Case Active
                                                             addon = New Active()
                                                         Case Else
                                                             ' Unknown types yield Nothing, and GetOrAdd stores
                                                             ' that Nothing as well, so a call with 5 returns
                                                             ' Nothing every later time without running this
                                                             ' lambda again.
                                                             addon = Nothing
                                                     End Select
                                                     Return addon
                                                 End Function)
    End Function
End Class

Public Class ShowOnStatement
    Inherits ContactTypeAddonBase

    Public Sub New()
        MyBase.New(ContactTypeAddonFactory.ShowOnStatement, "Show On Statement", "IsShowOnBill")
    End Sub
End Class

Public Class Primary
    Inherits ContactTypeAddonBase

    Public Sub New()
        MyBase.New(ContactTypeAddonFactory.Primary, "Primary", "IsPrimary")
    End Sub
End Class

Public Class Active
    Inherits ContactTypeAddonBase

    Public Sub New()
        MyBase.New(ContactTypeAddonFactory.Active, "Active", "IsActive")
    End Sub
End Class
