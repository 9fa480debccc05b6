/*
 * Converts objects to XML bytes and back with XmlSerializer, built for the static type T.
 * Deserialize must therefore be called with the same T that was used to serialize.
 */
using System.IO;
using System.Xml.Serialization;

namespace EvveLioNowClientWebService
{
    public static class GenericSerializer
    {
        public static byte[] Serialize<T>(T obj)
        {
            // Initialize serializer
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(T));

            // Serialize to a memory stream
            MemoryStream stream = new MemoryStream();
            xmlSerializer.Serialize(stream, obj);

            // ToArray returns every byte written, whatever the stream's current position.
            return stream.ToArray();
        }

        public static T Deserialize<T>(byte[] bytes)
        {
            // Read bytes
            MemoryStream stream = new MemoryStream(bytes);

            // Deserialize
            XmlSerializer deserializer = new XmlSerializer(typeof(T));
            return (T)deserializer.Deserialize(stream);
        }
    }
}
