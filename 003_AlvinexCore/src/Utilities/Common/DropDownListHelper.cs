/*
 * Does for a typed list what the DataTable drop-down helper does for rows. It builds a new T, sets
 * its ID and name properties by reflection and inserts or appends it, with the public methods
 * fixing the position and the (All) or (Blank) text.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Alvinex.Core.Utilities.Common
{
    public static class DropDownListHelper
    {
        public const int ComboBoxAllIndex = -1;
        public const string ComboBoxAllValue = "(All)";

        public const int ComboBoxBlankIndex = -1;
        public const string ComboBoxBlankValue = "(Blank)";

        public static void AddItemAt<T>(ref IList<T> list, int? index, bool addExtra, string idProperty, object idValue, string nameProperty, string nameValue) where T : new()
        {
            if (!addExtra)
            {
                return;
            }

            T newItem = new T();
            Type t = typeof(T);

            // GetProperty is case-sensitive and finds public properties only; a name that matches
            // nothing leaves that property at its default instead of failing.
            PropertyInfo? ipi = t.GetProperty(idProperty);
            PropertyInfo? npi = t.GetProperty(nameProperty);

            if (ipi != null)
            {
                // idValue is boxed, so for the -1 defaults the property must accept an int.
                ipi.SetValue(newItem, idValue);
            }

            if (npi != null)
            {
                npi.SetValue(newItem, nameValue);
            }

            if (index != null)
            {
                // An index of 0 prepends; what happens for an index outside 0 to Count is up to
                // the list.
                list.Insert(index.Value, newItem);
            }
            else
            {
                list.Add(newItem);
            }
        }

        public static void AppendDefaultItem<T>(ref IList<T> list, bool addExtra, string idProperty, string nameProperty) where T : new()
        {
            AddItemAt(ref list, null, addExtra, idProperty, ComboBoxAllIndex, nameProperty, ComboBoxAllValue);
        }

        public static void AppendBlankItem<T>(ref IList<T> list, bool addExtra, string idProperty, string nameProperty) where T : new()
        {
            AddItemAt(ref list, null, addExtra, idProperty, ComboBoxAllIndex, nameProperty, ComboBoxBlankValue);
        }

        public static void PrependDefaultItem<T>(ref IList<T> list, bool addExtra, string idProperty, string nameProperty) where T : new()
        {
            AddItemAt(ref list, 0, addExtra, idProperty, ComboBoxAllIndex, nameProperty, ComboBoxAllValue);
        }

        public static void PrependBlankItem<T>(ref IList<T> list, bool addExtra, string idProperty, string nameProperty) where T : new()
        {
            AddItemAt(ref list, 0, addExtra, idProperty, ComboBoxBlankIndex, nameProperty, ComboBoxBlankValue);
        }
    }
}
