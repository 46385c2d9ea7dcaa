using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Reflection;
using System.ComponentModel;
using System.Linq;

namespace ElvaRia
{
    [GeneratedCode("DMKSoftware.CodeGenerators.Tools.StronglyTypedResourceBuilderEx", "2.6.0.0"),
    ObfuscationAttribute(Exclude = true, ApplyToMembers = true)]
    public partial class Resources
    {
        /// <summary>
        /// EnableStaffAccessString should be configured as "True" or "False".
        /// </summary>
        public static bool EnableStaffAccess
        {
            get
            {
                var enableAccess = true;
                if (EnableStaffAccessString.ToLower() == "false")
                {
                    enableAccess = false;
                }
                return enableAccess;
            }

        }

        #region initialize culture
        public static bool InitializeCultureInfo(bool throwException)
        {
            var isSuccessful = false;
            try
            {
                if (string.IsNullOrEmpty(_cultureString))
                {
                    _cultureString = ElvaRia.Components.Configuration.CConfig.ElvaRia.Culture;
                }
                var ci = new System.Globalization.CultureInfo(_cultureString);

                System.Windows.Forms.Application.CurrentCulture = ci;
                System.Threading.Thread.CurrentThread.CurrentUICulture = ci;
                isSuccessful = true;

            }
            catch (Exception ex)
            {
                if (throwException)
                {
                    throw ex;
                }

                System.Windows.Forms.MessageBox.Show(ex.Message + "\r\nPlease set correct culture info", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
            return isSuccessful;
        }



        #endregion

        static string _cultureString = null;

        #region Media Ratings
        static List<Rating> _mediaRatings = null;

        public static List<Rating> AllMediaRatings
        {
            get
            {
                if (_mediaRatings == null)
                {
                    _mediaRatings = GetRatingsInfo();
                }
                return _mediaRatings;
            }
        }
        #endregion

        /// <summary>
        /// Get All Ratings infomation from Resources
        /// </summary>
        /// <returns></returns>
        public static List<Rating> GetRatingsInfo()
        {
            try
            {
                List<Rating> mediaRatingList = new List<Rating>();
                string ratingsString = Ratings;

                if (ratingsString != null)
                {
                    string[] allRatings = ratingsString.Split(new char[] { ';' });
                    if (allRatings != null && allRatings.Length > 0)
                    {

                        for (int kk = 0; kk < allRatings.Length; kk++)
                        {
                            string currentRating = allRatings[kk];
                            if (currentRating == "")
                            {
                                continue;
                            }
                            string[] ratingInfoArray = currentRating.Split(new char[] { ':' });
                            if (ratingInfoArray != null && ratingInfoArray.Length >= 2)
                            {
                                mediaRatingList.Add(new Rating { ID = int.Parse(ratingInfoArray[0]), Title = ratingInfoArray[1], Description = (ratingInfoArray.Length == 3) ? ratingInfoArray[2] : "" });
                            }
                        }
                    }
                }
                return mediaRatingList;

            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message, ex);
            }
        }

        #region Media Audience Level

        public static List<Level> AllAudienceLevels
        {
            get {
                return GetAudienceLevelInfo(Level.RangePosition.Undefined);
            }
        }

        #endregion

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public static List<Level> GetAudienceLevelInfo(Level.RangePosition initialPosition)
        {
            List<Level> audienceLevelInfoList = null;

            if(audienceLevelList.ContainsKey(initialPosition))
            {
                return audienceLevelList[initialPosition];
            }

            audienceLevelInfoList = new List<Level>();
            audienceLevelList.Add(initialPosition, audienceLevelInfoList);
            
            string string_AudienceLevels = AudienceLevels;
            try
            {

                if (!string.IsNullOrEmpty(string_AudienceLevels))
                {
                    string[] audienceLevelArray = string_AudienceLevels.Split(new char[] { ';' });

                    if (audienceLevelArray != null && audienceLevelArray.Length > 0)
                    {
                        for (int kk = 0; kk < audienceLevelArray.Length; kk++)
                        {
                            string audienceLevel = audienceLevelArray[kk];

                            if (!string.IsNullOrEmpty(audienceLevel))
                            {
                                int cursorIndex = 0;
                                string[] audienceLevleInfoArray = audienceLevel.Split(new char[] { ':' });
                                if (audienceLevleInfoArray != null && audienceLevleInfoArray.Length >= 2)
                                {
                                    audienceLevelInfoList.Add(new Level { ID = int.Parse(audienceLevleInfoArray[cursorIndex++]), Title = audienceLevleInfoArray[cursorIndex++], Description = (audienceLevleInfoArray.Length == 3) ? audienceLevleInfoArray[cursorIndex++] : "", Position = initialPosition });
                                }
                            }
                        }
                    }
                }
                return audienceLevelInfoList;
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message);
            }
        }

        public static List<Level> GetAudienceLevelInfo()
        {
            return GetAudienceLevelInfo(Level.RangePosition.Undefined);
        }

        public static List<Level> GetAudienceRange(int intendedAudienceValue)
        {
            List<Level> levels = new List<Level>();

            foreach (Level level in GetAudienceLevelInfo(Level.RangePosition.Start))
            {
                if ((level.AudienceIndex & intendedAudienceValue) > 0)
                {
                    levels.Add(level);
                    break;
                }

            }
            foreach (Level level in GetAudienceLevelInfo(Level.RangePosition.End))
            {
                if ((level.AudienceIndex & intendedAudienceValue) > 0)
                {
                    levels.Add(level);
                    break;
                }

            }
            return levels;
        }

        private static void CalculatePosition(int intendedAudienceValue, out int startValue, out int endValue)
        {
            startValue = 0;
            endValue = 0;
            for (int ii = 0; ii < 14; ii++)
            {
                int level = (int)Math.Pow(2, ii);
                if ((intendedAudienceValue & level) > 0)
                {
                    if (ii % 2 == 0)
                        startValue = level;
                    else
                        endValue = level;
                }
            }

        }

        private static int GetLevelID(Level.RangePosition position, int positionValue)
        {
            if (position == Level.RangePosition.Undefined)
                return 0;
            return (int)Math.Log(positionValue / (int)position, 4.0) + 1;
        }

        private static Dictionary<Level.RangePosition, List<Level>> audienceLevelList = new Dictionary<Level.RangePosition, List<Level>>();
    }

    /// <summary>
    /// Level.RangePosition describes the position of the level.
    /// </summary>
    public class Level : ItemTemplate
    {

        /// <summary>
        /// the position of a level
        /// </summary>
        public RangePosition Position { get; set; }

        /// <summary>
        /// the index for a level
        /// </summary>
        public int AudienceIndex { get { return (int)Position * (int)Math.Pow(4.0, (double)(this.ID - 1)); } }

        /// <summary>
        /// the Position of a level
        /// </summary>
        public enum RangePosition
        {
            Undefined = 0, Start = 1, End = 2, Lower = Start, Upper = End
        }

        internal Level()
        {
            this.Position = RangePosition.Undefined;
        }
    }

    public class Rating : ItemTemplate
    {
        public Rating()
        {
        }

        public Rating(int ratingID, string strTitle, string strDescription)
            : this()
        {
            this.ID = ratingID;
            this.Title = strTitle;
            this.Description = strDescription;
        }
    }

    public abstract class ItemTemplate
    {
        public int ID { get; set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public ItemTemplate()
        {
            this.ID = 0;
            this.Title = null;
            this.Description = null;
        }
    }
}
