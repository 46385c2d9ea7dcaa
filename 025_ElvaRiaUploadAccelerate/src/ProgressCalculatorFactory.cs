/*
 * Creates the two progress calculators, one driven by search progress and one by sync reports,
 * each given the caller's service provider.
 */
using System;
using ElvaRia.Upload.Accelerate.Controllers;

namespace ElvaRia.Upload.Accelerate
{
    public static class ProgressCalculatorFactory
    {
        public static IProgressCalculator CreateProgresCalculatorBySearchProgress(IServiceProvider parentProvider)
        {
            return new ProgressBySearchProgressCalculator(parentProvider);
        }

        public static IProgressCalculator CreateProgressCalculatorBySyncReport(IServiceProvider parentProvider, int checkIntervalMillisecond)
        {
            // The object initializer sets the check interval, in milliseconds, after the
            // constructor has run.
            return new ProgressBySyncReportCalculator(parentProvider)
            {
                CheckIntervalMillisecond = checkIntervalMillisecond,
            };
        }
    }
}
