/*
 * Returns one IIxbeTixConstants from a connection string, client ID and location ID.
 */
namespace Alvinex.Core.Models.Settings
{
    public interface IIxbeTixConstantsService
    {
        IIxbeTixConstants LoadConstants(string ConnectionString, int ClientID, int LocationID);
    }
}
