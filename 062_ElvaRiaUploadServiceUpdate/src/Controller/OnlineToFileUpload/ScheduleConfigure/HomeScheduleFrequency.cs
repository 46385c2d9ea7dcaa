/*
 * Frequency codes read from the home schedule file; each value matches UploadScheduleFrequency
 * number for number.
 */
namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    enum HomeScheduleFrequency
    {
        Never = 0,
        Daily = 1,
        WeekdaysOnly = 2,
        WeekendsOnly = 3,
        WeekdaysAndWeekends = 4,
    }
}
