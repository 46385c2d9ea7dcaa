/*
 * Upload frequency codes written to the upload file; numerically equal to HomeScheduleFrequency,
 * which lets the converter cast between them.
 */
namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    enum UploadScheduleFrequency
    {
        Never = 0,
        Daily = 1,
        WeekdaysOnly = 2,
        WeekendsOnly = 3,
        WeekdaysAndWeekends = 4,
    }
}
