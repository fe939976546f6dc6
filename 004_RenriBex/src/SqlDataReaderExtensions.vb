Imports Microsoft.Data.SqlClient

Public Module SqlDataReaderExtensions

    ''' <summary>
    ''' Returns the named column cast to T, or T's default when the value is DBNull or no column has
    ''' that name. For value types a null and a real zero or False look the same. A failed cast is
    ''' not caught.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ValueOrDefault(Of T)(ByVal dataReader As SqlDataReader, ByVal columnName As String) As T

        'Create an empty object
        Dim EmptyReturn As T = Nothing

        Try

            'Get the Column Index
            Dim colIndex As Integer = dataReader.GetOrdinal(columnName)

            'See if Null
            If Not dataReader.IsDBNull(colIndex) Then
                'Return the value
                Return CType(dataReader(colIndex), T)
            End If

        Catch ex As IndexOutOfRangeException
            'Don't blow up for Not-Found items
        End Try

        'If got here, then can't find this attribute in Data
        Return EmptyReturn

    End Function


    ''' <summary>
    ''' Same as the name overload but by position. An ordinal outside the row also gives the default
    ''' instead of throwing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ValueOrDefault(Of T)(ByVal dataReader As SqlDataReader, ByVal columnOrdinal As Integer) As T

        'Create an empty object
        Dim EmptyReturn As T = Nothing

        Try
            'See if Null
            If Not dataReader.IsDBNull(columnOrdinal) Then
                'Return the value
                Return CType(dataReader(columnOrdinal), T)
            End If

        Catch ex As IndexOutOfRangeException
            'Don't blow up for Not-Found items
        End Try

        'If got here, then can't find this attribute in Data
        Return EmptyReturn

    End Function

End Module
