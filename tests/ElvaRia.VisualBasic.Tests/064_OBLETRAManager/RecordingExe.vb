Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices

Namespace OBLETRAManagerTests

    ''' <summary>
    ''' Writes a small managed .exe (the subtitle editor's place in the tests): it writes its arguments, one a line, to
    ''' "&lt;exe&gt;.args" and then sleeps (30 s unless told), so that a test can see it started and stop it. Optionally
    ''' it carries the editor's GuidAttribute and a given version.
    ''' </summary>
    Public Module RecordingExe

        Public Const EditorGuid As String = "e8abdd0d-59a3-40e5-bcab-5e33af4144d2"

        Public Function Make(dir As String, fileName As String, Optional version As Version = Nothing, Optional withEditorGuid As Boolean = True, Optional sleepMs As Integer = 30000) As String
            Dim name As New AssemblyName(Path.GetFileNameWithoutExtension(fileName) & "_" & Guid.NewGuid().ToString("N")) With {.Version = If(version, New Version(1, 0, 0, 0))}
            Dim asm = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, dir)
            If withEditorGuid Then asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(GuidAttribute).GetConstructor({GetType(String)}), {EditorGuid}))
            Dim type = asm.DefineDynamicModule(name.Name, fileName).DefineType("Editor", TypeAttributes.Public)
            Dim main = type.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Void), {GetType(String())})
            Dim il = main.GetILGenerator()
            il.Emit(OpCodes.Call, GetType(Assembly).GetMethod("GetEntryAssembly"))
            il.Emit(OpCodes.Callvirt, GetType(Assembly).GetProperty("Location").GetGetMethod())
            il.Emit(OpCodes.Ldstr, ".args")
            il.Emit(OpCodes.Call, GetType(String).GetMethod("Concat", {GetType(String), GetType(String)}))
            il.Emit(OpCodes.Ldarg_0)
            il.Emit(OpCodes.Call, GetType(File).GetMethod("WriteAllLines", {GetType(String), GetType(String())}))
            il.Emit(OpCodes.Ldc_I4, sleepMs)
            il.Emit(OpCodes.Call, GetType(Threading.Thread).GetMethod("Sleep", {GetType(Integer)}))
            il.Emit(OpCodes.Ret)
            type.CreateType()
            asm.SetEntryPoint(main, PEFileKinds.ConsoleApplication)
            asm.Save(fileName)
            Return Path.Combine(dir, fileName)
        End Function

        ''' <summary>
        ''' Writes launcher.exe into dir: it loads the assembly its first argument names and calls the public shared
        ''' method (third argument) of the type (second argument), so that test code runs with dir as its startup folder
        ''' and the launcher as its entry assembly.
        ''' </summary>
        Public Function MakeLauncher(dir As String) As String
            Dim name As New AssemblyName("launcher_" & Guid.NewGuid().ToString("N"))
            Dim asm = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, dir)
            Dim type = asm.DefineDynamicModule(name.Name, "launcher.exe").DefineType("Launcher", TypeAttributes.Public)
            Dim main = type.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Void), {GetType(String())})
            Dim il = main.GetILGenerator()
            Dim calls = {GetType(Assembly).GetMethod("LoadFrom", {GetType(String)}), GetType(Assembly).GetMethod("GetType", {GetType(String)}),
                         GetType(Type).GetMethod("GetMethod", {GetType(String)})}
            For i = 0 To 2
                il.Emit(OpCodes.Ldarg_0)
                il.Emit(OpCodes.Ldc_I4, i)
                il.Emit(OpCodes.Ldelem_Ref)
                il.Emit(If(i = 0, OpCodes.Call, OpCodes.Callvirt), calls(i))
            Next
            il.Emit(OpCodes.Ldnull)
            il.Emit(OpCodes.Ldnull)
            il.Emit(OpCodes.Callvirt, GetType(MethodBase).GetMethod("Invoke", {GetType(Object), GetType(Object())}))
            il.Emit(OpCodes.Pop)
            il.Emit(OpCodes.Ret)
            type.CreateType()
            asm.SetEntryPoint(main, PEFileKinds.ConsoleApplication)
            asm.Save("launcher.exe")
            Return Path.Combine(dir, "launcher.exe")
        End Function

        ''' <summary>The arguments the exe at path recorded, once it has (at most 20 s), else Nothing.</summary>
        Public Function RecordedArgs(exePath As String) As String()
            Dim until = DateTime.Now.AddSeconds(20)
            While DateTime.Now < until
                Try
                    If File.Exists(exePath & ".args") Then
                        Threading.Thread.Sleep(200)
                        Return File.ReadAllLines(exePath & ".args")
                    End If
                Catch ex As IOException
                End Try
                Threading.Thread.Sleep(50)
            End While
            Return Nothing
        End Function

    End Module

End Namespace
