/*
 * Checks that SetParameters puts each property of an anonymous object, plus added entries, onto a
 * SqlCommand, with each DbType inferred from the value's runtime type.
 */
using Alvinex.Core.Extensions;
using Alvinex.Core.Models.Common;
using Microsoft.Data.SqlClient;
using System.Data;

namespace Alvinex.Core.Tests;

public class SerializableParametersTests
{
    [Fact]
    public void Parameters_from_an_object_reach_a_command_with_types_from_their_values()
    {
        var parameters = new SerializableParameters(new { ClientID = 4, Name = "Oak", Amount = 2.5m, When = new DateTime(2024, 3, 5) });
        parameters.Add("IsActive", true);

        using var command = new SqlCommand("select 1");
        command.SetParameters(parameters);

        var byName = command.Parameters.Cast<SqlParameter>().ToDictionary(p => p.ParameterName);
        // The four properties from the object plus the one from Add make five parameters.
        Assert.Equal(5, byName.Count);
        Assert.Equal((DbType.Int32, (object)4), (byName["ClientID"].DbType, byName["ClientID"].Value));
        Assert.Equal(DbType.String, byName["Name"].DbType);
        Assert.Equal(DbType.Decimal, byName["Amount"].DbType);
        Assert.Equal(DbType.DateTime, byName["When"].DbType);
        Assert.Equal(DbType.Boolean, byName["IsActive"].DbType);
    }
}
