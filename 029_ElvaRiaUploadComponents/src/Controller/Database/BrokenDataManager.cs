/*
 * Keeps a per-identifier "broken" flag on disk as XML entries, each holding the identifier and the
 * DateTime ticks at which it was marked. Entries are spread over bucket files in a Broken Data
 * folder under the cache directory, one file per uppercased first two characters of the
 * identifier. SetDataStatus adds or refreshes an entry when marking and removes it when clearing.
 * IsDataBroken reads the entry back and treats a positive stored tick count as broken. Every
 * operation loads the bucket file, queries it with a namespace-prefixed XPath built from the
 * inherited root element name, and writes changes back through SaveXmlDocument.
 */
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Text.RegularExpressions;
using System;
using ElvaRia.Upload.Components.Controller.Database.XPath;


using DataInfoType = System.Int64;

namespace ElvaRia.Upload.Components.Controller.Database
{
    public class BrokenDataManager : SyncManager
    {
        #region constants defined here:
        /// <summary>
        /// Relative folder placed after the Cache segment of the binary directory; the trailing
        /// backslash lets bucket file names be concatenated directly onto it.
        /// </summary>
        private const string BROKEN_DATA_DIR_NAME = @"Common\Broken Data\";
        /// <summary>
        /// Prefix of every bucket file name; RemoveAllBrokenData also selects files for deletion by
        /// it.
        /// </summary>
        private const string BROKEN_DATA_XML_PREFIX = @"BrokenData_";

        /// <summary>
        /// Element names inside a bucket file: each BrokenData entry under the root holds one
        /// Identifier child and one AccessTime child.
        /// </summary>
        private const string DATA_INFO_ELEMENT = @"BrokenData";
        private const string DATA_IDENTIFIER_ELEMENT = @"Identifier";
        private const string ACCESS_TIME_ELEMENT = @"AccessTime";
        #endregion

        #region instance variables here:
        /// <summary>
        /// Derived from BinaryDirPath in the constructor and recomputed by the overridden setter,
        /// so bucket paths stay in step with the binary directory.
        /// </summary>
        private string brokenDataDirPath;
        #endregion

        #region properties here:
        public override string BinaryDirPath
        {
            get
            {
                return base.BinaryDirPath;
            }
            set
            {
                base.BinaryDirPath = value;
                // Recomputed from the base getter after setting, so the folder path reflects the
                // value the base class actually stored.
                brokenDataDirPath = GetBrokenDataDirPath(base.BinaryDirPath);
            }
        }
        #endregion

        #region basic methods here:
        public BrokenDataManager(System.IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // Computed once here from the inherited value; later changes arrive through the
            // overridden setter.
            brokenDataDirPath = GetBrokenDataDirPath(this.BinaryDirPath);
        }

        /// <summary>
        /// Finalizer delegates to the inherited Dispose(false).
        /// </summary>
        ~BrokenDataManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Deletes the bucket files in the broken data folder; a missing or unset folder makes this
        /// a no-op.
        /// </summary>
        public void RemoveAllBrokenData()
        {
            if (string.IsNullOrEmpty(brokenDataDirPath) ||
                !Directory.Exists(brokenDataDirPath))
            {
                return;
            }

            // Matches names beginning with the bucket prefix followed by word or space characters
            // and xml, such as BrokenData_AB.xml.
            string pattern = string.Format(@"{0}[\w\s]*.xml", BROKEN_DATA_XML_PREFIX);
            var regExp = new Regex(pattern);
            DirectoryInfo di = new DirectoryInfo(brokenDataDirPath);
            foreach (FileInfo brokenDataFileInfo in di.GetFiles().Where((FileInfo brokenDataFileInfo) => { return regExp.IsMatch(brokenDataFileInfo.Name); }))
            {
                try
                {
                    // Delete failures are swallowed per file, so one locked file does not stop the
                    // remaining files from being removed.
                    brokenDataFileInfo.Delete();
                }
                catch { }
            }//end of foreach
        }//end of method

        /// <summary>
        /// True only when a stored entry has a positive AccessTime tick count; a missing file,
        /// missing entry, unparsable time or any logged error all read as not broken.
        /// </summary>
        public bool IsDataBroken(string identifier)
        {
            if (GetBrokenDataInfo(identifier) > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Marking writes or refreshes the entry with the current time, and clearing deletes it.
        /// The bool from SetBrokenDataInfo is not passed on, so a failed write shows only in the
        /// log.
        /// </summary>
        public void SetDataStatus(string identifier, bool broken)
        {
            if (broken == true)
            {
                SetBrokenDataInfo(identifier);
            }
            else
            {
                RemoveBrokenDataInfo(identifier);
            }
        }
        #endregion

        #region private methods here:
        private string GetBrokenDataDirPath(string binaryDirPath)
        {
            // Plain concatenation with no separator added, so binaryDirPath must end in a
            // backslash; for example D:\Bin\ becomes D:\Bin\Cache\Common\Broken Data\.
            return string.Format(@"{0}{1}{2}", binaryDirPath, @"Cache\", BROKEN_DATA_DIR_NAME);
        }

        /// <summary>
        /// Quotes a value for an XPath 1.0 expression, which has no escape syntax. Single quotes
        /// are used unless the value contains one, then double quotes; a value with both kinds is
        /// split into a concat call. Null becomes the empty literal.
        /// </summary>
        private static string ToXPathLiteral(string value)
        {
            if (value == null)
            {
                return "''";
            }
            if (!value.Contains("'"))
            {
                return "'" + value + "'";
            }
            if (!value.Contains("\""))
            {
                return "\"" + value + "\"";
            }
            // Example: a'b"c becomes concat('a',"'",'b"c'), with each single quote supplied as its
            // own double-quoted piece.
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }

        private string GetBrokenDataFilePath(string identifier)
        {
            try
            {
                // Identifiers of two characters or fewer get no bucket path, so they are never
                // stored and always read as not broken.
                if(identifier==null || identifier.Length<=2)
                {
                    return null;
                }

                // The bucket comes from the first two characters uppercased, so abc123 and ABx
                // both land in BrokenData_AB.xml and are told apart only by their entries.
                return string.Format(@"{0}{1}{2}.xml", brokenDataDirPath, BROKEN_DATA_XML_PREFIX, identifier.Substring(0,2).ToUpper());
            }
            catch(ThreadAbortException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{B0EDB357-D41D-46d3-9672-5721FB790DE4}");
                return null;
            }
        }
        /// <summary>
        /// Returns the stored AccessTime ticks for the identifier, or 0 when the file, the
        /// document, the entry or a parsable time is absent.
        /// </summary>
        private DataInfoType GetBrokenDataInfo(string identifier)
        {
            DataInfoType timeTicks = 0;
            string brokenDataFilePath = null;
            string bucketPrefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager xmlNSManager = null;
            XmlElement brokenDataInfoElem = null;

            try
            {
                brokenDataFilePath = GetBrokenDataFilePath(identifier);
                // Reading never creates anything, so a missing bucket file returns 0 before any
                // load is attempted.
                if (string.IsNullOrEmpty(brokenDataFilePath) ||
                    !File.Exists(brokenDataFilePath))
                {
                    return 0;
                }

                // LoadXmlDocument supplies the document, its namespace manager and the prefix
                // bound to the bucket namespace; every later XPath step uses that prefix so it
                // matches the namespaced elements.
                LoadXmlDocument(brokenDataFilePath, null, out xmlDoc, out xmlNSManager, out bucketPrefix);
                if (xmlDoc == null)
                {
                    return 0;
                }

                //found elem via selector:
                brokenDataInfoElem = (XmlElement)xmlDoc.SelectSingleNode(string.Format("//{0}:{1}/{0}:{2}[{0}:{3}={4}]",
                        bucketPrefix, ROOT_ELEMENT, DATA_INFO_ELEMENT, DATA_IDENTIFIER_ELEMENT, ToXPathLiteral(identifier)), xmlNSManager);

                // The query above searches for the root element anywhere in the document and takes
                // the first entry whose Identifier text equals the quoted identifier.
                if (brokenDataInfoElem != null)
                {
                    var timeTickElem = (XmlElement)brokenDataInfoElem.SelectSingleNode(string.Format("{0}:{1}", bucketPrefix, ACCESS_TIME_ELEMENT), xmlNSManager);
                    // TryParse lets empty or malformed AccessTime text fall through to 0 instead
                    // of throwing.
                    if (timeTickElem != null &&
                        DataInfoType.TryParse(timeTickElem.InnerText, out timeTicks))
                    {
                        return timeTicks;
                    }
                }

                return 0;
            }
            catch(ThreadAbortException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{6DF22111-0D1D-4b9d-BE06-CA7916B571E4}");
                return 0;
            }
        }//end of GetBrokenDataInfo

        /// <summary>
        /// Adds an entry for the identifier or refreshes an existing one, then saves the bucket
        /// file. Returns false on a missing path, a document that does not load, or any logged
        /// error.
        /// </summary>
        private bool SetBrokenDataInfo(string identifier)
        {
            string brokenDataFilePath = null;
            string bucketPrefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager xmlNSManager = null;
            XmlElement brokenDataInfoElem = null;
            XmlElement itemsElem = null;

            try
            {
                brokenDataFilePath = GetBrokenDataFilePath(identifier);
                // Unlike the read and remove paths, there is no File.Exists check here, so the
                // path goes to LoadXmlDocument even when the bucket file does not exist yet; a
                // null document still ends with false.
                if (string.IsNullOrEmpty(brokenDataFilePath))
                {
                    return false;
                }

                LoadXmlDocument(brokenDataFilePath, null, out xmlDoc, out xmlNSManager, out bucketPrefix);
                if (xmlDoc == null)
                {
                    return false;
                }

                //found elem via selector:
                brokenDataInfoElem = (XmlElement)xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}[./{0}:{3}={4}]", 
                        bucketPrefix, ROOT_ELEMENT, DATA_INFO_ELEMENT, DATA_IDENTIFIER_ELEMENT, ToXPathLiteral(identifier)), xmlNSManager);
                // New elements are created in the root element's namespace so the prefixed XPath
                // queries can find them later.
                itemsElem = xmlDoc.DocumentElement;

                if (brokenDataInfoElem == null)
                {//check insert or replace
                    //create a new elem:
                    XmlElement brokenDataInfoNode = xmlDoc.CreateElement(DATA_INFO_ELEMENT, itemsElem.NamespaceURI);
                    var identifierNode = brokenDataInfoNode.AppendChild(xmlDoc.CreateElement(DATA_IDENTIFIER_ELEMENT, itemsElem.NamespaceURI));
                    identifierNode.InnerText = identifier;
                    var timeTickNode = brokenDataInfoNode.AppendChild(xmlDoc.CreateElement(ACCESS_TIME_ELEMENT, itemsElem.NamespaceURI));
                    // The access time is DateTime.Now ticks, a positive value for any current
                    // date, which is why the entry reads back as broken.
                    timeTickNode.InnerText = DateTime.Now.Ticks.ToString();

                    //determine where to insert:
                    //string comparison evaluation:
                    var xpathNav = xmlDoc.CreateNavigator();
                    // The insertion point comes from a custom strcmp function supplied through
                    // StringContext, with the new identifier bound to $cmpr2 and $ignoreCase set
                    // to true.
                    var ciParams = new XsltArgumentList();
                    ciParams.AddParam("cmpr2", string.Empty, identifier);
                    ciParams.AddParam("ignoreCase", string.Empty, true);
                    var evaluator = xpathNav.Compile("strcmp(string(.), $cmpr2, $ignoreCase)");
                    var stringContext = new StringContext((NameTable)xmlDoc.NameTable, ciParams);
                    evaluator.SetContext(stringContext);
                    //perform actual searching:
                    XPathNodeIterator searcher = xpathNav.Select(string.Format("//{0}:{1}/{0}:{2}/{0}:{3}", bucketPrefix, ROOT_ELEMENT, DATA_INFO_ELEMENT, DATA_IDENTIFIER_ELEMENT), xmlNSManager);
                    // Stays null when no existing identifier qualifies, and InsertBefore with a
                    // null reference appends the new entry at the end of the root.
                    XmlNode insertPos = null;
                    // Walks the Identifier elements in document order and stops at the first one
                    // for which strcmp yields a positive number; the loop also ends at a navigator
                    // position not backed by an XmlNode.
                    while (searcher.MoveNext() && searcher.Current is IHasXmlNode)
                    {
                        if (((double)searcher.Current.Evaluate(evaluator)) > 0)
                        {//found the position
                            var matchedElement = (XmlElement)((IHasXmlNode)searcher.Current).GetNode();
                            if (matchedElement.ParentNode == null)
                            {
                                break;
                            }
                            else
                            {
                                // The reference is the matched Identifier's parent, the whole
                                // BrokenData entry, because InsertBefore needs a direct child of
                                // the root.
                                insertPos = matchedElement.ParentNode;
                                break;
                            }
                        }
                    }//end of while(search)

                    //finally insert element:
                    itemsElem.InsertBefore(brokenDataInfoNode, insertPos);
                }
                else
                {//update time tick
                    // An existing entry keeps its position; its Identifier text and AccessTime are
                    // overwritten, so marking the same identifier again refreshes its time.
                    var identifierNode = brokenDataInfoElem.SelectSingleNode(string.Format("./{0}:{1}", bucketPrefix, DATA_IDENTIFIER_ELEMENT), xmlNSManager);
                    if(identifierNode==null)
                    {
                        identifierNode = xmlDoc.CreateElement(DATA_IDENTIFIER_ELEMENT, itemsElem.NamespaceURI);
                    }
                    identifierNode.InnerText = identifier;

                    var timeTickNode = brokenDataInfoElem.SelectSingleNode(string.Format("./{0}:{1}", bucketPrefix, ACCESS_TIME_ELEMENT), xmlNSManager);
                    if (timeTickNode == null)
                    {
                        timeTickNode = xmlDoc.CreateElement(ACCESS_TIME_ELEMENT, itemsElem.NamespaceURI);
                    }
                    timeTickNode.InnerText = DateTime.Now.Ticks.ToString();
                }

                // Both branches save the whole document back to the same bucket file.
                SaveXmlDocument(brokenDataFilePath, null, xmlDoc);

                return true;
            }
            catch(ThreadAbortException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{A5F687F1-49B4-4fc5-B90C-84ED8E5CB29B}");
                return false;
            }
        }//end of SetBrokenDataInfo

        /// <summary>
        /// Deletes the identifier's entry if present and saves. A missing file, document or entry
        /// leaves the disk untouched, and errors are only logged.
        /// </summary>
        private void RemoveBrokenDataInfo(string identifier)
        {
            string brokenDataFilePath = null;
            string bucketPrefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager xmlNSManager = null;
            XmlElement brokenDataInfoElem = null;
            XmlElement itemsElem = null;

            try
            {
                brokenDataFilePath = GetBrokenDataFilePath(identifier);
                if (string.IsNullOrEmpty(brokenDataFilePath) ||
                    !File.Exists(brokenDataFilePath))
                {
                    return;
                }

                LoadXmlDocument(brokenDataFilePath, null, out xmlDoc, out xmlNSManager, out bucketPrefix);
                if (xmlDoc == null)
                {
                    return;
                }

                //found elem via selector:
                brokenDataInfoElem = (XmlElement)xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}[./{0}:{3}={4}]", 
                            bucketPrefix, ROOT_ELEMENT, DATA_INFO_ELEMENT, DATA_IDENTIFIER_ELEMENT, ToXPathLiteral(identifier)), xmlNSManager);
                itemsElem = xmlDoc.DocumentElement;

                // Saving only when an entry was actually removed avoids rewriting unchanged bucket
                // files.
                if (brokenDataInfoElem != null)
                {
                    itemsElem.RemoveChild(brokenDataInfoElem);
                    SaveXmlDocument(brokenDataFilePath, null, xmlDoc);
                }
            }
            catch(ThreadAbortException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{C6C1E90F-391B-43ba-8134-F18D7B382A5C}");
            }
        }
        #endregion

    }
}
