using System;
using System.IO;
using System.Xml;
using System.Collections.Generic;

using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.au.com.elvaria.home;

using System.Threading;
using ElvaRia.Upload.Components.Properties;

namespace ElvaRia.Upload.Components.Controller.Database
{
	public class CategorySyncManager : SyncManager
	{
		const string CATEGORY_INFO_ELEMENT = "CvLibraryCategory";
		const string CATEGORY_ID_ELEMENT = "ID";
		const string CATEGORY_META_VALUE_ELEMENT = "MetaValue";
		const string CATEGORY_SYNC_TIME_ELEMENT = "SyncTime";
		const string SYNC_CATEGORY_XML = "CvHomeCategoryData.xml";

		public string SyncCategoryXml {get; protected set;}

		public override string BinaryDirPath {
			get {
				return base.BinaryDirPath;
			}

			set {
				base.BinaryDirPath = value;
				// Recomputes the per-user XML path whenever the base directory changes, so later
				// loads and saves use the new location.
				SetupUser(base.BinaryDirPath);
			}
		}

		bool disposed;
		bool sanitizeContent;

		public CategorySyncManager (IServiceProvider parentProvider) : base (parentProvider)
		{
			// Both services are required up front. SetupUser and SyncUpdatedCategories dereference
			// them without null checks.
			if (this.GetService<CvHomeUser>() == null) {
				throw new Exception("no user info is provided.");
			}
			if (this.GetService<CvHomeAdmin>() == null) {
				throw new Exception("no home service provider is provided.");
			}
			sanitizeContent = Properties.Settings.Default.OnlySendAsciiCharacters;

			SetupUser(base.BinaryDirPath);
		}

		void SetupUser(string binaryDirPath)
		{
			var user = this.GetService<CvHomeUser>();
			// Builds the path as binaryDirPath + "Cache\" + user name + separator. binaryDirPath
			// must therefore already end with a separator, for example "C:\app\" giving
			// "C:\app\Cache\bob\CvHomeCategoryData.xml".
			var userCacheDir = string.Format("{0}{1}{2}{3}", binaryDirPath, "Cache\\", user.UserName, Path.DirectorySeparatorChar);
			this.SyncCategoryXml = Path.Combine(userCacheDir, SYNC_CATEGORY_XML);

		}

		protected override void Dispose(bool disposing)
		{
			if (!disposed) {
				disposed = true;
			}
			// Call base class implementation.
			base.Dispose(disposing);
		}

		/// <summary>
		/// Gets the category path, with the parent titles joined by "->".
		/// </summary>
		/// <returns>The category path.</returns>
		/// <param name="category">Category.</param>
		public static string GetCategoryPath(ICvCategory category)
		{
			var path = string.Empty;
			if (category != null) {
				// A parent with ID 0 or less counts as the root, so the path starts at the first
				// real ancestor. For example, a parent titled A with a child titled B gives
				// "A->B".
				if (category.Parent == null || category.Parent.ID <= 0) {
					path = category.Title;
				} else {
					path = string.Format("{0}->{1}",
					                     GetCategoryPath(category.Parent),
					                     category.Title);
				}
			}
			return path;
		}

		public static Category TransferToSyncCategory (CvCategory category)
		{
			return new Category {
				LocalId = category.ID, 
				LocalParentId = category.Parent == null ? 0 : category.Parent.ID, 
				Description = GetCategoryPath(category)
			};
		}

		public static Category TransferToSyncCategory (int categoryId)
		{
			return new Category {
				LocalId = categoryId, 
			};
		}

		#region Category Save
		public void SaveCategorySyncXmlDocument(XmlDocument syncXmlDoc)
		{
			this.SaveXmlDocument(this.SyncCategoryXml, null, syncXmlDoc);
		}


		/// <summary>
		/// Is the sync info exist or not.
		/// </summary>
		/// <returns>
		/// TRUE means Yes.
		/// FALSE means No.
		/// </returns>
		/// <param name="id">Category identifier.</param>
		/// <param name="metaValue">Meta value.</param>
		public bool IsCategorySync (int id, string metaValue)
		{
			string xmlns = null;
			XmlDocument syncXmlDoc = null;
			XmlNamespaceManager syncXmlNamespaceManager = null;
			this.LoadXmlDocument(this.SyncCategoryXml, null, 
			                     out syncXmlDoc, out syncXmlNamespaceManager, out xmlns);

			// A file that cannot be loaded counts as not synced, so the caller will save a fresh
			// record.
			if (syncXmlDoc == null) {
				return false;
			}

			// The meta value is placed inside single quotes with no escaping. A value that
			// contains a quote changes the XPath, which then fails or matches differently. The ID
			// is inserted as a number, so it is compared numerically.
			string querySyncInfo = string.Format("/{0}:{1}/{0}:{2}[./{0}:{3}={4} and {0}:{5}='{6}']",
			                                     xmlns, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT, CATEGORY_ID_ELEMENT, id, CATEGORY_META_VALUE_ELEMENT, metaValue);
			
			XmlElement syncXmlElement = (XmlElement)syncXmlDoc.SelectSingleNode(querySyncInfo, syncXmlNamespaceManager);
			// if the element is not null, the meta value is same. which means category has been sync before.
			if (syncXmlElement != null) {
				return true;
			}
			
			return false;
		}

		/// <summary>
		/// Saves the category sync info.
		/// </summary>
		/// <returns><c>true</c>, if category sync info was saved, <c>false</c> otherwise.</returns>
		/// <param name="id">Identifier.</param>
		public bool SaveCategorySyncInfo (int id, string metaValue)
		{
			try {
				// delete duplicate records.
				DeleteDuplicateCategories(id);
				
				string xmlns = null;
				XmlDocument syncXmlDoc = null;
				XmlNamespaceManager syncXmlNamespaceManager = null;
				LoadXmlDocument(this.SyncCategoryXml, 
				                null, 
				                out syncXmlDoc, 
				                out syncXmlNamespaceManager, 
				                out xmlns);
				
				// Assumes the load produced a document. If it did not, this line throws and the
				// catch below logs the error and returns false.
				XmlElement syncXmlRootElement = syncXmlDoc.DocumentElement;
				
				// Query the element according to the category id.
				string querySyncInfo = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]",
				                                     xmlns, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT, CATEGORY_ID_ELEMENT, id);
				
				XmlElement syncXmlElement = (XmlElement)syncXmlDoc.SelectSingleNode(querySyncInfo, syncXmlNamespaceManager);
				// if the element is not null, update the element sync time.
				if (syncXmlElement != null) {
					
					// update meta value
					var metaValueElement = (XmlElement)syncXmlElement.SelectSingleNode(xmlns + ":" + CATEGORY_META_VALUE_ELEMENT, 
					                                                                   syncXmlNamespaceManager);

					if (metaValueElement == null) {
						// create child element.
						metaValueElement = CreateXmlElement(syncXmlDoc, syncXmlElement, CATEGORY_META_VALUE_ELEMENT);
					}
					metaValueElement.InnerText = metaValue;
					
					// update sync time
					var syncTimeElement = (XmlElement)syncXmlElement.SelectSingleNode(xmlns + ":" + CATEGORY_SYNC_TIME_ELEMENT, 
					                                                                   syncXmlNamespaceManager);
					
					if (syncTimeElement == null) {
						// create child element.
						syncTimeElement = CreateXmlElement(syncXmlDoc, syncXmlElement, CATEGORY_SYNC_TIME_ELEMENT);
					}
					// Stored as DateTime.Now ticks, meaning local time in 100 ns units. The value
					// is not UTC, so comparisons across time-zone changes can shift.
					syncTimeElement.InnerText = DateTime.Now.Ticks.ToString();
				} else {
					// if the element is null, create the sync info element and insert at the specific postion.					
					// create the sync element.
					syncXmlElement = syncXmlDoc.CreateElement(CATEGORY_INFO_ELEMENT, syncXmlDoc.DocumentElement.NamespaceURI);
					CreateXmlElement(syncXmlDoc, syncXmlElement, CATEGORY_ID_ELEMENT).InnerText =
						id.ToString();
					CreateXmlElement(syncXmlDoc, syncXmlElement, CATEGORY_META_VALUE_ELEMENT).InnerText = metaValue;
					CreateXmlElement(syncXmlDoc, syncXmlElement, CATEGORY_SYNC_TIME_ELEMENT).InnerText =
						DateTime.Now.Ticks.ToString();
					
					// Query insert point element
					querySyncInfo = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}>{4}]",
					                              xmlns, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT, CATEGORY_ID_ELEMENT, id);
					// Finds the first entry whose ID is greater than the new one. Inserting before
					// it keeps entries in ascending ID order, provided the file was already
					// ordered. When no such entry exists, the new entry goes at the end.
					XmlElement insertPointElement = (XmlElement)syncXmlDoc.SelectSingleNode(querySyncInfo, syncXmlNamespaceManager);
					
					// If the insert element is null, just append sync element at the end of the xml file.
					if (insertPointElement == null) {
						syncXmlRootElement.AppendChild(syncXmlElement);
					} else {
						syncXmlRootElement.InsertBefore(syncXmlElement, insertPointElement);
					}
				}
				
				this.SaveXmlDocument(this.SyncCategoryXml, null, syncXmlDoc);
				return true;
			} catch (ThreadAbortException otae) {
				// Rethrows thread aborts so they are not logged and swallowed with other errors.
				// Any other failure is logged, and the method returns false.
				throw otae;
			} catch (System.Exception exp) {
				LoggerManager<CvLogger>
					.RecordMessage(exp, 
					               null, 
					               "{D9C3E43C-74B0-4e30-A815-2957F7494C32}");
			}
			return false;
		}


		/// <summary>
		/// Removes the category sync info.
		/// </summary>
		/// <returns>The meta value of the removed entry, or <c>null</c>.</returns>
		/// <param name="id">Category identifier.</param>
		public string RemoveRecordSyncInfo (int id)
		{
			string meta = null;
			try {
				// Non-positive IDs never have a record, so they are rejected before any file
				// access. A missing file also returns null.
				if (id <= 0) {
					return null;
				}
				if (!File.Exists (this.SyncCategoryXml)) {
					return null;
				}
				
				// delete duplicate records.
				DeleteDuplicateCategories(id);
				
				string xmlns = null;
				XmlDocument syncXmlDoc = null;
				XmlNamespaceManager syncXmlNamespaceManager = null;
				
				LoadXmlDocument(this.SyncCategoryXml, null, 
				                out syncXmlDoc, 
				                out syncXmlNamespaceManager, 
				                out xmlns);
				
				XmlElement syncXmlRootElement = syncXmlDoc.DocumentElement;
				
				
				string querySyncInfo = string.Format("/{0}:{1}/{0}:{2}[{0}:{3}={4}]", 
					xmlns, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT, CATEGORY_ID_ELEMENT, id);
				
				XmlElement syncXmlElement = (XmlElement)syncXmlDoc.SelectSingleNode (querySyncInfo, syncXmlNamespaceManager);
				// if the category entry exists, remove it.
				if (syncXmlElement != null) {
					// The removed element keeps its children, so its meta value can still be read
					// after it is detached. If the entry has no MetaValue child, the cast result
					// is null and the read throws. The exception is logged and null is returned
					// without saving.
					syncXmlRootElement.RemoveChild (syncXmlElement);
					
					meta = ((XmlElement)syncXmlElement.SelectSingleNode(xmlns + ":" + CATEGORY_META_VALUE_ELEMENT, 
					                                                                   syncXmlNamespaceManager)).InnerText;
					
					// save the change to file.
					this.SaveXmlDocument(this.SyncCategoryXml,null,  syncXmlDoc);
				}
				return meta;
			} catch (ThreadAbortException otae) {
				throw otae;
			} catch (System.Exception exp) {
				LoggerManager<CvLogger>
					.RecordMessage(exp, 
					               null, 
					               "{D9C3E43C-74B0-4e30-A815-2957F7494C32}");
			}
			return null;
		}

		#endregion

		public void SyncCategory(CvCategory category)
		{
			var metaValue = category.MetaValue;

			// Saves only when no entry matches both the ID and the current meta value. A changed
			// meta value therefore updates the existing record.
			if (!IsCategorySync(category.ID, metaValue)) {
				this.SaveCategorySyncInfo(category.ID, metaValue);
			}

		}


		/// <summary>
		/// Should be called immediately after downloading records from the server and updating local library
		/// </summary>
		/// <returns><c>true</c>, if the update operation succeeded; <c>false</c> otherwise</returns>
		public bool SyncUpdatedCategories (List<CvCategory> updatedLibraryCategoryList)
		{
			var tmpUpdateCategoryList = new List<Category>();
			// Returns false for an empty list as well as a null one, so callers cannot tell
			// "nothing to send" apart from a failure.
			if (updatedLibraryCategoryList == null 
			    || updatedLibraryCategoryList.Count == 0) {
				return false;
			}

			foreach (var tmpCategory in updatedLibraryCategoryList) {
				tmpUpdateCategoryList.Add(TransferToSyncCategory (tmpCategory));
			}

			var user = this.GetService<CvHomeUser> ();
			var syncServices = this.GetService<CvHomeAdmin>();

			// try to sync all modified categories info on the server
			
			if (syncServices.SyncLybraryServerDbUpdateCategories (
					user.UserName, 
					user.Password, 
					tmpUpdateCategoryList.ToArray ())) {
				// sync was successful, update the last sync time of each category if it has been updated
				foreach (var tmpCategory in updatedLibraryCategoryList) {
					// Records are written only after the server call returns true. If the call
					// fails, nothing is recorded and the categories are pushed again next time.
					// Each save reloads and rewrites the file once per category.
					this.SaveCategorySyncInfo(tmpCategory.ID, tmpCategory.MetaValue);
				}
				return true;
			} else {
				LoggerManager<CvLogger>.RecordMessage (null, "Cannot update modified categories info with remote server.", 
				                        "{C1258B95-C2DE-4D27-B686-C19BD46C17F2}");
			}
			return false;
		}
		
		#region XmlFile Operate method
		/// <summary>
		/// Deletes the duplicate sync entries of a category,
		/// keeping only the first one.
		/// </summary>
		/// <param name="id">Category identifier.</param>
		void DeleteDuplicateCategories(int id)
		{
			string xmlns = null;
			XmlDocument syncXmlDoc = null;
			XmlNamespaceManager syncXmlNamespaceManager = null;
			LoadXmlDocument(this.SyncCategoryXml, 
			                null, 
			                out syncXmlDoc, 
			                out syncXmlNamespaceManager, 
			                out xmlns);
			if (syncXmlDoc == null) {
				return;
			}
			// Query the element according to the category id.
			var querySyncInfo = string.Format ("/{0}:{1}/{0}:{2}[{0}:{3}={4}]",
			                                   xmlns, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT, CATEGORY_ID_ELEMENT, id);
			
			bool updated = false;
			XmlNodeList node = syncXmlDoc.SelectNodes(querySyncInfo, syncXmlNamespaceManager);
			if (node != null && node.Count > 0) {
				// Starts at 1 so that the first matching entry in document order is kept and every
				// later one with the same ID is removed. The document is saved only if something
				// was removed.
				for (int i = 1; i < node.Count; i++) {
					syncXmlDoc.DocumentElement.RemoveChild(node[i]);
					updated = true;
				}
			}
			if (updated) {
				this.SaveXmlDocument(this.SyncCategoryXml, null, syncXmlDoc);
			}
		}

		string GetContentForSync (string content)
		{
			// The setting is read once in the constructor, so changing it later has no effect on
			// this instance.
			if (sanitizeContent) {
				return CvSanitizer.RemoveNonAsciiEscape(content);
			}
			return content;
		}
		#endregion

	}
}
