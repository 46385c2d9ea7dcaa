Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Collections.Generic
Imports System.Collections
Imports ElvaRiaPackageUtil.ElvaRiaVideo
Imports System.ComponentModel

''' <summary>
''' Manager class to maintain the relationship between the library DB and the
''' podcast channel file server
''' </summary>
Friend Class PodcastInfoManager : Implements IDisposable

#Region "Constant and Variables"

	''' <summary>
	''' Store the connection to the library database
	''' </summary>
	''' <remarks></remarks>
	Private dbConn As ElvaRiaPackageUtil.Database

	Private disposedValue As Boolean	' To detect redundant calls

#End Region

#Region " IDisposable Support "

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' disposedValue is set even when dbConn.Dispose throws, so a second call does nothing.
		If Not Me.disposedValue Then
			Try
				If (Not (Me.dbConn) Is Nothing) Then
					Me.dbConn.Dispose()
				End If
			Catch
				'swallow the exception
			End Try
		End If
		Me.disposedValue = True
	End Sub

	''' <summary>
	''' This code added by Visual Basic to correctly implement the disposable pattern.
	''' </summary>
	''' <remarks></remarks>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

#Region "Constructor"

	''' <summary>
	''' Initialize the Podcast manager object
	''' </summary>
	''' <remarks></remarks>
	Sub New()
		'get the current facility content library server path for creating the database object
		Using myElvaRiaNETEx As New ElvaRiaPackageUtil.CvNetEx()
			Dim dbPath As String = myElvaRiaNETEx.GetLibraryServerDatabasePath
			Me.dbConn = New ElvaRiaPackageUtil.Database(dbPath)
			' This is set before any Fill or Update. Every table used here is keyed on ID.
			Me.dbConn.PrimaryKey = "ID"
		End Using
	End Sub

	''' <summary>
	''' Initialize the Podcast manager object
	''' </summary>
	''' <remarks></remarks>
	Sub New(ByVal databaseFilePath As String)
		Me.dbConn = New ElvaRiaPackageUtil.Database(databaseFilePath)
		Me.dbConn.PrimaryKey = "ID"
	End Sub

#End Region

#Region "Private Method"

	''' <summary>
	''' Check the specified channel exist in library DB
	''' </summary>
	''' <param name="dsLib">Library container</param>
	''' <param name="channelURL">URL of the channel to be checked</param>
	''' <param name="categoryID">ID of the category to check if the channel existed and where the channel will be added to</param>
	''' <returns>Return the ID of channel if it existed, otherwise, return 0</returns>
	''' <remarks></remarks>
	Friend Shared Function DoesChannelExist(ByVal dsLib As ElvaRiaVideo, ByVal channelURL As String, ByVal categoryID As Integer) As Integer
		' The URL match ignores case and is limited to one category. A result of 0 means not
		' found.
		Dim existedChannelRecord As ElvaRiaVideo.CV_VideosRow = (From r In dsLib.CV_Videos Where r.CategoryID = categoryID AndAlso String.Compare(r.SourceURL, channelURL, True) = 0).FirstOrDefault()

		If existedChannelRecord Is Nothing Then
			Return 0
		Else
			Return existedChannelRecord.ID
		End If
	End Function

	Friend Shared Function DoesEpisodeExist(ByVal dsLib As ElvaRiaVideo, ByVal recordID As Integer, ByVal episodeURL As String) As Boolean
		Return (From episodeRow As ElvaRiaVideo.CV_PodcastEpisodesRow In dsLib.CV_PodcastEpisodes.Rows _
				  Where episodeRow.VideoID = recordID AndAlso String.Compare(episodeRow.SourceURL, episodeURL, True) = 0 _
				  Select episodeRow).Count > 0
	End Function

	''' <summary>
	''' Parse an string to datetime object
	''' </summary>
	''' <param name="strDate">String represent a date/time</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function ParseDataString(ByVal strDate As String) As DateTime
		' This is returned when neither parse succeeds, so a missing or unreadable date never
		' throws.
		Dim retVal As DateTime = DateTime.MinValue

		Dim formats As String() = New String() {"ddd, %d MMM yyyy HH:mm:ss zzzz", "F", "ddd, %d MMM yyyy HH:mm:ss"}

		' A feed item without a pubDate gives Nothing, which Parse would reject with an
		' ArgumentNullException rather than the FormatException caught below.
		If strDate Is Nothing Then Return retVal

		Try
			retVal = System.DateTime.Parse(strDate)
		Catch exc As FormatException
			Try
				' If the plain parse fails, everything from the first "+" is cut off and the
				' rest must match one of the formats exactly, in the invariant culture. For
				' example, "Tue, 5 Oct 2010 14:30:00 +0000" becomes "Tue, 5 Oct 2010
				' 14:30:00", which fits the third format. A "-" offset is not cut off.
				retVal = DateTime.ParseExact(strDate.Split("+"c)(0).Trim(), formats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
			Catch
				Console.WriteLine(exc.ToString())
			End Try
		End Try

		Return retVal
	End Function

	Friend Shared Function GetPublishDateString(ByVal pubDate As DateTime) As String
		' Only the day is kept. A date of 5 Oct 2010 14:30 is stored as "2010-10-05".
		Return ParseDataString(pubDate).ToString("yyyy-MM-dd")
	End Function

#End Region

#Region "Public Get and Set Method"


	''' <summary>
	''' Get the proxy object to connect to internet using the library proxy settings
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Shared Function GetCurrentProxy() As IWebProxy
		' The library proxy is used when it is enabled. Otherwise an empty proxy is returned.
		If ZalroNex.ZalroNexObject.IsElvaRiaLibraryProxyEnabled Then
			Return ZalroNex.ZalroNexObject.GetElvaRiaLibraryProxy(False)
		Else
			Return ZalroNex.ZalroNexObject.GetEmptyProxy()
		End If
	End Function

	''' <summary>
	''' Create a new TCATEGORY instance based on the information in categoryRow
	''' </summary>
	''' <typeparam name="TCATEGORY">Class must be implement the ICategoryInfo interface.</typeparam>
	''' <param name="categoryRow">Library category record.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetCategoryInfo(Of TCATEGORY As {New, ICategoryInfo})(ByVal categoryRow As CV_CategoriesRow) As TCATEGORY
		Dim newCategoryInfo As New TCATEGORY
		newCategoryInfo.ID = categoryRow.ID
		newCategoryInfo.PermissionValue = categoryRow.PermissionValue
		newCategoryInfo.Title = categoryRow.CategoryTitle
		Return newCategoryInfo
	End Function

	''' <summary>
	''' Create a new TCHANNEL instance based on the information in recordRow
	''' </summary>
	''' <typeparam name="TCHANNEL">Class must be implement the IChannelInfo interface.</typeparam>
	''' <param name="recordRow">Library channel record.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetChannelInfo(Of TCHANNEL As {New, IChannelInfo})(ByVal recordRow As ElvaRiaVideo.CV_VideosRow) As TCHANNEL
		Dim newChannelInfo As New TCHANNEL
		newChannelInfo.CopyrightNotice = recordRow.Producer
		newChannelInfo.Description = recordRow.Description
		newChannelInfo.ID = recordRow.ID
		newChannelInfo.Publisher = recordRow.Publisher
		newChannelInfo.Title = recordRow.VideoTitle
		newChannelInfo.URL = recordRow.SourceURL

		Return newChannelInfo
	End Function

	''' <summary>
	''' Create a new TEPISODE instance based on the information in episodeRow
	''' </summary>
	''' <typeparam name="TEPISODE">Class must be implement the IEpisodeInfo interface.</typeparam>
	''' <param name="episodeRow">Library episode record.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetEpisodeInfo(Of TEPISODE As {New, IEpisodeInfo})(ByVal episodeRow As ElvaRiaVideo.CV_PodcastEpisodesRow) As TEPISODE
		Dim newEpisodeInfo As New TEPISODE
		newEpisodeInfo.Description = episodeRow.Description
		newEpisodeInfo.ID = episodeRow.ID
		newEpisodeInfo.PublishedDate = episodeRow.PublishDate
		newEpisodeInfo.Title = episodeRow.Title
		newEpisodeInfo.URL = episodeRow.SourceURL
		Return newEpisodeInfo
	End Function

	Public Function GetPodcastLibraryInfo() As ElvaRiaVideo
		Dim sSelect As String = Nothing

		Dim dsElvaRia As New ElvaRiaVideo()
		' With constraints off, a table can be filled on its own, without its related rows
		' loaded.
		dsElvaRia.EnforceConstraints = False

		sSelect = "SELECT * From CV_Categories;"
		dbConn.Fill(dsElvaRia, "CV_Categories", sSelect)

		' Only rows with ObjectTypeID 6 are loaded, and AddChannel writes that same value for
		' channels.
		sSelect = "SELECT * From CV_Videos WHERE ObjectTypeID=6;"
		dbConn.Fill(dsElvaRia, "CV_Videos", sSelect)

		sSelect = "SELECT * From CV_PodcastEpisodes;"
		dbConn.Fill(dsElvaRia, "CV_PodcastEpisodes", sSelect)

		Return dsElvaRia
	End Function

#End Region

#Region "Add and Remove Methods"

	Public Function GetChildRecordCount(ByVal categoryID As Integer) As Integer
		Dim strChildCount As String = String.Format("SELECT COUNT(ID) FROM CV_Videos WHERE CategoryID={0};", categoryID)
		' This counts records of every object type in the category, not only podcast channels.
		Return (Me.dbConn.ExecuteScalar(Of Integer)(strChildCount))
	End Function

	Public Function GetChildCategoryCount(ByVal categoryID As Integer) As Integer
		Dim sqlString As String = String.Format("SELECT COUNT(ID) FROM CV_Categories WHERE ParentID={0};", categoryID)
		Return Me.dbConn.ExecuteScalar(Of Integer)(sqlString)
	End Function

	Public Function GetRootCategoryPermission() As Integer
		Dim retVal As Integer = 0
		Dim selectSql As String
		Dim dsLib As ElvaRiaVideo = Nothing

		Try
			selectSql = "SELECT * FROM CV_Categories;"

			dsLib = New ElvaRiaVideo()
			dsLib.EnforceConstraints = False
			dbConn.Fill(dsLib, "CV_Categories", selectSql)

			' Top-level categories have ParentID 0, and their permissions are ORed together.
			' For example, 1 Or 4 gives 5.
			For Each parentCategory As CV_CategoriesRow In (From category As CV_CategoriesRow In dsLib.CV_Categories Where category.ParentID = 0)
				retVal = parentCategory.PermissionValue Or retVal
			Next

		Catch exc As Exception
			' After an error the value combined so far is returned, which is 0 if nothing was
			' read.
			Log.WriteError(String.Format("Fail to get the root category permission due to an exception: {0}", exc.ToString))
		Finally
			If dsLib IsNot Nothing Then
				dsLib.Dispose()
			End If
		End Try

		Return retVal
	End Function

	Public Function RemoveCategory(ByVal categoryID As Integer) As Integer
		' Only this row is deleted. Channels and subcategories under it are left as they are.
		Dim strSQL As String = String.Format("DELETE FROM CV_Categories WHERE ID={0};", categoryID)
		Return Me.dbConn.ExecuteNonQuery(strSQL)
	End Function

	Public Function RemoveChannel(ByVal channelID As Integer) As Integer
		Dim strSQL As String = Nothing

		' Episodes are deleted before their channel, so none remain pointing at a removed
		' channel ID.
		strSQL = String.Format("DELETE FROM CV_PodcastEpisodes WHERE VideoID={0};", channelID)
		Me.dbConn.ExecuteNonQuery(strSQL)

		strSQL = String.Format("DELETE FROM CV_Videos WHERE ID={0};", channelID)
		Me.dbConn.ExecuteNonQuery(strSQL)
	End Function

	Public Function RemoveEpisode(ByVal episodeID As Integer) As Boolean
		Dim strSQL As String = String.Format("DELETE FROM CV_PodcastEpisodes WHERE ID={0};", episodeID)
		' This is True when at least one row was deleted.
		Return Me.dbConn.ExecuteNonQuery(strSQL) <> 0
	End Function

	Public Function AddCategory(ByVal parentID As Integer, ByVal categoryInfo As ICategoryInfo) As Integer
		Dim dsLib As ElvaRiaVideo = Nothing

		Try
			dsLib = New ElvaRiaVideo()
			dsLib.EnforceConstraints = False

			Dim newRow As CV_CategoriesRow = dsLib.CV_Categories.NewCV_CategoriesRow

			newRow.CategoryTitle = categoryInfo.Title
			newRow.ParentID = parentID
			newRow.PermissionValue = categoryInfo.PermissionValue
			newRow.HomeStatus = 1

			dsLib.CV_Categories.AddCV_CategoriesRow(newRow)
			Me.dbConn.Update(dsLib, "CV_Categories")

			' The ID is read only after Update, so it holds the key the save gave the row. It
			' is also copied back into categoryInfo.
			categoryInfo.ID = newRow.ID
			Return newRow.ID

		Catch exc As Exception
			Throw exc	   'rethrow exception
		Finally
			If dsLib IsNot Nothing Then
				dsLib.Dispose()
			End If
		End Try
	End Function


	''' <summary>
	''' Function that take a list of podcastcontent need to be added to the specif category and return the list of the root tree node ID
	''' Here is the name of node: 
	''' ChannelName (Simple Node)
	'''   +- EpisdoeName1 (Simple Node)
	'''   +- EpisdoeName2 (Simple Node)
	''' </summary>
	''' <param name="podcastContentList"></param>
	''' <param name="categoryInfo"></param>
	''' <remarks></remarks>
	Public Function AddPodcastContent(ByVal podcastContentList As IEnumerable(Of IPodcastContent), ByVal categoryInfo As ICategoryInfo) As Generic.List(Of Integer)
		Dim addedRecordList As List(Of Integer) = New Generic.List(Of Integer)()
		Dim selectSql As String = Nothing
		Dim dsLib As ElvaRiaVideo = Nothing

		Try
			dsLib = New ElvaRiaVideo()
			dsLib.EnforceConstraints = False
			selectSql = String.Format("SELECT * from CV_Videos where CategoryID={0};", categoryInfo.ID)
			' Only this category's records are loaded. A channel URL that already exists under
			' another category counts as new here.
			Me.dbConn.Fill(dsLib, "CV_Videos", selectSql)
			Dim existingChannelID As Integer

			'check for the channel first
			For Each treeNode As TreeNode In podcastContentList
				If TypeOf (treeNode) Is IChannelInfo Then
					Dim channelInfo As IChannelInfo = CType(treeNode, IChannelInfo)
					'check if this channel already existed for this category
					existingChannelID = DoesChannelExist(dsLib, channelInfo.URL, categoryInfo.ID)

					If existingChannelID = 0 Then
						'add the channel if needed
						existingChannelID = AddChannel(dsLib, categoryInfo, channelInfo)
						If existingChannelID > 0 Then
							'only added channel
							addedRecordList.Add(existingChannelID)
						End If
					Else
						' A channel's stored episodes are loaded only the first time it is
						' seen. addedRecordList doubles as the "already loaded" marker, so
						' every channel ID appears in it once.
						If Not addedRecordList.Contains(existingChannelID) Then
							'load the existing episode list
							selectSql = String.Format("SELECT * FROM CV_PodcastEpisodes WHERE VideoID={0};", existingChannelID)
							Me.dbConn.Fill(dsLib, "CV_PodcastEpisodes", selectSql)
							addedRecordList.Add(existingChannelID)
						End If
					End If

					' A failed add shows a message and the loop goes on, with no exception
					' raised.
					If existingChannelID <= 0 Then
						MessageBox.Show(String.Format("Cannot add podcast {0} to library.", channelInfo.Title), CvPodcastInfo.Product, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End If
				ElseIf TypeOf (treeNode) Is IEpisodeInfo Then
					Dim episodeInfo As IEpisodeInfo = CType(treeNode, IEpisodeInfo)
					'check if this channel already existed for this category
					existingChannelID = DoesChannelExist(dsLib, episodeInfo.ChannelInfo.URL, categoryInfo.ID)

					If existingChannelID = 0 Then
						'add the channel if needed
						existingChannelID = AddChannel(dsLib, categoryInfo, episodeInfo.ChannelInfo)

						If existingChannelID > 0 Then
							'only added channel
							addedRecordList.Add(existingChannelID)
						End If
					Else
						If Not addedRecordList.Contains(existingChannelID) Then
							'load the existing episode list
							selectSql = String.Format("SELECT * FROM CV_PodcastEpisodes WHERE VideoID={0};", existingChannelID)
							Me.dbConn.Fill(dsLib, "CV_PodcastEpisodes", selectSql)
							addedRecordList.Add(existingChannelID)
						End If
					End If

					If existingChannelID <= 0 Then
						MessageBox.Show(String.Format("Cannot add podcast {0} to library.", episodeInfo.ChannelInfo.Title), CvPodcastInfo.Product, MessageBoxButtons.OK, MessageBoxIcon.Error)
					Else
						'only add the episode if it has not added or not existed yet
						If Not DoesEpisodeExist(dsLib, existingChannelID, episodeInfo.URL) Then
							' The episode gets the category's permission, not the stored
							' channel's.
							AddEpisode(dsLib, existingChannelID, categoryInfo.PermissionValue, New List(Of IEpisodeInfo) From {episodeInfo})
						End If
					End If
				End If
			Next

			Return addedRecordList
		Catch exc As Exception
			Throw exc
		Finally
			If dsLib IsNot Nothing Then
				dsLib.Dispose()
			End If
		End Try
	End Function

	''' <summary>
	''' Updated the episode list of the channel
	''' </summary>
	''' <remarks></remarks>
	Public Sub UpdateEpisodeList(ByVal recordID As Integer)
		Dim selectSql As String = Nothing
		Dim dsLib As ElvaRiaVideo = Nothing
		Dim permissionValue As Integer = 0

		dsLib = New ElvaRiaVideo()
		dsLib.EnforceConstraints = False

		selectSql = String.Format("SELECT * FROM CV_Videos WHERE ID={0};", recordID)
		Me.dbConn.Fill(dsLib, "CV_Videos", selectSql)
		Dim recordRow As ElvaRiaVideo.CV_VideosRow = (From row As ElvaRiaVideo.CV_VideosRow In dsLib.CV_Videos).FirstOrDefault()

		' An unknown ID shows a message and changes nothing.
		If recordRow Is Nothing Then
			MessageBox.Show(String.Format("Cannot find Podcast with ID {0}.", recordID), CvPodcastInfo.Product, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return
		Else
			' Only enabled episodes are loaded. Disabled ones are never matched, updated or
			' deleted here, and a feed item whose URL matches only a disabled row is added as
			' new.
			selectSql = String.Format("SELECT * FROM CV_PodcastEpisodes WHERE VideoID={0} AND Enabled = 1;", recordID)
			Me.dbConn.Fill(dsLib, "CV_PodcastEpisodes", selectSql)
			permissionValue = recordRow.PermissionValue
		End If

		Dim channelInfo As IChannelInfo = GetChannelInfo(Of CvChannelInfo)(recordRow)

		Dim newChannelEpisodeList As List(Of CvEpisodeInfo) = GetChannelEpisodeList(Of CvEpisodeInfo)(dsLib, recordID, permissionValue, channelInfo)

		' Episodes already in the table come back from GetChannelEpisodeList with their stored
		' ID, which is above 0. Items new in the feed still have ID 0.
		Dim newEpisodeList As IEnumerable(Of IEpisodeInfo) = From ep As IEpisodeInfo In newChannelEpisodeList Where ep.ID > 0

		'update the existing episode
		UpdateEpisode(dsLib, newEpisodeList)

		'save the new episode
		Dim addEpisodeList As IEnumerable(Of IEpisodeInfo) = From ep As IEpisodeInfo In newChannelEpisodeList Where ep.ID = 0
		AddEpisode(dsLib, recordID, permissionValue, addEpisodeList)

		'delete the old episode not appear in the newEpisodeList
		Dim deleteOldEpisode = From episodeRow As ElvaRiaVideo.CV_PodcastEpisodesRow In dsLib.CV_PodcastEpisodes.Rows _
					Group Join currentEpisode In newChannelEpisodeList On episodeRow.ID Equals currentEpisode.ID Into CurrentList = Group _
					From notExistsEpisode In CurrentList.DefaultIfEmpty() _
					Where notExistsEpisode Is Nothing _
					Select episodeRow
		For Each ep As ElvaRiaVideo.CV_PodcastEpisodesRow In deleteOldEpisode
			ep.Delete()
		Next

		'Saved to disk file
		Me.dbConn.Update(dsLib, "CV_PodcastEpisodes")

	End Sub

	Private Sub AddEpisode(ByVal dsLib As ElvaRiaVideo, ByVal recordID As Integer, ByVal permissionValue As Integer, ByVal episodeInfoList As IEnumerable(Of IEpisodeInfo))
		For Each episodeInfo As IEpisodeInfo In episodeInfoList
			Dim publishedDate As DateTime = ParseDataString(episodeInfo.PublishedDate)

			Dim episodeRow As CV_PodcastEpisodesRow = dsLib.CV_PodcastEpisodes.NewCV_PodcastEpisodesRow
			episodeRow.VideoID = recordID
			episodeRow.SourceURL = episodeInfo.URL
			episodeRow.Title = episodeInfo.Title
			episodeRow.Description = episodeInfo.Description
			episodeRow.PublishDate = GetPublishDateString(publishedDate)
			episodeRow.Enabled = 1
			episodeRow.PermissionValue = permissionValue  'added 20101021
			episodeRow.Status = 0 'Downloadable
			dsLib.CV_PodcastEpisodes.AddCV_PodcastEpisodesRow(episodeRow)
			' Each row is saved on its own, and its ID is read back into episodeInfo only
			' after the save.
			Me.dbConn.Update(dsLib, "CV_PodcastEpisodes")

			episodeInfo.ID = episodeRow.ID
		Next
	End Sub

	Private Sub UpdateEpisode(ByVal dsLib As ElvaRiaVideo, ByVal episodeInfoList As IEnumerable(Of IEpisodeInfo))
		For Each episodeInfo As IEpisodeInfo In episodeInfoList
			Dim publishedDate As DateTime = ParseDataString(episodeInfo.PublishedDate)
			' An episode whose row is not loaded in dsLib is skipped.
			Dim episodeRow As CV_PodcastEpisodesRow = (From ep As CV_PodcastEpisodesRow In dsLib.CV_PodcastEpisodes Where ep.ID = episodeInfo.ID).FirstOrDefault
			If episodeRow IsNot Nothing Then
				episodeRow.SourceURL = episodeInfo.URL
				episodeRow.PublishDate = GetPublishDateString(publishedDate)
			End If
		Next

		'Saved to disk file
		Me.dbConn.Update(dsLib, "CV_PodcastEpisodes")
	End Sub

	Private Function AddChannel(ByVal dsLib As ElvaRiaVideo, ByVal categoryInfo As ICategoryInfo, ByVal channelInfo As IChannelInfo) As Integer
		Dim channelRow As ElvaRiaVideo.CV_VideosRow = dsLib.CV_Videos.NewCV_VideosRow()

		channelRow.CategoryID = categoryInfo.ID
		channelRow.VideoTitle = channelInfo.Title
		channelRow.Producer = channelInfo.CopyrightNotice
		channelRow.Description = channelInfo.Description
		channelRow.ObjectTypeID = 6
		channelRow.Publisher = channelInfo.Publisher
		channelRow.SourceURL = channelInfo.URL
		' The channel takes the category's permission value.
		channelRow.PermissionValue = categoryInfo.PermissionValue
		channelRow.Duration = String.Empty
		channelRow.ProdYear = String.Empty
		channelRow.ItemCode = String.Empty
		channelRow.GradeLevel = String.Empty
		channelRow.LocationRef = 0
		channelRow.IntendedAudienceValue = 0
		channelRow.AudienceRatingID = 7
		channelRow.CopyrightNotice = String.Empty
		channelRow.Exportable = Convert.ToInt32(False)
		dsLib.CV_Videos.AddCV_VideosRow(channelRow)
		Me.dbConn.Update(dsLib, "CV_Videos")
		' The ID is read after Update, for the same reason as in AddCategory.
		Return channelRow.ID
	End Function

	Friend Function GetChannelEpisodeList(Of TEPISODE As {New, IEpisodeInfo})(ByVal dsLib As ElvaRiaVideo, ByVal recordID As Integer, ByVal permissionValue As Integer, ByVal channelInfo As IChannelInfo) As List(Of TEPISODE)
		Dim Request As HttpWebRequest = CType(WebRequest.Create(channelInfo.URL), HttpWebRequest)

		' This is 10 seconds, in milliseconds.
		Request.Timeout = 10000
		Request.AllowAutoRedirect = True
		Request.UserAgent = CvPodcastInfo.HttpUserAgentString
		Request.Proxy = GetCurrentProxy()

		Dim xdoc As XmlDocument = New XmlDocument
		' No external DTD or entity is fetched while the feed loads.
		xdoc.XmlResolver = Nothing
		' A timeout, HTTP error or bad XML throws out of UpdateEpisodeList. Nothing has been
		' written to the database before this point.
		Using feedResponse As WebResponse = Request.GetResponse() : xdoc.Load(feedResponse.GetResponseStream()) : End Using
		Dim returnList As New List(Of TEPISODE)

		' Only RSS-style channel/item elements are read. Items without a title are skipped
		' whole.
		For Each item As XmlNode In xdoc.SelectNodes("//channel/item")

			Dim index As Integer
			Dim title As String = Nothing
			Dim description As String = Nothing
			Dim pubDate As String = Nothing
			Dim strMP3Url As String = Nothing

			Dim pnode As XmlNode = item.SelectSingleNode("title")

			'check for missing tags
			If pnode IsNot Nothing Then
				title = pnode.InnerText

				pnode = item.SelectSingleNode("description")
				If pnode IsNot Nothing Then
					description = pnode.InnerText
				End If

				pnode = item.SelectSingleNode("pubDate")
				If pnode IsNot Nothing Then
					pubDate = pnode.InnerText
				End If

				' Each enclosure gives one episode, so an item with two enclosures yields two
				' episodes sharing one title.
				For index = 0 To item.ChildNodes.Count - 1
					If item.ChildNodes(index).Name = "enclosure" Then
						Try
							Dim episdoeInfo As TEPISODE
							' If the url attribute is missing, the exception is caught below
							' and only that enclosure is skipped.
							strMP3Url = item.ChildNodes.Item(index).Attributes.GetNamedItem("url").Value
							' The URL match ignores case and only sees the rows loaded into
							' dsLib.
							Dim existingEpisode As ElvaRiaVideo.CV_PodcastEpisodesRow = (From row As ElvaRiaVideo.CV_PodcastEpisodesRow In dsLib.CV_PodcastEpisodes Where row.VideoID = recordID AndAlso String.Compare(row.SourceURL, strMP3Url, True) = 0).FirstOrDefault()
							If existingEpisode Is Nothing Then
								episdoeInfo = New TEPISODE()
								episdoeInfo.Description = description
								episdoeInfo.PublishedDate = pubDate
								episdoeInfo.Title = title
								episdoeInfo.URL = strMP3Url
							Else
								episdoeInfo = GetEpisodeInfo(Of TEPISODE)(existingEpisode)
							End If

							returnList.Add(episdoeInfo)
						Catch exc As Exception
							Console.WriteLine(exc.ToString())
						End Try
					End If
				Next
			End If
		Next
		Return returnList
	End Function

#End Region

End Class
