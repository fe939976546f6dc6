' Adds user-defined field (UDF) values from a REST API to a DataTable listing for evictions,
' properties, tenants and units. The Get…UdfsTasks methods start background tasks that fetch each
' target's field definitions and values, using the URL, token and property list given to the
' constructor. MapTargetUdfs filters the definitions down to the requested ones and adds a string
' column and a typed column to the result table for each field. It also records each field in the
' shared UdfColMap under its target and ID. ApplyUdfMap fills one row from the fetched values and
' reads that map, so MapTargetUdfs must run first for the same target.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class UdfListingHelper

    Protected ReadOnly Property RestURL As String
    Protected ReadOnly Property APIToken As String
    Protected ReadOnly Property PropertyIDs As List(Of Properties)
    Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties))
        Me.RestURL = RestURL
        Me.APIToken = APIToken
        Me.PropertyIDs = PropertyIDs
    End Sub

    ''' <summary>
    ''' Pairs a target kind with a UDF ID, so the same field ID under two targets gets separate map
    ''' entries. Equals and GetHashCode compare both parts, so dictionary lookups match by value
    ''' rather than by instance.
    ''' </summary>
    Public Class UdfColMapKey

        Public Sub New(target As TargetType, id As Integer)
            Me.Target = target
            Me.ID = id
        End Sub
        Enum TargetType
            Eviction
            [Property]
            Tenant
            Unit
        End Enum
        Public Property ID As Integer
        Public Property Target As TargetType

        ' Override Equals and GetHashCode
        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, UdfColMapKey))
        End Function

        Public Overloads Function Equals(other As UdfColMapKey) As Boolean
            Return other IsNot Nothing AndAlso Me.ID = other.ID AndAlso Me.Target = other.Target
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(ID, Target)
        End Function

    End Class

    ''' <summary>
    ''' Stays Nothing until the first MapTargetUdfs call that receives a non-null list creates it;
    ''' entries from every target then accumulate in this one dictionary.
    ''' </summary>
    Private _udfColMap As Dictionary(Of UdfColMapKey, UserDefinedFields) = Nothing
    Public ReadOnly Property UdfColMap As Dictionary(Of UdfColMapKey, UserDefinedFields)
        Get
            Return _udfColMap
        End Get
    End Property

    ''' <summary>
    ''' Writes one entity's UDF values into its row: the raw string goes into the field's column and
    ''' a converted value into the matching Typed column. Returns at once when no value array was
    ''' fetched.
    ''' </summary>
    Public Sub ApplyUdfMap(row As DataRow, target As UdfColMapKey.TargetType, udfSource As JArray, udfDt As IList(Of UserDefinedFields))
        If IsNothing(udfSource) Then
            Return
        End If
        ' For target Unit this reads the row's UnitID column; a DBNull there gives an empty expID
        ' and the row is left untouched.
        Dim expField As String = String.Concat(target.ToString(), "ID")
        Dim expID As Integer? = row.Field(Of Integer?)(expField)

        If expID.HasValue Then 'the eviction/tenant/unit does not have property listed
            ' Keeps only the values whose ParentID equals this row's entity ID.
            Dim expUDFs = udfSource.Where(Function(udf) udf.Value(Of Integer)("ParentID") = expID)
            If Not expUDFs Is Nothing And expUDFs.Any() Then
                For Each udf In udfDt
                    Dim udfID = udf.UserDefinedFieldID
                    ' Throws if MapTargetUdfs did not register this target and ID. The Name read
                    ' here is used as the row's column name, so it must match a column added
                    ' there.
                    Dim udfName = UdfColMap(New UdfColMapKey(target, udfID)).Name 'the display name
                    Dim udfNameTyped = String.Concat(udfName, "Typed")
                    Dim udfFieldType = udf.FieldType

                    Dim expUDFvalue = expUDFs.FirstOrDefault(Function(udfValue As JToken) udfValue.Value(Of Integer)("UserDefinedFieldID") = udf.UserDefinedFieldID)
                    ' Fields with no value for this entity are skipped, leaving both of their
                    ' columns as they were.
                    If expUDFvalue Is Nothing Then Continue For
                    row(udfName) = expUDFvalue.Value(Of String)("Value")


                    Select Case udfFieldType
                        Case "Numeric"

                            ' NumericValue is preferred; if it is absent, the Value string is
                            ' parsed, so "12.5" gives 12.5, while "abc" or an empty string leaves
                            ' the typed column DBNull.
                            Dim numeric As Decimal? = expUDFvalue.Value(Of Decimal?)("NumericValue")
                            If Not numeric.HasValue Then
                                Dim strVal As String = expUDFvalue.Value(Of String)("Value")
                                If Not String.IsNullOrEmpty(strVal) Then
                                    Dim tempDecimal As Decimal
                                    If Decimal.TryParse(strVal, tempDecimal) Then
                                        numeric = tempDecimal
                                    End If
                                End If
                            End If
                            row(udfNameTyped) = If(numeric.HasValue, numeric.Value, DBNull.Value)
                            Continue For
                        Case "Date"
                            ' Same fallback as the numeric case: DateValue first, then
                            ' Date.TryParse on the Value string, else DBNull.
                            Dim dateOnly As Date? = expUDFvalue.Value(Of Date?)("DateValue")
                            If Not dateOnly.HasValue Then
                                Dim dateStr As String = expUDFvalue.Value(Of String)("Value")
                                If Not String.IsNullOrEmpty(dateStr) Then
                                    Dim tempDate As Date
                                    If Date.TryParse(dateStr, tempDate) Then
                                        dateOnly = tempDate
                                    End If
                                End If
                            End If
                            row(udfNameTyped) = If(dateOnly.HasValue, dateOnly.Value, DBNull.Value)


                            Continue For
                        Case Else
                            ' Fields of any other type get the same string in both columns.
                            row(udfNameTyped) = expUDFvalue.Value(Of String)("Value")
                    End Select

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops from targetUdfs every field not listed in includeUDFs. Each kept field gets two
    ''' columns and is renamed to its column name, so later lookups through UdfColMap find the right
    ''' column.
    ''' </summary>
    Public Sub MapTargetUdfs(target As UdfColMapKey.TargetType, includeUDFs As IList(Of UserDefinedFields), ByRef targetUdfs As IList(Of UserDefinedFields), ByRef resultDt As DataTable)
        'some b.s. to get around the overly restrictive function allowing only ONE column per name
        'multiple column qualifier returns an error
        'this renames the UDF column by prefixing the target and appending the UDF id
        Dim removeRgx = "[\W_]+"
        Dim rgx As New Regex(removeRgx)
        Dim removeList As New List(Of UserDefinedFields)
        ' A null list adds no columns and leaves the map uncreated.
        If Not targetUdfs Is Nothing Then
            Dim targetPrefix = target.ToString
            If UdfColMap Is Nothing Then
                _udfColMap = New Dictionary(Of UdfColMapKey, UserDefinedFields)
            End If
            For Each udf As UserDefinedFields In targetUdfs
                Dim id = udf.UserDefinedFieldID
                ' Inclusion is decided by UserDefinedFieldID alone.
                If includeUDFs.FirstOrDefault(Function(f As UserDefinedFields) id = f.UserDefinedFieldID) Is Nothing Then
                    removeList.Add(udf)
                Else
                    ' DisplayName keeps the original name, because Name is overwritten with the
                    ' column name further down.
                    udf.DisplayName = udf.Name 'we want to use the property's designated name
                    Dim newName = $"{targetPrefix}_{udf.Name}"
                    ' If ToUpperEveryWord turns "Tenant_move-in date" into "Tenant_Move-In Date",
                    ' the regex strips the underscore, hyphen and space, and field 42 becomes
                    ' "_TenantMoveInDate_42". The appended ID keeps two fields with the same name
                    ' apart.
                    newName = "_" & rgx.Replace(StringExtensions.ToUpperEveryWord(newName), "") & "_" & id
                    Dim newNameTyped As String = $"{newName}Typed"
                    Dim fieldType As String = udf.FieldType
                    Dim columnType As Type = Type.GetType("System.String")


                    Select Case fieldType
                        Case "Numeric"
                            columnType = Type.GetType("System.Decimal")
                        Case "Date"
                            columnType = Type.GetType("System.DateTime")
                        Case Else
                            'no op
                    End Select

                    ' Mapping the same target and ID twice throws on the duplicate key, and the
                    ' column adds would also fail on duplicate names.
                    UdfColMap.Add(New UdfColMapKey(target, id), udf)
                    resultDt.Columns.Add(newName, Type.GetType("System.String"))
                    resultDt.Columns.Add(newNameTyped, columnType)
                    udf.Name = newName
                End If
            Next
            ' Removal waits until after the loop, because For Each does not allow the list to
            ' change while it is being enumerated.
            For Each removeUdf In removeList
                targetUdfs.Remove(removeUdf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns two tasks that are already running: one fetches the eviction field definitions, the
    ''' other fetches their values for the given evictions. Callers await both before mapping and
    ''' applying.
    ''' </summary>
    Public Function GetEvictionUdfsTasks(evictionList As List(Of Evictions), IncludeEvictionUDFs As IList(Of UserDefinedFields)) As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse))
        Dim evictionApi As New Evictions()
        Dim evictionUDFs = Task.Run(Function()
                                        ' Count is treated as a Boolean, so an empty include list
                                        ' skips the definitions request and that task yields
                                        ' Nothing; the values request runs regardless.
                                        If IncludeEvictionUDFs.Count Then
                                            Return evictionApi.GetUserDefinedFieldList(RestURL, APIToken)
                                        Else
                                            Return Nothing
                                        End If
                                    End Function)
        Dim evictionUdfValues = Task.Run(Function() evictionApi.GetUserDefinedValues(RestURL, APIToken, evictionList, IncludeEvictionUDFs))
        Return (evictionUDFs, evictionUdfValues)
    End Function

    Public Function GetTenantUdfsTasks(tenantList As List(Of Tenants), IncludeTenantUDFs As IList(Of UserDefinedFields)) As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse))
        Dim tenantApi As New Tenants()
        Dim tenantUDFs = Task.Run(Function()
                                      If IncludeTenantUDFs.Count Then
                                          Return tenantApi.GetUserDefinedFieldList(RestURL, APIToken)
                                      Else
                                          Return Nothing
                                      End If
                                  End Function)
        Dim tenantUdfValues = Task.Run(Function() tenantApi.GetUserDefinedValues(RestURL, APIToken, tenantList, IncludeTenantUDFs))
        Return (tenantUDFs, tenantUdfValues)
    End Function

    Public Function GetPropertyUdfsTasks(IncludePropertyUDFs As IList(Of UserDefinedFields)) As (Task(Of IList(Of UserDefinedFields)), Task(Of PFDataResponse))
        Dim propertyApi As New Properties()

        ' Built before the tasks start, so an empty PropertyIDs or IncludePropertyUDFs simply
        ' gives empty ID lists here. Property values are requested by property ID rather than by a
        ' list of entities.
        Dim propertyParms = New UserDefinedFields.GetUserDefinedValueParms With {
            .PropertyIDs = PropertyIDs.Select(Function(x) x.PropertyID).ToList(),
            .UserDefinedFieldIDs = IncludePropertyUDFs.Select(Function(x) x.UserDefinedFieldID).ToList()
            }

        Dim propertyUDFs = Task.Run(Function()
                                        If IncludePropertyUDFs.Count Then
                                            Return propertyApi.GetUserDefinedFieldList(RestURL, APIToken)
                                        Else
                                            Return Nothing
                                        End If
                                    End Function)

        Dim propertyUdfValues = Task.Run(Function() propertyApi.GetUserDefinedValues(RestURL, APIToken, propertyParms))

        Return (propertyUDFs, propertyUdfValues)


    End Function

End Class
