/*
 * Schedule types whose Description attributes hold display text; Continuous and Nightly alias the
 * first two values.
 */
using System.ComponentModel;

namespace ElvaRia.Upload.Components.Scheduler {
    public enum ScheduleType {
        [Description ( "All the time" )]
        AllTime,
        [Description ( "Nightly (6pm - 7am)" )]
        NightlySixPMToSevenAM,
        Continuous = AllTime,
        Nightly = NightlySixPMToSevenAM
    }
}
