using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;

namespace Alvinex.Core.Utilities.Rentvine
{
    /// <summary>
    /// Builds request bodies holding only the listed properties, named the way System.Text.Json
    /// names them.
    /// </summary>
    public static class JsonUtilities
    {
        /// <summary>
        /// Converts an object to a StringContent with JSON-formatted content, including only the specified properties.
        /// </summary>
        /// <param name="obj">The object to convert.</param>
        /// <param name="includeProperties">The names of the properties to include in the JSON content.</param>
        /// <returns>A StringContent object with JSON-formatted content representing the specified properties of the input object.</returns>
        public static StringContent ToJsonContent(object obj, params string[] includeProperties)
        {
            // Create a new JsonObject to hold the content.
            var contentJson = new JsonObject();

            // Create a HashSet of propertiesToInclude for efficient lookup.
            var propertiesToIncludeSet = new HashSet<string>(includeProperties);

            // Loop over the properties of the object.
            foreach (var property in obj.GetType().GetProperties())
            {
                // Check if the property should be included in the JSON content.
                if (propertiesToIncludeSet.Contains(property.Name))
                {
                    // Get the value of the property.
                    var propertyValue = property.GetValue(obj);

                    // Check if the property has a JsonPropertyName attribute.
                    var jsonPropertyNameAttribute = property.GetCustomAttribute<JsonPropertyNameAttribute>();

                    // Check if the property value is not null.
                    if (propertyValue != null)
                    {
                        // Get the name of the property to use in the JSON content.
                        var jsonPropertyName = jsonPropertyNameAttribute?.Name ?? JsonNamingPolicy.CamelCase.ConvertName(property.Name);

                        // Add the property to the JSON content.
                        contentJson[jsonPropertyName] = JsonSerializer.SerializeToNode(propertyValue);
                    }
                }
            }

            // Convert the JSON content to a StringContent object and return it.
            return new StringContent(contentJson.ToJsonString(), Encoding.UTF8, "application/json");
        }
    }
}
