' Reads document class rows from SQL Server through SQLServerHelper, with each method building a
' SELECT string and returning the resulting DataTable. GetDocumentClassDimensions builds on
' GetDocumentClass and turns one class's width and length columns into page dimensions. It falls
' back to 8.5 by 11 when no single row is found. Each call takes its own connection string and
' creates its own helper.
Imports System.Data
Imports System.Xml.Serialization
Imports iText.Kernel.Pdf
Imports Alvinex.Core.Models.Utilities

Public Class C2MDocumentClass


    Public Function GetDocumentClasses(ByVal ConnectionString As String, Optional ByVal showActiveOnly As Boolean = True) As DataTable
        Dim sqlHelper As New SQLServerHelper
        ' When showActiveOnly is left at True, only rows with IsActive = 1 come back; passing
        ' False drops the WHERE clause and lists every class.
        Dim strSQL As String = "SELECT C.C2MDocumentClassID, C.C2MDocumentClassName, C.C2MDocumentClassDescription, C.DocumentLength, C.DocumentWidth, C.AlvinexMargin, C.HiddenOptions From C2MDocumentClass C" & If(showActiveOnly, " Where C.IsActive = 1", String.Empty)
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function

    Public Function GetDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlHelper As New SQLServerHelper
        ' Selects more columns than GetDocumentClasses, including the confirmation-of-mailing
        ' columns. The integer ID is appended as plain digits and needs no quoting.
        Dim strSQL As String = "SELECT C.C2MDocumentClassID, C.C2MDocumentClassName, C.C2MDocumentClassDescription, C.AlvinexMargin, C.HasConfirmationOfMailing, C.ConfirmationOfMailingAlvinexMargin, C.HiddenOptions, C.DocumentLength, C.DocumentWidth From C2MDocumentClass C " & _
                                                                "WHERE C.C2MDocumentClassID = " & DocumentClassID.ToString & " "
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function


    Public Function GetDocumentClassDimensions(
        ConnectionString As String,
        DocumentClassID As Integer
    ) As PdfUtilities.DocumentClassDimensions

        ' Defaults of 8.5 wide by 11 high. They are returned unchanged for ID -1, for a null
        ' table, or when the query returns zero rows or more than one row.
        Dim dimensions As New PdfUtilities.DocumentClassDimensions With {
        .DocumentWidth = 8.5F,
        .DocumentHeight = 11.0F
    }

        ' An ID of -1 returns the defaults without a database round trip.
        If DocumentClassID = -1 Then
            Return dimensions
        End If

        Dim dtDocumentClass = Me.GetDocumentClass(ConnectionString, DocumentClassID)
        If dtDocumentClass IsNot Nothing AndAlso dtDocumentClass.Rows.Count = 1 Then
            Dim rowDocumentClass = dtDocumentClass.AsEnumerable().First()
            ' Both columns are read as Decimal and narrowed to Single, and DocumentLength feeds
            ' DocumentHeight. A NULL in either column makes Field(Of Decimal) throw instead of
            ' keeping the default.
            dimensions.DocumentWidth = CSng(rowDocumentClass.Field(Of Decimal)("DocumentWidth"))
            dimensions.DocumentHeight = CSng(rowDocumentClass.Field(Of Decimal)("DocumentLength"))
        End If

        Return dimensions

    End Function


    Public Function GetDocumentClassFromName(ByVal ConnectionString As String, ByVal DocumentClassName As String) As DataTable
        Dim sqlHelper As New SQLServerHelper
        ' Single quotes are doubled so that the name stays one SQL string literal; for example,
        ' Let's becomes 'Let''s'.
        Dim strSQL As String = "SELECT C.C2MDocumentClassID, C.C2MDocumentClassName, C.C2MDocumentClassDescription, C.AlvinexMargin, C.HiddenOptions From C2MDocumentClass C " & _
                                                        "WHERE C.C2MDocumentClassName = '" & Replace(DocumentClassName, "'", "''") & "' "
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function


    Public Function GetDocumentClassOptions(ByVal ConnectionString As String) As DataTable
        Dim sqlHelper As New SQLServerHelper
        ' Lists every class option, with no filter by document class.
        Dim strSQL As String = "SELECT DCO.C2MDocumentClassOptionID, DCO.Description, DCO.Code From C2MDocumentClassOption DCO"
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function


End Class
