/*
 * Holds the models behind the upload forms. ProcessorContext derives an auto-start count from the
 * flags in MainLinkType. RecordDetails is a data-binding component whose setters raise
 * PropertyChanged only when a value actually changes, and where setting Stage also resets Status.
 * VideoInfo reads licence, sync and upload flags out of raw numeric fields for list display.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms.Models
{
	/// <summary>
	/// Context of processor execution at which the job handles
	/// </summary>
	internal class ProcessorContext
	{
		public Int32 RecordId { get; set; }
		/// <summary>
		/// Filled in by InitializeAutoStartCount with a value from 0 to 4, but the public setter
		/// accepts any value.
		/// </summary>
		public Int32 AutoStartCount { get; set; }

		/// <summary>
		/// The Job will be carrying out the Task indicated by this linktype
		/// </summary>
		public ElvaRia.Upload.Components.Data.LinkType Task { get; set; }

		/// <summary>
		/// This designates the linktype this job is processed under by the processor.
		///	The primary difference between MainLinkType and Task is
		///	that this LinkType indicates what Task is going to be done AND/OR after the Task.
		/// </summary>
		public ElvaRia.Upload.Components.Data.LinkType MainLinkType { get; set; }

		/// <summary>
		/// Counts how many of four LinkType flags are set in MainLinkType. For example, ConvertHome
		/// | ConvertAudio gives 2. Call it after MainLinkType is final, because the count is not
		/// updated on its own when the flags change later.
		/// </summary>
		public void InitializeAutoStartCount()
		{
			// Resetting to zero first keeps repeated calls from adding to an earlier count.
			AutoStartCount = 0;
			if ((MainLinkType & ElvaRia.Upload.Components.Data.LinkType.ConvertHome) == ElvaRia.Upload.Components.Data.LinkType.ConvertHome)
				AutoStartCount++;
			if ((MainLinkType & ElvaRia.Upload.Components.Data.LinkType.UpdateClkMd5) == ElvaRia.Upload.Components.Data.LinkType.UpdateClkMd5)
				AutoStartCount++;
			if ((MainLinkType & ElvaRia.Upload.Components.Data.LinkType.TranscodeWireless) == ElvaRia.Upload.Components.Data.LinkType.TranscodeWireless)
				AutoStartCount++;
			if ((MainLinkType & ElvaRia.Upload.Components.Data.LinkType.ConvertAudio) == ElvaRia.Upload.Components.Data.LinkType.ConvertAudio)
				AutoStartCount++;
		}

		/// <summary>
		/// Adds UpdateClkMd5 to MainLinkType; the |= leaves the other flags as they are.
		/// AutoStartCount only reflects this after InitializeAutoStartCount runs again.
		/// </summary>
		public void PrepareForResync()
		{
			MainLinkType |= ElvaRia.Upload.Components.Data.LinkType.UpdateClkMd5;
		}
	}

	/// <summary>
	/// Records the result of the single process
	/// </summary> 
	internal class ProcessResult
	{
		public virtual bool Successful { get; set; }

		public virtual void Reset()
		{
			// A reset result reads as unsuccessful until something sets Successful again.
			Successful = false;
		}
	}	

	/// <summary>
	/// This class contains all the details for a single record. This includes video details,
	/// chapters details, home and wireless info and status info.
	/// </summary>
	public class RecordDetails : Component, INotifyPropertyChanged
	{
		#region Attributes
		//video info 
		private int id;
		private bool licensedByElvaRia;
		private bool encodedInWmv;
		private string series;
		private string title;
		private string homeLink;
		private string homeEmbeddedLink;
		private string wirelessLink;
		private string wirelessEmbeddedLink;
		/// <summary>
		/// Compared by reference in its setter, so adding or removing entries in the same
		/// dictionary raises no change event.
		/// </summary>
		private Dictionary<int, ChapterDetails> chapters;		
		//status
		private RecordStage stage;
		private ProcessStatus status;
		//mobile
		private MobileInfo mobileInfo;
		private TabletInfo tabletInfo;
		private IContainer components;
		#endregion
		#region Properties
		public int ID
		{
			get { return id; }
			// Only this assembly or derived types can assign it. When the value is unchanged, no
			// event is raised.
			protected internal set
			{
				if (id != value)
				{
					id = value;
					OnPropertyChanged("ID");
				}
			}
		}

		public bool LicensedByElvaRia
		{
			get { return licensedByElvaRia; }
			protected internal set
			{
				if (licensedByElvaRia != value)
				{
					licensedByElvaRia = value;
					OnPropertyChanged("LicensedByElvaRia");
				}
			}
		}

		public bool EncodedInWmv
		{
			get { return encodedInWmv; }
			protected internal set
			{
				if (encodedInWmv != value)
				{
					encodedInWmv = value;
					OnPropertyChanged("EncodedInWmv");
				}
			}
		}

		public string Series
		{
			get { return series; }
			protected internal set
			{
				if (series != value)
				{
					series = value;
					OnPropertyChanged("Series");
				}
			}
		}

		public string Title
		{
			get { return title; }
			protected internal set
			{
				if (title != value)
				{
					title = value;
					OnPropertyChanged("Title");
				}
			}
		}

		public string HomeLink
		{
			get { return homeLink; }
			protected internal set
			{
				if (homeLink != value)
				{
					homeLink = value;
					OnPropertyChanged("HomeLink");
				}
			}
		}

		public string HomeEmbeddedLink
		{
			get { return homeEmbeddedLink; }
			protected internal set
			{
				if (homeEmbeddedLink != value)
				{
					homeEmbeddedLink = value;
					OnPropertyChanged("HomeEmbeddedLink");
				}
			}
		}

		public string WirelessLink
		{
			get { return wirelessLink; }
			protected internal set
			{
				if (wirelessLink != value)
				{
					wirelessLink = value;
					OnPropertyChanged("WirelessLink");
				}
			}
		}

		public string WirelessEmbeddedLink
		{
			get { return wirelessEmbeddedLink; }
			protected internal set
			{
				if (wirelessEmbeddedLink != value)
				{
					wirelessEmbeddedLink = value;
					OnPropertyChanged("WirelessEmbeddedLink");
				}
			}
		}

		public Dictionary<int, ChapterDetails> Chapters
		{
			get { return chapters; }
			protected internal set
			{
				if (chapters != value)
				{
					chapters = value;
					OnPropertyChanged("Chapters");
				}
			}
		}

		/// <summary>
		/// Any new stage puts Status back to Wait, so set Stage before setting that stage's Status.
		/// </summary>
		public RecordStage Stage
		{
			get { return stage; }
			protected internal set
			{
				if (stage != value)
				{
					stage = value;
					// Writes the backing field directly, skipping the Status setter's equality
					// check. That is why Status is announced even when it was already Wait.
					status = ProcessStatus.Wait; //automatically signs the status as waiting once stage is set
					OnPropertyChanged("Stage");
					OnPropertyChanged("Status");
				}

			}
		}

		public ProcessStatus Status
		{
			get { return status; }
			protected internal set
			{
				if (status != value)
				{
					status = value;

					OnPropertyChanged("Status");
				}
			}
		}

		/// <summary>
		/// Worked out from both home link fields on every read: it is true only when neither is
		/// null or empty. No PropertyChanged event is raised for it.
		/// </summary>
		public bool EncodedInHome
		{
			get { return !string.IsNullOrEmpty(homeLink) && !string.IsNullOrEmpty(homeEmbeddedLink); }
		} 

		public bool EncodedInWireless
		{
			get { return !string.IsNullOrEmpty(wirelessLink) && !string.IsNullOrEmpty(wirelessEmbeddedLink); }
		}
		public MobileInfo MobileInfo
		{
			get { return mobileInfo; }
			protected internal set
			{
				if (mobileInfo != value)
				{
					mobileInfo = value;
					OnPropertyChanged("MobileInfo");
				}
			}
		}
		public TabletInfo TabletInfo
		{
			get { return tabletInfo; }
			protected internal set
			{
				if (tabletInfo != value)
				{
					tabletInfo = value;
					OnPropertyChanged("TabletInfo");
				}
			}
		}
		/// <summary>
		/// An auto-property with a public setter; unlike the other properties, changing it raises
		/// no PropertyChanged.
		/// </summary>
		public ElvaRiaPackageUtil.ClkPackage.ObjectType MediaObjectType { get; set; }
		#endregion
		/// <summary>
		/// The record states the panels test Status against: Draft (nothing run yet), Archived
		/// (stopped) and ProductionCompleted (completed).
		/// </summary>
		public static class RecordStatuses
		{
			/// <summary>
			/// Zero is the default value of the status field, so a new record's Status equals Draft
			/// until something assigns it.
			/// </summary>
			public const ProcessStatus Draft = 0;
			public const ProcessStatus Archived = ProcessStatus.Stopped;
			public const ProcessStatus ProductionCompleted = ProcessStatus.Completed;
		}
		#region Constructors
		public RecordDetails()
		{
			InitializeComponent();
			InitializeAttributes();
		}

		public RecordDetails(IContainer container)
		{
			// Registers this component with the container, so disposing the container disposes
			// this record as well.
			container.Add(this);

			InitializeComponent();
			InitializeAttributes();
		}

		private void InitializeAttributes()
		{
			// Set through the property, so Series starts empty rather than null; the other strings
			// stay null.
			Series = string.Empty;
		}
		#endregion
		#region INotifyPropertyChanged Members

		public event PropertyChangedEventHandler PropertyChanged;

		protected virtual void OnPropertyChanged(string propertyName)
		{
			// The check skips raising the event when nothing is subscribed, as during
			// construction.
			if(PropertyChanged != null)
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
		}

		#endregion
		#region Component Members

		protected override void Dispose(bool disposing)
		{
			// Disposes the inner container only on an explicit Dispose, not during finalization.
			if (disposing && components != null)
				components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			components = new Container();
		}

		#endregion
	}

	/// <summary>
	/// Displays the adapted list of videos for display in a list
	/// </summary>
	internal class VideoInfo
	{
		public int ID { get; set; }
		public string Title { get; set; }
		public int HomeStatus { get; set; }
		public long LocationRef { get; set; }

		/// <summary>
		/// True only for positive multiples of 9138. For example, 18276 gives true, while 9139 or 0
		/// gives false.
		/// </summary>
		public bool Licensed { get { return LocationRef > 0 && LocationRef % 9138 == 0; } }
		/// <summary>
		/// Bit 0x01 of HomeStatus. A HomeStatus of 5 sets both this and Uploaded; a HomeStatus of 4
		/// sets only Uploaded.
		/// </summary>
		public bool Synchronized { get { return (HomeStatus & 0x01) > 0; } }
		public bool Uploaded { get { return (HomeStatus & 0x04) > 0; } }
	}
}
