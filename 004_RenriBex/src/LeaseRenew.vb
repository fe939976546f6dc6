' Holds a lease renewal's IDs and dates, plus a list of user-defined field values.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System

Public Class LeaseRenew


        Public Property LeaseRenewalID As Integer
        Public Property ParentLeaseID As Integer
        Public Property UnitID As Integer
        Public Property LeaseTermID As Integer
        Public Property SignDate As DateTime
        Public Property StartDate As DateTime
        Public Property EndDate As DateTime

        Public Property UserDefinedValues As List(Of UserDefinedFields)
        Public Sub New()
            ' Starts empty, so the list is not Nothing on a new instance.
            UserDefinedValues = New List(Of UserDefinedFields)
        End Sub

End Class
