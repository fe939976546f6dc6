' Result whose value is an AzureFileDefinition, plus a status whose values run from RunTemplate
' (0) to CollateFile (4).
Imports Alvinex.Core.BlobStorage

Public Class RentManagerResult
    Inherits PFResult(Of AzureFileDefinition)

    Public Enum RentManagerStatus
        RunTemplate = 0
        GenerateFile = 1
        TweakFile = 2
        DownloadFile = 3
        CollateFile = 4
    End Enum

    Public Property Status As RentManagerStatus

End Class
