/*
 * Removes cache files on the library server that no database record still refers to. The
 * no-argument CleanUpCachedFiles queries the database twice, once for video IDs and once for
 * chapter checksums, and hands both lists to the overload. The overload sweeps four cache folders
 * through CleanFileNotInList: cover images against IDs, and converted WMV files, thumbnails and
 * cached media against checksums. Each sweep returns a CacheCleanResult; only non-empty cover,
 * thumbnail and media results are collected, and the converted-file result is discarded. The
 * constructor reads the folder and database paths once through InitializeDataPaths, and every
 * later call uses them.
 */
using System;
using System.IO;
using System.Data;
using System.Collections.Generic;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager.Classes.Controllers {
	/// <summary>
	/// 削除可能なキャッシュ用ファイルのチェックをし、チェック対象を解除する処理を行う
	/// </summary>
	internal class CachedFileController:IDisposable {
		#region VARIABLES
		//Const string
		private const string STR_HOME_SITE_URL="http://home.videolibrary.example/";				//除外するビデオのSourceURL

		//For Dispose
		private bool	blDisposed	=false;

		//MemberVariables
		//キャッシュ用ファイルのパス情報
		private string	strDbFilePath;														//Database File Path
		/// <summary>
		/// Root under which the Cache\ subfolders are built. It stays null if InitializeDataPaths
		/// fails, and string.Format renders null as empty, which leaves the sweep folder paths
		/// relative to the working directory.
		/// </summary>
		private string	strBiDirPath;														//Root InteractiveDirectory Path
		#endregion//#region VARIABLES

		#region Property
		public bool Disposed {
			get { return blDisposed; }
		}
		#endregion

		#region CONSTRUCTORS
		/// <summary>
		/// CachedFileControllerの初期化
		/// </summary>
		public CachedFileController() {
			//for Dispose
			this.blDisposed=false;

			// Every query and folder path reads these fields, so they must be set before any
			// cleanup call. A failure here is logged rather than thrown, so construction does not
			// fail because of it.
			this.InitializeDataPaths();
		}//CachedFileController() {
		#endregion//#region CONSTRUCTORS

		#region DESTRUCTOR
		/// <summary>
		/// デストラクタ
		/// </summary>
		~CachedFileController() {
			// アンマネージリソースの破棄処理
			this.Dispose(false);
		}
		#endregion//#region DESTRUCTOR

		#region PUBLIC FUNCTIONS
		#region ABOUT DISPOSE PATTERN
		/// <summary>
		/// 明示的なリソースの破棄を実行するための関数
		/// (Implementation of  the dispose pattern)
		/// </summary>
		/// <remarks>
		/// If this function is overridden, the base class Dispose must be called as appropriate.
		/// </remarks>
		/// <returns>特になし void</returns>
		public void Dispose() {
			// 明示的な破棄処理
			this.Dispose(true);

			// Dispose(bool) only sets the flag, so suppressing finalization just skips a second,
			// redundant call.
			GC.SuppressFinalize(this);
		}//public void Dispose() {

		/// <summary>
		/// 明示的なリソースの破棄を実行するための関数
		/// (Implementation of  the dispose pattern)
		/// </summary>
		/// <remarks>
		/// If this function is overridden, the base class Dispose must be called as appropriate.
		/// </remarks>
		/// <param name="blDisposing">unmanagedで特に使用しない</param>
		/// <returns>特になし void</returns>
		protected void Dispose(bool blDisposing) {
			//For dispose
			if(!this.blDisposed) {
			}//if(!this.blDisposed) {

			// No resources are held, so disposing only records the state exposed by Disposed, and
			// repeated calls are harmless.
			this.blDisposed=true;
		}//protected void Dispose(bool blDisposing) {
		#endregion//#region ABOUT DISPOSE PATTERN

		/// <summary>
		/// 再生リストで使用されているファイルのリストを作成し、キャッシュ用ファイルフォルダーにあるファイルと実際に使用しているファイルを比較し
		/// 使用されていない不要なファイルの削除を行う処理
		/// </summary>
		/// <returns></returns>
		internal List<CacheCleanResult> CleanUpCachedFiles() {
			//Database内から検索したビデオのIDのリストとchapter.Checksumのリストを取得
			return this.CleanUpCachedFiles(this.GetCacheableRecordIdList(),this.GetCacheableFileChecksumList());
		}//internal List<CacheCleanResult> CleanUpCachedFiles() {

		/// <summary>
		/// Deletes the cache files whose names match none of the given record IDs and chapter checksums.
		/// </summary>
		internal List<CacheCleanResult> CleanUpCachedFiles(List<string> hdlLstRecordId, List<string> hdlLstCacheableFileChecksum) {
			// The sweeps touch separate folders, so their order does not change the results. An
			// empty identifier list matches nothing, so every file with that sweep's prefix and
			// extension is deleted. A null list makes each per-file lookup throw inside
			// CleanFileNotInList, so no file is deleted.
			List<CacheCleanResult>	hdlLstCacheCleanResult		=null;
			CacheCleanResult		stcSingleCacheCleanResult	=CacheCleanResult.Empty;


			try {
				hdlLstCacheCleanResult=new List<CacheCleanResult>();

				//JPEG拡張子のファイルで、ファイル名がビデオのIDと一致しない物を削除
				stcSingleCacheCleanResult=this.CleanCoverImages(hdlLstRecordId);
				// A sweep that deleted nothing, found no folder or failed returns a value equal to
				// Empty and is left out, so the returned list can be empty.
				if (stcSingleCacheCleanResult!=CacheCleanResult.Empty)
					hdlLstCacheCleanResult.Add(stcSingleCacheCleanResult);

				//WMV拡張子のファイルで、ファイル名がchapter.Checksumと一致しない物を削除(結果は一覧に含めない)
				stcSingleCacheCleanResult=this.CleanSyncConvertedFiles(hdlLstCacheableFileChecksum);
				//JPEG拡張子のファイルで、ファイル名がchapter.Checksumと一致しない物を削除
				stcSingleCacheCleanResult=this.CleanThumbnails(hdlLstCacheableFileChecksum);
				if (stcSingleCacheCleanResult!=CacheCleanResult.Empty)
					hdlLstCacheCleanResult.Add(stcSingleCacheCleanResult);
				//CACHE拡張子のファイルで、ファイル名がchapter.Checksumと一致しない物を削除
				stcSingleCacheCleanResult=this.CleanCachedMedia(hdlLstCacheableFileChecksum);
				if (stcSingleCacheCleanResult!=CacheCleanResult.Empty)
					hdlLstCacheCleanResult.Add(stcSingleCacheCleanResult);

				return hdlLstCacheCleanResult;
			}
			catch (System.Threading.ThreadAbortException ex) {
				// Thread aborts are rethrown so the general catch below does not log and swallow
				// them.
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{E9853CD0-40F5-492e-955D-16B1A6A8C3F8}");
				// Failure is signalled by null, not by an empty list, so callers must check for
				// it.
				return null;
			}
		}//internal List<CacheCleanResult> CleanUpCachedFiles(List<string> hdlLstRecordId, List<string> hdlLstCacheableFileChecksum) {
		#endregion//#region PUBLIC FUNCTIONS

		#region DEVELOPER'S REGION
		#region PRIVATE FUNCTIONS
		/// <summary>
		/// 再生リストで使用しているファイルの固有チェックムのリストを作成して返す
		/// </summary>
		/// <returns></returns>
		private List<string> GetCacheableFileChecksumList() {
			// Collects the distinct non-empty chapter checksums of videos that join to a category
			// and whose SourceURL differs from the home-site constant. These are the names that
			// thumbnail, converted and media files must carry for the sweeps to keep them.
			string					strDbCommand	=null;
			const string			STR_TABLE_NAME	="ChapterChecksum";
			List<string>			hdlLstTmp		=null;
			DataSet					hdlDstTmp		=null;
			ElvaRiaPackageUtil.ElvaRiaVideo		hdlCvVideo		=null;				//hdlDstを扱いやすくするためにタイプ変更している
			ElvaRiaPackageUtil.Database			hdlCvDatabase	=null;				//Database Connection Handle


			try {
				hdlLstTmp=new List<string>();

				hdlCvVideo=new ElvaRiaPackageUtil.ElvaRiaVideo();
				// Disabling constraints lets Fill load rows shaped by a custom query into the
				// typed DataSet without its keys and relations being checked.
				hdlCvVideo.EnforceConstraints=false;
				hdlDstTmp=hdlCvVideo;
				hdlCvDatabase=new ElvaRiaPackageUtil.Database(this.strDbFilePath);

				//以下抽出条件
				//1.ChecksumのあるChapterを持つビデオである
				//2.カテゴリに属し、SourceURLがホームサイト以外のビデオである
				strDbCommand=string.Format("SELECT DISTINCT chap.Checksum AS Checksum FROM {0} chap, {1} vid, CV_Categories cate WHERE chap.Checksum <> '' AND chap.Checksum IS NOT NULL AND chap.VideoID = vid.ID AND vid.CategoryID = cate.ID AND vid.SourceURL <> '{2}';"
					,hdlCvVideo.CV_VideoChapters.TableName,hdlCvVideo.CV_Videos.TableName,STR_HOME_SITE_URL);
				// The loop below reads the rows back from the table named by STR_TABLE_NAME, so
				// the name passed here must match it.
				hdlCvDatabase.Fill(ref hdlDstTmp,STR_TABLE_NAME,strDbCommand);
				//Chapterテーブルから、File Checksumを抽出
				foreach (DataRow singleRow in hdlCvVideo.Tables[STR_TABLE_NAME].Rows) {
					// DBNull values are skipped. The query already excludes empty and NULL
					// checksums, so this is a second guard.
					if (singleRow["Checksum"] is System.DBNull==false)
						hdlLstTmp.Add(singleRow["Checksum"].ToString());
				}//foreach (DataRow singleRow in hdlCvVideo.Tables[STR_TABLE_NAME].Rows) {

				return hdlLstTmp;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{860766AC-99EA-4644-9DBF-B38914DDA1AC}");
				return null;
			}
			finally {
				// Both handles are released whether the query succeeded or failed; the returned
				// list holds strings copied out of the rows.
				if (hdlCvDatabase!=null)
					hdlCvDatabase.Dispose();
				if (hdlCvVideo!=null)
					hdlCvVideo.Dispose();
			}
		}//private List<string> GetCacheableFileChecksumList() {

		/// <summary>
		/// Uses the same join and filters as the checksum query but selects whole video rows into
		/// the typed CV_Videos table, and returns each positive ID as a decimal string, the form
		/// that cover image names carry after the CVCI_ prefix.
		/// </summary>
		private List<string> GetCacheableRecordIdList() {
			string					strDbCommand	=null;
			List<string>			hdlLstTmp		=null;
			DataSet					hdlDstTmp		=null;
			ElvaRiaPackageUtil.ElvaRiaVideo		hdlCvVideo		=null;				//hdlDstを扱いやすくするためにタイプ変更している
			ElvaRiaPackageUtil.Database			hdlCvDatabase	=null;				//Database Connection Handle


			try {
				hdlLstTmp=new List<string>();

				hdlCvVideo=new ElvaRiaPackageUtil.ElvaRiaVideo();
				hdlCvVideo.EnforceConstraints=false;
				hdlDstTmp=hdlCvVideo;
				hdlCvDatabase=new ElvaRiaPackageUtil.Database(this.strDbFilePath);

				//以下抽出条件
				//1.ChecksumのあるChapterを持つビデオである
				//2.カテゴリに属し、SourceURLがホームサイト以外のビデオである
				strDbCommand=string.Format("SELECT DISTINCT vid.* FROM {0} chap, {1} vid, CV_Categories cate WHERE chap.Checksum <> '' AND chap.Checksum IS NOT NULL AND chap.VideoID = vid.ID AND vid.CategoryID = cate.ID AND vid.SourceURL <> '{2}';"
					,hdlCvVideo.CV_VideoChapters.TableName,hdlCvVideo.CV_Videos.TableName,STR_HOME_SITE_URL);
				hdlCvDatabase.Fill(ref hdlDstTmp,hdlCvVideo.CV_Videos.TableName,strDbCommand);
				//Videoテーブルから、File Idを抽出
				foreach (ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow singleRow in hdlCvVideo.CV_Videos.Rows) {
					// IDs of zero or below are dropped, so no cover file is kept by such an ID.
					if (singleRow.ID>0)
						hdlLstTmp.Add(singleRow.ID.ToString());
				}//foreach (ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow singleRow in hdlCvVideo.CV_Videos.Rows) {

				return hdlLstTmp;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{860766AC-99EA-4644-9DBF-B38914DDA1AC}");
				return null;
			}
			finally {
				if (hdlCvDatabase!=null)
					hdlCvDatabase.Dispose();
				if (hdlCvVideo!=null)
					hdlCvVideo.Dispose();
			}
		}//private List<string> GetCacheableRecordIdList() {

		/// <summary>
		/// 使用していないカバー用のイメージを削除する
		/// </summary>
		/// <param name="lpHdlLstIdentifier"></param>
		/// <returns></returns>
		private CacheCleanResult CleanCoverImages(List<string> lpHdlLstIdentifier) {
			string				strCvCacheHomeFolderPath	=null;
			CacheCleanResult	stcSingleCacheCleanResult	=CacheCleanResult.Empty;

			try {
				//Home用キャッシュ用ファイルのディレクトリパス
				strCvCacheHomeFolderPath=string.Format("{0}{1}{2}",this.strBiDirPath,"Cache\\Home\\","CoverImages\\");
				// Sweeps the CoverImages folder for CVCI_*.jpg files, matched against video IDs
				// rather than checksums.
				stcSingleCacheCleanResult=this.CleanFileNotInList(lpHdlLstIdentifier,strCvCacheHomeFolderPath,"CVCI_",".jpg");
				// The title is set only after this test. Labelling an empty result would make it
				// unequal to Empty, and the caller would then report a category with zero files.
				if (stcSingleCacheCleanResult==CacheCleanResult.Empty)
					return CacheCleanResult.Empty;

				stcSingleCacheCleanResult.Title="Cover Image";
				return stcSingleCacheCleanResult;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{BCC09429-7417-4d39-A832-10097FEAB578}");
				return CacheCleanResult.Empty;
			}
		}//private CacheCleanResult CleanCoverImages(List<string> lpHdlLstIdentifier) {

		/// <summary>
		/// 使用していない同時通訳で使用するフォームマコンバーターが対応不可なビデオファイルを削除する
		/// </summary>
		/// <param name="lpHdlLstIdentifier"></param>
		/// <returns></returns>
		private CacheCleanResult CleanSyncConvertedFiles(List<string> lpHdlLstIdentifier) {
			string				strCvCacheConvertedFilesFolderPath	=null;
			CacheCleanResult	stcSingleCacheCleanResult			=CacheCleanResult.Empty;


			try {
				//変換されたファイルを保存用キャッシュ用ファイルのディレクトリパス
				strCvCacheConvertedFilesFolderPath=string.Format("{0}{1}",this.strBiDirPath,"Cache\\Converted Files\\");
				// An empty prefix makes the pattern *.wmv and skips the prefix removal, so the
				// whole base name must equal a checksum.
				stcSingleCacheCleanResult=this.CleanFileNotInList(lpHdlLstIdentifier,strCvCacheConvertedFilesFolderPath,string.Empty,".wmv");
				if (stcSingleCacheCleanResult==CacheCleanResult.Empty)
					return CacheCleanResult.Empty;

				stcSingleCacheCleanResult.Title="Sync cache";
				return stcSingleCacheCleanResult;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{59D08D7A-65AA-40ab-8B09-8688DA7BA8DD}");
				return CacheCleanResult.Empty;
			}
		}//private CacheCleanResult CleanSyncConvertedFiles(List<string> lpHdlLstIdentifier) {

		/// <summary>
		/// 使用していないサムネイル画像を削除する
		/// </summary>
		/// <param name="lpHdlLstIdentifier"></param>
		/// <returns></returns>
		private CacheCleanResult CleanThumbnails(List<string> lpHdlLstIdentifier) {
			string				strCvCacheHomeFolderPath	=null;
			CacheCleanResult	stcSingleCacheCleanResult	=CacheCleanResult.Empty;

			
			try {
				strCvCacheHomeFolderPath=string.Format("{0}{1}{2}",this.strBiDirPath,"Cache\\Home\\","Thumbnails\\");
				// Thumbnails use the CVCH_ prefix and are matched against chapter checksums, not
				// video IDs.
				stcSingleCacheCleanResult=this.CleanFileNotInList(lpHdlLstIdentifier,strCvCacheHomeFolderPath,"CVCH_",".jpg");
				if (stcSingleCacheCleanResult==CacheCleanResult.Empty)
						return CacheCleanResult.Empty;

				stcSingleCacheCleanResult.Title="Thumbnail";
				return stcSingleCacheCleanResult;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{FAAD48AD-D848-4147-B9E2-8C5D75DEF48E}");
				return CacheCleanResult.Empty;
			}
		}//private CacheCleanResult CleanThumbnails(List<string> lpHdlLstIdentifier) {

		/// <summary>
		/// 使用していないメディアビデオ（ON-DEMAND CACHING）を削除する
		/// </summary>
		/// <param name="lpHdlLstIdentifier"></param>
		/// <returns></returns>
		private CacheCleanResult CleanCachedMedia(List<string> lpHdlLstIdentifier) {
			string				strCvCacheHomeFolderPath	=null;
			CacheCleanResult	stcSingleCacheCleanResult	=CacheCleanResult.Empty;

			
			try {
				strCvCacheHomeFolderPath=string.Format("{0}{1}{2}",this.strBiDirPath,"Cache\\Home\\","Media\\");
				// Media files are CV_*.cache; for example, CV_ab12.cache is kept only if ab12 is
				// in the checksum list.
				stcSingleCacheCleanResult=this.CleanFileNotInList(lpHdlLstIdentifier,strCvCacheHomeFolderPath,"CV_",".cache");
				if (stcSingleCacheCleanResult==CacheCleanResult.Empty)
						return CacheCleanResult.Empty;

				stcSingleCacheCleanResult.Title="Chapter";
				return stcSingleCacheCleanResult;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{1DE843EF-1DD0-433b-8C10-24E956624B9E}");
				return CacheCleanResult.Empty;
			}
		}//private CacheCleanResult CleanCachedMedia(List<string> lpHdlLstIdentifier) {

		/// <summary>
		/// 使用していないキャッシュ用ファイルを削除する
		/// </summary>
		/// <param name="lpHdlLstIdentifier"></param>
		/// <param name="lpStrTargetDirPath"></param>
		/// <param name="lpStrFilePrefix"></param>
		/// <param name="lpStrExtension"></param>
		/// <returns></returns>
		private CacheCleanResult CleanFileNotInList(List<string> lpHdlLstIdentifier, string lpStrTargetDirPath, string lpStrFilePrefix, string lpStrExtension) {
			string					strFileExtensionPattern	=null;
			System.IO.DirectoryInfo	hdlFileFolder			=null;
			System.IO.FileInfo[]	hdlFileList				=null;
			// Starts at the default value, so if no file is deleted the result still equals Empty.
			CacheCleanResult		stcTotalDeletedRecord	=new CacheCleanResult();
			

			try {
				//優先順位
				//ファイルフォルダが存在しているかどうか
				//ファイルが存在しているかどうか
				strFileExtensionPattern=lpStrFilePrefix+"*"+lpStrExtension;
				hdlFileFolder=new System.IO.DirectoryInfo(lpStrTargetDirPath);
				// A missing folder is not an error: nothing is deleted and Empty is returned.
				if (hdlFileFolder.Exists==false)
					return CacheCleanResult.Empty;

				hdlFileList=hdlFileFolder.GetFiles(strFileExtensionPattern);
				
				string strWorkFileName;
				foreach (System.IO.FileInfo singleItem in hdlFileList) {
					strWorkFileName=null;
					try {
						//CV_XXXX.cacheの様な多重拡張子のファイルの際は「CV_XXXX」になるように処理
						strWorkFileName=System.IO.Path.GetFileNameWithoutExtension(singleItem.Name);
						//Example	CV_4543
						//Example	CVCH_32f23f23f4f43r4fr43
						//Example	CVCI_3rf3..
						if (lpStrFilePrefix.Length>0)
							strWorkFileName=strWorkFileName.Remove(0,lpStrFilePrefix.Length);

						//ファイルが存在しているかどうかチェック
						if (lpHdlLstIdentifier.IndexOf(strWorkFileName)<0) {
							stcTotalDeletedRecord.NumberOfFiles++;
							stcTotalDeletedRecord.TotalFileSize+=singleItem.Length;
							singleItem.Delete();
						}//if (lpHdlLstIdentifier.IndexOf(strWorkFileName)<0) {
					}
					catch (System.Threading.ThreadAbortException ex) {
						throw ex;
					}
					catch (Exception ex) {
						LoggerManager<CvLogger>.RecordMessage(ex,null,"{FB0DD4F6-38BE-4c70-8D27-76980D1ADE13}");
						// A failure on one file is logged and the loop moves on, so one locked or
						// unreadable file does not stop the rest of the sweep.
						continue;
					}
				}//foreach (System.IO.FileInfo singleItem in hdlFileList) {

				return stcTotalDeletedRecord;
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex,null,"{108D7CB8-BEFB-433e-8329-5C6F3599CC08}");
				return CacheCleanResult.Empty;
			}
		}//private CacheCleanResult CleanFileNotInList(...) {

		/// <summary>
		/// ファイルへの絶対パス取得用メソッドの初期化
		/// </summary>
		private void InitializeDataPaths() {
			// Reads the data root and the database path from CvNetEx once. On failure the error is
			// logged and both fields keep their null defaults.
			ElvaRiaPackageUtil.CvNetEx hdlCvNet=null;

			try {
				hdlCvNet=new ElvaRiaPackageUtil.CvNetEx();
				this.strBiDirPath=hdlCvNet.GetLibraryServerDataPath();
				this.strDbFilePath=hdlCvNet.GetLibraryServerDatabasePath();
			}
			catch (System.Threading.ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				LoggerManager<CvLogger>.RecordMessage(ex, null, "{3A31A752-7615-483a-8202-55FAAC43133C}");
			}
			finally {
				if (hdlCvNet!=null)
					hdlCvNet.Dispose();
			}
		}//private void InitializeDataPaths() {
		#endregion//#region PRIVATE FUNCTIONS
		#endregion//DEVELOPER'S REGION
	}//internal class CachedFileController:IDisposable {
}
