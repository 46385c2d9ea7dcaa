using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace CaptureAndConvert.Graphs
{
    /// <summary>Something a tuner can be tuned to: a DVB service, a DAB service or an input.</summary>
    public interface ICVTunerInput
    {
        string ChannelName { get; }
        long Frequency { get; }
        bool SupportDVBT { get; }
        bool SupportDVBS { get; }
        bool SupportDABT { get; }
    }

    /// <summary>The video stream of a DVB service.</summary>
    public class DvbVideo
    {
        [XmlAttribute]
        public ushort PID { get; set; }

        [XmlAttribute]
        public bool IsHighDefVideo { get; set; }
    }

    /// <summary>One channel (service) of a DVB multiplex, as the channel scan saved it in &lt;id&gt;_DTTChannels.xml.</summary>
    public class DvbService : ICVTunerInput
    {
        public DvbService()
        {
            Video = new DvbVideo();
            IsVisible = true;
        }

        [XmlAttribute]
        public ushort ServiceID { get; set; }

        [XmlAttribute]
        public string ServiceName { get; set; }

        /// <summary>Logical channel number; 0 when the broadcaster gives none.</summary>
        [XmlAttribute]
        public int LCN { get; set; }

        [XmlAttribute]
        public ushort AudioPID { get; set; }

        [XmlAttribute]
        public bool IsVisible { get; set; }

        [XmlAttribute]
        public bool IsValidSubtitle { get; set; }

        public DvbVideo Video { get; set; }

        /// <summary>The multiplex carrying the service; set when the list is read (not saved).</summary>
        [XmlIgnore]
        public DvbNetwork DVBNetwork { get; set; }

        [XmlIgnore]
        public string ChannelName { get { return ServiceName; } }

        [XmlIgnore]
        public long Frequency { get { return DVBNetwork == null ? 0 : DVBNetwork.Frequency; } }

        [XmlIgnore]
        public bool SupportDVBT { get { return true; } }

        [XmlIgnore]
        public bool SupportDVBS { get { return false; } }

        [XmlIgnore]
        public bool SupportDABT { get { return false; } }

        public override string ToString()
        {
            return ServiceName;
        }
    }

    /// <summary>A DVB multiplex (transport stream) and its services.</summary>
    public class DvbNetwork
    {
        public DvbNetwork()
        {
            DvbServices = new List<DvbService>();
        }

        [XmlAttribute]
        public ushort OriginalNetworkID { get; set; }

        [XmlAttribute]
        public ushort TransportStreamID { get; set; }

        /// <summary>Carrier frequency in kHz.</summary>
        [XmlAttribute]
        public long Frequency { get; set; }

        [XmlElement("DvbService")]
        public List<DvbService> DvbServices { get; set; }
    }

    /// <summary>The root of a &lt;id&gt;_DTTChannels.xml file.</summary>
    [XmlRoot("DTTChannels")]
    public class DTTChannelList
    {
        public DTTChannelList()
        {
            Networks = new List<DvbNetwork>();
        }

        [XmlElement("DvbNetwork")]
        public List<DvbNetwork> Networks { get; set; }
    }

    /// <summary>The composite (external) video input of a capture card.</summary>
    public class CVVideoInputComposite : ICVTunerInput
    {
        public string ChannelName { get { return "Composite"; } }

        public long Frequency { get { return 0; } }

        public bool SupportDVBT { get { return false; } }

        public bool SupportDVBS { get { return false; } }

        public bool SupportDABT { get { return false; } }

        public override string ToString()
        {
            return ChannelName;
        }
    }

    /// <summary>A DAB ensemble.</summary>
    public class DABMultiplex
    {
        public string Name { get; set; }

        /// <summary>Centre frequency in kHz.</summary>
        public uint Frequency { get; set; }
    }

    /// <summary>A digital radio service of a DAB ensemble.</summary>
    public class DABService : ICVTunerInput
    {
        public string ServiceName { get; set; }

        public DABMultiplex DABMultiplex { get; set; }

        public string ChannelName { get { return ServiceName; } }

        public long Frequency { get { return DABMultiplex == null ? 0 : DABMultiplex.Frequency; } }

        public bool SupportDVBT { get { return false; } }

        public bool SupportDVBS { get { return false; } }

        public bool SupportDABT { get { return true; } }
    }
}
