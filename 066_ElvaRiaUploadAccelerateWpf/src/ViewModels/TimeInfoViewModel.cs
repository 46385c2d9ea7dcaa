/*
 * Holds an estimated remaining sync time and a text form of it. Setting TimeRemained rebuilds
 * TimeRemainedText. Because the field starts at zero, a first assignment of TimeSpan.Zero raises
 * nothing and leaves the text null.
 */
using System;
using System.Linq;
using System.Text;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class TimeInfoViewModel : LibraryViewModel
    {
        private TimeSpan timeRemained;

        public TimeSpan TimeRemained
        {
            get { return timeRemained; }
            set
            {
                if (timeRemained != value)
                {
                    timeRemained = value;
                    OnPropertyChanged("TimeRemained");
                    UpdateRemainedTimeText(timeRemained);
                }
            }
        }

        private string timeRemainedText;
        public string TimeRemainedText
        {
            get { return timeRemainedText; }
            set
            {
                if (timeRemainedText != value)
                {
                    timeRemainedText = value;
                    OnPropertyChanged("TimeRemainedText");
                }
            }
        }

        private void UpdateRemainedTimeText(TimeSpan time)
        {
            // TimeSpan.MinValue marks an estimate that is not yet available, and zero clears the
            // text.
            if (time == TimeSpan.MinValue)
            {
                TimeRemainedText = "estimating time for sync...";
                return;
            }
            else if (time.Ticks == 0)
            {
                TimeRemainedText = String.Empty;
                return;
            }

            StringBuilder builder = new StringBuilder();
            builder.Append("estimated time: ");

            // Hours are whole and truncated. For example, 2 h 5 min 40 s gives 2 hours, and the
            // minutes below are (int)125.67 − 120 = 5, so the text reads "estimated time: 2 hours,
            // 5 minutes".
            int hours = (int)time.TotalHours;
            if (hours > 0)
            {
                builder.Append(hours);
                builder.Append(" hour");
                if (hours > 1)
                {
                    builder.Append("s");
                }
            }

            int minutes = (int)time.TotalMinutes - 60 * hours;
            if (minutes > 0)
            {
                if (hours > 0)
                {
                    builder.Append(", ");
                }
                builder.Append(minutes);
                builder.Append(" minute");
                if (minutes > 1)
                {
                    builder.Append("s");
                }
            }

            // Covers any span under one minute, such as 45 seconds. It also covers negative spans
            // other than MinValue, because those give hours and minutes that are not positive.
            if (hours <= 0 && minutes <= 0)
            {
                builder.Append("less than 1 minute");
            }

            TimeRemainedText = builder.ToString();
        }
    }
}
