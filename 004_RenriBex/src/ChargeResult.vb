''' <summary>
''' Pairs a sent charge with the returned charge and a PFDataResponse.
''' </summary>
Public Class ChargeResult
    Public Property Request As Charge
    Public Property Response As Charge
    Public Property PFDataResponse As PFDataResponse

End Class
