Imports System.IO
Imports System.Windows.Forms
Imports CaptureAndConvert
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    <Collection("ElvaRia registry")>
    Public Class CV247UtilityTests

        <Fact>
        Public Sub Iso8601TextParsesBackToTheSameTime()
            Dim u = CV247Utility.Instance
            Dim t As New Date(2024, 3, 9, 20, 5, 7)
            Assert.Equal("2024-03-09T20:05:07", u.ToDateTimeString_ISO8601(t))
            Assert.Equal(t, u.ParseDate(u.ToDateTimeString_ISO8601(t), False))
            Assert.Equal(Date.MinValue, u.ParseDate(u.GetDateTimeMinValueIn24hrs(), False))
            Dim withOffset As New DateTimeOffset(t, TimeSpan.FromHours(10))
            Assert.Equal(withOffset.LocalDateTime, u.ParseDate(u.ToDateTimeString_ISO8601(withOffset), False))
        End Sub

        <Fact>
        Public Sub DiskSpaceAndDurationsReadAsUnits()
            Using New Scope247(61)
                Dim u = CV247Utility.Instance
                Assert.Equal("512 B", u.GetFormattedHDSpace(512))
                Assert.Equal("1.5 KB", u.GetFormattedHDSpace(1536))
                Assert.Equal("12.3 GB", u.GetFormattedHDSpace(13207024435UL))
                Assert.Equal("1h 5m", u.ToReadableString(New TimeSpan(1, 5, 0)))
                Assert.Equal("2d 45s", u.ToReadableString(New TimeSpan(2, 0, 0, 45)))
                Assert.Equal("0s", u.ToReadableString(TimeSpan.Zero))
            End Using
        End Sub

        <Fact>
        Public Sub RegistryValuesOf247KeyReadBackAsStored()
            Using New Scope247(0)
                Dim u = CV247Utility.Instance
                u.Write247RegistryValue("proxyAddress", "10.1.2.3")
                u.Write247RegistryValue("proxyUser", New Byte() {1, 2, 3})
                Assert.Equal("10.1.2.3", u.Read247RegistryValueByKey("proxyAddress"))
                Assert.Equal(New Byte() {1, 2, 3}, u.Read247RegistryValueByKey("proxyUser"))
                Assert.Null(u.Read247RegistryValueByKey("proxyPort"))
                Assert.Equal(0S, u.ReadCountryCode())
                u.Write247RegistryValue("CountryCode", "64")
                Assert.Equal(64S, u.ReadCountryCode())
            End Using
        End Sub

        <Fact>
        Public Sub OptimiseAndScanProgressFilesRoundTripInFileWatchFolder()
            Using scope As New Scope247()
                Dim u = CV247Utility.Instance
                Dim addFile As New FileInfo(Path.Combine(scope.Root, "rec1.add"))
                u.WriteXmlDVROptimise(addFile, New XmlDVROptimise With {.QueueItem = New XmlDVROptimise.QItem With {
                                      .ID = "rec1", .Filename = "rec1.wtv", .SourceType = "0", .SplitPoints = "1|2", .TranscodeError = "disk full"}})
                Dim optimise = u.ReadXmlDVROptimise(addFile)
                Assert.Equal("rec1.wtv", optimise.QueueItem.Filename)
                Assert.Equal("1|2", optimise.QueueItem.SplitPoints)
                Assert.False(optimise.QueueItem.IsExternalFile())
                Assert.True(optimise.QueueItem.IsTranscodeError())

                u.WriteXmlDVRScanDVBTProgress(3, New XmlDVRScanDVBTProgress With {.ScanProgress = 40, .NumberOfChannelsFound = 7})
                Assert.True(File.Exists(Path.Combine(scope.Root, "Temp", "DVR", "FileWatch", "T3_scan_progress.xml")))
                Dim progress = u.ReadXmlDVRScanDVBTProgress(3)
                Assert.Equal(40, progress.ScanProgress)
                Assert.Equal(7, progress.NumberOfChannelsFound)
                Assert.Null(u.ReadXmlDVRScanDVBTProgress(4))
            End Using
        End Sub

        <Fact>
        Public Sub GlobalMutexNameAndMutexLockerGuardOneOwner()
            Dim u = CV247Utility.Instance
            Dim name = u.GetGlobalMutexName("MUTEX_Test_" & Guid.NewGuid().ToString("N"))
            Assert.StartsWith("Global\MUTEX_Test_", name)
            Using locker = u.CreateMutex(True, name)
                Dim otherThreadGotIt As Boolean = True
                Dim t As New Threading.Thread(Sub()
                                                  Using other As New MutexLocker(name)
                                                      otherThreadGotIt = other._mutex.WaitOne(100)
                                                      If otherThreadGotIt Then other._mutex.ReleaseMutex()
                                                      other._mutex = Nothing
                                                  End Using
                                              End Sub)
                t.Start()
                t.Join()
                Assert.False(otherThreadGotIt)
            End Using
        End Sub

        <Fact>
        Public Sub ScheduleComparerOrdersTunersItemsAndRowsByStartTime()
            Dim u = CV247Utility.Instance
            Dim late As New TunerConfig.Tuner With {.ID = 1, .StartTime = u.ToDateTimeString_ISO8601(New Date(2024, 1, 2, 20, 0, 0))}
            Dim early As New TunerConfig.Tuner With {.ID = 2, .StartTime = u.ToDateTimeString_ISO8601(New Date(2024, 1, 2, 8, 0, 0))}
            Dim tuners As New List(Of TunerConfig.Tuner) From {late, early}
            tuners.Sort(New DVRTunerScheduleStartTimeComparer())
            Assert.Same(early, tuners(0))

            Dim rows As New List(Of ListViewItem) From {
                New ListViewItem("late") With {.Tag = New TunerScheduleItem With {.m_tuner = late}},
                New ListViewItem("early") With {.Tag = New TunerScheduleItem With {.m_tuner = early}}}
            rows.Sort(AddressOf New DVRTunerScheduleStartTimeComparer().Compare)
            Assert.Equal("early", rows(0).Text)
        End Sub

        <Fact>
        Public Sub DvbServiceIsFoundByTuningValuesInChannelFile()
            Using scope As New Scope247(61)
                Dim xmlFile = Path.Combine(scope.Root, "1_DTTChannels.xml")
                File.WriteAllText(xmlFile,
                    "<DTTChannels>" &
                    "<DvbNetwork OriginalNetworkID=""4112"" TransportStreamID=""4113"" Frequency=""177500"">" &
                    "<DvbService ServiceID=""1056"" ServiceName=""ABC TV"" /><DvbService ServiceID=""1057"" ServiceName=""ABC Kids"" /></DvbNetwork>" &
                    "<DvbNetwork OriginalNetworkID=""4115"" TransportStreamID=""1282"" Frequency=""191625"">" &
                    "<DvbService ServiceID=""1283"" ServiceName=""SBS ONE"" /></DvbNetwork></DTTChannels>")
                Dim u = CV247Utility.Instance

                ' 177625 is the network's 177500 plus the Australian frequency offset of 125.
                Dim kids = u.GetDVBServiceByTuningParam(ApplicationSource.DVR, TunerInput.DVBT, 177625, 4112, 4113, 1057, 1, Nothing, xmlFile, Nothing)
                Assert.Equal("ABC Kids", kids.ServiceName)
                Assert.Equal(177500L, kids.DVBNetwork.Frequency)
                Assert.Equal("SBS ONE", u.GetDVBServiceByTuningParam(ApplicationSource.DVR, TunerInput.DVBT, 1, 2, 3, 4, 1, "SBS ONE", xmlFile, Nothing).ServiceName)
                Assert.Null(u.GetDVBServiceByTuningParam(ApplicationSource.DVR, TunerInput.DVBT, 177500, 4112, 4113, 9999, 1, Nothing, xmlFile, Nothing))
            End Using
        End Sub

    End Class

End Namespace
