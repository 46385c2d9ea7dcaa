' The program's name: the window title and its messages read it (UiCss.MainTitle).
<Assembly: System.Reflection.AssemblyTitle("Online Sync Manager")>
