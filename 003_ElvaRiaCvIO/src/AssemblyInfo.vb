' The VB test project reaches the Friend extractor, state and tree model.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
