/*
 * Numeric event ids for log entries; failures use the 2000 range, and None is zero.
 */
namespace ElvaRia.LocalCache.Common
{
	public class LoggingEvents
	{
		public const int None = 0;

		public const int FailedToLoadRepository = 2000;
		public const int FailedToDeletePhysicalFile = 2001;
        public const int FailedToDeleteFile = 2002;
    }
}
