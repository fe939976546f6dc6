Imports System.Xml
Imports System.Xml.Serialization
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' This object is the final result of a Click2Mail C2M API batch sending process.
''' </summary>
''' <remarks></remarks>
Public Class C2MBatchResults
    ''' <summary>
    ''' CurrentBatchStep is the last step started, so after an exception it names the step that
    ''' threw. RequestXML is set only once the CreateXML step returns. IsSuccess stays False
    ''' unless hasErrors was read as False. BatchID is numeric text that GetBatchStatus converts
    ''' with CInt.
    ''' </summary>
    Public Property CurrentBatchStep() As C2MBatchApi.C2MBatchProcessingStep

    ''' <summary>
    ''' Batch ID is provided with a successful call to Click2Mail to create a batch. It's needed for all subsequent operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BatchID() As String

    ''' <summary>
    ''' When the CurrentBatchStep is CreateXML, this result will be populated with the Request Xml sent to Click2Mail
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RequestXML() As String

    ''' <summary>
    ''' Any other call to Click2Mail will return an xml response that contains a status and error code, if errors are found, this xml will contains more information about what happened during the last step.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ResponseStatusXML() As String
    ''' <summary>
    ''' If an error is encountered during batch processing, this message will be set to the exception message returned from the process
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ErrorMessage() As String

    ''' <summary>
    ''' Returns true if the batch was successfully submitted to Click2mail
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsSuccess() As Boolean
End Class
