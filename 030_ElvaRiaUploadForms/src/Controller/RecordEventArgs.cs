/*
 * Event data for a whole record: the ClkPackage sits in the inherited Tag, and RecordDetails casts
 * it back, its setter ignoring null while the constructor stores any argument.
 */
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller
{
    class RecordEventArgs : CvRecordEventArgs
    {
        internal ClkPackage RecordDetails
        {
            get
            {
                return (ClkPackage)Tag;
            }
            set
            {
                if (value != null && value != null)
                {
                    Tag = value;
                }
            }
        }

        internal RecordEventArgs(ClkPackage lpClkPkg)
        {
            Tag = lpClkPkg;
        }
    }
}
