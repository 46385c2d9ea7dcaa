/*
 * Declares a chapter validator with Validating and Validated events. Validate returns a
 * LibraryFileStatus for a chapter id, and IsValid judges a status. It also declares a writer of
 * per-chapter file status and checksum, and a reader that returns URLs for a name.
 */
using System;
using System.Collections.Generic;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    public interface ILibraryContentValidator
    {
        event EventHandler<LibraryContentValidatorEventArgs> Validating;
        event EventHandler<LibraryContentValidatorEventArgs> Validated;

        LibraryFileStatus Validate(Int32 chapterId);
        Boolean IsValid(LibraryFileStatus fileStatus);
    }

    internal interface ILibraryDataWriter
    {
        void AddChapterFileStatus(Int32 chapterId, LibraryFileStatus fileStatus);
        void RemoveChapterFileStatus(Int32 chapterId, LibraryFileStatus fileStatus);
        void UpdateChapterFileStatus(Int32 chapterId, LibraryFileStatus fileStatus);
        void UpdateChapterChecksum(Int32 chapterId, String checksum);
        /// <summary>
        /// Unlike the other writer members, this one takes no chapter id and applies across all
        /// chapters.
        /// </summary>
        void RemoveAllChaptersFileStatus(LibraryFileStatus fileStatus);
    }

    internal interface IRepositoryReader
    {
        IEnumerable<String> GetUrls(String name);
    }
}
