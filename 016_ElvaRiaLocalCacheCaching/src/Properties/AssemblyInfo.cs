using System.Runtime.CompilerServices;

// The tests reach the internal store, item store and evictor directly for the rules the jobs rest on.
[assembly: InternalsVisibleTo("ElvaRia.Tests")]
