using System.Data;

namespace Alvinex.Core.Models.Common
{
    /// <summary>
    /// One named SQL parameter with its value and database type, in a form that serializes.
    /// </summary>
    public class SerializableParameter
    {
        public SerializableParameter(string name, object value, DbType dbType)
        {
            Name = name;
            Value = value;
            Type = dbType;
        }

        public string Name { get; set; }
        public object Value { get; set; }
        public DbType Type { get; set; }

        public DbType GetDbType() => Type;
    }
}
