/*
 * Keeps the settings of one import job in a single dictionary with case-insensitive string keys.
 * Each typed property reads and writes its own fixed key through GetValueOf and SetValueOf, and
 * callers can store extra values under keys of their own.
 */
using System.Collections.Generic;
using ElvaRiaPackageUtil;

namespace ElvaRia.Components.CommonFolder.Models
{
    /// <summary>
    /// Represent a import job for importing a  .clk clicklip file to local library 
    /// </summary>
    public class ImportContext
    {
        private const string PACKAGE_KEY = "package";
        private const string BINARYPATH_KEY = "binarydirpath";
        private const string SHAREFOLDERNAME_KEY = "sharefoldername";
        private const string BASENAME_KEY = "basename";
        private const string LOCALREFFACTOR = "localreffactor";
        private const string COMMENT = "comment";

        /// <summary>
        /// Keys ignore case, so "Package" and "package" name the same entry.
        /// </summary>
        private Dictionary<string, object> store;

        public ImportContext()
        {
            this.store = new Dictionary<string, object>(System.StringComparer.OrdinalIgnoreCase);
        }

        public ClkPackage Package
        {
            get { return this.GetValueOf<ClkPackage>(PACKAGE_KEY); }
            set { this.SetValueOf(PACKAGE_KEY, value); }
        }

        public string BinaryDirPath
        {
            get { return this.GetValueOf<string>(BINARYPATH_KEY); }
            set { this.SetValueOf(BINARYPATH_KEY, value); }
        }

        public string ShareFolderName
        {
            get { return this.GetValueOf<string>(SHAREFOLDERNAME_KEY); }
            set { this.SetValueOf(SHAREFOLDERNAME_KEY, value); }
        }

        public string BaseName
        {
            get { return this.GetValueOf<string>(BASENAME_KEY); }
            set { this.SetValueOf(BASENAME_KEY, value); }
        }

        public long LocalRefFactor
        {
            get { return this.GetValueOf<long>(LOCALREFFACTOR); }
            set { this.SetValueOf(LOCALREFFACTOR, value); }
        }


        public string Comment
        {
            get { return this.GetValueOf<string>(COMMENT); }
            set { this.SetValueOf(COMMENT, value); }
        }

        /// <summary>
        /// Returns default(T) for a missing key: null for strings and the package, 0 for
        /// LocalRefFactor. A stored value of another type throws InvalidCastException, so an int
        /// saved with SetValueOf&lt;int&gt; under "localreffactor" cannot be read back as a long.
        /// </summary>
        public T GetValueOf<T>(string key)
        {
            object value = null;
            if (this.store.TryGetValue(key, out value))
            {
                return (T)value;
            }

            return default(T);
        }

        /// <summary>
        /// Adds or overwrites the entry for the key; a null value is allowed.
        /// </summary>
        public void SetValueOf<T>(string key, T value)
        {
            this.store[key] = value;
        }
    }
}
