/*
 * Turns a bool into "yes" or "no", or into "Yes" or "No" when upperCase is true.
 */
namespace ElvaRia.LocalCache.Common.Utils.Extensions
{
    public static class BooleanExtensions
    {
        public static string ToYesOrNo(this bool b, bool upperCase = false)
        {
            if (upperCase)
            {
                return (b ? "Yes" : "No");
            }
            
            return (b ? "yes" : "no");
        }
    }
}
