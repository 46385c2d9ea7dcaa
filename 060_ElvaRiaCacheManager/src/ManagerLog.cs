/*
 * Logger manager for this component; its static constructor sets the category name to "Wireless".
 */
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager
{
    public class ManagerLog : LoggerManager<CvLogger>
    {
        static ManagerLog()
        {
            CategoryName = "Wireless";
        }
    }
}
