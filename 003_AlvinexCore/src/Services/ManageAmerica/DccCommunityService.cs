/*
 * Loads communities in two ways: a filtered list from the remote API, and per-id rows from the
 * community address table through the DefaultConnection string. The multi-id overload runs
 * GetCommunity calls in parallel, each opening its own connection, and gathers the non-null
 * results.
 */
using Alvinex.Core.Extensions;
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.ManageAmerica;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccCommunityService : DccServiceBase
    {
        private readonly IConfiguration _configuration;

        public DccCommunityService(IConfiguration configuration, IManageAmericaApiClientFactory manageAmericaApiClientFactory) : base(manageAmericaApiClientFactory)
        {
            _configuration = configuration;
        }

        public async Task<IList<DccCommunity>> GetCommunities(string? ofUser)
        {
            var request = await BuildRequest("/api/v1/Community");
            // Only a non-empty user name is sent as a filter; otherwise the API is called without
            // it.
            if (ofUser != null && !string.IsNullOrEmpty(ofUser))
            {
                request.AddParameter("ofUser", ofUser);
            }

            var response = await request.SendAsync<List<DccCommunity>>();
            var retVal = response ?? new List<DccCommunity>();
            return retVal;
        }

        public async Task<IList<DccCommunity>> GetCommunities(int clientId, IList<int> communityIDs)
        {
            var communities = new List<DccCommunity>();

            // At most five lookups run at once. Results arrive in completion order, not in the
            // order of communityIDs.
            await Parallel.ForEachAsync(communityIDs,
                new ParallelOptions { MaxDegreeOfParallelism = 5 },
                async (propertyId, cancellationToken) =>
                {
                    var community = await GetCommunity(clientId, propertyId);
                    // Ids with no matching row are dropped, so the returned list can be shorter
                    // than communityIDs.
                    if (community != null)
                    {
                        // List<T> is not safe for concurrent Add, so each parallel worker takes
                        // this lock before adding.
                        lock (communities)
                        {
                            communities.Add(community);
                        }
                    }
                });

            return communities;
        }

        public async Task<DccCommunity> GetCommunity(int clientId, int communityId)
        {
            // Both filter values are bound as parameters below rather than placed in the SQL text.
            string sql = @"
Select
	CA.AddressID,
    CA.CommunityID,
	CommunityName,
	BUN,
	Street,
	City,
	[State],
	PostalCode
From manageamerica.CommunityAddress CA
Where CA.ClientID = @ClientID
	And CA.CommunityID = @CommunityID";

            // This stays null when no row matches, and null is then what the caller receives.
            DccCommunity? community = null;

            string? dbConnection = _configuration.GetConnectionString("DefaultConnection");

            using SqlConnection connection = new SqlConnection(dbConnection);
            using SqlCommand command = new SqlCommand(sql, connection);
            await connection.OpenAsync();

            command.Parameters.AddWithValue("@ClientID", clientId);
            command.Parameters.AddWithValue("@CommunityID", communityId);

            using SqlDataReader reader = await command.ExecuteReaderAsync();
            // Only the first matching row is read, so a community gets a single address even if
            // the client and community have more rows.
            if (reader.Read())
            {
                community = new DccCommunity();
                community.CommunityId = reader.ValueOrDefault<int>("CommunityID");
                // Null text columns become empty strings, so the model's strings are never null.
                community.CommunityName = reader.ValueOrDefault<string>("CommunityName") ?? string.Empty;
                community.Addresses.Add(new Models.Common.Address
                {
                    AddressID = reader.ValueOrDefault<int>("AddressID"),
                    AddressTypeID = 1,
                    Street = reader.ValueOrDefault<string>("Street") ?? string.Empty,
                    City = reader.ValueOrDefault<string>("City") ?? string.Empty,
                    State = reader.ValueOrDefault<string>("State") ?? string.Empty,
                    PostalCode = reader.ValueOrDefault<string>("PostalCode") ?? string.Empty,
                });
            }

            return community;
        }
    }
}
