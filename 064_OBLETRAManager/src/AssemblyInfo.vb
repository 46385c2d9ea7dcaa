' SubtitleManagerController is Friend and its project is not in the tree: the VB test project reaches it.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
