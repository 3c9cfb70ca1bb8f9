// Replacement for WinlinkInterop.JsonSerializer, written for this project: hands the work to Newtonsoft.Json.
using Newtonsoft.Json;

namespace WinlinkInterop
{
    public static class JsonSerializer<T>
    {
        public static string Serialize(T obj)
        {
            return JsonConvert.SerializeObject(obj);
        }

        // Throws on text that is not JSON of T; callers catch.
        public static T DeSerialize(string strJson)
        {
            return JsonConvert.DeserializeObject<T>(strJson);
        }
    }
}
