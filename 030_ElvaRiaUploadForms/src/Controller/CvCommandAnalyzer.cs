/*
 * Reads the record id and main link type from command-line arguments, using the argument
 * dictionary filled by the CommandAnalyzer base from the args array. Both properties take only the
 * first value given for their key. They fall back to a neutral result, 0 or None, when the key is
 * missing, has no values or does not parse as an integer.
 */
using System;
using System.Collections.Generic;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Upload.Forms.Controller
{
    class CvCommandAnalyzer : CommandAnalyzer
    {
        const string CMD_RECORD_ID = "id";
        const string CMD_MAIN_LINK_TYPE = "link";

        public CvCommandAnalyzer() { }

        internal CvCommandAnalyzer(string[] args) : base(args) { }



        /// <summary>
        /// A first value of "15" gives 15; "abc", an empty value list or a missing key gives 0.
        /// </summary>
        public int RecordId
        {
            get
            {
                var intRecordId = 0;
                List<string> objValues = null;

                if (Arguments.ContainsKey(CMD_RECORD_ID))
                {
                    objValues = Arguments[CMD_RECORD_ID];

                    if (objValues.Count > 0)
                    {
                        if (!Int32.TryParse(objValues[0], out intRecordId))
                        {
                            intRecordId = 0;
                        }
                    }
                }

                return intRecordId;
            }
        }

        /// <summary>
        /// The value is parsed as an integer bit mask. When several flags are set, WebLink wins
        /// over FilePath, which wins over CvLink; they open the Online, Wireless and Encoding panels.
        /// A non-numeric value, or one with none of these bits, gives None.
        /// </summary>
        public LinkType MainLinkType
        {
            get
            {
                // With no link argument the mask stays 0, so every bit test below fails and the
                // result is None.
                var intLinkTypes = 0;
                var drdLinkType = LinkType.None;
                List<string> objValues = null;

                if (Arguments.ContainsKey(CMD_MAIN_LINK_TYPE))
                {
                    objValues = Arguments[CMD_MAIN_LINK_TYPE];

                    if (objValues.Count > 0)
                    {
                        if (!Int32.TryParse(objValues[0], out intLinkTypes))
                        {
                            intLinkTypes = 0;
                        }
                    }
                }

                // The checks run in this order, so reordering them changes which panel wins when a
                // mask holds more than one flag.
                if ((intLinkTypes & (int)LinkType.WebLink) > 0)
                {
                    drdLinkType = LinkType.ElvaRiaOnline;
                }
                else if ((intLinkTypes & (int)LinkType.FilePath) > 0)
                {
                    drdLinkType = LinkType.ElvaRiaWireless;
                }
                else if ((intLinkTypes & (int)LinkType.CvLink) > 0)
                {
                    drdLinkType = LinkType.EncodingService;
                }

                return drdLinkType;
            }
        }
    }
}
