using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace Alvinex.Core.Services.Rentvine
{
    /// <summary>
    /// Reads each client's Rentvine base URL and credential from the service's database
    /// (rentvine.Company), by client id or by the client of a user.
    /// </summary>
    public class RentvineCompanyService
    {
        private readonly IConfiguration _configuration;

        public RentvineCompanyService(IConfiguration configuration)
        {
            _configuration = configuration;
        }

        public Task<string> GetBaseUrlClient(string clientId) => ReadForClient("BaseUrl", clientId);

        public Task<string> GetAuthClient(string clientId) => ReadForClient("Auth", clientId);

        public Task<string> GetBaseUrlUser(string userId) => ReadForUser("BaseUrl", userId);

        public Task<string> GetAuthUser(string userId) => ReadForUser("Auth", userId);

        // The column name is one of the two constants above, never caller text.
        private Task<string> ReadForClient(string column, string clientId) =>
            ReadValue($"Select RC.{column} From rentvine.Company RC Where RC.ClientID = @ID", int.Parse(clientId));

        private Task<string> ReadForUser(string column, string userId) =>
            ReadValue($"Select RC.{column} From rentvine.Company RC Join [User] U On U.ClientID = RC.ClientID Where U.UserID = @ID", int.Parse(userId));

        /// <summary>
        /// No row gives an empty string, which the client factory rejects as a URL.
        /// </summary>
        private async Task<string> ReadValue(string sql, int id)
        {
            using var connection = new SqlConnection(_configuration.GetConnectionString("DefaultConnection"));
            using var command = new SqlCommand(sql, connection);
            command.Parameters.AddWithValue("@ID", id);
            await connection.OpenAsync();
            var value = await command.ExecuteScalarAsync();
            return value == null || value == DBNull.Value ? string.Empty : (string)value;
        }
    }
}
