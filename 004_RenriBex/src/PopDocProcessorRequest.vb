''' <summary>
''' Adds no members to the base request beyond implementing the processor-request interface.
''' </summary>
Public Class PopDocProcessorRequest
    Inherits PopDocRequestBase
    Implements IPopDocProcessorRequest

End Class
