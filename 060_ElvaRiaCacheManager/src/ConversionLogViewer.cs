using System;
using System.IO;
using System.Web;
using System.Text;
using System.Drawing;
using System.Data;
using System.Security;
using System.Windows.Forms;
using System.ComponentModel;
using CaptureAndConvert;
using System.Security.Cryptography;
using ElvaRia.Upload.Manager;
using ElvaRia.Upload.Components;
using System.Security.Permissions;
using ElvaRia.Components.MediaEditor;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Represents the control used to view the conversion log and progress
    /// </summary>
    public class ConversionLogViewer : UserControl
    {
        // data
        private const int MUTEX_TIMEOUT  = 15000;
        /// <summary>
        /// Watches only the one log file; events arrive on a worker thread, so any UI update from
        /// them has to be marshalled.
        /// </summary>
        private FileSystemWatcher		m_fswWatcher							= null;
        private RichTextBox				m_rtbConversionLog						= null;
        private GroupBox				m_grpConversionGroup					= null;
        private ProgressBar				m_pbgConversionProgress					= null;
        /// <summary>
        /// PopulateLog needs this file's directory to exist, because the watcher is created on it.
        /// </summary>
        private string					m_strConversionLogPath					= string.Empty;
        /// <summary>
        /// Byte offset already shown in the log box. Zero means the next read takes the whole file.
        /// </summary>
        private long					m_lngPrevFileLength						= 0;
        /// <summary>
        /// Unnamed and local to this control. It serialises PopulateLog across the constructor,
        /// watcher events and timer ticks, so two reads never share the same offset.
        /// </summary>
        private System.Threading.Mutex hdlMutexLog                              = null;
        private ElvaRiaPackageUtil.CvController hdlCtrlTimer                  = null;
        private object hdlState                                                 = null;
        private Label					lblProgress								= null;
        private System.ComponentModel.Container components                      = null;

        
        //////////////////////////////////////////////////////////////////////////////////

        public ConversionLogViewer ( string strConversionLogPath )
        {
            // Must run first: the constructor's PopulateLog call writes into the log box and reads
            // its offset.
            InitializeComponent();

            // create sync objects
            this.hdlMutexLog                    = new System.Threading.Mutex ( false );

            // initialize member vars
            this.m_strConversionLogPath = strConversionLogPath;

            // check the path exists
            this.checkLogPath(this.m_strConversionLogPath);

            // initial log file populate
            this.PopulateLog( this.m_strConversionLogPath );

            // setup log file watcher
            this.setupWatcher();

            // configure the timer
            this.InitializeTimer();
        }


        /// <summary>
        /// Creates an empty log file if none exists, so the first read and the watcher have a file
        /// to work on. A failure goes to the console only, and the constructor continues.
        /// </summary>
        private void checkLogPath ( string strLogPath )
        {
            // if the path doesnt exist
            if(!System.IO.File.Exists(strLogPath))
            {
                try
                {
                    System.IO.File.Create(strLogPath).Close();
                }
                catch(System.Exception err)
                {
                    System.Console.WriteLine(err.Message);
                }
            }
        }

        // Create the wait timer
        private void InitializeTimer ()
        {
            try
            {
                // Calling this again is a no-op while a timer exists.
                if ( this.hdlCtrlTimer == null )
                {
                    this.hdlState   = new object ();

                    this.hdlCtrlTimer   = new ElvaRiaPackageUtil.CvController ();

                    // With executeOnlyOnce false the wait re-arms after each callback. The
                    // callback therefore fires every 5000 ms for as long as the handle stays
                    // unsignalled.
                    this.hdlCtrlTimer.RegisteredWaitHandle   = System.Threading.ThreadPool.RegisterWaitForSingleObject (
                                                                this.hdlCtrlTimer.SignalHandle,
                                                                this.WaitForTimerCallbackOrTimeout,
                                                                this.hdlState,
                                                                5000,
                                                                false
                                                            );
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{17BF29ED-ED57-4e9b-A69D-DB7B0A4413CC}" );
            }
        }
        // Destroy wait timer
        private void DisposeTimer ()
        {
            try
            {
                if ( this.hdlCtrlTimer != null )
                {
                    this.hdlCtrlTimer.Dispose ();
                    this.hdlCtrlTimer   = null;
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{B665D879-B607-4dd9-A4BA-4E8275DB3B1D}" );
            }
        }

        //////////////////////////////////////////////////////////////////////////////////

        /// <summary>
        /// Sets up the filesystem watch to look for changes on the file included in the given path.  
        /// A change will initiate a refresh the viewer with the modifications made to the file.
        /// </summary>
        private void setupWatcher()
        {
            // watch for directory changes
            this.m_fswWatcher = new FileSystemWatcher(
                System.IO.Path.GetDirectoryName(m_strConversionLogPath), // set the watch directory
                System.IO.Path.GetFileName(m_strConversionLogPath)); // set the watch filter

            // define watch type
            this.m_fswWatcher.NotifyFilter = 
                NotifyFilters.FileName | NotifyFilters.Size | NotifyFilters.LastWrite;

            // define events to watch
            this.m_fswWatcher.Changed += new FileSystemEventHandler(this.fswWatcher_Changed);

            // enable the watcher
            this.m_fswWatcher.EnableRaisingEvents = true;
        }

        // Destroy watcher
        private void DisposeWatcher ()
        {
            try
            {
                if ( this.m_fswWatcher != null )
                {
                    // disable the watcher
                    this.m_fswWatcher.Changed                       -= new FileSystemEventHandler ( this.fswWatcher_Changed );
                    // Unhook and stop events before Dispose, so no late Changed event starts
                    // another read.
                    this.m_fswWatcher.EnableRaisingEvents   = false;

                    // release objects
                    m_fswWatcher.Dispose ();
                    this.m_fswWatcher   = null;
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{A00E2CC8-80CD-4be1-A5F5-3CDE3BD0E406}" );
            }
        }

        //////////////////////////////////////////////////////////////////////////////////

		/// <summary>
		/// Populate the log with the new conversion information as it arises.
		/// </summary>
		/// <param name="strPath">Path to the conversion log file.</param>
		public void PopulateLog( string strPath )
		{
            byte[] data                                                             = null;
			System.IO.FileStream    hdlFile                                         = null;
			System.IO.BinaryReader  hdlReader                                       = null;
            StringBuilder strbuilder                                                = null;
            ElvaRia.Cache.Manager.Classes.CvMgrEventArgs objCvMgrEventArgs        = null;

			try
			{
                // If the lock is not obtained within 15 s, nothing is read. The next watcher event
                // or timer tick picks up the new data instead.
                if ( this.hdlMutexLog.WaitOne ( MUTEX_TIMEOUT, false ) )
                {
                    try
                    {
                        // open the file
                        hdlFile = new System.IO.FileStream( strPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite );

                        // get stream reader
                        hdlReader = new System.IO.BinaryReader( hdlFile );

                        // builder
                        strbuilder    = new StringBuilder ();

                        // only add the new lines
                        if( this.m_lngPrevFileLength > 0 )
                        {
                            // A file at least as long as before is taken as grown. Only the tail
                            // is read: 1200 bytes before and 1500 now reads 300 bytes from offset
                            // 1200. A shorter file is taken as a new log, so the box is cleared
                            // and the whole file is read again.
                            if(hdlReader.BaseStream.Length >= this.m_lngPrevFileLength)
                            {
                                // increment the reader to read from the preview last position
                                hdlReader.BaseStream.Position = this.m_lngPrevFileLength;

                                // read the remaining data
                                data = hdlReader.ReadBytes((int)hdlReader.BaseStream.Length - (int)m_lngPrevFileLength);
                            }
                            else // new log created
                            {
                                // set the reader to start the base of the stream
                                hdlReader.BaseStream.Position = 0;

                                // clear the log window
                                if ( this.m_rtbConversionLog.InvokeRequired )
                                    this.m_rtbConversionLog.BeginInvoke ( new MethodInvoker ( this.m_rtbConversionLog.Clear ) );
                                else
                                    this.m_rtbConversionLog.Clear();

                                // read the remaining data
                                data = hdlReader.ReadBytes((int)hdlReader.BaseStream.Length);
                            }
                        }
                        else // add current log
                        {
                            // set the reader to start the base of the stream
                            hdlReader.BaseStream.Position = 0;

                            // read the remaining data
                            data = hdlReader.ReadBytes((int)hdlReader.BaseStream.Length);
                        }

                        // convert bytes to a string object
                        strbuilder.Append ( System.Text.Encoding.UTF8.GetString( data ) );

                        // update member var with length
                        this.m_lngPrevFileLength = hdlReader.BaseStream.Length;

                        // notify user
                        objCvMgrEventArgs                     = new ElvaRia.Cache.Manager.Classes.CvMgrEventArgs ();
                        // If the length is unchanged, this message is empty and AppendMessage adds
                        // nothing.
                        objCvMgrEventArgs.Message   = strbuilder.ToString ();
                        this.AppendMessage ( this.m_rtbConversionLog, objCvMgrEventArgs );
                    }
                    catch(Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage ( ex, null, "{8136B4BC-1502-407e-8775-3E6BFD46D8DB}" );

                        // notify user
                        objCvMgrEventArgs                     = new ElvaRia.Cache.Manager.Classes.CvMgrEventArgs ();
                        // Shown in the log box when the file cannot be opened with shared
                        // read/write access.
                        objCvMgrEventArgs.Message   = "Cannot open or create log file: " + strPath + Environment.NewLine + "Please make sure that this path exists.";
                        this.AppendMessage ( this.m_rtbConversionLog, objCvMgrEventArgs );
                    }
                    finally
                    {
                        // release
                        if(hdlReader!=null)
                            hdlReader.Close();

                        // release
                        if(hdlFile!=null)
                            hdlFile.Close();

                        // release lock
                        this.hdlMutexLog.ReleaseMutex ();
                    }
                }
			}
			catch ( System.Exception ex )
			{
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{5E167BF3-6F87-4c3e-A6BA-FC155F0DB94C}" );
			}
		}

        
			/// <summary>
			/// Gets or sets the Conversion Progress
			/// </summary>
			public int ConversionProgress
			{
				get
				{
					// Reads the control directly.
					return this.m_pbgConversionProgress.Value;
				}
                set
                {
                    // The value travels as text and is parsed back in UpdateProgressBar, so the
                    // setter can be called from any thread.
                    ElvaRia.Cache.Manager.Classes.CvMgrEventArgs objCvMgrEventArgs = new ElvaRia.Cache.Manager.Classes.CvMgrEventArgs ();
                    objCvMgrEventArgs.Message   = value.ToString ();
                    this.UpdateProgressBar ( this.m_pbgConversionProgress, objCvMgrEventArgs );
                }
			}

			/// <summary>
			/// Gets or sets the Conversion Progress text
			/// </summary>
			internal String ConversionProgressText
			{
				get
				{
					return this.lblProgress.Text;
				}
                set
                {
                    // Null clears the label instead of failing.
                    if ( value == null   )
                        value   = string.Empty;

                    ElvaRia.Cache.Manager.Classes.CvMgrEventArgs objCvMgrEventArgs = new ElvaRia.Cache.Manager.Classes.CvMgrEventArgs ();
                    objCvMgrEventArgs.Message   = value;
                    this.UpdateControlText ( this.lblProgress, objCvMgrEventArgs );
                }
			}

			/// <summary>
			/// Gets or sets whether the progress bar is enabled.
			/// </summary>
			public bool ProgressEnabled
			{
				get
				{
					return m_pbgConversionProgress.Enabled;
				}
				set
				{
					// Unlike the other two setters this one does not marshal, so set it on the UI
					// thread.
					this.m_pbgConversionProgress.Enabled = value;
				}
			}

		#region Dispose		
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The timer and watcher are released on both dispose paths, before the mutex. Their
			// callbacks both end in PopulateLog, which waits on that mutex.
			if( disposing && ( components != null ) )
			{
				components.Dispose();
			}

            // release
            this.DisposeTimer ();

            // release
            this.DisposeWatcher ();

            // release
            this.DisposeMutex ();

			base.Dispose( disposing );
		}

        // Destroy mutex
        private void DisposeMutex ()
        {
            try
            {
                // Closing releases the handle. The null check lets Dispose run more than once.
                if ( this.hdlMutexLog != null )
                {
                    // release objects
                    hdlMutexLog.Close ();
                    this.hdlMutexLog    = null;
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{341CBA44-4B35-4ba1-B4F2-E10AAC910C1D}" );
            }
        }
		#endregion

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.m_rtbConversionLog = new System.Windows.Forms.RichTextBox();
            this.m_grpConversionGroup = new System.Windows.Forms.GroupBox();
            this.m_pbgConversionProgress = new System.Windows.Forms.ProgressBar();
            this.lblProgress = new System.Windows.Forms.Label();
            this.m_grpConversionGroup.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_rtbConversionLog
            // 
            this.m_rtbConversionLog.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right);
            this.m_rtbConversionLog.Location = new System.Drawing.Point(16, 24);
            this.m_rtbConversionLog.Name = "m_rtbConversionLog";
            this.m_rtbConversionLog.ReadOnly = true;
            this.m_rtbConversionLog.Size = new System.Drawing.Size(456, 124);
            this.m_rtbConversionLog.TabIndex = 3;
            this.m_rtbConversionLog.Text = "";
            this.m_rtbConversionLog.WordWrap = false;
            // 
            // m_grpConversionGroup
            // 
            this.m_grpConversionGroup.BackColor = System.Drawing.SystemColors.Control;
            this.m_grpConversionGroup.Controls.Add(this.m_pbgConversionProgress);
            this.m_grpConversionGroup.Controls.Add(this.m_rtbConversionLog);
            this.m_grpConversionGroup.Controls.Add(this.lblProgress);
            this.m_grpConversionGroup.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.m_grpConversionGroup.ForeColor = System.Drawing.SystemColors.ControlText;
            this.m_grpConversionGroup.Location = new System.Drawing.Point(16, 0);
            this.m_grpConversionGroup.Name = "m_grpConversionGroup";
            this.m_grpConversionGroup.Size = new System.Drawing.Size(488, 196);
            this.m_grpConversionGroup.TabIndex = 4;
            this.m_grpConversionGroup.TabStop = false;
            this.m_grpConversionGroup.Text = "Conversion Progress";
            // 
            // m_pbgConversionProgress
            // 
            this.m_pbgConversionProgress.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
            this.m_pbgConversionProgress.Location = new System.Drawing.Point(16, 170);
            this.m_pbgConversionProgress.Name = "m_pbgConversionProgress";
            this.m_pbgConversionProgress.Size = new System.Drawing.Size(456, 20);
            this.m_pbgConversionProgress.TabIndex = 4;
            this.m_pbgConversionProgress.Value = 50;
            // 
            // lblProgress
            // 
            this.lblProgress.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
            this.lblProgress.Location = new System.Drawing.Point(16, 154);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new System.Drawing.Size(456, 13);
            this.lblProgress.TabIndex = 5;
            // 
            // ConversionLogViewer
            // 
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.m_grpConversionGroup);
            this.Name = "ConversionLogViewer";
            this.Size = new System.Drawing.Size(522, 200);
            this.m_grpConversionGroup.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

        #region EventHandlers

        // Handle filesystem watcher event
        private void fswWatcher_Changed(object sender, System.IO.FileSystemEventArgs e)
        {
            PopulateLog(e.FullPath);
        }

        // Callback function. When the timer times out, populate the log.
        private void WaitForTimerCallbackOrTimeout ( object state, bool blTimeout )
        {
            try
            {
                // Only a timeout triggers a read, so the log is refreshed every 5 s even when no
                // watcher event arrives. A signalled handle reads nothing.
                if ( blTimeout )
                {
                    PopulateLog ( this.m_strConversionLogPath );
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{B915F2F8-7896-4701-87FA-EA0A9771350D}" );
            }
        }

		/// <summary>
		/// Append an event message to the given RichTextBox
		/// </summary>
		/// <param name="sender">The instance that raised this event.</param>
		/// <param name="e">An instance containing the event data.</param>
		private void AppendMessage ( object sender, System.EventArgs e )
		{
            // The EventHandler signature lets this method pass itself to BeginInvoke. When called
            // from a worker thread, it re-runs on the UI thread with the same arguments.
            System.Windows.Forms.RichTextBox rtbResult                  = null;
            Classes.CvMgrEventArgs objResult                            = null;

			try
			{
                // check the sender
                if ( sender == null   )
                    return;

                // make sure the sender is the correct type
                if ( typeof ( System.Windows.Forms.RichTextBox ).IsAssignableFrom ( sender.GetType () ) == false   )
                    return;

                // check the message
                if ( e == null )
                    return;

                // make sure the message is the correct type
                if ( typeof ( Classes.CvMgrEventArgs ).IsAssignableFrom ( e.GetType () ) == false )
                    return;

                // convert the sender to object
                rtbResult     = ( ( System.Windows.Forms.RichTextBox ) sender );

                // convert the e to object
                objResult               = ( ( Classes.CvMgrEventArgs ) e );

                // check if we need to invoke
                if ( rtbResult.InvokeRequired )
                    // call again with sync
                    objResult.AsyncResult   = rtbResult.BeginInvoke ( new System.EventHandler ( this.AppendMessage ), new object[] { sender, e } );
                else
                {
                    // finally update the control
                    if ( objResult.Message.Length > 0)
                    {
                        // Appends run in the order PopulateLog posted them, because BeginInvoke
                        // queues them on the UI thread.
                        rtbResult.AppendText(objResult.Message + "\r\n");
                        //Setting the position of the caret plus making sure that it is invalidated
                        rtbResult.SelectionStart = rtbResult.Text.Length;
                        rtbResult.ScrollToCaret();
                        rtbResult.Invalidate();
                    }
                }
			}
			catch ( System.Exception ex )
			{
				LoggerManager<CvLogger>.RecordMessage ( ex, null, "{C55782DB-AD26-4416-934B-8ED974339FE5}" );
			}
		}


        /// <summary>
        /// Update the control text
        /// </summary>
        /// <param name="sender">The instance that raised this event.</param>
        /// <param name="e">An instance containing the event data.</param>
        private void UpdateControlText ( object sender, System.EventArgs e )
        {
            System.Windows.Forms.Control ctlResult                      = null;
            Classes.CvMgrEventArgs objResult                            = null;

            try
            {
                // check the sender
                if ( sender == null   )
                    return;

                // make sure the sender is the correct type
                if (typeof(System.Windows.Forms.Control).IsAssignableFrom(sender.GetType()) == false)
                    return;

                // check the message
                if ( e == null )
                    return;

                // make sure the message is the correct type
                if ( typeof ( Classes.CvMgrEventArgs ).IsAssignableFrom ( e.GetType () ) == false )
                    return;

                // convert the sender to object
                ctlResult     = ( ( System.Windows.Forms.Control ) sender );

                // convert the e to object
                objResult               = ( ( Classes.CvMgrEventArgs ) e );

                // check if we need to invoke
                if ( ctlResult.InvokeRequired )
                    // call again with sync
                    objResult.AsyncResult   = ctlResult.BeginInvoke ( new System.EventHandler ( this.UpdateControlText ), new object[] { sender, e } );
                else
                {
                    // finally update the control
                    ctlResult.Text      = objResult.Message;
                    ctlResult.Invalidate ();
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{093F80F1-B343-44e8-8E36-94D54FF62781}" );
            }
        }


        /// <summary>
        /// Update the progress bar value
        /// </summary>
        /// <param name="sender">The instance that raised this event.</param>
        /// <param name="e">An instance containing the event data.</param>
        private void UpdateProgressBar ( object sender, System.EventArgs e )
        {
            ProgressBar objResult                                       = null;
            Classes.CvMgrEventArgs objResult2                           = null;

            try
            {
                // check the sender
                if ( sender == null   )
                    return;

                // make sure the sender is the correct type
                if (typeof(ProgressBar).IsAssignableFrom(sender.GetType()) == false)
                    return;

                // check the message
                if ( e == null )
                    return;

                // make sure the message is the correct type
                if ( typeof ( Classes.CvMgrEventArgs ).IsAssignableFrom ( e.GetType () ) == false )
                    return;

                // convert the sender to object
                objResult     = ( ( ProgressBar ) sender );

                // convert the e to object
                objResult2              = ( ( Classes.CvMgrEventArgs ) e );

                // check if we need to invoke
                if ( objResult.InvokeRequired )
                    // call again with sync
                    objResult2.AsyncResult  = objResult.BeginInvoke ( new System.EventHandler ( this.UpdateProgressBar ), new object[] { sender, e } );
                else
                {
                    int intProg                 = 0;
                    // Text that is not a number is ignored and the bar keeps its value.
                    if ( int.TryParse ( objResult2.Message, out intProg ) == true )
                    {
                        // Clamped into the bar's range: with the default 0 to 100, 150 shows as
                        // 100 and -5 as 0.
                        if ( intProg < objResult.Minimum   )
                            intProg     = objResult.Minimum;

                        if ( intProg > objResult.Maximum )
                            intProg     = objResult.Maximum;

                        // finally update the control
                        objResult.Value     = intProg;
                        objResult.Invalidate ();
                    }
                }
            }
            catch ( System.Exception ex )
            {
                LoggerManager<CvLogger>.RecordMessage ( ex, null, "{093F80F1-B343-44e8-8E36-94D54FF62781}" );
            }
        }

		#endregion
	}
}
