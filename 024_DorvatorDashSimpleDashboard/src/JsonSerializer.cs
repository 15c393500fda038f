/*
 * Converts objects to and from JSON text with DataContractJsonSerializer over in-memory UTF-8
 * buffers, and defines the request and result shapes the dashboard service exchanges. The result
 * types form a chain: SimpleResult carries a status and a data string, FullResult adds an
 * exception message, and DebugResult adds a debug flag and a stack trace. Only members marked
 * DataMember appear in the JSON.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Runtime.Serialization;
using System.Text;

namespace DorvatorDash.SimpleDashboard {
    static class JsonSerializer {
        internal static string Serialize(object obj) {
            MemoryStream stream = new MemoryStream();
            // The serializer is built for the runtime type rather than the static object type, so
            // the members of derived results such as message are written too. A null obj throws
            // here.
            DataContractJsonSerializer dataContractJsonSerializer = new DataContractJsonSerializer(obj.GetType());
            dataContractJsonSerializer.WriteObject(stream, obj);
            byte[] bytes = stream.ToArray();
            stream.Close();
            return Encoding.UTF8.GetString(bytes, 0, bytes.Length);
        }

        internal static T Deserialize<T>(string json) {
            T obj = default(T);
            // Decoding as UTF-8 matches the encoding that Serialize produces.
            MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(json));
            DataContractJsonSerializer dataContractJsonSerializer = new DataContractJsonSerializer(typeof(T));
            obj = (T)dataContractJsonSerializer.ReadObject(ms);
            ms.Close();
            return obj;
        }
    }

    [DataContract]
    internal class SimpleRequest {
        [DataMember]
        public object data { get; set; }
    }

    [DataContract]
    internal class SimpleResult {
        [DataMember]
        public string Result { get; set; }
        [DataMember]
        public string data { get; set; }
        internal SimpleResult(string _result) {
            this.Result = _result;
        }
    }

    [DataContract]
    internal class FullResult : SimpleResult {
        [DataMember]
        public string message { get; set; }
        /// <summary>
        /// A null exception leaves message null, and the serializer still writes it as a null
        /// member.
        /// </summary>
        internal FullResult(string _result, Exception ex) : base(_result) {
            if (ex != null) {
                message = ex.Message;
            } else {
                message = null;
            }
        }
    }

    [DataContract]
    internal class DebugResult : FullResult {
        [DataMember]
        public bool debug { get; set; }
        [DataMember]
        public string stackTrace { get; set; }
        internal DebugResult(string _result, bool isDebug, Exception ex) : base(_result, ex) {
            this.debug = isDebug;
            if (ex != null) {
                stackTrace = ex.StackTrace;
            } else {
                stackTrace = null;
            }
        }
    }
}
