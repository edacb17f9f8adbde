/*
 * Tests the message classes of the requests assembly by reflection. Every class implementing
 * IMessage is filled with non-default values, serialized with ToByteArray, read back through its
 * non-public static FromByteArray and compared as JSON. A second test fixes the indented text
 * layout that ToString produces for nested objects and arrays.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Mimelia.Motion.Requests;
using Mimelia.Motion.Runtime;
using Newtonsoft.Json.Linq;
using Xunit;

namespace MimeliaMotionRequests.Tests
{
    public class RequestMessageTests
    {
        /// <summary>
        /// Any type from the requests assembly serves to locate it; only its Assembly is used.
        /// </summary>
        private static readonly Assembly Requests = typeof(TriggerStates).Assembly;

        /// <summary>
        /// Supplies one theory case per IMessage class, passed by full name and resolved again
        /// inside the test.
        /// </summary>
        public static IEnumerable<object[]> MessageTypes()
        {
            return Requests.GetTypes()
                .Where(type => typeof(IMessage).IsAssignableFrom(type) && type.IsClass)
                .Select(type => new object[] { type.FullName });
        }

        [Theory]
        [MemberData(nameof(MessageTypes))]
        public void EachMessageRoundTripsThroughBsonWithItsValues(string typeName)
        {
            var type = Requests.GetType(typeName);
            // The shared counter starts at 3, so the first int filled is 3, the next 4, and so on.
            var original = Filled(type, new int[] { 3 });

            var bytes = ((IMessage)original).ToByteArray();
            var copy = type.GetMethod("FromByteArray", BindingFlags.Static | BindingFlags.NonPublic)
                .Invoke(null, new object[] { bytes });

            Assert.IsType(type, copy);
            var expected = JObject.FromObject(original);
            // A null property would mean Filled skipped it, leaving that value unchecked by the
            // comparison.
            Assert.DoesNotContain(expected.Properties(), property => property.Value.Type == JTokenType.Null);
            // Comparing JSON trees checks every public value, nested ones included, without the
            // classes defining equality; on failure the message shows the copy.
            Assert.True(JToken.DeepEquals(expected, JObject.FromObject(copy)), typeName + ": " + JObject.FromObject(copy));
        }

        [Fact]
        public void ToStringListsFieldsNestedObjectsAndArrayItems()
        {
            var wrapper = new UnknownResponseEventWrapper
            {
                InterfaceId = 4,
                UnknownResponse = new Mimelia.Motion.Ascii.UnknownResponseEvent { DeviceAddress = 2, AxisNumber = 1, Data = "BADDATA" },
            };
            var wait = new WaitToClearWarningsRequest { Axis = 3, Timeout = 1.5, WarningFlags = new[] { "FS", "FQ" } };

            // Splitting on NewLine yields one entry per line, so indentation is compared exactly:
            // two spaces per nesting level.
            var lines = wrapper.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            Assert.Equal(new[] { "UnknownResponseEventWrapper", "  InterfaceId: 4", "  UnknownResponse:",
                "    DeviceAddress: 2", "    AxisNumber: 1", "    Data: BADDATA" }, lines);
            Assert.Contains("  Timeout: 1.5", wait.ToString());
            // Array items print one per line as [index]: value, one level deeper than the property
            // name.
            Assert.Contains("  WarningFlags:" + Environment.NewLine + "    [0]: FS" + Environment.NewLine + "    [1]: FQ", wait.ToString());
        }

        // Gives every property a value other than its default, so a value lost on the way shows.
        private static object Filled(Type type, int[] next)
        {
            // Post-increment returns the current count and advances the shared counter, so each
            // filled value differs from the last.
            if (type == typeof(int)) return next[0]++;
            // A count of 4 gives 4.25; the fraction makes a lost decimal part show.
            if (type == typeof(double)) return next[0]++ + 0.25;
            if (type == typeof(bool)) return true;
            if (type == typeof(string)) return "text" + next[0]++;
            if (type.IsEnum) return Enum.GetValues(type).Cast<object>().Last();
            if (type.IsArray)
            {
                // Two items, each filled from the same counter, so their values differ.
                var items = Array.CreateInstance(type.GetElementType(), 2);
                for (var index = 0; index < items.Length; index++)
                {
                    items.SetValue(Filled(type.GetElementType(), next), index);
                }
                return items;
            }
            // Passing true allows a non-public parameterless constructor.
            var instance = Activator.CreateInstance(type, true);
            // Properties holding nested objects or arrays recurse, so every level gets filled.
            foreach (var property in type.GetProperties())
            {
                property.SetValue(instance, Filled(property.PropertyType, next), null);
            }
            return instance;
        }
    }
}
