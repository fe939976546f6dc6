/*
 * Bundles the constants objects, JSON serializer settings, connection string, client and location
 * IDs and a Guid signature given at construction, and exposes them read-only. The constant and
 * serializer properties return the stored references, and the other properties have private
 * setters assigned only in the constructor.
 */
using Alvinex.Core.Models.Settings;
using Newtonsoft.Json;
using System;

namespace Alvinex.Core.Settings
{
    public class Settings
    {
        private readonly IIxbeTixConstants _ixbeTixConstants;
        private readonly IIxbeTixLocalizedConstants _locationConstants;
        private readonly ISecurityConstants _securityConstants;
        private readonly JsonSerializerSettings _jsonSerializerSettings;

        /// <summary>
        /// No argument is checked, so a null passed here comes back as null from its property.
        /// </summary>
        public Settings(Guid signature, IIxbeTixConstants ixbeTixConstants, IIxbeTixLocalizedConstants locationConstants, ISecurityConstants securityConstants, JsonSerializerSettings jsonSerializerSettings, string connectionString, int clientId, int locationId)
        {
            _ixbeTixConstants = ixbeTixConstants;
            _locationConstants = locationConstants;
            _securityConstants = securityConstants;
            _jsonSerializerSettings = jsonSerializerSettings;

            ConnectionString = connectionString;
            ClientID = clientId;
            LocationID = locationId;
            Signature = signature;
        }

        /// <summary>
        /// Returns the instance that was passed in, so any change made through it is seen by every
        /// holder of that serializer settings object.
        /// </summary>
        public JsonSerializerSettings SerializerSettings 
        { 
            get 
            {
                return _jsonSerializerSettings;
            } 
        }

        public IIxbeTixConstants Universal
        {
            get
            {
                return _ixbeTixConstants;
            }
        }

        public IIxbeTixLocalizedConstants Localized
        {
            get
            {
                return _locationConstants;
            }
        }

        public ISecurityConstants Security
        {
            get
            {
                return _securityConstants;
            }
        }

        public string ConnectionString { get; private set; }
        public int ClientID { get; private set; }
        public int LocationID { get; private set; }
        public Guid Signature { get; private set; }
    }
}
