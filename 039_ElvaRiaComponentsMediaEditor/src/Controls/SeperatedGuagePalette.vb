' Gives separated gauges their own palette type, hidden from the designer.
Imports System.ComponentModel

Namespace Controls
<DesignTimeVisible(False)> _
Public Class SeperatedGuagePalette
  Inherits StandardPalette

End Class
End Namespace
