/*
 * Writes any object as an indented text tree using reflection. Dump writes the type name, then
 * DumpMembers passes each public instance property to DumpValue. DumpValue puts scalars on the
 * same line as their name and goes one level deeper, two more spaces each time, for sequences and
 * other objects.
 */
using System.Collections;
using System.Reflection;
using System.Text;

namespace Mimelia.Motion.Runtime
{
    /// <summary>
    /// Writes an object as readable text: its type name, then one "Name: value" line per public
    /// property, nested objects and array items indented below their name.
    /// </summary>
    public static class ObjectDumper
    {
        public static string Dump(object instance)
        {
            var text = new StringBuilder();
            // A null root gives only the word "null", with no type name.
            if (instance == null)
            {
                return "null";
            }
            text.Append(instance.GetType().Name);
            DumpMembers(text, instance, 1);
            return text.ToString();
        }

        private static void DumpMembers(StringBuilder text, object instance, int depth)
        {
            foreach (var property in instance.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                // Indexers are skipped because reading them needs arguments.
                if (property.GetIndexParameters().Length == 0)
                {
                    DumpValue(text, property.Name, property.GetValue(instance, null), depth);
                }
            }
        }

        private static void DumpValue(StringBuilder text, string name, object value, int depth)
        {
            text.AppendLine().Append(' ', depth * 2).Append(name).Append(':');
            if (value == null)
            {
                text.Append(" null");
            }
            else if (value is string || value.GetType().IsPrimitive || value.GetType().IsEnum || value is decimal)
            {
                // Scalars are printed with the invariant culture, so 1.5 prints as "1.5" in every
                // locale.
                text.Append(' ').Append(System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            }
            else if (value is IEnumerable items)
            {
                // Strings were caught above, so only other sequences get here. Each item is
                // labelled "[0]", "[1]" and so on, and an empty sequence leaves just "Name:".
                var index = 0;
                foreach (var item in items)
                {
                    DumpValue(text, "[" + index++ + "]", item, depth + 1);
                }
            }
            else
            {
                DumpMembers(text, value, depth + 1);
            }
        }
    }
}
