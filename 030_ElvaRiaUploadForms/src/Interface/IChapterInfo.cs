/*
 * A read-only view of one chapter: its ID, number, title, stage, progress, status, indicator
 * image, description and log file path, plus a settable owning record. Implementers report changes
 * through INotifyPropertyChanged.
 */
namespace ElvaRia.Upload.Forms.Interface
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using ElvaRia.Upload.Forms.Models;

    public interface IChapterInfo : INotifyPropertyChanged
    {
        RecordDetails RecordInfo { get; set; }
        int ID { get; }
        int Number { get; }
        string Title { get; }
        ChapterStage Stage { get; }
        double Progress { get; }
        ProcessStatus Status { get; }
        Image Indicator { get; }
        string Description { get; }
        string LogFilePath { get; }
    }
}
