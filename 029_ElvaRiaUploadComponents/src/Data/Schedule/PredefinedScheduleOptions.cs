/*
 * Predefined schedule choices with distinct power-of-two values, though the enum lacks the Flags
 * attribute.
 */
namespace ElvaRia.Upload.Components.Data.Schedule {
    public enum PredefinedScheduleOptions {

        Never = 1,
        Always = 2,
        AfterHours = 4,
        AfterHoursExtendedInWeekend = 8,
        Customized = 16,
        NightTime = 32
    }
}
