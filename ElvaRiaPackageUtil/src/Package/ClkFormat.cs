using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The layout of a .clk package file, the one definition of it:
    ///   bytes 0-3   ASCII "CLK1";
    ///   bytes 4-7   n, the length of the header (Int32, little-endian);
    ///   bytes 8-    the header, n bytes of UTF-8 XML;
    ///   then        the data of the files, anywhere after the header.
    /// The header is one element &lt;ClkPackage&gt; whose attributes are the record fields by
    /// name (Title, Package_Type as its number, Year, Duration, Producer, ..., Country; dates in
    /// ISO 8601). Its child elements are &lt;Category ID Title/&gt;, &lt;Series ID Name/&gt;,
    /// &lt;Tag ID Name/&gt;, and the files: &lt;CoverImage/&gt;, &lt;Chapter/&gt;, &lt;Audio/&gt;,
    /// &lt;Image/&gt;, &lt;LearningObject/&gt; and &lt;Resource/&gt;, each with ID, Number, Title,
    /// Extension, Checksum (MD5 of the stored bytes, 32 hex digits), Location (absolute offset of
    /// its data in the file) and Size (bytes); chapters and audio also have Time (seconds).
    /// </summary>
    public static class ClkFormat
    {
        public const string Signature = "CLK1";

        internal static void Read(Stream stream, ClkPackage package)
        {
            BinaryReader reader = new BinaryReader(stream, Encoding.UTF8);
            if (Encoding.ASCII.GetString(reader.ReadBytes(4)) != Signature)
                throw new InvalidDataException("The file is not a .clk package.");
            int headerLength = reader.ReadInt32();
            if (headerLength <= 0 || 8L + headerLength > stream.Length)
                throw new InvalidDataException("The .clk package header is damaged.");
            XElement root = XElement.Parse(Encoding.UTF8.GetString(reader.ReadBytes(headerLength)));

            foreach (XAttribute attribute in root.Attributes())
                SetField(package, attribute.Name.LocalName, attribute.Value);

            foreach (XElement element in root.Elements())
            {
                switch (element.Name.LocalName)
                {
                    case "Category":
                        package.Category = new CvCategory { ID = (int?)element.Attribute("ID") ?? 0, Title = (string)element.Attribute("Title") };
                        break;
                    case "Series":
                        package.Series = new CvSeries { ID = (int?)element.Attribute("ID") ?? 0, Name = (string)element.Attribute("Name") };
                        break;
                    case "Tag":
                        package.Tags.Add(new CvTag { ID = (int?)element.Attribute("ID") ?? 0, Name = (string)element.Attribute("Name") });
                        break;
                    case "CoverImage":
                        package.CoverImage = ReadFile<ClkPackage.AttachedFile>(element, package, stream.Length);
                        break;
                    case "Chapter":
                        ClkPackage.Chapter chapter = ReadFile<ClkPackage.Chapter>(element, package, stream.Length);
                        chapter.Time = (int?)element.Attribute("Time") ?? 0;
                        package.Chapters.Add(chapter);
                        break;
                    case "Audio":
                        ClkPackage.Audio audio = ReadFile<ClkPackage.Audio>(element, package, stream.Length);
                        audio.Time = (int?)element.Attribute("Time") ?? 0;
                        package.Audios.Add(audio);
                        break;
                    case "Image":
                        package.Images.Add(ReadFile<ClkPackage.Image>(element, package, stream.Length));
                        break;
                    case "LearningObject":
                        package.LearningObjects.Add(ReadFile<ClkPackage.LearningObject>(element, package, stream.Length));
                        break;
                    case "Resource":
                        package.Resources.Add(ReadFile<ClkPackage.Resource>(element, package, stream.Length));
                        break;
                }
            }
        }

        private static T ReadFile<T>(XElement element, ClkPackage package, long packageLength) where T : ClkPackage.AttachedFile, new()
        {
            T file = new T
            {
                Record = package,
                RecordID = package.ID,
                ID = (int?)element.Attribute("ID") ?? 0,
                Number = (int?)element.Attribute("Number") ?? 0,
                Title = (string)element.Attribute("Title"),
                Extension = (string)element.Attribute("Extension"),
                Checksum = (string)element.Attribute("Checksum"),
                Location = (long?)element.Attribute("Location") ?? -1,
                Size = (long?)element.Attribute("Size") ?? 0,
            };
            if (file.Location < 0 || file.Size < 0 || file.Location + file.Size > packageLength)
                throw new InvalidDataException(string.Format("The .clk package data of '{0}' lies outside the file.", file.Title));
            return file;
        }

        private static void SetField(ClkPackage package, string name, string value)
        {
            PropertyInfo property = typeof(ClkPackage).GetProperty(name, BindingFlags.Public | BindingFlags.Instance);
            if (property == null || !property.CanWrite)
                return;
            Type type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
            object converted;
            if (type == typeof(string))
                converted = value;
            else if (type.IsEnum)
                converted = Enum.ToObject(type, int.Parse(value, CultureInfo.InvariantCulture));
            else if (type == typeof(DateTime))
                converted = DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            else if (type == typeof(int) || type == typeof(long) || type == typeof(bool))
                converted = Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
            else
                return;
            property.SetValue(package, converted, null);
        }
    }
}
