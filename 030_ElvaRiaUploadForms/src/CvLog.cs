/*
 * Names the log category used by this assembly's logger manager.
 */
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms
{
	public class CvLog: LoggerManager<CvLogger>
    {
	    static CvLog()
        {
            CategoryName = "HomeForm";
        }

	    public CvLog()
        {
        }
    }
}
