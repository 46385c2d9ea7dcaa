Imports System.IO
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Upload.Manager
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil
Imports Xunit

Namespace UploadManager

    Public Class QueueFilterTests
        Private Shared Function Record(ByVal homeStatus As Integer, Optional ByVal categoryId As Integer = 1) As ICvdbRecord
            Return New CvdbRecord() With {.HomeStatus = homeStatus, .CategoryID = categoryId}
        End Function

        <Fact>
        Public Sub StatusFilterSortsRecordsByHomeStatus()
            Dim template = CvFilter.CreateTemplateFilterData(Of CvRowStatusFilter, FilterData)()
            Dim uploaded = Record(CvDbConstants.HomeStatus.Uploaded)
            Dim aborted = Record(CvDbConstants.HomeStatus.CompressError)
            Dim queued = Record(CvDbConstants.HomeStatus.StatusOnline)
            Dim processing = Record(CvDbConstants.HomeStatus.StatusOnline Or CvDbConstants.HomeStatus.CacheCreated)

            Assert.True(template.FilterMethod("Uploaded", uploaded))
            Assert.False(template.FilterMethod("Uploaded", queued))
            Assert.True(template.FilterMethod("Aborted", aborted))
            Assert.True(template.FilterMethod("Queued", queued))
            Assert.False(template.FilterMethod("Queued", processing))
            Assert.True(template.FilterMethod("Processing", processing))
            Assert.True(template.FilterMethod("All", aborted))
        End Sub

        <Fact>
        Public Sub ErrorIndicatorAndCategoryFilters()
            Dim indicator = CvFilter.CreateTemplateFilterData(Of CvRowErrorIndicatorFilter, FilterData)()
            Dim failed = Record(CvDbConstants.HomeStatus.CompressError, 7)
            Assert.True(indicator.FilterMethod(ProcessStateInfoRowIndictor.ErrorOccurred, failed))
            Assert.False(indicator.FilterMethod(ProcessStateInfoRowIndictor.Normal, failed))
            Assert.True(indicator.FilterMethod(0, failed))

            Dim root As New CvCategory() With {.ID = 1}
            Dim child As New CvCategory() With {.ID = 7, .Parent = root}
            root.Children.Add(child)
            Dim category = CvFilter.CreateTemplateFilterData(Of CvCategroyFilter, FilterData)()
            Assert.True(category.FilterMethod(root, failed))
            Assert.False(category.FilterMethod(New CvCategory() With {.ID = 3}, failed))
        End Sub
    End Class

    Public Class StateReaderTests
        <Fact>
        Public Sub ErrorStateReaderReadsTheServiceErrorFiles()
            Dim dir = Path.Combine(Path.GetTempPath(), "t038_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(dir)
            Dim saved = StateSerializer(Of ProcessError).StorageDirPath
            Try
                StateSerializer(Of ProcessError).StorageDirPath = dir
                Dim serializer As New ProcessErrorStateSerializer()
                serializer.SerializeState(New ProcessError() With {.ID = 42, .Object = ProcessError.ErrorObject.Chapter, .Message = "bad codec"})
                File.WriteAllText(Path.Combine(dir, "43.xml"), "not xml")

                Dim states = New ProcessErrorStateReader().GetStatesFromXml()

                Dim state = Assert.Single(states)
                Assert.Equal(42, state.ID)
                Assert.Equal("bad codec", state.Message)
            Finally
                StateSerializer(Of ProcessError).StorageDirPath = saved
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub MissingStorageFolderGivesNoStates()
            Dim saved = StateSerializer(Of RecordState).StorageDirPath
            Try
                StateSerializer(Of RecordState).StorageDirPath = Path.Combine(Path.GetTempPath(), "t038_missing_" & Guid.NewGuid().ToString("N"))
                Assert.Empty(New RecordStateReader().GetStatesFromXml())
            Finally
                StateSerializer(Of RecordState).StorageDirPath = saved
            End Try
        End Sub
    End Class

End Namespace
