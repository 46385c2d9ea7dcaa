' Lets the VB test project reach the editor's Friend types (FileController, CvSubtitleSet).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ElvaRia.VisualBasic.Tests")>
