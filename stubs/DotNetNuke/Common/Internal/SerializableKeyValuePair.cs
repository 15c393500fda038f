// Stand-in for the platform's key/value pair that serializes to JSON as {key, value}.
using System;
using System.Runtime.Serialization;

namespace DotNetNuke.Common.Internal
{
    [DataContract]
    [Serializable]
    public partial class SerializableKeyValuePair<TKey, TValue>
    {
        public SerializableKeyValuePair(TKey key, TValue value)
        {
            Key = key;
            Value = value;
        }

        [DataMember(Name = "key")]
        public TKey Key { get; set; }

        [DataMember(Name = "value")]
        public TValue Value { get; set; }
    }
}
