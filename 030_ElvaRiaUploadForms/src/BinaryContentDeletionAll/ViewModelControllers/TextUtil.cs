/*
 * Turns library record, chapter and file-status models into display strings and WPF checkbox
 * visibility for a record list, and converts byte counts into a scaled size and unit name. Most
 * methods take a RecordListTypes value and return an empty string for any list type they don't
 * handle, so callers can bind the result directly. The record-level GetMessage and GetErrorMessage
 * overloads split on the same flags, so a synced record that is not auto-removed and has failed
 * gets an error text but no normal message. The only shared state is the read-only unit table
 * filled by the static constructor.
 */
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    static class TextUtil
    {
        /// <summary>
        /// Serves both as the divisor between units and as the threshold for moving to the next
        /// unit.
        /// </summary>
        const int MAX_SIZE_INT_UNIT = 1024;

        const string SHORTEN_PATTERN = "Error: ";

        /// <summary>
        /// Ordered smallest to largest; loop index i selects the unit reached after i + 1 divisions
        /// by 1024.
        /// </summary>
        static List<string> unitNames;

        static TextUtil()
        {
            unitNames = new List<string>() { "KB", "MB", "GB" };
        }

        /// <summary>
        /// Example: 1536000 bytes divides to 1500 KB, which is still at least 1024, so it divides
        /// again to 1.4648 MB, which is below 10 and rounds to 1.46 MB.
        /// </summary>
        public static void ConvertSizeToUnit(long sizeInByte, out double sizeInUnit, out string unitName)
        {
            sizeInUnit = sizeInByte;
            // Values of 0 or 1 (and negatives) get the singular unit, and byte values under 1024
            // are returned unrounded.
            unitName = sizeInUnit > 1 ? "bytes" : "byte";

            if (sizeInUnit < MAX_SIZE_INT_UNIT)
            {
                return;
            }

            for (int i = 0; i < unitNames.Count; i++)
            {
                sizeInUnit /= MAX_SIZE_INT_UNIT;
                unitName = unitNames[i];

                if (sizeInUnit < MAX_SIZE_INT_UNIT)
                {
                    // Keeps roughly three significant digits: 512.3 becomes 512, 51.23 becomes
                    // 51.2, and 5.123 becomes 5.12.
                    if (sizeInUnit >= 100)
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 0);
                    }
                    else if (sizeInUnit >= 10)
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 1);
                    }
                    else
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 2);
                    }

                    return;
                }
                else if (i == unitNames.Count - 1)
                {
                    sizeInUnit = Math.Round(sizeInUnit, 0);
                }
            }

            return;
        }

        /// <summary>
        /// Only the All list produces text here. AutoRemoval is checked before Removed, and a
        /// failed removal leaves the message empty because GetErrorMessage reports it instead.
        /// </summary>
        public static string GetMessage(RecordListTypes recordListType, LibraryRecordModel model)
        {
            string message = string.Empty;
            switch (recordListType)
            {
                case RecordListTypes.All:
                    if (model.SyncOnline)
                    {
                        if (model.AutoRemoval)
                        {
                            message = TextStrings.ManagedByServiceMessage;
                        }
                        else if (model.Removed)
                        {
                            message = TextStrings.RemovedText;
                        }
                        else if (!model.RemovalFailed)
                        {
                            message = TextStrings.ReadyToRemoveText;
                        }
                    }
                    else
                    {
                        message = TextStrings.NoLinkMessage;
                    }
                    break;
            }

            return message;
        }

        public static string GetMessage(RecordListTypes recordListType, LibraryChapterFileStatusModel model)
        {
            string message = string.Empty;
            switch (recordListType)
            {
                case RecordListTypes.All:
                    // A null StatusValid counts as valid, so the message is shown unless the
                    // status is explicitly false.
                    if (model.StatusValid == null || model.StatusValid.Value)
                    {
                        message = model.Message;
                    }
                    break;

                case RecordListTypes.Pending:
                    if (model.StatusValid == null || model.StatusValid.Value)
                    {
                        message = model.Message;
                    }
                    break;

                // Removed and Failed lists, like any unlisted type, return an empty message.
                case RecordListTypes.Removed:
                    break;

                case RecordListTypes.Failed:
                    break;
            }

            return message;
        }

        public static string GetErrorMessage(RecordListTypes recordListType, LibraryRecordModel model)
        {
            string errorMessage = string.Empty;

            switch (recordListType)
            {
                case RecordListTypes.All:
                case RecordListTypes.Failed:
                    // Uses the same conditions under which the record-level GetMessage leaves its
                    // text empty, so the two do not both show text for one record.
                    if (model.SyncOnline && !model.AutoRemoval && model.RemovalFailed)
                    {
                        errorMessage = GetErrorMessage(model);
                    }
                    break;
            }
            return errorMessage;
        }

        public static string GetErrorMessage(RecordListTypes recordListType, LibraryChapterModel model)
        {
            string errorMessage = string.Empty;

            switch (recordListType)
            {
                case RecordListTypes.All:
                case RecordListTypes.Failed:
                    if (model.RemovalFailed && !string.IsNullOrEmpty(model.RemovalError))
                    {
                        errorMessage = model.RemovalError;
                    }
                    break;
            }
            return errorMessage;
        }

        public static string GetErrorMessage(RecordListTypes recordListType, LibraryChapterFileStatusModel model)
        {
            string errorMessage = string.Empty;

            switch (recordListType)
            {
                case RecordListTypes.All:
                case RecordListTypes.Failed:
                    // Unlike GetMessage, the status message is returned whatever StatusValid
                    // holds.
                    errorMessage = model.Message;
                    break;
            }
            return errorMessage;
        }

        /// <summary>
        /// null collapses the checkbox so it takes no space, false hides it but keeps its space,
        /// and true shows it.
        /// </summary>
        public static Visibility GetCheckboxVisibility(bool? checkable)
        {
            Visibility visibility = Visibility.Visible;
            if (checkable != null)
            {
                visibility = checkable.Value ? Visibility.Visible : Visibility.Hidden;
            }
            else
            {
                visibility = Visibility.Collapsed;
            }

            return visibility;
        }

        /// <summary>
        /// Example: "Upload Error: timeout." becomes "timeout"; text before the pattern is dropped
        /// too. When the pattern ends the string, nothing is cut.
        /// </summary>
        public static string GetShortenMessage(string message)
        {
            if (string.IsNullOrEmpty(message))
            {
                return message;
            }

            int patternLen = SHORTEN_PATTERN.Length;
            int patternStartIndex = message.IndexOf(SHORTEN_PATTERN);
            int patternEndIndex = patternStartIndex + patternLen;

            if (patternStartIndex >= 0 && message.Length > patternEndIndex)
            {
                message = message.Substring(patternEndIndex);
            }

            // Only one trailing period is removed.
            if (message.EndsWith("."))
            {
                message = message.Substring(0, message.Length - 1);
            }

            return message;
        }

        /// <summary>
        /// Prefers the record's own failure text, then the first failed chapter with a non-empty
        /// error, and otherwise returns empty.
        /// </summary>
        static string GetErrorMessage(LibraryRecordModel model)
        {
            if (!string.IsNullOrEmpty(model.RemovalFailedMessage))
            {
                return model.RemovalFailedMessage;
            }

            foreach (var chapterModel in model.LibraryChapterModels)
            {
                if (chapterModel.RemovalFailed && !string.IsNullOrEmpty(chapterModel.RemovalError))
                {
                    return chapterModel.RemovalError;
                }
            }

            return string.Empty;
        }
    }
}
