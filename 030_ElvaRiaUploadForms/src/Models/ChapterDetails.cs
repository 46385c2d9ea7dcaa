/*
 * Holds the state of one chapter as a component that raises PropertyChanged whenever a setter
 * stores a new value, so bound views can refresh. Each setter compares the incoming value with the
 * stored one and raises an event only on a real change. Setting Stage also resets Status to Wait
 * and Progress to 0 and announces all three. The constructors create an owned component container,
 * which Dispose releases.
 */
using System;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms.Models
{
    using Interface;
    using System.ComponentModel;
    using System.Drawing;

    public class ChapterDetails : System.ComponentModel.Component, IChapterInfo, INotifyPropertyChanged
    {
        #region Members
        private int id;
        private int number;
        private ChapterStage stage;
        private ProcessStatus status;
        private double progress;
        private string title;
        private string description;
        private string backupFilePath;
        private string logFilePath;
        private RecordDetails recordInfo;
        private System.Drawing.Image indicator;
        private IContainer components;

        /// <summary>
        /// Raised with the property name as a literal string, so each string must match its
        /// property name exactly.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region Properties

        public RecordDetails RecordInfo
        {
            get { return this.recordInfo; }
            set
            {
                // Assigning the value already held is silent; only a different value is stored and
                // announced.
                if (this.recordInfo != value)
                {
                    this.recordInfo = value;
                    this.OnPropertyChanged("RecordInfo");
                }
            }
        }

        /// <summary>
        /// Setters are protected internal, so only this assembly or subclasses can change values;
        /// other code can only read them.
        /// </summary>
        public int ID { get { return this.id; } protected internal set { if (this.id != value) { this.id = value; this.OnPropertyChanged("ID"); } } }
        public int Number { get { return this.number; } protected internal set { if (this.number != value) { this.number = value; this.OnPropertyChanged("Number"); } } }
        public string Title { get { return this.title; } protected internal set { if (this.title != value) { this.title = value; this.OnPropertyChanged("Title"); } } }
        /// <summary>
        /// Writes the fields directly rather than going through the Status and Progress setters, so
        /// each of the three events fires exactly once, even if Status was already Wait. For
        /// example, a move to a new stage from Status Done and Progress 0.5 leaves Wait and 0 and
        /// raises Stage, Status and Progress.
        /// </summary>
        public ChapterStage Stage { get { return this.stage; } protected internal set { if (this.stage != value) { this.stage = value; this.status = ProcessStatus.Wait; this.progress = 0; this.OnPropertyChanged("Stage"); this.OnPropertyChanged("Status"); this.OnPropertyChanged("Progress"); } } }
        /// <summary>
        /// Uses exact double comparison, so setting 0.5 over 0.5 raises nothing.
        /// </summary>
        public double Progress { get { return this.progress; } protected internal set { if (this.progress != value) { this.progress = value; this.OnPropertyChanged("Progress"); } } }
        public ProcessStatus Status { get { return this.status; } protected internal set { if (this.status != value) { this.status = value; this.OnPropertyChanged("Status"); } } }
        public System.Drawing.Image Indicator { get { return this.indicator; } protected internal set { if (this.indicator != value) { this.indicator = value; this.OnPropertyChanged("Indicator"); } } }

        public string Description { get { return this.description; } protected internal set { if (this.description != value) { this.description = value; this.OnPropertyChanged("Description"); } } }

        public string LogFilePath { get { return this.logFilePath; } protected internal set { if (this.logFilePath != value) { this.logFilePath = value; this.OnPropertyChanged("LogFilePath"); } } }

        public string BackupFilePath { get { return this.backupFilePath; } protected internal set { if (this.backupFilePath != value) { this.backupFilePath = value; this.OnPropertyChanged("BackupFilePath"); } } }

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the ChapterDetails class.
        /// </summary>
        public ChapterDetails()
        {
            //
            // Required to initialize variables
            //
            this.InitializeComponent();
            this.InitializeAttributes();

        }
        /// <summary>
        /// Initializes a new instance of the ChapterDetails class.
        /// </summary>
        /// <param name="container">Container object.</param>
        public ChapterDetails(IContainer container)
        {
            // Registers this component so that disposing the container also disposes it; a null
            // container throws here before any initialization.
            container.Add(this);
            //
            // Required to initialize variables
            //
            this.InitializeComponent();
            this.InitializeAttributes();
        }

        #endregion

        #region Initialization
        private void InitializeAttributes()
        {

        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        /// <summary>
        /// Does nothing when no handler is attached; overrides should call the base to keep the
        /// event raised.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #region Methods
        protected override void Dispose(bool disposing)
        {
            // When disposing is false, owned managed objects are left untouched.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            // Lets Component remove itself from its site's container and raise its Disposed event.
            base.Dispose(disposing);
        }
        #endregion
    }
}
