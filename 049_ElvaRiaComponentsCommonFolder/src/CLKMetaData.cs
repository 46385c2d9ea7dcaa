/*
 * Holds the two checksum strings that CLK.Save() writes and CLK.LoadXml checks. Only ChecksumV2 is
 * compared on load, and an empty or absent value skips the check. CLK does not listen to these
 * notifications, so updating the checksums does not mark the package dirty.
 */
using System.Xml.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.Components.CommonFolder
{
    [XSerializable("metadata", NamespaceUri = Consts.Namespace)]
    public class CLKMetaData : ElvaRia.ComponentModel.NotifyPropertyChangedObject
    {
        [XAttribute("checksum")]
        string _checksum;
        public string Checksum
        {
            get
            {
                return _checksum;
            }
            set
            {
                if(_checksum != value)
                {
                    _checksum = value;
                    this.OnPropertyChanged("Checksum");
                }
            }
        }

        [XAttribute("checksumV2")]
        string _checksumV2;
        public string ChecksumV2
        {
            get
            {
                return _checksumV2;
            }
            set
            {
                if (_checksumV2 != value)
                {
                    _checksumV2 = value;
                    this.OnPropertyChanged("ChecksumV2");
                }
            }
        }
    }
}
