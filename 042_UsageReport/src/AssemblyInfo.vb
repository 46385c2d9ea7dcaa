' The classes are Friend; the VB test project reaches them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
