[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.Wpf.Tests")]
