/*
 * Event data for one chapter's conversion: the chapter itself lives in the inherited Tag and is
 * read back through ChapterDetails, while progress and status track the conversion. A new instance
 * starts at 0 percent with status Starting.
 */
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller
{
    class ChapterEventArgs : CvRecordEventArgs
    {
        //=============================================================================//
        // ChapterEventArgs's Fields
        //=============================================================================//
        private int intCnvProgress;
        private ConversionStatus intCnvStatus;



        //=============================================================================//
        // ChapterEventArgs's Properties
        //=============================================================================//
        internal ConversionStatus CurrentStatus
        {
            get { return this.intCnvStatus; }
            set { this.intCnvStatus = value; }
        }


        internal int Progress
        {
            get { return this.intCnvProgress; }
            set 
            {
                // Out-of-range values are clamped rather than rejected: -5 is stored as 0, 130 as
                // 100, and 42 as 42.
                if (value < 0)
                {
                    this.intCnvProgress = 0;
                }
                else if (value > 100)
                {
                    this.intCnvProgress = 100;
                }
                else
                {
                    this.intCnvProgress = value;
                }
            }
        }

        internal ClkPackage.Chapter ChapterDetails
        {
            get
            {
                // A null Tag gives null; a Tag holding anything other than a ClkPackage.Chapter
                // throws InvalidCastException here.
                return (ClkPackage.Chapter) this.Tag;
            }

            set
            {
                // A null value is ignored and the current chapter kept; the constructor, by
                // contrast, stores its argument as given, null included.
                if (value != null && value != null)
                {
                    this.Tag = value;
                }
            }
        }



        //=============================================================================//
        // ChapterEventArgs's Constructors
        //=============================================================================//

        internal ChapterEventArgs(ClkPackage.Chapter lpClkChapter)
        {
            this.Tag = lpClkChapter;
            this.intCnvProgress = 0;
            this.intCnvStatus = ConversionStatus.Starting;
        }
    }
}
