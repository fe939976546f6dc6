' Reads envelope data from SQL Server through SQLServerHelper. It can return every envelope, the
' envelopes linked to one document class with their IsPrimary flag, or the sheet limits for a
' class, envelope and print option. That last query also derives a page capacity from which print
' options the class supports.
Imports System.Data

Public Class C2MEnvelope


    Public Function GetEnvelopes(ByVal ConnectionString As String) As DataTable
        Dim sqlHelper As New SQLServerHelper
        Dim strSQL As String = "SELECT C.C2MEnvelopeID, C.C2MEnvelopeName, C.C2MEnvelopeDescription From C2MEnvelope C "
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function


    Public Function GetEnvelopesForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlHelper As New SQLServerHelper
        Dim strSQL As String = "SELECT C.C2MEnvelopeID, C.C2MEnvelopeName, C.C2MEnvelopeDescription, D.IsPrimary From C2MEnvelope C INNER JOIN C2MDocumentClassEnvelope D ON C.C2MEnvelopeID = D.C2MEnvelopeID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function

    ''' <summary>
    ''' Both joins are inner joins, so no row comes back unless the envelope is linked to the class
    ''' and the class has the requested print option.
    ''' </summary>
    Public Function GetEnvelopeMaxSheets(ByVal ConnectionString As String, ByVal DocumentClassID As Integer, ByVal EnvelopeID As Integer, ByVal PrintOptionID As Integer) As DataTable
        Dim sqlHelper As New SQLServerHelper
        ' DuplexSupported and SimplexSupported describe the whole class (print options 1 and 2),
        ' while IsDuplex belongs to the requested option. For example, with MaxNumberOfSheets 5, a
        ' class with option 1 gives MaxNumberOfSheetsDuplex 10, and a class with only option 2
        ' gives 5. A class with neither option gives NULL.
        Dim strSQL As String = String.Format("Select
	A.IsDuplex,
	A.DuplexSupported,
	A.SimplexSupported,
	A.MaxNumberOfSheets,
	Case 
		When A.DuplexSupported = 1 And A.SimplexSupported = 1 Then A.MaxNumberOfSheets * 2
		When A.DuplexSupported = 1 And A.SimplexSupported = 0 Then A.MaxNumberOfSheets * 2
		When A.DuplexSupported = 0 And A.SimplexSupported = 1 Then A.MaxNumberOfSheets
	End As MaxNumberOfSheetsDuplex
From (
	Select
		DCE.C2MDocumentClassID,
		DCE.C2MEnvelopeID,
		PO.IsDuplex,
		DCE.MaxNumberOfSheets,
		Cast(IIF(Exists(
			Select 1
			From C2MDocumentClassPrintOption iDCPO
			Where iDCPO.C2MPrintOptionID = 2
				And iDCPO.C2MDocumentClassID = DCE.C2MDocumentClassID
		), 1, 0) As Bit) As SimplexSupported,
		Cast(IIF(Exists(
			Select 1
			From C2MDocumentClassPrintOption iDCPO
			Where iDCPO.C2MPrintOptionID = 1
				And iDCPO.C2MDocumentClassID = DCE.C2MDocumentClassID
			), 1, 0)
		As Bit) As DuplexSupported
	From C2MDocumentClassEnvelope DCE
		Inner Join C2MDocumentClassPrintOption DCPO on DCE.C2MDocumentClassID = DCPO.C2MDocumentClassID
		Inner Join C2MPrintOption PO on DCPO.C2MPrintOptionID = PO.C2MPrintOptionID
	Where DCE.C2MDocumentClassID = {0}
	    And DCE.C2MEnvelopeID = {1}	
        And PO.C2MPrintOptionID = {2}
) A", DocumentClassID, EnvelopeID, PrintOptionID)
        Return sqlHelper.GetDataTable(ConnectionString, strSQL)
    End Function


End Class
