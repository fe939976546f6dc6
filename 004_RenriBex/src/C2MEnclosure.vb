' Reads enclosure rows through DataProvider, which accepts either a connection string or
' DbBridgeConnectionParams. Each public overload forwards to a private worker and passes Nothing
' for the source it was not given. There are three queries: every enclosure, the enclosures linked
' to a document class, and one enclosure checked against a class.
Imports System.Data

Public Class C2MEnclosure

    Public Function GetEnclosures(ByVal ConnectionString As String) As DataTable
        ' Nothing fills the bridge-parameter slot, so DataProvider works from the connection
        ' string; the bridge overload below does the opposite.
        Return Me.GetEnclosures(ConnectionString, Nothing)
    End Function
    Public Function GetEnclosures(ByVal BridgeParams As DbBridgeConnectionParams) As DataTable
        Return Me.GetEnclosures(Nothing, BridgeParams)
    End Function
    Private Function GetEnclosures(ByVal ConnectionString As String, ByVal BridgeParams As DbBridgeConnectionParams) As DataTable
        Dim dataProvider As New DataProvider
        ' Lists every enclosure with no document-class filter, including AlvinexMargin.
        Dim strSQL As String = "SELECT C.C2MEnclosureID, C.C2MEnclosureName, C.C2MEnclosureDescription, C.AlvinexMargin From C2MEnclosure C "
        Return dataProvider.GetDataTable(ConnectionString, BridgeParams, strSQL)
    End Function

    Public Function GetEnclosuresForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        ' Same forwarding pattern as GetEnclosures: the connection string is passed and the bridge
        ' parameters are left as Nothing.
        Return Me.GetEnclosuresForDocumentClass(ConnectionString, Nothing, DocumentClassID)
    End Function
    Public Function GetEnclosuresForDocumentClass(ByVal BridgeParams As DbBridgeConnectionParams, ByVal DocumentClassID As Integer) As DataTable
        Return Me.GetEnclosuresForDocumentClass(Nothing, BridgeParams, DocumentClassID)
    End Function
    Private Function GetEnclosuresForDocumentClass(ByVal ConnectionString As String, ByVal BridgeParams As DbBridgeConnectionParams, ByVal DocumentClassID As Integer) As DataTable
        Dim dataProvider As New DataProvider
        ' Returns only enclosures linked through C2MDocumentClassEnclosure, and the result is
        ' empty when the class has none. Unlike the other two queries, this one does not
        ' select AlvinexMargin.
        Dim strSQL As String = "SELECT C.C2MEnclosureID, C.C2MEnclosureName, C.C2MEnclosureDescription From C2MEnclosure C INNER JOIN C2MDocumentClassEnclosure D ON C.C2MEnclosureID = D.C2MEnclosureID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "
        Return dataProvider.GetDataTable(ConnectionString, BridgeParams, strSQL)

    End Function

    Public Function GetEnclosureForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer, ByVal EnclosureID As Integer) As DataTable
        Return Me.GetEnclosureForDocumentClass(ConnectionString, Nothing, DocumentClassID, EnclosureID)
    End Function
    ''' <summary>
    ''' Despite its plural name, this overload takes an EnclosureID and forwards to the
    ''' single-enclosure worker, so it is the bridge counterpart of GetEnclosureForDocumentClass.
    ''' </summary>
    Public Function GetEnclosuresForDocumentClass(ByVal BridgeParams As DbBridgeConnectionParams, ByVal DocumentClassID As Integer, ByVal EnclosureID As Integer) As DataTable
        Return Me.GetEnclosureForDocumentClass(Nothing, BridgeParams, DocumentClassID, EnclosureID)
    End Function
    Private Function GetEnclosureForDocumentClass(ByVal ConnectionString As String, ByVal BridgeParams As DbBridgeConnectionParams, ByVal DocumentClassID As Integer, ByVal EnclosureID As Integer) As DataTable
        Dim dataProvider As New DataProvider
        ' Both conditions must hold, so a row comes back only when that enclosure exists and is
        ' linked to that class through C2MDocumentClassEnclosure. An empty table means the two are
        ' not linked.
        Dim strSQL As String = "SELECT C.C2MEnclosureID, C.C2MEnclosureName, C.C2MEnclosureDescription, C.AlvinexMargin From C2MEnclosure C INNER JOIN C2MDocumentClassEnclosure D ON C.C2MEnclosureID = D.C2MEnclosureID WHERE C.C2MEnclosureID = " & EnclosureID.ToString & " AND D.C2MDocumentClassID = " & DocumentClassID.ToString & " "
        Return dataProvider.GetDataTable(ConnectionString, BridgeParams, strSQL)
    End Function

End Class
