''' <summary>
''' Plain data holder linking a payment, a charge and a property through an allocated amount, with
''' the related charge object attached.
''' </summary>
Public Class Allocation
    Public Property AllocationID As Integer
    Public Property PaymentID As Integer
    Public Property ChargeID As Integer
    Public Property PropertyID As Integer
    Public Property Amount As Decimal
    Public Property Charge As Charge
End Class
