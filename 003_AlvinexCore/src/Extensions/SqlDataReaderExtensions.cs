/*
 * Reads a column by name or by ordinal, returning default(T) when the value is DBNull or an
 * IndexOutOfRangeException is raised.
 */
using Microsoft.Data.SqlClient;
using System;
using System.Data.SqlTypes;

namespace Alvinex.Core.Extensions
{
    public static class SqlDataReaderExtensions
    {
        public static T? ValueOrDefault<T>(this SqlDataReader dataReader, string columnName)
        {
            T? retVal = default(T?);
            try
            {
                // GetOrdinal throws IndexOutOfRangeException for an unknown column name. The catch
                // below turns that into default(T), so a missing column reads like a NULL one.
                int colOrdinal = dataReader.GetOrdinal(columnName);
                if (!dataReader.IsDBNull(colOrdinal))
                {
                    // This is an unboxing cast, so T must match the column's CLR type exactly.
                    return (T)dataReader[colOrdinal];
                }
            }

            catch (IndexOutOfRangeException) { }

            return retVal;
        }

        public static T? ValueOrDefault<T>(this SqlDataReader dataReader, int columnOrdinal)
        {
            T? retVal = default(T?);
            try
            {
                if (!dataReader.IsDBNull(columnOrdinal))
                {
                    return (T)dataReader[columnOrdinal];
                }
            }

            catch (IndexOutOfRangeException) { }

            return retVal;
        }
    }
}
