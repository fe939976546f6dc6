' Stores, soft-deletes and reads address wizard templates and their positioned markers in SQL
' Server, and each public call opens its own connection through SQLServerHelper. SaveTemplate
' inserts the template row, then passes the same connection and transaction to
' SaveTemplateMarkers, so both inserts commit or roll back together. GetClientTemplates reads one
' joined row per marker, folds consecutive rows into templates and can call GetTemplateThumbnails
' to attach image bytes in a second query. Deleting only clears IsActive, and both read queries
' filter on IsActive = 1, so deleted templates vanish from reads while their rows remain.
Imports System.Text
Imports Microsoft.Data.SqlClient
Imports Alvinex.Core.Models.AddressWizard

Public Class AddressWizardHelper

    ''' <summary>
    ''' Soft delete: the row is kept and only hidden from reads that filter on IsActive = 1. The
    ''' ClientID condition means an ID that belongs to another client matches nothing. Returns True
    ''' only when exactly one row was updated, so an unknown ID gives False, while an already
    ''' inactive template still matches and gives True.
    ''' </summary>
    Public Function DeleteTemplate(connectionString As String, clientID As Integer, templateId As Guid) As Boolean
        Dim h As New SQLServerHelper
        Dim sql As String = "Update AddressWizardTemplate Set IsActive = 0 Where ID = @ID And ClientID = @ClientID"
        Dim res As Integer
        Using conn As SqlConnection = h.GetConnection(connectionString)
            conn.Open()
            Using cmd As SqlCommand = conn.CreateCommand
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@ID", templateId)
                cmd.Parameters.AddWithValue("@ClientID", clientID)
                res = cmd.ExecuteNonQuery
            End Using
            conn.Close()
        End Using
        Return res = 1
    End Function

    Public Function SaveTemplate(connectionString As String, template As AddressWizardTemplate) As Guid
        Dim h As New SQLServerHelper
        ' The ID is generated here so the same value can be written into every marker row and
        ' returned to the caller.
        Dim templateId As Guid = Guid.NewGuid
        Dim sql As String
        sql = "Insert Into AddressWizardTemplate ([ID], [UserID], [ClientID], [Name], [Description], [PageOption], [PageOptionNumPages], [Thumbnail])
                Values (@ID, @UserID, @ClientID, @Name, @Description, @PageOption, @PageOptionNumPages, @Thumbnail)"

        Using conn As SqlConnection = h.GetConnection(connectionString)
            conn.Open()
            Using tran As SqlTransaction = conn.BeginTransaction
                Try
                    Using cmd As SqlCommand = conn.CreateCommand
                        cmd.Transaction = tran
                        cmd.CommandText = sql
                        cmd.Parameters.AddWithValue("@ID", templateId)
                        cmd.Parameters.AddWithValue("@UserID", template.UserID)
                        cmd.Parameters.AddWithValue("@ClientID", template.ClientID)
                        cmd.Parameters.AddWithValue("@Name", template.Name)
                        cmd.Parameters.AddWithValue("@Description", template.Description)
                        cmd.Parameters.AddWithValue("@PageOption", template.PageOption)
                        cmd.Parameters.AddWithValue("@PageOptionNumPages", template.PageOptionNumPages)
                        cmd.Parameters.AddWithValue("@Thumbnail", New SqlTypes.SqlBinary(template.Thumbnail))
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Runs on the same connection and transaction, so a failed marker insert
                    ' reaches the Catch below and the template row is undone with it.
                    SaveTemplateMarkers(h, conn, tran, templateId, template.Markers)
                    tran.Commit()
                Catch
                    ' Rollback undoes both inserts, and Throw passes the original exception on, so
                    ' the caller gets the failure instead of an ID.
                    tran.Rollback()
                    Throw
                Finally
                    conn.Close()
                End Try
            End Using
        End Using
        Return templateId
    End Function

    Private Sub SaveTemplateMarkers(s As SQLServerHelper, connection As SqlConnection, transaction As SqlTransaction, templateId As Guid, markers As IList(Of AddressWizardTemplateMarker))
        Dim sql As String
        sql = "
INSERT INTO [dbo].[AddressWizardTemplateMarker] ([AddressWizardMarkerID],[AddressWizardTemplateID],[CapturedText],
	[X],[Y1],[Y2],[Width],[Height])
VALUES {0}"
        Dim sqlValues As String = Nothing
        For Each marker In markers
            sqlValues = String.Format(sql, String.Join(",",
                                markers.Select(Function(x, i)
                                                   Return $"(
                        {CInt(x.Marker.ID)}, '{templateId}', @CapturedText{i},
                        {x.X}, {x.Y1}, {x.Y2}, {x.Width}, {x.Height}
                    )"
                                               End Function)))
        Next
        ' With an empty markers list the loop never runs, sqlValues stays Nothing and no INSERT is
        ' sent, so a template can be saved with no markers.
        If Not String.IsNullOrEmpty(sqlValues) Then
            Dim cmd As New SqlCommand(sqlValues, connection, transaction)
            For i As Integer = 0 To markers.Count - 1
                ' A Nothing captured text is stored as an empty string. These parameter names must
                ' match the @CapturedText{i} placeholders built above, index for index.
                cmd.Parameters.AddWithValue("@CapturedText" & i, If(markers(i).CapturedText, String.Empty))
            Next
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Returns the client's active templates, or only the one given by templateId, each with its
    ''' markers filled in. Because the query uses inner joins, a template with no marker row, or
    ''' whose UserID has no matching user, is left out.
    ''' </summary>
    Public Function GetClientTemplates(connectionString As String, clientID As Integer, Optional templateId As Guid? = Nothing, Optional includeThumbnails As Boolean = False) As IList(Of AddressWizardTemplate)
        Dim result As New List(Of AddressWizardTemplate)
        Dim sql As String
        Dim h As New SQLServerHelper
        sql = "
SELECT AWT.[ID], AWT.[UserID], U.[UserName] As CreatedBy, AWT.[ClientID], /*CO.[CompanyName],*/ AWT.[Name], AWT.[Description],
	AWT.PageOption, AWT.PageOptionNumPages, AWT.[CreatedOn], AWT.[IsActive],
	AWTM.ID As TemplateMarkerID, AWM.[ID] As MarkerID, AWM.[Name] As MarkerName, AWM.[Key] As MarkerKey, AWTM.[CapturedText],
	AWTM.[X], AWTM.[Y1], AWTM.[Y2], AWTM.[Width], AWTM.[Height]
FROM [dbo].[AddressWizardTemplate] AWT
	Inner Join [dbo].[AddressWizardTemplateMarker] AWTM On AWT.ID = AWTM.AddressWizardTemplateID
	Inner Join [dbo].[AddressWizardMarker] AWM On AWTM.AddressWizardMarkerID = AWM.ID
	Inner Join [security].[AspNetUsers] U On AWT.[UserID] = U.Id
	--Inner Join [dbo].[Client] CL On AWT.[ClientID] = CL.ClientID
	--Inner Join [dbo].[Company] CO On CL.CompanyID = CO.CompanyID
WHERE AWT.ClientID = {0}
	And AWT.IsActive = 1
	{1}
ORDER BY AWT.ID
"
        ' Adds an ID condition only when a template ID was supplied; otherwise placeholder {1}
        ' becomes an empty string.
        Dim sTemplate As String = If(templateId.HasValue, $" And AWT.ID = '{templateId.Value}' ", String.Empty)
        Using conn As SqlConnection = h.GetConnection(connectionString)
            Using reader As SqlDataReader = h.GetDataReader(conn, String.Format(sql, clientID, sTemplate))
                Dim t As New AddressWizardTemplate
                ' Grouping depends on ORDER BY AWT.ID: the rows of one template arrive next to
                ' each other, so a new template object starts only when the ID changes. Starting
                ' from Guid.Empty lets the first row open a new template.
                Dim lastTemplateId As Guid = Guid.Empty
                Do While reader.Read
                    If Not lastTemplateId = reader.GetGuid(0) Then
                        t = New AddressWizardTemplate With {
                                .ID = reader.GetGuid(0),
                                .UserID = reader.GetString(1),
                                .CreatedBy = reader.GetString(2),
                                .ClientID = reader.GetInt32(3),
                                .Name = reader.GetString(4),
                                .Description = reader.GetString(5),
                                .PageOption = CType(reader.GetInt32(6), AddressWizardPageOption),
                                .PageOptionNumPages = reader.GetInt32(7),
                                .CreatedOn = reader.GetDateTime(8),
                                .IsActive = reader.GetBoolean(9),
                                .Markers = New List(Of AddressWizardTemplateMarker)
                            }
                        result.Add(t)
                    End If
                    t.Markers.Add(New AddressWizardTemplateMarker With {
                                .ID = reader.GetInt32(10),
                                .Marker = New AddressWizardMarker With {
                                    .ID = reader.GetInt32(11),
                                    .Name = reader.GetString(12),
                                    .Key = CType([Enum].Parse(GetType(AddressWizardMarkerType), reader.GetString(13), True), AddressWizardMarkerType)
                                    },
                                .CapturedText = reader.GetString(14),
                                .X = reader.GetInt32(15),
                                .Y1 = reader.GetInt32(16),
                                .Y2 = reader.GetInt32(17),
                                .Width = reader.GetInt32(18),
                                .Height = reader.GetInt32(19)
                            })
                    lastTemplateId = t.ID
                Loop
            End Using
        End Using
        ' Thumbnails are fetched separately, which keeps the image bytes out of the joined query,
        ' where they would repeat on every marker row.
        If includeThumbnails Then
            Return GetTemplateThumbnails(connectionString, clientID, result)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Loads the thumbnail of each active template of the client and copies it onto the matching
    ''' template objects, which are changed in place and returned.
    ''' </summary>
    Private Function GetTemplateThumbnails(connectionString As String, clientID As Integer, templates As List(Of AddressWizardTemplate)) As IList(Of AddressWizardTemplate)
        Dim sql As String
        Dim h As New SQLServerHelper

        sql = "
SELECT AWT.[ID], AWT.[Thumbnail]
FROM [dbo].[AddressWizardTemplate] AWT
WHERE AWT.ClientID = {0}
	And IsActive = 1
ORDER BY AWT.ID
"
        Dim thumbnails As New List(Of Thumbnail)
        Using conn As SqlConnection = h.GetConnection(connectionString)
            Using readr As SqlDataReader = h.GetDataReader(conn, String.Format(sql, clientID))
                Do While readr.Read
                    thumbnails.Add(New Thumbnail With {.ID = readr.GetGuid(0),
                                                       .Thumbnail = If(readr.IsDBNull(1), Nothing, readr.GetSqlBinary(1).Value)})
                Loop
            End Using
        End Using
        ' This is an inner join on ID, so a template with no thumbnail row drops out of the
        ' result, and the remaining templates keep their order. A NULL thumbnail column arrives as
        ' Nothing and overwrites the template's Thumbnail.
        Return (From tpl In templates
                Join thb In thumbnails On tpl.ID Equals thb.ID
                Select New With {tpl, thb.Thumbnail}
                ).Select(Function(x)
                             x.tpl.Thumbnail = x.Thumbnail
                             Return x.tpl
                         End Function).ToList
    End Function

    ''' <summary>
    ''' Holds one ID and thumbnail pair read from the database until it is joined to its template.
    ''' </summary>
    Private Class Thumbnail
        Public Property ID As Guid
        Public Property Thumbnail As Byte()
    End Class

End Class
