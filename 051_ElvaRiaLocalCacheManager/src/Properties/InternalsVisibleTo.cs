// The shared test project reaches the internal library-tree layer (DataAccess, ModelControllers, LibraryDataManager).
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.Wpf.Tests")]
