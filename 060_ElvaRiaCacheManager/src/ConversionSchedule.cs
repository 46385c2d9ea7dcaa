/*
 * Lists when conversion may run, numbered 0 (always) to 3 (never).
 */
namespace ElvaRia.Cache.Manager
{
    #region ConversionSchedule
    public enum ConversionSchedule
    {
        RunAllTheTime = 0,

        Daily_6pmTo7am = 1,

        Weekdays_6pmTo7am_AllWeekend = 2,

        NeverRun = 3
    };
    #endregion
}
