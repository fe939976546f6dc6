''' <summary>
''' Two query modes; ExecuteSql is 0 and is the value when unset.
''' </summary>
Public Enum QueryType
    ExecuteSql
    GetDataTable
End Enum
