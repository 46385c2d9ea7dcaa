' Lets the VB test project reach the Friend members its tests use.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
