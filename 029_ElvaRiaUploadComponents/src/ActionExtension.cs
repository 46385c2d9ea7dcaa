/*
 * Reruns an Action until it stops throwing: each exception is caught, the thread sleeps, and the
 * action is tried again. Once the deadline has passed, the last exception is rethrown. The shorter
 * overloads use a 60-second timeout and a 5-second interval.
 */
using System;
using System.Threading;

namespace ElvaRia.Upload.Components
{
	public static class ActionExtension
	{
		private static int defaultTryInterval = 5 * 1000;
		private static int defaultTryTimeout = 60 * 1000;

		public static void TryToDo(this Action action, int timeoutInMillisecond, int tryIntervalInMillisecond)
		{
			DateTime timeoutTime = DateTime.UtcNow.AddMilliseconds(timeoutInMillisecond);
			while (true)
			{
				try
				{
					action();
					break;
				}
				catch
				{
					// The deadline is checked only after a failure. With the defaults, a failure
					// at 58 s still sleeps and retries at 63 s.
					if (DateTime.UtcNow <= timeoutTime)
					{
						Thread.Sleep(tryIntervalInMillisecond);
						continue;
					}
					else
					{
						throw;
					}
				}
			}

		}

		public static void TryToDo(this Action action, int timeoutInMillisecond)
		{
			TryToDo(action, timeoutInMillisecond, defaultTryInterval);
		}

		public static void TryToDo(this Action action)
		{
			TryToDo(action, defaultTryTimeout, defaultTryInterval);
		}
	}	
}
