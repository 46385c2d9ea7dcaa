/*
 * Periodically reports this installation's state to a heartbeat service. Start creates two timers.
 * One sends a short heartbeat carrying the CRM id. The other gathers diagnostics (disk space for
 * the data path, media counts from the local library database, last and estimated next sync times)
 * and sends them as one record. Both callbacks use the IHeartbeatApiClient resolved in the
 * constructor, which CreateBasicServices can register, and do nothing when it is absent. Timer
 * periods come from application settings at construction; Dispose stops both timers and disposes
 * the schedule manager.
 */
using System;
using System.IO;
using System.Threading;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.Heartbeat_Service;
using ElvaRia.Library.Api.Client.Controllers.Factories;
using ElvaRia.Upload.Components.Data.Schedule;
using ElvaRia.Upload.Components.Data.Sync;
using ElvaRia.Data.Local;

namespace ElvaRia.Heartbeat
{
	public class HeartbeatManager : IDisposable
	{
		private IHeartbeatApiClient _serviceHeartbeat;
		private ScheduleManager _scheduleManager;
		private SyncData _syncData;

		private Timer _timerHeartbeat;
		/// <summary>
		/// Static, so every constructor overwrites it for all instances. The settings default of 60
		/// seconds gives 60 × 1000 = 60000, the same as this initializer.
		/// </summary>
		private static int HEARTBEAT_PERIOD_MS = 60000;
		
		private Timer _timerDiagnostics;
		/// <summary>
		/// The settings default of 4 hours gives 4 × 3600000 = 14400000 ms, matching this
		/// initializer.
		/// </summary>
		private static int DIAGNOSTICS_PERIOD_MS = 14400000;

		private int _crmId;
		private string _versionPublisher;
		private string _dataPath;

		private DirectLibraryDataSource _database;

		private string _serverIP;

		private bool disposed = false;

		public void Dispose()
		{
			Dispose(true);

			System.GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Each disposal sits in its own try so that one throwing cannot skip the rest. The flag
		/// makes repeated calls no-ops. The schedule manager passed to the constructor is owned and
		/// disposed here; the database is not.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				try
				{
					if (null != _timerHeartbeat)
						_timerHeartbeat.Dispose();
				}
				catch { }

				try
				{
					if (null != _timerDiagnostics)
						_timerDiagnostics.Dispose();
				}
				catch { }

                try
                {
                    if (null != _scheduleManager)
                        _scheduleManager.Dispose();
                }
                catch { }

				disposed = true;
			}
		}

		private void HeartbeatCallback(object param)
		{
			// Timer callbacks run on thread-pool threads; a null client, from a provider that
			// lacks the service, silently skips sending.
			if (null != _serviceHeartbeat)
			{
				_serviceHeartbeat.SendHeartbeat(new CustomerId()
				{
					CrmId = _crmId
				});
			}
		}

		private void DiagnosticsCallback(object param)
		{
			if (null != _serviceHeartbeat)
			{
				// Item1 is free space and Item2 is total size, both in MB, or null when unknown.
				Tuple<ulong?, ulong?> diskSpaceDataPath = GetDiskSpaceInfo(_dataPath);

				uint? videoMedia;
				uint? audioMedia;
				uint? imageMedia;
				uint? totalMedia;
				GetMediaCountInDatabase(_database, out videoMedia, out audioMedia, out imageMedia, out totalMedia);

				DateTime? lastSyncDateTimeUTC;
				DateTime? nextSyncDateTimeUTC;
				GetLastAndNextSyncDateTimeUTC(_scheduleManager, _syncData, out lastSyncDateTimeUTC, out nextSyncDateTimeUTC);

				_serviceHeartbeat.SendDiagnosticsData(new DiagnosticsData()
				{
					CrmId = _crmId,

					CurrentVersion = _versionPublisher,

					DataPath = _dataPath,
					DataPathFreeSpaceMB = diskSpaceDataPath.Item1,
					DataPathTotalSpaceMB = diskSpaceDataPath.Item2,

					LastSyncDate = lastSyncDateTimeUTC,
					NextSyncDate = nextSyncDateTimeUTC,

					ServerIP = _serverIP,

					TotalFiles = totalMedia,
					TotalVideoFiles = videoMedia,
					TotalAudioFiles = audioMedia,
					TotalImageFiles = imageMedia
				});
			}
		}

		private static Tuple<ulong?, ulong?> GetDiskSpaceInfo(string path)
		{
			// Stays (null, null) for a blank path, a path with no root such as a relative one, or
			// any DriveInfo failure.
			Tuple<ulong?, ulong?> result = new Tuple<ulong?, ulong?>(null, null);

			if (false == string.IsNullOrWhiteSpace(path))
			{
				try
				{
					string drive = System.IO.Path.GetPathRoot(path);
					if (false == string.IsNullOrWhiteSpace(drive))
					{
						DriveInfo driveInfo = new DriveInfo(drive);
						// Bytes are divided by 1048576 with integer division. For example,
						// 536870912000 free bytes becomes 512000 MB.
						result = new Tuple<ulong?, ulong?>((ulong)driveInfo.AvailableFreeSpace / (1024 * 1024), (ulong)driveInfo.TotalSize / (1024 * 1024));
					}
				}
				catch (System.Exception) { }
			}

			return result;
		}

		private static void GetMediaCountInDatabase(DirectLibraryDataSource database, out uint? countVideos, out uint? countAudios, out uint? countImages, out uint? countTotal)
		{
			// Every count starts null, so a count whose query throws is reported as unknown rather
			// than zero.
			countVideos = countAudios = countImages = countTotal = null;

			if (null != database)
			{
				try
				{
					database.LoadRecordBriefContent();

					// Each count has its own try, so one failing query leaves only that value null
					// while the others are still read.
					try
					{
						countVideos = (uint)database.CountVideos();
					}
					catch { }

					try
					{
						countAudios = (uint)database.CountAudios();
					}
					catch { }

					try
					{
						countImages = (uint)database.CountImages();
					}
					catch { }

					try
					{
						countTotal = (uint)database.CountTotal();
					}
					catch { }
				}
				catch { }

				// Runs even when loading or counting threw, because those exceptions are caught
				// above.
				database.UnloadRecordContent();
			}
		}

		private static void GetLastAndNextSyncDateTimeUTC(ScheduleManager scheduleManager, SyncData syncData, out DateTime? lastSyncUTC, out DateTime? nextSyncUTC)
		{
			// Any exception, including one from a null scheduleManager, leaves whatever values
			// were already set.
			lastSyncUTC = nextSyncUTC = null;

			try
			{
				if (null != syncData)
					lastSyncUTC = syncData.ReadLastSyncDateTimeUTC();

				ScheduleSettings scheduleSettings = scheduleManager.GetScheduleSettings();
				if (null != scheduleSettings)
				{
					PredefinedScheduleOptions predefinedScheduleOption = SearchSimilarScheduleOption(scheduleSettings);

					// The next sync time is computed in local time and converted to UTC only at
					// the end.
					DateTime now = System.DateTime.Now;
					switch (predefinedScheduleOption)
					{
						case PredefinedScheduleOptions.Never:
							nextSyncUTC = null;
							break;

						case PredefinedScheduleOptions.Always:
							nextSyncUTC = now;
							break;

						case PredefinedScheduleOptions.AfterHours:
							// The target is today at 18:00, moved to tomorrow once that hour is
							// reached. At 20:15 the result is tomorrow 18:00; at 09:00 it is today
							// 18:00.
							nextSyncUTC = new DateTime(now.Year, now.Month, now.Day, 18, 0, 0);
							if (now.Hour >= 18 && now.Hour <= 23)
								nextSyncUTC = nextSyncUTC.Value.AddDays(1);
							break;

						case PredefinedScheduleOptions.AfterHoursExtendedInWeekend:
							// On weekends syncing is treated as running now; weekdays follow the
							// after-hours rule.
							if (now.DayOfWeek == DayOfWeek.Saturday || now.DayOfWeek == DayOfWeek.Sunday)
								nextSyncUTC = now;
							else
							{
								nextSyncUTC = new DateTime(now.Year, now.Month, now.Day, 18, 0, 0);
								if (now.Hour >= 18 && now.Hour <= 23)
									nextSyncUTC = nextSyncUTC.Value.AddDays(1);
							}

							break;

						case PredefinedScheduleOptions.NightTime:
							// The next local midnight, i.e. the start of tomorrow.
							nextSyncUTC = new DateTime(now.Year, now.Month, now.Day, 0, 0, 0);
							nextSyncUTC = nextSyncUTC.Value.AddDays(1);
							break;

						case PredefinedScheduleOptions.Customized:
							nextSyncUTC = null;
							// Returns before the UTC conversion, since no next time is estimated
							// for a custom schedule.
							return;
					}

					if (nextSyncUTC.HasValue)
						nextSyncUTC = nextSyncUTC.Value.ToUniversalTime();
				}
			}
			catch { }
		}

        /// <summary>
        /// Picks the first preset whose every item matches exactly, and Customized otherwise. With
        /// no items every check passes, so Daily gives Always and WeekdaysAndWeekends gives
        /// AfterHoursExtendedInWeekend.
        /// </summary>
        public static PredefinedScheduleOptions SearchSimilarScheduleOption(ScheduleSettings settings)
        {
            if (settings.Frequency == ScheduleFrequency.Never)
                return PredefinedScheduleOptions.Never;

            if (settings.Frequency == ScheduleFrequency.Daily)
            {
                bool matches = true;
                foreach (var entry in settings.ScheduleItems)
                {
                    if (entry.Value.Duration != 24)
                        matches = false;
                }
                if (matches == true)
                    return PredefinedScheduleOptions.Always;

                matches = true;
                foreach (var entry in settings.ScheduleItems)
                {
                    ScheduleItem item = entry.Value;
                    // The start is converted to minutes since midnight, so 18:00 becomes 1080 and
                    // is compared with 18 * 60.
                    int startMinute = item.StartTime.Hour * 60 + item.StartTime.Minute;
                    if (startMinute != 18 * 60 || (entry.Value.Duration != 13))
                        matches = false;
                }
                if (matches == true)
                    return PredefinedScheduleOptions.AfterHours;

                matches = true;
                foreach (var entry in settings.ScheduleItems)
                {
                    ScheduleItem item = entry.Value;
                    int startMinute = item.StartTime.Hour * 60 + item.StartTime.Minute;
                    if (startMinute != 0 || (entry.Value.Duration != 6))
                        matches = false;
                }
                if (matches == true)
                    return PredefinedScheduleOptions.NightTime;
            }
            else if (settings.Frequency == ScheduleFrequency.WeekdaysAndWeekends)
            {
                bool matches = true;
                foreach (var entry in settings.ScheduleItems)
                {
                    ScheduleItem item = entry.Value;
                    int startMinute = item.StartTime.Hour * 60 + item.StartTime.Minute;
                    // Each weekday has its own expected start and duration: Sunday, Friday and
                    // Saturday differ, and the remaining days use the after-hours pair.
                    if (item.DayOfWeek == DayOfWeek.Sunday)
                    {
                        if (startMinute != 0 || (item.Duration != 31))
                            matches = false;
                    }
                    else if (item.DayOfWeek == DayOfWeek.Friday)
                    {
                        if (startMinute != 18 * 60 || (item.Duration != 6))
                            matches = false;
                    }
                    else if (item.DayOfWeek == DayOfWeek.Saturday)
                    {
                        if (startMinute != 0 || (item.Duration != 24))
                            matches = false;
                    }
                    else
                    {
                        if (startMinute != 18 * 60 || (item.Duration != 13))
                            matches = false;
                    }

                    // Stops at the first mismatch, since the result can no longer become true.
                    if (matches == false)
                        break;
                }
                if (matches == true)
                    return PredefinedScheduleOptions.AfterHoursExtendedInWeekend;
            }

            return PredefinedScheduleOptions.Customized;
        }

		public static IServiceProvider CreateBasicServices(IServiceProvider parentProvider)
		{
			// The child container falls back to parentProvider for services it does not hold
			// itself. The factory receives the child, so the client can resolve through both.
			ServiceContainer serviceContainer = new ServiceContainer(parentProvider);

			serviceContainer.AddService(typeof(IHeartbeatApiClient), HeartbeatApiClientFactory.CreateServiceClient(serviceContainer));

			return serviceContainer;
		}

		public HeartbeatManager(IServiceProvider serviceProvider, int crmId, string versionPublisher, string dataPath, ScheduleManager syncManager, SyncData syncData, string serverIP, DirectLibraryDataSource database)
		{
			// These settings are read on every construction and replace the static periods for all
			// instances.
			HEARTBEAT_PERIOD_MS = Properties.Settings.Default.HeartBeatIntervalSecond * 1000;
			DIAGNOSTICS_PERIOD_MS = Properties.Settings.Default.DiagnosticsIntervalHour * 3600000; // (60mn * 60s * 1000ms);

			_crmId = crmId;
			_versionPublisher = versionPublisher;
			_dataPath = dataPath;

			_serverIP = serverIP;

			_database = database;

			_scheduleManager = syncManager;
			_syncData = syncData;

			_timerHeartbeat = null;
			_timerDiagnostics = null;

			// A provider without the service yields null here rather than an exception, which
			// turns both callbacks into no-ops.
			_serviceHeartbeat = serviceProvider.GetService(typeof(IHeartbeatApiClient)) as IHeartbeatApiClient;
		}

		public void Start()
		{
			// Existing timers are disposed first, so a second call to Start restarts reporting
			// instead of adding a second pair of timers.
			if (null != _timerHeartbeat)
			{
				_timerHeartbeat.Dispose();
				_timerHeartbeat = null;
			}

			if (null != _timerDiagnostics)
			{
				_timerDiagnostics.Dispose();
				_timerDiagnostics = null;
			}

			// A due time of 0 fires both callbacks immediately, then repeats them every period.
			_timerHeartbeat = new Timer(new TimerCallback(HeartbeatCallback), null, 0, HEARTBEAT_PERIOD_MS);
			_timerDiagnostics = new Timer(new TimerCallback(DiagnosticsCallback), null, 0, DIAGNOSTICS_PERIOD_MS);
		}
	}
}
