using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace Alvinex.Core.Services.ManageAmerica
{
    /// <summary>
    /// Reads the ManageAmerica company id (the UserKey the DCC API takes) of a user's client from
    /// the service's database (manageamerica.Company).
    /// </summary>
    public class ManageAmericaCompanyService
    {
        private readonly IConfiguration _configuration;

        public ManageAmericaCompanyService(IConfiguration configuration)
        {
            _configuration = configuration;
        }

        /// <summary>
        /// Null when the user's client has no ManageAmerica company.
        /// </summary>
        public async Task<string?> GetManageAmericaId(string userId)
        {
            string sql = @"
Select MC.ManageAmericaID
From manageamerica.Company MC
	Join [User] U On U.ClientID = MC.ClientID
Where U.UserID = @UserID";

            using var connection = new SqlConnection(_configuration.GetConnectionString("DefaultConnection"));
            using var command = new SqlCommand(sql, connection);
            command.Parameters.AddWithValue("@UserID", int.Parse(userId));
            await connection.OpenAsync();
            var value = await command.ExecuteScalarAsync();
            return value == null || value == DBNull.Value ? null : Convert.ToString(value);
        }
    }
}
