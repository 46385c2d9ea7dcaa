/*
 * Models one package as an object that raises change notifications and maps to XML through
 * XSerializer attributes. It reports missing required fields through IDataErrorInfo and tracks
 * unsaved edits in IsDirty. Every notification from its own setters, and every insert, removal,
 * clear or item edit in Chapters and Resources, sets IsDirty. Save(path) clears IsDirty after
 * writing. Save() first hashes a fixed sequence of field values and list items into the metadata
 * element, and LoadXml recomputes that hash and rejects a file whose stored ChecksumV2 no longer
 * matches. BaseUrl remembers the file path set by LoadXml or Save(path).
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Linq;
using System.IO;
using ElvaRia.XSerialization;
using ElvaRia.ComponentModel;
using ElvaRiaPackageUtil;

namespace ElvaRia.Components.CommonFolder
{
    [XSerializable("clk", NamespaceUri = Consts.Namespace)]
    public class CLK: NotifyPropertyChangedObject, System.ComponentModel.IDataErrorInfo
    {
        public enum CLKObjectType
        {
            AudioTrack = ClkPackage.ObjectType.Audio,
        }

        /// <summary>
        /// Validation messages keyed by property name, matched without regard to case. Clearing an
        /// error stores null instead of removing the key, so readers must treat null or empty as
        /// "no error". Only the Title, Producer and Publisher setters write here.
        /// </summary>
        Dictionary<string, string> _errors = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Returns the first non-empty message, or null when none is set. With several errors,
        /// which one comes back depends on dictionary enumeration order.
        /// </summary>
        String System.ComponentModel.IDataErrorInfo.Error
        {
            get
            {
                return _errors.Values.FirstOrDefault(s => !String.IsNullOrEmpty(s));  
            }
             
        }

        /// <summary>
        /// Looks up the message recorded for one property. A property that was never validated, or
        /// whose error was cleared, yields no message.
        /// </summary>
        String System.ComponentModel.IDataErrorInfo.this[string columnName]
        {
            get 
            {
                return _errors.GetValueOrDefault(columnName);
            }          
		}
        
        
        /// <summary>
        /// A new object has no Title error even though its title is null, because the setter
        /// validates only when the value changes. Assigning null to a fresh instance compares equal
        /// to the existing null and records nothing.
        /// </summary>
        string  _title; //  Required, 
        [XAttribute("title")]
        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                if (_title != value)
                {
                    _title = value;
                    // Null and empty both count as missing. For example, setting "" after "News"
                    // records the message, and setting "News" again stores null under the key.
                    if(String.IsNullOrEmpty(value))
                    {
                         _errors["Title"] = "Title is required.";
                    }
                    else
                    {
                        _errors["Title"] = null;
                    }
                                        
                    this.OnPropertyChanged("Title");
                }
            }
        }

        string _year;
        [XAttribute("year")]
        public string Year
        {
            get
            {
                return _year;
            }
            set
            {
                if (_year != value)
                {
                    _year = value;
                    this.OnPropertyChanged("Year");
                }
            }
        }
        
        [XAttribute("rating")]
        int _rating;
        public int Rating
        {
            get
            {
                return _rating;
            }
            set
            {
                if (_rating != value)
                {
                    _rating = value;
                    this.OnPropertyChanged("Rate");
                }
            }
        }

        [XAttribute("series")]
        string _series;
        public string Series
        {
            get
            {
                return _series;
            }
            set
            {
                if (_series != value)
                {
                    _series = value;
                    this.OnPropertyChanged("Series");
                }
            }
        }
        
        [XAttribute("description")]
        string _description;
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                if (_description != value)
                {
                    _description = value;
                    this.OnPropertyChanged("Description");
                }
            }
        }
        
        string _coverImage;
        [XAttribute("coverImage")]
        public string CoverImage
        {
            get
            {
                return _coverImage;
            }
            set
            {
                if (_coverImage != value)
                {
                    _coverImage = value;
                    this.OnPropertyChanged("CoverImage");
                }
            }
        }


        [XAttribute("tags")]
        string _tags;
        public string Tags
        {
            get
            {
                return _tags;
            }
            set
            {
                if (_tags != value)
                {
                    _tags = value;
                    this.OnPropertyChanged("Tags");
                }
            }
        }

        [XAttribute("audience")]
        int _audience;
        public int Audience
        {
            get
            {
                return _audience;
            }
            set
            {
                if (_audience != value)
                {
                    _audience = value;
                    this.OnPropertyChanged("Audience");
                }
            }
        }
    
        [XAttribute("itemCode")]
        string _itemCode;
        public string ItemCode
        {
            get
            {
                return _itemCode;
            }
            set
            {
                if (_itemCode != value)
                {
                    _itemCode = value;
                    this.OnPropertyChanged("ItemCode");
                }
            }
        }

         [XAttribute("producer")]
         string _producer;
         public string Producer
         {
             get
             {
                 return _producer;
             }
             set
             {
                 if (_producer != value)
                 {
                     _producer = value;

                     this.OnPropertyChanged("Producer");

                     if (String.IsNullOrEmpty(value))
                     {
                         _errors["Producer"] = "Producer is required.";
                     }
                     else
                     {
                         _errors["Producer"] = null;
                     }
                 }
             }
         }

         [XAttribute("publisher")]
         string _publisher;
         public string Publisher
         {
             get
             {
                 return _publisher;
             }
             set
             {
                 if (_publisher != value)
                 {
                     _publisher = value;
                     this.OnPropertyChanged("Publisher");

                     if (String.IsNullOrEmpty(value))
                     {
                         _errors["Publisher"] = "Publisher is required.";
                     }
                     else
                     {
                         _errors["Publisher"] = null;
                     }
                 }
             }
         }

         [XAttribute("distributor")]
         string _distributor;
         public string Distributor
         {
             get
             {
                 return _distributor;
             }
             set
             {
                 if (_distributor != value)
                 {
                     _distributor = value;
                     this.OnPropertyChanged("Distributor");
                 }
             }
         }

        [XAttribute("region")]
        string _region;
        public string Region
        {
            get
            {
                return _region;
            }
            set
            {
                if(_region != value)
                {
                    _region = value;
                    this.OnPropertyChanged("Region");
                }
            }
        }


        [XAttribute("country")]
        string _country;

        public string Country
        {
            get { return _country; }
            set 
            {
                if(_country != value)
                {
                    _country = value;
                    this.OnPropertyChanged("Country");
                }
            }
        }

        [XAttribute("duration")]
        string _duration;
        public string Duration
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

        string _source;
        [XAttribute("source")]
        public string Source
        {
            get
            {
                return _source;
            }
            set
            {
                if (_source != value)
                {
                    _source = value;
                    this.OnPropertyChanged("Source");
                }
            }
        }

        DateTime? _broadcastDate;
        [XAttribute("broadcastDate")]
        public DateTime? BroadcastDate
        {
            get
            {
                return _broadcastDate;
            }
            set
            {
                if (_broadcastDate != value)
                {
                    _broadcastDate = value;
                    this.OnPropertyChanged("broadcastDate");
                }
            }
        }

        long _localRefFactor;
        [XAttribute("localRefFactor")]
        public long LocalRefFactor
        {
            get
            {
                return _localRefFactor;
            }
            set
            {
                if (_localRefFactor != value)
                {
                    _localRefFactor = value;
                    this.OnPropertyChanged("LocalRefFactor");
                }
            }
        }

        /// <summary>
        /// Holds the checksums read from or written to the metadata element. Save() assigns it
        /// through the field rather than this setter, so that assignment raises no notification.
        /// </summary>
        CLKMetaData _metadata;
        [XElement("metadata")]
        public CLKMetaData MetaData
        {
            get
            {
                return _metadata;
            }
            protected set
            {
                if (_metadata != value)
                {
                    _metadata = value;
                    this.OnPropertyChanged("MetaData");
                }
            }
        }

        /// <summary>
        /// IsExportable, Attributes and ObjectTypeValue start at 1, and ProtectedKey starts empty.
        /// None of these, nor ProtectedValue, GlobalId or Comment, is part of CreateMetadataString,
        /// so changing them leaves both checksums unchanged.
        /// </summary>
        [XAttribute("isExportable")]
        int _isExportable = 1;
        public int IsExportable
        {
            get
            {
                return _isExportable;
            }
            set
            {
                if (_isExportable != value)
                {
                    _isExportable = value;
                    this.OnPropertyChanged("IsExportable");
                }
            }
        }

        [XAttribute("attributes")]
        int _attributes = 1;
        public int Attributes
        {
            get
            {
                return _attributes;
            }
            set
            {
                if (_attributes != value)
                {
                    _attributes = value;
                    this.OnPropertyChanged("Attributes");
                }
            }
        }

        [XAttribute("protectedValue")]
        int _protectedValue;
        public int ProtectedValue
        {
            get
            {
                return _protectedValue;
            }
            set
            {
                if (_protectedValue != value)
                {
                    _protectedValue = value;
                    this.OnPropertyChanged("ProtectedValue");
                }
            }
        }

        [XAttribute("protectedKey")]
        string _protectedKey = "";
        public string ProtectedKey
        {
            get
            {
                return _protectedKey;
            }
            set
            {
                if (_protectedKey != value)
                {
                    _protectedKey = value;
                    this.OnPropertyChanged("ProtectedKey");
                }
            }
        }

        [XAttribute("objectTypeValue")]
        int _objectTypeValue = 1;
        public int ObjectTypeValue
        {
            get
            {
                return _objectTypeValue;
            }
            set
            {
                if (_objectTypeValue != value)
                {
                    _objectTypeValue = value;
                    this.OnPropertyChanged("ObjectTypeValue");
                }
            }
        }

        [XAttribute("globalId")]
        int _globalId;
        public int GlobalId
        {
            get
            {
                return _globalId;
            }
            set
            {
                if (_globalId != value)
                {
                    _globalId = value;
                    this.OnPropertyChanged("GlobalId");
                }
            }
        }

        [XAttribute("comment")]
        string _comment;
        public string Comment
        {
            get
            {
                return _comment;
            }
            set
            {
                if (_comment != value)
                {
                    _comment = value;
                    this.OnPropertyChanged("Comment");
                }
            }
        }
        
        /// <summary>
        /// Wires the collection events so that inserting, removing or clearing items marks the
        /// object dirty. Each inserted item's own PropertyChanged also marks it dirty until the
        /// item is removed or the list is cleared. Chapters and Resources share the clearing and
        /// item-change handlers.
        /// </summary>
        public CLK()
        {
            Chapters.Inserted += new EventHandler<CollectionEventArgs<CLKChapter>>(Chapter_Inserted);
            Chapters.Removed += new EventHandler<CollectionEventArgs<CLKChapter>>(Chapter_Removed);
            Chapters.Clearing += new EventHandler(Item_Clearing);

            Resources.Inserted += new EventHandler<CollectionEventArgs<CLKFileItem>>(Item_Inserted);
            Resources.Removed += new EventHandler<CollectionEventArgs<CLKFileItem>>(Item_Removed);
            Resources.Clearing += new EventHandler(Item_Clearing);
        }

        void Item_Clearing(object sender, EventArgs e)
        {
            // Serves both lists. The sender is enumerated as CLKFileItem, which chapters satisfy
            // because CLKChapter derives from CLKFileItem. Unsubscribing before the items leave
            // stops a detached item from still marking this object dirty.
            foreach (CLKFileItem item in (IEnumerable<CLKFileItem>)sender)
            {
                item.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(Item_PropertyChanged);
            }

            IsDirty = true;
        }

        /// <summary>
        /// Removing a freshly created delegate works because delegates with the same target and
        /// method compare equal. Later edits to the removed item no longer reach IsDirty.
        /// </summary>
        void Item_Removed(object sender, CollectionEventArgs<CLKFileItem> e)
        {
            e.Value.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(Item_PropertyChanged);
            IsDirty = true;
        }

        /// <summary>
        /// Hooks the new item so its property edits reach IsDirty; removal or clearing undoes this.
        /// </summary>
        void Item_Inserted(object sender, CollectionEventArgs<CLKFileItem> e)
        {
            e.Value.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(Item_PropertyChanged);
            IsDirty = true;
        }

        /// <summary>
        /// A change to any property of any hooked chapter or resource marks the whole package
        /// dirty, e.g. a chapter's Duration going from 120 to 90.
        /// </summary>
        void Item_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            IsDirty = true;
        }

        void Chapter_Removed(object sender, CollectionEventArgs<CLKChapter> e)
        {
            e.Value.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(Item_PropertyChanged);
            IsDirty = true;
        }

        /// <summary>
        /// Chapters use the same Item_PropertyChanged handler as resources, so the subscribe here
        /// and the unsubscribe in Chapter_Removed refer to the same delegate.
        /// </summary>
        void Chapter_Inserted(object sender, CollectionEventArgs<CLKChapter> e)
        {
            e.Value.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(Item_PropertyChanged);
            IsDirty = true;
        }


        /// <summary>
        /// Exposed without a setter: callers change the contents, never the list itself, so the
        /// handlers attached in the constructor stay attached.
        /// </summary>
        Collection<CLKChapter> _chapters = new Collection<CLKChapter>();
        [XArray(Name="chapters")]
        [XArrayItem(Name = "chapter", Type = typeof(CLKChapter))]
        public Collection<CLKChapter> Chapters
        {
            get
            {
                return _chapters;
            }
        }

        Collection<CLKFileItem> _resources = new Collection<CLKFileItem>();
        [XArray(Name= "resources")]
        [XArrayItem(Name = "resource", Type = typeof(CLKFileItem))]
        public Collection<CLKFileItem> Resources
        {
            get
            {
                return _resources;
            }
        }

        #region UI
        /// <summary>
        /// Path of the file last loaded or saved. LoadXml and Save(path) set it, and
        /// SharedFolderService takes its file-name part.
        /// </summary>
        public string BaseUrl { get; set; }

        bool _isDirty;

        public bool IsDirty
        {
            get
            {
                return _isDirty;
            }
            set
            {
                if(_isDirty != value)
                {
                    _isDirty = value;
                    OnPropertyChanged("IsDirty");
                }
            }
        }
         
        /// <summary>
        /// Every notification except IsDirty's own marks the object dirty. Excluding IsDirty lets
        /// Save(path) set it to false; otherwise that change would notify and at once set it back
        /// to true.
        /// </summary>
        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);

            if(propertyName != "IsDirty")
            {
                IsDirty = true;
            }
        }
        #endregion

        /// <summary>
        /// Reads the file and requires a metadata element, then checks ChecksumV2 only when it is
        /// present, so files without it load unchecked. Every failure throws before BaseUrl is set,
        /// so a returned object has BaseUrl equal to path.
        /// </summary>
        public static CLK LoadXml(string path)
        {
            CLK c = Load(LongPathXNode.LoadXElement(path));

            // A missing metadata element is rejected even for files that carry no checksums.
            if ( c.MetaData == null )
            {
                throw new Exception("Meta data is missing.");
            }

            if (!String.IsNullOrEmpty(c.MetaData.ChecksumV2))
            {
                // compare checksum if checksum is available
                // checksum for old CLKs is empty or null string
                if (c.CalculateMetaData().ChecksumV2 != c.MetaData.ChecksumV2)
                {
                    // Any edit since the last Save() to a field or list item that feeds
                    // CreateMetadataString lands here. The first Checksum value is not compared.
                    throw new Exception("Xml data is corrupted.");
                }
            }

            c.BaseUrl = path;
            return c;
        }

        /// <summary>
        /// Creates a new serializer per call and casts the result to CLK; the metadata and checksum
        /// checks are left to LoadXml.
        /// </summary>
        static CLK Load(XElement element)
        {
            XSerializer xs = new XSerializer(typeof(CLK));
            return (CLK)xs.Deserialize(element);
        }

        /// <summary>
        /// Computes both checksums from the current state without storing them. The two input
        /// strings differ only in the broadcast date: the first uses DateTime.ToString(), whose
        /// text follows the current culture, and the second uses the Ticks count, so ChecksumV2
        /// comes out the same under any culture setting. The calculator is disposed when done.
        /// </summary>
        public CLKMetaData CalculateMetaData()
        {
            using (ElvaRiaPackageUtil.CvCalculator cvu = new ElvaRiaPackageUtil.CvCalculator())
            {
                string metadata = CreateMetadataString(false);
                string metadataV2 = CreateMetadataString(true);
                string checksum = cvu.Md5CalcStr(metadata);
                string checksumV2 = cvu.Md5CalcStr(metadataV2);
                return new CLKMetaData 
                {
                    Checksum = checksum,
                    ChecksumV2 = checksumV2
                };
            }
        }

        /// <summary>
        /// Writes the XML to path, then records path in BaseUrl and clears IsDirty. If writing
        /// throws, both keep their old values.
        /// </summary>
        public void Save(string path)
        {
            XElement ele = Save();
            ele.Save(path);

            BaseUrl = path;
            IsDirty = false;
        }

        /// <summary>
        /// Checksums are refreshed before serializing, so the written metadata matches the written
        /// content and LoadXml accepts the file when it is read back. This overload does not clear
        /// IsDirty.
        /// </summary>
        public XElement Save()
        {
            CLKMetaData cm = CalculateMetaData();
            // A loaded or previously saved object already has metadata, which is updated in place.
            // A new object gets the computed instance through the field. Neither path marks the
            // package dirty, since it does not listen to metadata notifications.
            if (_metadata == null )
            {
                _metadata = cm;
            }
            else
            {
                _metadata.Checksum = cm.Checksum;
                _metadata.ChecksumV2 = cm.ChecksumV2;
            }
            XSerializer xs = new XSerializer(typeof(CLK));
            return xs.Serialize(this, null);
        }

        /// <summary>
        /// Returns null when no date is set or when formatting throws, and null appends nothing to
        /// the metadata string. In tick mode DateTime.MinValue yields "0".
        /// </summary>
        private string GetBroadcastDate(bool useTickValue)
        {
            string date = null;
            try
            {
                if (_broadcastDate.HasValue)
                {
                    if (useTickValue)
                    {
                        date = _broadcastDate.Value.Ticks.ToString();
                    }
                    else
                    {
                        date = _broadcastDate.Value.ToString();
                    }
                }
            }
            catch { }
            return date;
        }

        /// <summary>
        /// Concatenates field values in a fixed order with no separators. Then come each chapter's
        /// Checksum, Duration, Path and Title, then each resource's Checksum, Path and Title, in
        /// list order. Reordering any step, adding a field or changing how a value is written
        /// changes both hashes, so files saved earlier would fail the ChecksumV2 check in LoadXml.
        /// </summary>
        private string CreateMetadataString(bool useDateTimeTickValue)
        {
            StringBuilder checksumString = new StringBuilder();
            // Numbers append as decimal text and null strings append nothing, so null and "" hash
            // alike. For example, audience 2, no date, country null and cover "c.png" start the
            // string as "2c.png".
            checksumString.Append(_audience);
            checksumString.Append(GetBroadcastDate(useDateTimeTickValue));
            checksumString.Append(_country);
            checksumString.Append(_coverImage);
            checksumString.Append(_description);
            checksumString.Append(_distributor);
            
            checksumString.Append(_duration);
            checksumString.Append(_itemCode);
            checksumString.Append(_localRefFactor);
            checksumString.Append(_producer);
            checksumString.Append(_publisher);
            checksumString.Append(_rating);
            checksumString.Append(_region);
            checksumString.Append(_series);
            checksumString.Append(_source);
            checksumString.Append(_tags);
            checksumString.Append(_title);
            checksumString.Append(_year);

            // Chapters go in before resources, and swapping two chapters changes the string, so
            // list order is part of the checked content.
            foreach (CLKChapter chapter in _chapters)
            {
                checksumString.Append(chapter.Checksum);
                checksumString.Append(chapter.Duration);
                checksumString.Append(chapter.Path);
                checksumString.Append(chapter.Title);
            }

            foreach (CLKFileItem item in _resources)
            {
                checksumString.Append(item.Checksum);
                checksumString.Append(item.Path);
                checksumString.Append(item.Title);
            }

            return checksumString.ToString();
        }

    }
}
