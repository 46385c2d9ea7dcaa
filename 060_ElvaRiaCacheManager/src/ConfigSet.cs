using System.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// The conversion schedule file (ElvaRiaHomeSyncConfig.xml) as a typed DataSet: one
    /// Synchronization_Schedule row and a Synchronization_Schedule_Time row per day of the week.
    /// Its XML is read by 029's ScheduleManager and 062's HomeScheduleReader (StartTime in minutes
    /// after midnight, Duration in hours).
    /// </summary>
    [System.ComponentModel.DesignerCategory("code")]
    public class ConfigSet : DataSet
    {
        public ConfigSet()
        {
            this.DataSetName = "ConfigSet";
            this.Namespace = "http://tempuri.org/ConfigSet.xsd";
            this.Tables.Add(this.Synchronization_Schedule = new Synchronization_ScheduleDataTable());
            this.Tables.Add(this.Synchronization_Schedule_Time = new Synchronization_Schedule_TimeDataTable());
        }

        public Synchronization_ScheduleDataTable Synchronization_Schedule { get; }
        public Synchronization_Schedule_TimeDataTable Synchronization_Schedule_Time { get; }

        public class Synchronization_ScheduleDataTable : ElvaRiaVideo.CvDataTable<Synchronization_ScheduleRow>
        {
            public Synchronization_ScheduleDataTable() : base("Synchronization_Schedule")
            {
                this.Column("DateModified", typeof(string));
                this.Column("Frequency", typeof(int));
            }

            public Synchronization_ScheduleRow AddSynchronization_ScheduleRow(string dateModified, int frequency)
            {
                return (Synchronization_ScheduleRow)this.Rows.Add(dateModified, frequency);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new Synchronization_ScheduleRow(builder); }
        }

        public class Synchronization_ScheduleRow : ElvaRiaVideo.CvDataRow
        {
            internal Synchronization_ScheduleRow(DataRowBuilder builder) : base(builder) { }

            public string DateModified { get { return this.Get<string>("DateModified"); } set { this.Set("DateModified", value); } }
            public int Frequency { get { return this.Get<int>("Frequency"); } set { this.Set("Frequency", value); } }
        }

        public class Synchronization_Schedule_TimeDataTable : ElvaRiaVideo.CvDataTable<Synchronization_Schedule_TimeRow>
        {
            public Synchronization_Schedule_TimeDataTable() : base("Synchronization_Schedule_Time")
            {
                this.Column("DayOfWeek", typeof(int));
                this.Column("StartTime", typeof(int));
                this.Column("Duration", typeof(double));
            }

            public Synchronization_Schedule_TimeRow AddSynchronization_Schedule_TimeRow(int dayOfWeek, int startTime, double duration)
            {
                return (Synchronization_Schedule_TimeRow)this.Rows.Add(dayOfWeek, startTime, duration);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new Synchronization_Schedule_TimeRow(builder); }
        }

        public class Synchronization_Schedule_TimeRow : ElvaRiaVideo.CvDataRow
        {
            internal Synchronization_Schedule_TimeRow(DataRowBuilder builder) : base(builder) { }

            public int DayOfWeek { get { return this.Get<int>("DayOfWeek"); } set { this.Set("DayOfWeek", value); } }
            public int StartTime { get { return this.Get<int>("StartTime"); } set { this.Set("StartTime", value); } }
            public double Duration { get { return this.Get<double>("Duration"); } set { this.Set("Duration", value); } }
        }
    }
}
