using System.Linq;
using System.Xml.Serialization;
using System.IO;

namespace ElvaRia.Library.Components.Controllers
{
    public static class XmlFormatter
    {

        /// <summary>
        /// Load content from a stream.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="source"></param>
        /// <returns></returns>
        public static T Load<T>(Stream source)
        {
            // Built from the declared T, so the stream's root element must match what T declares
            // or Deserialize throws InvalidOperationException.
            XmlSerializer serializer = new XmlSerializer(typeof(T));
            return (T)serializer.Deserialize(source);
        }

        /// <summary>
        /// Save content to a stream.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value"></param>
        /// <param name="destination"></param>
        public static void Save<T>(T value, Stream destination)
        {
            // Uses the runtime type, so a derived object writes its own members; a null value
            // throws here.
            XmlSerializer serializer = new XmlSerializer(value.GetType());
            serializer.Serialize(destination, value);
        }

    }
}
