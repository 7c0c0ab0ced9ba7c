/*
 * Converts between JSON object text and a flat map of values held as strings. DecodeFromStr parses
 * the top-level properties into JSONValue entries, EncodeToStr writes such a map back out through
 * JSONObject, and GetValueOf looks up one key and reports whether it was present.
 */
using System.Collections.Generic;
using System.Text.Encodings.Web;
using System.Text.Json;

namespace ezjson
{
    // One JSON value, kept as its string. A value that is not a JSON string keeps its JSON text.
    public class JSONValue
    {
        private string mString;

        public JSONValue(string pString)
        {
            this.mString = pString;
        }

        public string GetKnownString()
        {
            return this.mString;
        }
    }

    public class JSONObject
    {
        private Dictionary<string, JSONValue> mMap;

        /// <summary>
        /// The map is stored by reference, so later changes to it show in ToString.
        /// </summary>
        public JSONObject(Dictionary<string, JSONValue> pMap)
        {
            this.mMap = pMap;
        }

        // The object's JSON text on one line; only the characters JSON requires are escaped.
        public override string ToString()
        {
            // Every value is written as a JSON string, so raw text 1 comes back as "1".
            var map = new Dictionary<string, string>();
            foreach (var x in this.mMap)
                map[x.Key] = x.Value.GetKnownString();
            return JsonSerializer.Serialize(map, new JsonSerializerOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping });
        }
    }

    public class JSONRval
    {
        public readonly bool Found;
        public readonly JSONValue Rval;

        public JSONRval(bool pFound, JSONValue pRval)
        {
            this.Found = pFound;
            this.Rval = pRval;
        }
    }

    public static class JSON
    {
        public static Dictionary<string, JSONValue> DecodeFromStr(string pJson)
        {
            var map = new Dictionary<string, JSONValue>();
            using (JsonDocument doc = JsonDocument.Parse(pJson))
            {
                // EnumerateObject throws if the root is not an object; a repeated key keeps its
                // last value.
                foreach (JsonProperty p in doc.RootElement.EnumerateObject())
                {
                    // Strings are unescaped, so "a\n" gives a real newline; other kinds keep raw
                    // text such as true or [1,2].
                    var text = p.Value.ValueKind == JsonValueKind.String ? p.Value.GetString() : p.Value.GetRawText();
                    map[p.Name] = new JSONValue(text);
                }
            }
            return map;
        }

        public static string EncodeToStr(Dictionary<string, JSONValue> pMap)
        {
            return new JSONObject(pMap).ToString();
        }

        public static JSONRval GetValueOf(string pKey, Dictionary<string, JSONValue> pMap)
        {
            JSONValue value;
            // For a missing key, value stays null, so Rval is null whenever Found is false.
            var found = pMap.TryGetValue(pKey, out value);
            return new JSONRval(found, value);
        }
    }
}
