Imports System.IO
Imports System.Xml
Imports CaptureAndConvert
Imports OBLETRA
Imports OBLETRA.Configuration
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    <Collection("ElvaRia registry")>
    Public Class DvrXmlTests

        Private Shared Function Iso(t As Date) As String
            Return CV247Utility.Instance.ToDateTimeString_ISO8601(t)
        End Function

        <Fact>
        Public Sub TunerActionFileRoundTripsAndFindsTheQueuedAction()
            Using scope As New Scope247()
                Dim u = CV247Utility.Instance
                Dim start As New Date(2030, 5, 1, 20, 0, 0)
                Dim action As New XmlDVRTunerAction With {.TunerDisplayName = "Freeview (DVBT)"}
                action.ItemQueue.Add(New TunerConfig.Tuner With {.ID = 1, .Action = TunerActions.START_CAPTURE_SCHEDULE, .VideoSource = TunerInput.DVBT,
                                     .Frequency = 177500, .ONID = 4112, .TSID = 4113, .SID = 1056, .SubChannel = "ABC TV",
                                     .StartTime = Iso(start), .StopTime = Iso(start.AddHours(1))})

                u.WriteXmlDVRTunerAction(action, DVR_STAKEHOLDER.DVR_CLIENT, 2)

                Dim file = u.GetWatchXMLQueueDVRAction(u.GetCVDVRFileWatchDirectory().FullName, 2)
                Assert.Equal("T2_action.xml", file.Name)
                Dim read = u.ReadXmlDVRTunerAction(file)
                Assert.True(read.IsValidFile())
                Assert.Equal(DVR_STAKEHOLDER.DVR_CLIENT, read.ActionOwner)
                Dim tuner = read.GetActionTuner(177500, 4112, 4113, 1056, TunerActions.START_CAPTURE_SCHEDULE, start)
                Assert.Equal("ABC TV", tuner.SubChannel)
                Assert.True(tuner.IsEqual(action(0)))
                Assert.False(tuner.IsCaptureDurationTooShort())
                Assert.Null(read.GetActionTuner(177500, 4112, 4113, 1056, TunerActions.START_CAPTURE_MANUAL, start))
            End Using
        End Sub

        <Fact>
        Public Sub EventQueueSortsByTunerThenStartAndMatchesOnSlotAndStatus()
            Using New Scope247()
                Dim u = CV247Utility.Instance
                Dim queue As New XmlDVREvent()
                queue.Add(New XmlDVREvent.QItem With {.ID = 1, .TunerFriendlyID = 2, .StartTime = Iso(#8:00:00 AM#)})
                queue.Add(New XmlDVREvent.QItem With {.ID = 2, .TunerFriendlyID = 1, .StartTime = Iso(#10:00:00 PM#)})
                queue.Add(New XmlDVREvent.QItem With {.ID = 3, .TunerFriendlyID = 1, .StartTime = Iso(#9:00:00 PM#)})
                queue.Sort()
                Assert.Equal({3L, 2L, 1L}, queue.Cast(Of XmlDVREvent.QItem).Select(Function(q) q.ID))

                Dim sameSlot As New XmlDVREvent.QItem With {.ID = 99, .TunerFriendlyID = 1, .StartTime = Iso(#9:00:00 PM#), .Channel = "other"}
                Assert.True(queue.Contains(sameSlot))
                sameSlot.Status = ConversionStatus.Expired
                Assert.False(queue.Contains(sameSlot))

                Dim file = u.GetWatchXMLQueueDVREvent(u.GetCVDVRFileWatchDirectory().FullName)
                u.WriteXmlDVREvent(file, queue)
                Dim read = u.ReadXmlDVREvent(file)
                Assert.Equal(3, read.Count)
                Assert.Equal(#9:00:00 PM#.TimeOfDay, read(0).StartTimeValue().TimeOfDay)
            End Using
        End Sub

        <Fact>
        Public Sub AccountConfigComparesPlaceAndTunersAndPicksDataCentreAndSource()
            Using New Scope247()
                Dim a As New XmlConfigUtility With {.Username = "a", .CountryCode = 61, .State = "VIC", .Region = "Melbourne"}
                a.Tuners.Add(New TunerConfig.Tuner With {.ID = 1, .VideoSource = TunerInput.DVBT, .Frequency = 177500})
                Dim doc As New XmlDocument()
                Dim element = XmlSerializeHelper.Serialize(a, doc)
                Dim b = DirectCast(XmlSerializeHelper.Deserialize(GetType(XmlConfigUtility), element), XmlConfigUtility)
                b.Username = "b"

                Assert.True(a.IsEqual(b))
                Assert.True(b.IsDataCentre_AU_Melbourne())
                Assert.False(b.IsDataCentre_AU_Sydney())
                Assert.Equal(TunerInput.DVBT, b.GetTunerSource(1))
                b.Tuners(0).Frequency = 191625
                Assert.False(a.IsEqual(b))
                b.Tuners(0).Frequency = 177500
                b.Region = "Sydney"
                Assert.False(a.IsEqual(b))
            End Using
        End Sub

        <Fact>
        Public Sub TunerSourceIsTheKindOfTheRequestedTuner()
            Using New Scope247()
                Dim config As New XmlConfigUtility()
                config.Tuners.Add(New TunerConfig.Tuner With {.ID = 1, .VideoSource = TunerInput.DVBS})
                config.Tuners.Add(New TunerConfig.Tuner With {.ID = 2, .VideoSource = TunerInput.DABT})
                config.Tuners.Add(New TunerConfig.Tuner With {.ID = 3, .VideoSource = TunerInput.DVBT})

                Assert.Equal(TunerInput.DVBS, config.GetTunerSource(1))
                Assert.Equal(TunerInput.DAB, config.GetTunerSource(2))
                Assert.Equal(TunerInput.DVBT, config.GetTunerSource(3))
            End Using
        End Sub

        Public Class EPGQueueSectionHandler
            Inherits XmlSerializerConfigurationSectionHandler
            Public Overrides ReadOnly Property ConfigurationType As Type
                Get
                    Return GetType(XmlEPGQueue)
                End Get
            End Property
        End Class

        <Fact>
        Public Sub ConfigSectionIsReadIntoItsTypeOrHandedBackRaw()
            Dim doc As New XmlDocument()
            doc.LoadXml("<epgQueue><EPGEventList><EPGEvent ID=""7"" EPGID=""E1"" TunerFriendlyID=""1"" CRIDItem=""c1"" /></EPGEventList></epgQueue>")
            Dim queue = DirectCast(New EPGQueueSectionHandler().Create(Nothing, Nothing, doc.DocumentElement), XmlEPGQueue)
            Assert.Equal("E1", queue.EPGEventList(0).EPGID)
            Assert.True(queue.EPGEventList(0).IsSameEPGEvent(New Graphs.EPG With {.ID = "e1", .CRIDItem = "C1"}, 1))
            Assert.False(queue.EPGEventList(0).IsSameEPGEvent(New Graphs.EPG With {.ID = "e1", .CRIDItem = "C1"}, 2))
            Assert.Same(doc.DocumentElement, New XmlElementConfigurationSectionHandler().Create(Nothing, Nothing, doc.DocumentElement))
        End Sub

    End Class

End Namespace
