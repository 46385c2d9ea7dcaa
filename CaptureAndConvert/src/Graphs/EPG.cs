using System;
using System.Xml.Serialization;

namespace CaptureAndConvert.Graphs
{
    /// <summary>
    /// One programme of the electronic programme guide. Two entries are the same programme when
    /// their ID and CRIDs match (case-insensitive); the default order is by stop time, then ID.
    /// </summary>
    public class EPG : IComparable<EPG>, IComparable, IEquatable<EPG>
    {
        public string ID { get; set; }
        public string Title { get; set; }
        public string ChannelName { get; set; }
        /// <summary>Programme CRID (content reference id).</summary>
        public string CRIDItem { get; set; }
        /// <summary>Series CRID.</summary>
        public string CRIDSeries { get; set; }
        public DateTime StartTime { get; set; }
        public DateTime StopTime { get; set; }

        public bool Equals(EPG other)
        {
            if (ReferenceEquals(other, null))
                return false;
            return SameText(ID, other.ID) && SameText(CRIDItem, other.CRIDItem) && SameText(CRIDSeries, other.CRIDSeries);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as EPG);
        }

        public override int GetHashCode()
        {
            return StringComparer.OrdinalIgnoreCase.GetHashCode(ID ?? String.Empty);
        }

        public int CompareTo(EPG other)
        {
            if (ReferenceEquals(other, null))
                return 1;
            int result = StopTime.CompareTo(other.StopTime);
            return result != 0 ? result : String.Compare(ID, other.ID, StringComparison.OrdinalIgnoreCase);
        }

        int IComparable.CompareTo(object obj)
        {
            return CompareTo(obj as EPG);
        }

        public override string ToString()
        {
            return String.Format("{0} [{1}] {2} - {3}", ID, Title, StartTime, StopTime);
        }

        private static bool SameText(string a, string b)
        {
            return String.Equals(a ?? String.Empty, b ?? String.Empty, StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>How far reporting one EPG event has got.</summary>
    [Serializable]
    public class EPGEventStatus
    {
        [XmlAttribute]
        public bool Sent { get; set; }

        [XmlAttribute]
        public int NumberOfTries { get; set; }

        public override string ToString()
        {
            return String.Format("Sent: {0}, NumberOfTries: {1}", Sent, NumberOfTries);
        }
    }
}
