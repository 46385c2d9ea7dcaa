[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.Tests")]
