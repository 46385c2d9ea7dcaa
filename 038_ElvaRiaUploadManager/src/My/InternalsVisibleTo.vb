' The shared VB test project tests the manager's Friend filters and state readers.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
