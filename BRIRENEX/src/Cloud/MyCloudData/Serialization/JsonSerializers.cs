using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BRIRENEX.Cloud.MyCloudData.Serialization
{
    /// <summary>
    /// Writes a service model (its DataMember names) as JSON.
    /// </summary>
    public static class JsonSerializer
    {
        public static string Serialize(object value)
        {
            return JsonConvert.SerializeObject(value);
        }
    }

    /// <summary>
    /// Reads JSON into plain objects: arrays as ArrayList, objects as Dictionary&lt;string, object&gt;,
    /// values as string, long, double, bool or null; below maxDepth levels a value stays JSON text.
    /// </summary>
    public static class JSonDeserializer
    {
        public static object Deserialize(string input, int maxDepth = 32)
        {
            return Convert(JToken.Parse(input), maxDepth);
        }

        private static object Convert(JToken token, int depth)
        {
            if (depth <= 0 && (token is JArray || token is JObject))
                return token.ToString(Formatting.None);
            if (token is JArray)
                return new ArrayList(token.Select(t => Convert(t, depth - 1)).ToList());
            if (token is JObject)
                return ((JObject)token).Properties().ToDictionary(p => p.Name, p => Convert(p.Value, depth - 1));
            return ((JValue)token).Value;
        }
    }
}
