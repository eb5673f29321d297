// Replacement for /n software's IPWorks Json writer, which no package registry serves. It holds
// only what libScoreboard calls, written from those calls, and hands the writing on to
// Newtonsoft.Json. Value types: 2 writes a string, 3 a number, 0 the value as it is (a nested
// object written by another Json).
using System.Globalization;
using System.IO;
using Newtonsoft.Json;

namespace nsoftware.IPWorks
{
    public class Json
    {
        private readonly StringWriter _text = new StringWriter(CultureInfo.InvariantCulture);
        private readonly JsonTextWriter _writer;

        public Json()
        {
            _writer = new JsonTextWriter(_text);
        }

        /// <summary>
        /// Kept for the callers; this replacement needs no licence.
        /// </summary>
        public string RuntimeLicense { get; set; }

        /// <summary>
        /// The JSON written so far, once Flush has run.
        /// </summary>
        public string OutputData { get { return _text.ToString(); } }

        public void StartObject() { _writer.WriteStartObject(); }

        public void EndObject() { _writer.WriteEndObject(); }

        public void StartArray() { _writer.WriteStartArray(); }

        public void EndArray() { _writer.WriteEndArray(); }

        public void PutName(string name) { _writer.WritePropertyName(name); }

        public void PutProperty(string name, string value, int valueType)
        {
            PutName(name);
            PutValue(value, valueType);
        }

        public void PutValue(string value, int valueType)
        {
            if (valueType == 2) { _writer.WriteValue(value); } else { _writer.WriteRawValue(value); }
        }

        public void Flush() { _writer.Flush(); }
    }
}
