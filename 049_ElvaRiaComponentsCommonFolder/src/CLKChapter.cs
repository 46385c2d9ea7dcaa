/*
 * Adds a whole-number duration to the file item. Like the inherited fields, it notifies only when
 * the value differs, and CLK hashes it together with the chapter's Checksum, Path and Title.
 */
using System.Xml.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.Components.CommonFolder
{
    [XSerializable("chapter", NamespaceUri = Consts.Namespace)]
    public class CLKChapter : CLKFileItem
    {
        private int _duration;

        [XAttribute("duration")]
        public int Duration
        {
            get
            {
                return _duration;
            }
            set
            {
                if (_duration != value)
                {
                    _duration = value;
                    this.OnPropertyChanged("Duration");
                }
            }
        }
    }
}
