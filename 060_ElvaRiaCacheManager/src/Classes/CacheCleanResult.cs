/*
 * A small value type holding one cache category's cleanup totals (a title, a count of deleted
 * files and their combined byte size) that compares by those three values, so callers can test a
 * result against Empty to see whether anything was deleted.
 */
namespace ElvaRia.Cache.Manager.Classes {
	/// <summary>
	/// システムメモリに追加されたON-DEMANDキャッシュのファイルを削除処理をする時、削除したファイルの結果の一時保存用構造体
	/// </summary>
	internal struct CacheCleanResult {
		/// <summary>
		/// Default value with a null title, zero files and zero bytes. Because Title reads null as
		/// empty, any result with an empty title and zero counts compares equal to this.
		/// </summary>
		public static readonly CacheCleanResult Empty= new CacheCleanResult();

		private string strTitle;			//削除したキャッシュ用ファイルのタイトル属性
		private int intNumFiles;			//削除したキャッシュ用ファイルの数
		private long lngTtlSize;			//削除したキャッシュ用ファイルのトータルサイズ


		internal string Title {
			get {
				if (this.strTitle!=null)
					return this.strTitle;
				return string.Empty;
			}
			set { this.strTitle=value;}
		}

		internal int NumberOfFiles {
			get { return this.intNumFiles; }
			set { this.intNumFiles=value;}
		}

		internal long TotalFileSize {
			get { return this.lngTtlSize; }
			set { this.lngTtlSize=value;}
		}

		internal CacheCleanResult(string lpStrTitle, int intNewNumFiles, long lngNewTtlSize) {
			this.strTitle=lpStrTitle;
			this.intNumFiles=intNewNumFiles;
			this.lngTtlSize=lngNewTtlSize;
		}

		#region OVERRIDE FUNCTIONS
		public override int GetHashCode() {
			int intCode=0;
			// Sums the hash codes of the three parts, so values that compare equal under == also
			// give equal sums.
			intCode+=this.Title.GetHashCode();
			intCode+=this.NumberOfFiles.GetHashCode();
			intCode+=this.TotalFileSize.GetHashCode();
			return intCode;
		}

		public override bool Equals(object obj) {
			if (!(obj is CacheCleanResult))
				return false;
			// Unboxes and defers to ==. A null or differently typed obj fails the is test and
			// returns false.
			return (this==(CacheCleanResult)obj);
		}

		public override string ToString() {
			return base.ToString();
		}//public override string ToString() {
		#endregion//#region OVERRIDE FUNCTIONS

		#region OVERRIDE OPERATORS
		public static bool operator == (CacheCleanResult lpStcFirst, CacheCleanResult lpStcSecond) {
			if (lpStcFirst.Title==lpStcSecond.Title && lpStcFirst.NumberOfFiles==lpStcSecond.NumberOfFiles && lpStcFirst.TotalFileSize==lpStcSecond.TotalFileSize)
				return true;

			return false;
		}

		public static bool operator != (CacheCleanResult lpStcFirst, CacheCleanResult lpStcSecond) {
			if (lpStcFirst==lpStcSecond)
				return false;

			return true;
		}
		#endregion//#region OVERRIDE OPERATORS
	}//internal struct CacheCleanResult {
}//namespace ElvaRia.Cache.Manager.Classes {
