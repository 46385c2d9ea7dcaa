/*
 * Lists three schedule frequencies; Daily has the value zero, so it is the enum's default.
 */
namespace ElvaRia.Library.Components.Host
{
    public enum ScheduleFrequency
    {
        Daily,

        Weekly,

        Monthly

    }
}
