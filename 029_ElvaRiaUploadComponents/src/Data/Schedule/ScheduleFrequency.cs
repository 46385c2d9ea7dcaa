/*
 * Schedule frequencies numbered zero to four, Never being the default zero.
 */
namespace ElvaRia.Upload.Components.Data.Schedule {
    public enum ScheduleFrequency {
        Never = 0,
        Daily = 1,
        WeekdaysOnly = 2,
        WeekendsOnly = 3,
        WeekdaysAndWeekends = 4
    }
}
