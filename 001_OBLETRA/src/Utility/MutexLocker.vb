' Wraps a named system mutex that processes under any account can open and wait on. The
' constructor creates or opens the mutex without taking ownership, and Dispose releases and closes
' it, then clears the property.
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace Utility
    Public Class MutexLocker
        Implements IDisposable

        Public Property _mutex As Mutex

        Public Sub New(id As String)
            ' The Mutex constructor sets this to True when the call created the mutex and False
            ' when it opened an existing one.
            Dim [readOnly] As Boolean
            Dim mutexSecurity As New System.Security.AccessControl.MutexSecurity()
            ' Grants the world SID Modify and Synchronize, so processes under other accounts can
            ' wait on and release it.
            mutexSecurity.AddAccessRule(New System.Security.AccessControl.MutexAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), System.Security.AccessControl.MutexRights.Modify Or System.Security.AccessControl.MutexRights.Synchronize, System.Security.AccessControl.AccessControlType.Allow))

            Try
                _mutex = New Mutex(False, id, [readOnly], mutexSecurity)

            Catch ex1 As WaitHandleCannotBeOpenedException
                Throw
            Catch ex2 As UnauthorizedAccessException
                Throw
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _mutex IsNot Nothing Then
                ' ReleaseMutex throws unless the current thread owns the mutex, so the caller must
                ' acquire it first.
                _mutex.ReleaseMutex()
                _mutex.Dispose()
            End If
            _mutex = Nothing
        End Sub

    End Class
End Namespace
