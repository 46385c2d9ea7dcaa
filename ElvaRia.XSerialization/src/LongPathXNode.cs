using System.Xml.Linq;

namespace ElvaRia.XSerialization
{
    /// <summary>Loads XML trees from files whose paths may be long.</summary>
    public static class LongPathXNode
    {
        public static XElement LoadXElement(string path)
        {
            return XElement.Load(path);
        }
    }
}
