/*
 * Turns audience level IDs, or a packed intended-audience bit value, into display titles taken
 * from Resources.AllAudienceLevels. AudienceStringByIntended walks the bits from 8192 down to 1
 * and hands the top two set bits to AudienceStringByID as level IDs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia
{
    public class AudienceLevelUtils
    {
        /// <summary>
        /// Get String for a sinlge audience level ID
        /// </summary>
        /// <param name="audienceID"></param>
        /// <returns></returns>
        public static string AudienceStringByID(int audienceID)
        {
            // Stays empty if the list is null or no ID matches; among duplicate IDs the first
            // wins.
            string audienceTitle = "";
            List<ElvaRia.Level> audienceList = ElvaRia.Resources.AllAudienceLevels;

            if (audienceList != null)
            {

                ElvaRia.Level level = (from lev in audienceList
                                         where lev.ID == audienceID
                                         select lev).FirstOrDefault();

                if (level != null)
                {
                    audienceTitle = level.Title;
                }
            }
            return audienceTitle;
        }

        /// <summary>
        /// Get audience title by value
        /// </summary>
        /// <param name="IntendedAudienceValue"></param>
        /// <returns></returns>
        public static string AudienceStringByIntended(int IntendedAudienceValue)
        {
            var endAudienceLevel = 0;
            var startAudienceLevel = 0;
            string endAudienceTitle = "";
            string startAudienceTitle = "";
            try
            {
                // At bit 2^k, index is k+1.
                int index = 14;
                int tempIntendedAudienceValue = 8192;
                while (tempIntendedAudienceValue >= 1)
                {
                    if (IntendedAudienceValue != 0)
                    {

                        if ((IntendedAudienceValue - tempIntendedAudienceValue) >= 0)
                        {
                            // Only the two highest set bits count. Example: 9 (8+1) gives start ID
                            // 4/2=2 and end ID (1+1)/2=1; 5 (4+1) gives ID 1 for both.
                            if (startAudienceLevel == 0)
                            {
                                startAudienceLevel = tempIntendedAudienceValue;
                                startAudienceTitle = AudienceStringByID(index / 2);
                            }
                            else if (endAudienceLevel == 0)
                            {
                                endAudienceLevel = tempIntendedAudienceValue;
                                endAudienceTitle = AudienceStringByID((index + 1) / 2);
                            }
                            // Removing the bit lets the lower bits be tested the same way.
                            IntendedAudienceValue = IntendedAudienceValue - tempIntendedAudienceValue;
                        }
                    }
                    tempIntendedAudienceValue /= 2;
                    index--;
                }
            }
            catch { }

            // Equal titles collapse to one title. Otherwise the lower bit's title comes first, and
            // a single set bit leaves the end title empty. An input of zero gives an empty string.
            if (endAudienceTitle.Trim() == startAudienceTitle.Trim())
                return endAudienceTitle;
            return endAudienceTitle + " - " + startAudienceTitle;
        }



    }
}
