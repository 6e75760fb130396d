/*
 * Wraps Json.NET serialization so that failures are logged through LogUtil.LogException instead of
 * thrown. On failure Serialize returns an empty string and Deserialize returns null.
 */
using Newtonsoft.Json;
using System;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    public static class Serializer
    {
        public static string Serialize(object toSerialize)
        {
            try
            {
                return JsonConvert.SerializeObject(toSerialize);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                return "";
            }
        }

        public static object Deserialize<T>(string serialStr)
        {
            try
            {
                // The typed result is returned as object, so callers must cast it back to T.
                return JsonConvert.DeserializeObject<T>(serialStr);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                return null;
            }

        }
    }
}
