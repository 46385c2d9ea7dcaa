' Adds extension predicates on TunerInput that test for one input kind or a group of kinds, plus a
' generic enum parser. The group checks are built from the single checks. So IsDigitalSource is
' true for DVBT, DVBS and DABT, and false for Composite and any other value.
Imports CaptureAndConvert

Public Module CV247ExtensionModule
    <System.Runtime.CompilerServices.Extension()>
    Function IsDVBT(ti As TunerInput) As Boolean
        Return ti = TunerInput.DVBT
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function IsDVBS(ti As TunerInput) As Boolean
        Return ti = TunerInput.DVBS
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Function IsDABT(ti As TunerInput) As Boolean
        Return ti = TunerInput.DABT
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function IsComposite(ti As TunerInput) As Boolean
        Return ti = TunerInput.Composite
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function IsDVBTOrDVBS(ti As TunerInput) As Boolean
        Return ti.IsDVBT OrElse ti.IsDVBS
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function IsDigitalSource(ti As TunerInput) As Boolean
        Return ti.IsDVBTOrDVBS OrElse ti.IsDABT
    End Function

    ''' <summary>
    ''' https://msdn.microsoft.com/en-us/library/b8ys7k5w.aspx 
    ''' </summary>
    ''' <typeparam name="T">System or Enumerated type.</typeparam>
    ''' <param name="value">Parse object value.</param>
    ''' <returns>System or Enumerated type.</returns>
    Function Parse(Of T)(value As String) As T
        ' Case is ignored, so "dvbt" and "DVBT" give the same member. An unknown name raises
        ' ArgumentException, and a T that is not an enum type also makes the call throw.
        Return DirectCast([Enum].Parse(GetType(T), value, True), T)
    End Function
End Module
