' The name, title and GUID by which 064's launcher (SubtitleManagerController) finds and names the editor.
<Assembly: System.Reflection.AssemblyTitle("ElvaRia Subtitle Creator")>
<Assembly: System.Reflection.AssemblyProduct("ElvaRia Subtitle Creator")>
<Assembly: System.Runtime.InteropServices.Guid("e8abdd0d-59a3-40e5-bcab-5e33af4144d2")>
