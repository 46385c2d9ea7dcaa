''' <summary>
''' A method with one argument, invoked on the control thread (Control.Invoke).
''' </summary>
Public Delegate Sub MethodInvoker(Of T)(ByVal arg As T)
