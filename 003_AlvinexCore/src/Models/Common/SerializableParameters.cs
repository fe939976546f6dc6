/*
 * A string-to-object dictionary of named query parameters that can be filled by hand or from the
 * public properties of any object. AsSerializableParameters turns each entry into a
 * SerializableParameter whose DbType is inferred from the value's runtime type.
 * SqlCommandExtensions.SetParameters uses that list to add SQL parameters. Keys use the default
 * case-sensitive comparer, so "Id" and "id" are different entries.
 */
using System.Collections;
using System.Reflection;

namespace Alvinex.Core.Models.Common
{
    public class SerializableParameters : IDictionary<string, object>
    {
        private readonly Dictionary<string, object> _dictionary = new Dictionary<string, object>();

        /// <summary>
        /// Each public property becomes one entry keyed by its name. For example, new { Id = 5,
        /// Name = "x" } gives Id→5 and Name→"x". Null property values are kept as null entries.
        /// </summary>
        public SerializableParameters(object initializer)
        {
            foreach (PropertyInfo pi in initializer.GetType().GetProperties())
            {
                this._dictionary.Add(pi.Name, pi.GetValue(initializer));
            }
        }

        public SerializableParameters() { }

        #region IEnumerable

        /// <summary>
        /// Returns the dictionary's struct enumerator, which the non-generic interface method
        /// boxes.
        /// </summary>
        private Dictionary<string, object>.Enumerator IEnumerable_GetEnumerator()
        {
            return this._dictionary.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return IEnumerable_GetEnumerator();
        }

        #endregion

        #region ICollection

        public ICollection<string> Keys => this._dictionary.Keys;

        public ICollection<object> Values => this._dictionary.Values;

        public int Count => this._dictionary.Count;

        public bool IsReadOnly => false;

        public object this[string key]
        {
            get
            {
                return this._dictionary[key];
            }
            set
            {
                // The setter adds a missing key or overwrites an existing one, unlike Add.
                this._dictionary[key] = value;
            }
        }

        public void Add(string key, object value)
        {
            // Throws ArgumentException if the key is already present.
            this._dictionary.Add(key, value);
        }

        public void Clear()
        {
            this._dictionary.Clear();
        }

        public bool ContainsKey(string key)
        {
            return this._dictionary.ContainsKey(key);
        }

        public bool Remove(string key)
        {
            return this._dictionary.Remove(key);
        }

        public bool TryGetValue(string key, out object value)
        {
            return this._dictionary.TryGetValue(key, out value);
        }

        public void Add(KeyValuePair<string, object> item)
        {
            this._dictionary.Add(item.Key, item.Value);
        }

        public bool Contains(KeyValuePair<string, object> item)
        {
            return this._dictionary.Contains(item);
        }

        public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            ((IDictionary<string, object>)this._dictionary).CopyTo(array, arrayIndex);
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return this._dictionary.GetEnumerator();
        }

        public bool Remove(KeyValuePair<string, object> item)
        {
            return ((IDictionary<string, object>)this._dictionary).Remove(item);
        }

        #endregion
        
        public List<SerializableParameter> AsSerializableParameters()
        {
            List<SerializableParameter> retVal = [];

            foreach (KeyValuePair<string, object> pair in this._dictionary)
            {
                // Entries come out in dictionary enumeration order, and each gets its own DbType.
                var dbType = GetDbTypeFromObject(pair.Value);
                var par = new SerializableParameter(pair.Key, pair.Value, dbType);
                retVal.Add(par);
            }

            return retVal;
        }

        private static System.Data.DbType GetDbTypeFromObject(object value)
        {
            // Null has no runtime type, so it maps to DbType.Object.
            if (value == null) return System.Data.DbType.Object;

            // Type codes decide the mapping. An enum reports the code of its underlying type, so
            // an int-based enum becomes Int32. Guid, DateTimeOffset, Char, unsigned integers and
            // any other unlisted type fall through to DbType.Object.
            return System.Type.GetTypeCode(value.GetType()) switch
            {
                TypeCode.Boolean => System.Data.DbType.Boolean,
                TypeCode.Byte => System.Data.DbType.Byte,
                TypeCode.Int16 => System.Data.DbType.Int16,
                TypeCode.Int32 => System.Data.DbType.Int32,
                TypeCode.Int64 => System.Data.DbType.Int64,
                TypeCode.Single => System.Data.DbType.Single,
                TypeCode.Double => System.Data.DbType.Double,
                TypeCode.Decimal => System.Data.DbType.Decimal,
                TypeCode.DateTime => System.Data.DbType.DateTime,
                TypeCode.String => System.Data.DbType.String,
                TypeCode.Object => System.Data.DbType.Object,
                _ => System.Data.DbType.Object,
            };
        }
    }

}
