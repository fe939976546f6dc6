' Lists document packets, and the letter templates inside one packet. Each public method builds a
' REST path and fetches typed records through RentManagerAPIHelper.GetRentManagerData. It then
' copies their ValueList into a DataTable with fixed columns and returns a copy ordered by
' SortOrder. The two private classes give the record shapes for those two queries.
Imports Newtonsoft.Json.Linq

Public Class DocumentPackets
    ''' <summary>
    ''' Properties line up with the fields list requested in GetDocumentPackets. SortOrder is
    ''' nullable so that a packet without one can reach the table as DBNull.
    ''' </summary>
    Private Class DocumentPacketsForGetDocumentPackets
        Public Property DocumentPacketID As Integer
        Public Property DocumentPacketType As String
        Public Property Name As String
        Public Property Description As String
        Public Property SortOrder As Integer?
    End Class

    ''' <summary>
    ''' LetterTemplate holds the embedded template requested with embeds=LetterTemplate, and its ID,
    ''' type, name and description become flat columns. The table's SortOrder comes from this packet
    ''' document, not from the template.
    ''' </summary>
    Private Class DocumentPacketsForGetDocumentPacketDocuments
        Public Property DocumentPacketDocumentID As Integer
        Public Property DocumentPacketID As Integer
        Public Property SortOrder As Integer?
        Public Property LetterTemplate As Letters.LetterForGetLetters
    End Class

    ''' <summary>
    ''' Returns one row per document in the given packet. For example, packet 12 queries
    ''' /DocumentPackets/12/Documents with the template embedded and a restricted field list.
    ''' </summary>
    Public Function GetDocumentPacketLetters(ByVal RestURL As String, ByVal APIToken As String, documentPacketId As Integer) As DataTable
        Dim clsRentManagerAPIHelper As New RentManagerAPIHelper()
        Dim url As String
        Dim data As New PFDataResponse(Of DocumentPacketsForGetDocumentPacketDocuments)
        Dim dt As New DataTable
        Dim dv As DataView
        Dim dr As DataRow

        'Setup Endpoint
        url = String.Format("/DocumentPackets/{0}/Documents?embeds=LetterTemplate&fields=DocumentPacketID," &
                            "DocumentPacketDocumentID,SortOrder,LetterTemplate(LetterTemplateID,LetterTemplateType," &
                            "Name,Description,SortOrder)", documentPacketId)

        'Run query against Rest endpoint
        data = clsRentManagerAPIHelper.GetRentManagerData(Of DocumentPacketsForGetDocumentPacketDocuments)(RestURL, APIToken, url)

        'Setup data table
        dt.Columns.Add("DocumentPacketDocumentID", Type.GetType("System.Int32"))
        dt.Columns.Add("DocumentPacketID", Type.GetType("System.Int32"))
        dt.Columns.Add("LetterTemplateID", Type.GetType("System.Int32"))
        dt.Columns.Add("LetterTemplateType", Type.GetType("System.String"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("Description", Type.GetType("System.String"))
        dt.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        ' With no ValueList the table keeps its columns but has no rows, so callers still receive
        ' the full schema.
        If data.ValueList IsNot Nothing Then
            For Each documentPacketLetter As DocumentPacketsForGetDocumentPacketDocuments In data.ValueList
                dr = dt.NewRow()
                dr("DocumentPacketID") = documentPacketLetter.DocumentPacketID
                dr("DocumentPacketDocumentID") = documentPacketLetter.DocumentPacketDocumentID
                ' Relies on the embed in the URL; a document returned without a LetterTemplate
                ' throws NullReferenceException here.
                dr("LetterTemplateID") = documentPacketLetter.LetterTemplate.LetterTemplateID
                dr("LetterTemplateType") = documentPacketLetter.LetterTemplate.LetterTemplateType
                dr("Name") = documentPacketLetter.LetterTemplate.Name
                dr("Description") = documentPacketLetter.LetterTemplate.Description
                ' If() types both branches as Object, so a missing SortOrder can be stored as
                ' DBNull in the Int32 column.
                dr("SortOrder") = If(documentPacketLetter.SortOrder.HasValue, documentPacketLetter.SortOrder.Value, DBNull.Value)

                dt.Rows.Add(dr)
            Next
        End If

        'Sort the data and return it
        dv = New DataView(dt)
        ' An ascending sort puts DBNull first, e.g. sort orders 2, none, 1 come back as none, 1,
        ' 2. ToTable then copies the rows in that order into a new table.
        dv.Sort = "SortOrder"
        Return dv.ToTable()
    End Function

    ''' <summary>
    ''' Filters packets by parent type using the enum's numeric value, so a member valued 3 produces
    ''' filters=ParentType,eq,3.
    ''' </summary>
    Public Function GetDocumentPackets(ByVal RestURL As String, ByVal APIToken As String, LetterTemplateParentType As Letters.LetterTemplateTypes) As DataTable
        Dim clsRentManagerAPIHelper As New RentManagerAPIHelper()
        Dim url As String
        Dim data As New PFDataResponse(Of DocumentPacketsForGetDocumentPackets)
        Dim dt As New DataTable
        Dim dv As DataView
        Dim dr As DataRow

        'Setup Endpoint
        url = "/DocumentPackets?filters=ParentType,eq," & Convert.ToInt32(LetterTemplateParentType).ToString() & "&fields=Description,DocumentPacketID,DocumentPacketType,Name,SortOrder"

        'Run query against Rest endpoint
        data = clsRentManagerAPIHelper.GetRentManagerData(Of DocumentPacketsForGetDocumentPackets)(RestURL, APIToken, url)

        'Setup data table
        dt.Columns.Add("DocumentPacketID", Type.GetType("System.Int32"))
        dt.Columns.Add("DocumentPacketType", Type.GetType("System.String"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("Description", Type.GetType("System.String"))
        dt.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If data.ValueList IsNot Nothing Then
            For Each documentPacket As DocumentPacketsForGetDocumentPackets In data.ValueList
                dr = dt.NewRow()
                dr("DocumentPacketID") = documentPacket.DocumentPacketID
                dr("DocumentPacketType") = documentPacket.DocumentPacketType
                dr("Name") = documentPacket.Name
                dr("Description") = documentPacket.Description
                ' Handles nulls the same way as the documents query: a missing SortOrder becomes
                ' DBNull, which the sort below also places first.
                dr("SortOrder") = If(documentPacket.SortOrder.HasValue, documentPacket.SortOrder.Value, DBNull.Value)

                dt.Rows.Add(dr)
            Next
        End If

        'Sort the data and return it
        dv = New DataView(dt)
        dv.Sort = "SortOrder"
        Return dv.ToTable()
    End Function
End Class
