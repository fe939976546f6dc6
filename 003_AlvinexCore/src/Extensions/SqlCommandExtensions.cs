/*
 * Extension methods that run a scalar query, turning a database NULL or a missing row into
 * default(T), and that copy a SerializableParameters set onto a command. SetParameters takes
 * names, values and DbTypes from SerializableParameters.AsSerializableParameters, so the typing
 * rules there decide how each value is sent.
 */
using Alvinex.Core.Models.Common;
using Microsoft.Data.SqlClient;
using System;
using System.Data;
using System.Data.SqlTypes;
using System.Threading.Tasks;

namespace Alvinex.Core.Extensions
{
    public static class SqlCommandExtensions
    {
        public static T ExecuteScalar<T>(this SqlCommand command)
        {
            T? retVal = default(T?);

            // ExecuteScalar yields null when there is no row and DBNull.Value when the first
            // column is NULL. Both fall through to default(T), so ExecuteScalar<int> returns 0 in
            // either case.
            object tmpVal = command.ExecuteScalar();
            if (tmpVal != DBNull.Value && tmpVal != null)
            {
                // This is an unboxing cast, so T must match the boxed type exactly. A bigint
                // column read as int throws InvalidCastException.
                retVal = (T)tmpVal;
            }

            return retVal;
        }

        public static async Task<T> ExecuteScalarAsync<T>(this SqlCommand command)
        {
            T? retVal = default(T?);

            object tmpVal = await command.ExecuteScalarAsync();
            if (tmpVal != DBNull.Value && tmpVal != null)
            {
                retVal = (T)tmpVal;
            }

            return retVal;
        }

        /// <summary>
        /// Sets the command parameters on the given <see cref="SqlCommand"/>.
        /// </summary>
        /// <param name="command"></param>
        /// <param name="parameters"></param>
        public static void SetParameters(this SqlCommand command, SerializableParameters parameters)
        {
            // Each value's DbType is worked out from its runtime type, so a null value becomes
            // DbType.Object.
            var serializableParameters = parameters.AsSerializableParameters();

            foreach (var param in serializableParameters)
            {
                IDbDataParameter par = new SqlParameter()
                {
                    ParameterName = param.Name,
                    Value = param.Value,
                    DbType = param.GetDbType()
                };
                command.Parameters.Add(par);
            }
        }
    }
}
