namespace Alvinex.Core.Models.Settings
{
    /// <summary>
    /// Represents the integration type of a client.
    /// </summary>
    /// <remarks>
    /// This enum is used to identify the integration type for a client.
    /// </remarks>
    public enum ClientIntegration
    {
        /// <summary>
        /// Standard integration for the client.
        /// </summary>
        Standard,

        /// <summary>
        /// Integration configured for Manage America API support.
        /// </summary>
        ManageAmerica,

        /// <summary>
        /// Integration configured for RentManager API support.
        /// </summary>
        RentManager,

        /// <summary>
        /// Integration configured for RentVine API support.
        /// </summary>
        Rentvine
    }
}
