' The shared VB test project reaches the program's Friend helpers (queries, library check).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
