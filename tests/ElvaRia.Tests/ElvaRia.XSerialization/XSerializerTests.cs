using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;
using ElvaRia.XSerialization;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    public class XSerializerTests
    {
        public enum Region { None, AU, NZ }

        [XSerializable("licenses", NamespaceUri = "urn:test")]
        public class Licences
        {
            [XElement("custom")]
            public Customer Customer { get; set; }

            [XArray(Name = "products")]
            [XArrayItem(Name = "product", Type = typeof(Product))]
            public Product[] Products { get; set; }

            [XArray]
            [XArrayItem(Name = "v", Type = typeof(string))]
            public string[] Codes { get; set; }

            public string NotSerialized { get; set; }
        }

        [XSerializable("customer", NamespaceUri = "urn:test")]
        public class Customer
        {
            [XAttribute("school")] public string School { get; set; }
            [XAttribute("country")] public Region Country { get; set; }
        }

        [XSerializable("product", NamespaceUri = "urn:test")]
        public class Product
        {
            [XAttribute("name")] public string Name { get; set; }
            [XAttribute("isTrial")] public bool IsTrial { get; set; }
            [XAttribute("expires")] public DateTime Expires { get; set; }
        }

        [XSerializable("item", NamespaceUri = "urn:test")]
        public class Item
        {
            [XAttribute("title")] string _title;
            public string Title { get { return _title; } set { _title = value; } }
        }

        [XSerializable("chapter", NamespaceUri = "urn:test")]
        public class Chapter : Item
        {
            [XAttribute("duration")] public int Duration { get; set; }
        }

        [XSerializable("clk", NamespaceUri = "urn:test")]
        public class Clk
        {
            [XElement("metadata")]
            public Item MetaData { get; protected set; }

            [XAttribute("broadcastDate")] public DateTime? BroadcastDate { get; set; }

            readonly Collection<Chapter> _chapters = new Collection<Chapter>();
            [XArray(Name = "chapters")]
            [XArrayItem(Name = "chapter", Type = typeof(Chapter))]
            public Collection<Chapter> Chapters { get { return _chapters; } }

            public void SetMetaData(Item item) { MetaData = item; }
        }

        [Fact]
        public void RoundTrip_AttributesNestedElementArraysDatesAndFlags()
        {
            var expires = new DateTime(2030, 6, 30, 12, 0, 0, DateTimeKind.Utc);
            var licences = new Licences
            {
                Customer = new Customer { School = "Bay High", Country = Region.NZ },
                Products = new[] { new Product { Name = "Library", IsTrial = true, Expires = expires }, new Product { Name = "DVR" } },
                Codes = new[] { "A1", "B2" },
                NotSerialized = "left out"
            };

            XElement xml = new XSerializer(typeof(Licences)).Serialize(licences);
            var copy = (Licences)new XSerializer(typeof(Licences)).Deserialize(XElement.Parse(xml.ToString()));

            XNamespace ns = "urn:test";
            Assert.Equal(ns + "licenses", xml.Name);
            Assert.Equal("NZ", (string)xml.Element(ns + "custom").Attribute("country"));
            Assert.Equal(new[] { "A1", "B2" }, xml.Element(ns + "Codes").Elements(ns + "v").Select(e => e.Value));
            Assert.Equal("Bay High", copy.Customer.School);
            Assert.Equal(Region.NZ, copy.Customer.Country);
            Assert.Equal(new[] { "Library", "DVR" }, copy.Products.Select(p => p.Name));
            Assert.True(copy.Products[0].IsTrial);
            Assert.False(copy.Products[1].IsTrial);
            Assert.Equal(expires, copy.Products[0].Expires);
            Assert.Equal(DateTimeKind.Utc, copy.Products[0].Expires.Kind);
            Assert.Equal(new[] { "A1", "B2" }, copy.Codes);
            Assert.Null(copy.NotSerialized);
        }

        [Fact]
        public void RoundTrip_ProtectedSetterFieldsBaseClassesAndGetOnlyCollection()
        {
            var clk = new Clk();
            clk.SetMetaData(new Item { Title = "checksum" });
            clk.Chapters.Add(new Chapter { Title = "Part 1", Duration = 90 });

            XElement xml = new XSerializer(typeof(Clk)).Serialize(clk, null);
            var copy = (Clk)new XSerializer(typeof(Clk)).Deserialize(xml);

            Assert.Null(xml.Attribute("broadcastDate"));
            Assert.Null(copy.BroadcastDate);
            Assert.Equal("checksum", copy.MetaData.Title);
            Assert.Equal("Part 1", copy.Chapters.Single().Title);
            Assert.Equal(90, copy.Chapters.Single().Duration);
        }

        [Fact]
        public void Deserialize_RefusesAnotherElementAndUnmarkedTypes()
        {
            Assert.Throws<InvalidOperationException>(() => new XSerializer(typeof(Clk)).Deserialize(new XElement("licenses")));
            Assert.Throws<InvalidOperationException>(() => new XSerializer(typeof(XSerializerTests)));
        }
    }
}
