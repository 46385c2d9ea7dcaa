/*
 * Maps each of the three portrait roles to a fixed record of title, link, image and title color,
 * built once by the static constructor from the front-page resource classes. All three records
 * share one title color, parsed from a resource string. Callers read single fields through the
 * static getters, each of which goes through GetPortraitInfo and returns null when no record is
 * found.
 */
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    internal class TrainingPortaits
    {
        /// <summary>
        /// These values are the keys of the lookup table; the static constructor adds an entry for
        /// each of the three, so the getters find a record for all of them.
        /// </summary>
        public enum PortraitOptions
        {
            Student,
            Teacher,
            Administrator
        }

        // portrait info
        private class PortraitInfo
        {
            public string Name { get; set; }
            public string Url { get; set; }
            /// <summary>
            /// Null when the shared resource color string is empty or contains no '#'.
            /// </summary>
            public Color? TextColor { get; set; }
            public Bitmap Image { get; set; }
        }
        /// <summary>
        /// Filled once in the static constructor and only read afterwards; Add throws on a
        /// duplicate key, so each role can appear only once.
        /// </summary>
        private static Dictionary<PortraitOptions, PortraitInfo> portraits;

        static TrainingPortaits()
        {
            portraits = new Dictionary<PortraitOptions, PortraitInfo>();
            // Parsed once and shared by all three records, so changing the resource string
            // recolors every portrait title.
            Color? textColor = GetTextColor();

            portraits.Add(PortraitOptions.Administrator, new PortraitInfo
            {
                TextColor = textColor,
                Image = FrontPageImages.training_centre_image_admin_3,
                Name = FrontPageStrings.portraitTitleAdministrators,
                Url = FrontPageUrls.trainingPortraitAdministrators
            });
            portraits.Add(PortraitOptions.Student, new PortraitInfo
            {
                TextColor = textColor,
                Image = FrontPageImages.training_centre_image_student_3,
                Name = FrontPageStrings.portraitTitleStudents,
                Url = FrontPageUrls.trainingPortraitStudents
            });
            portraits.Add(PortraitOptions.Teacher, new PortraitInfo
            {
                TextColor = textColor,
                Image = FrontPageImages.training_centre_image_teacher_3,
                Name = FrontPageStrings.portraitTitleTeachers,
                Url = FrontPageUrls.trainingPortraitTeachers
            });
        }

        #region Public Functions

        public static string GetPortraitName(PortraitOptions option)
        {
            var portraitInfo = GetPortraitInfo(option);

            if (portraitInfo != null)
                return portraitInfo.Name;

            return null;
        }

        public static Bitmap GetPortraitImage(PortraitOptions option)
        {
            var portraitInfo = GetPortraitInfo(option);

            if (portraitInfo != null)
                return portraitInfo.Image;

            return null;
        }

        public static string GetPortraitUrl(PortraitOptions option)
        {
            var portraitInfo = GetPortraitInfo(option);

            if (portraitInfo != null)
                return portraitInfo.Url;

            return null;
        }

        public static Color? GetPortraitTitleTextColor(PortraitOptions option)
        {
            var portraitInfo = GetPortraitInfo(option);

            if (portraitInfo != null)
                return portraitInfo.TextColor;

            return null;
        }

        #endregion

        #region Private Functions

        /// <summary>
        /// ContainsKey guards the lookup so an unknown value yields null instead of the
        /// KeyNotFoundException the indexer throws.
        /// </summary>
        private static PortraitInfo GetPortraitInfo(PortraitOptions option)
        {
            if (portraits.ContainsKey(option))
            {
                return portraits[option];
            }
            return null;
        }

        /// <summary>
        /// Only a non-empty string containing '#' is passed to ColorTranslator.FromHtml; anything
        /// else yields null, so no color is applied.
        /// </summary>
        private static Color? GetTextColor()
        {
            var textColorCode = FrontPageColors.trainingTitleTextColor;

            if (!String.IsNullOrEmpty(textColorCode) && textColorCode.Contains("#"))
            {
                var textColor = ColorTranslator.FromHtml(textColorCode);

                return textColor;
            }

            return null;
        }

        #endregion

        #region Constructor

        public TrainingPortaits()
        { }

        #endregion
    }
}
