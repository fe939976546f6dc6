using Alvinex.Core.Enums.Rentvine;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Alvinex.Core.Utilities.Rentvine
{
    /// <summary>
    /// Contains utility methods for working with query parameters.
    /// </summary>
    public static class QueryParameterUtilities
    {
        /// <summary>
        /// Converts an object to a dictionary of query parameters.
        /// </summary>
        /// <param name="obj">The object to convert.</param>
        /// <param name="includeProperties">The names of the properties to include in the conversion.</param>
        /// <returns>A dictionary of query parameters representing the specified properties of the input object.</returns>
        public static Dictionary<string, string> ObjectToQueryParameters(object obj, params string[] includeProperties)
        {
            // A null object yields no parameters rather than throwing.
            if (obj == null)
            {
                return new Dictionary<string, string>();
            }

            // An empty includeProperties list means every non-null property is included, unlike
            // ToJsonContent, where an empty list includes nothing.
            HashSet<string>? propertiesToInclude = includeProperties.Length > 0 ? new HashSet<string>(includeProperties) : null;

            // Two properties that map to the same name make ToDictionary throw. The ?? fallback
            // never applies, because ToDictionary does not return null.
            return obj.GetType().GetProperties()
                .Where(x => x.GetValue(obj) != null)
                .Where(x => propertiesToInclude == null || propertiesToInclude.Contains(x.Name))
                .ToDictionary(x => GetPropertyName(x), x => GetPropertyValue(x, x.GetValue(obj)))
                ?? new Dictionary<string, string>();
        }

        /// <summary>
        /// Returns the name of a property as it should be represented in a query parameter.
        /// </summary>
        /// <param name="propertyInfo">The property info.</param>
        /// <returns>The name of the property.</returns>
        private static string GetPropertyName(System.Reflection.PropertyInfo propertyInfo)
        {
            var camelCasePolicy = JsonNamingPolicy.CamelCase;
            var jsonPropertyNameAttribute = propertyInfo.GetCustomAttribute<JsonPropertyNameAttribute>();
            return jsonPropertyNameAttribute == null ? camelCasePolicy.ConvertName(propertyInfo.Name) : jsonPropertyNameAttribute.Name;
        }

        /// <summary>
        /// Returns the value of a property as it should be represented in a query parameter.
        /// </summary>
        /// <param name="propertyInfo">The property info.</param>
        /// <param name="value">The property value.</param>
        /// <returns>The value of the property.</returns>
        private static string GetPropertyValue(System.Reflection.PropertyInfo propertyInfo, object value)
        {
            // null values
            if (value == null)
            {
                return null;
            }

            // get the value type of the property
            Type valueType = value.GetType();

            // comma-separated enum array
            if (valueType == typeof(FileIncludes[]))
            {
                return string.Join(",", ((FileIncludes[])value).Select(e => e.ToValue()));
            }
            else if (valueType == typeof(LeaseIncludes[]))
            {
                return string.Join(",", ((LeaseIncludes[])value).Select(e => e.ToValue()));
            }
            else if (valueType == typeof(OwnerIncludes[]))
            {
                return string.Join(",", ((OwnerIncludes[])value).Select(e => e.ToValue()));
            }
            else if (valueType == typeof(TenantIncludes[]))
            {
                return string.Join(",", ((TenantIncludes[])value).Select(e => e.ToValue()));
            }
            else if (valueType == typeof(VendorIncludes[]))
            {
                return string.Join(",", ((VendorIncludes[])value).Select(e => e.ToValue()));
            }
            else if (propertyInfo.PropertyType.IsEnum || Nullable.GetUnderlyingType(propertyInfo.PropertyType)?.IsEnum == true)
            {
                return ((int)value).ToString();
            }
            // comma-separated string array
            else if (value is List<string> list)
            {
                // Only List<string> is joined with commas; string arrays and other lists reach
                // ToString and produce the type name.
                return string.Join(",", list.Select(x => x));
            }
            else
            {
                return value.ToString();
            }
        }
    }
}
