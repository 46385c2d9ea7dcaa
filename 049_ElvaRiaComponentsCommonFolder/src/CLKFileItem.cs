/*
 * Describes one file entry by title, path and checksum. Each is serialized as an XML attribute and
 * raises a change notification only when the new value differs. CLK uses this type for its
 * resources list and, through CLKChapter, for its chapters, and it listens to these notifications
 * to set its dirty flag. All three values feed CLK's metadata checksum, so editing any of them
 * after a save makes LoadXml reject the file until it is saved again.
 */
using System.Xml.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.Components.CommonFolder
{
    [XSerializable("item", NamespaceUri = Consts.Namespace)]
    public class CLKFileItem : ElvaRia.ComponentModel.NotifyPropertyChangedObject
    {
        [XAttribute("title")]
        string _title;
        public string Title 
        {
            get
            {
                return _title;
            }
            set
            {
                if(_title != value)
                {
                    _title = value;
                    this.OnPropertyChanged("Title");
                }
            }
        }

        [XAttribute("path")]
        string _path;
        public string Path
        {
            get
            {
                return _path;
            }
            set
            {
                if (_path != value)
                {
                    _path = value;
                    this.OnPropertyChanged("Path");
                }
            }
        }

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
                if (_checksum != value)
                {
                    _checksum = value;
                    this.OnPropertyChanged("Checksum");
                }
            }
        }
    }
}
