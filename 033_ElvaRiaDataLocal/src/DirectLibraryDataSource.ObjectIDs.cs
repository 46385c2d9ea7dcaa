using System;
using System.ComponentModel;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    public partial class DirectLibraryDataSource : IDisposable, IServiceProvider, INotifyPropertyChanged, ILibraryDataSource, ICvdbReader
    {
        // Helper enum that defines the object constants in the library database
        private enum ObjectIDs { VideoObject = 1, AudioObject = 3, ImageObject = 4, LearningObject = 5, PodcastObject = 6 };
    }
}
