/*
 * Provides Settings by default or per client and location, plus flush calls returning bool.
 */
namespace Alvinex.Core.Settings
{
    public interface ISettingsFactory
    {
        Settings SpecificInstance(int clientId, int locationId);

        Settings Instance { get; }

        bool FlushAll();

        bool FlushClient(int clientId);
    }
}
