''' <summary>
''' Keeps a process-wide table of IServiceProvider instances keyed by string, with a constant key
''' set aside for the library component provider. Lookup, add and remove each wrap the shared
''' dictionary in ThreadSafeAccessor acquire and return calls on one shared token, with the return
''' in Finally so it still runs after an exception or an early Return. Looking up an absent key
''' yields Nothing, adding an existing key throws, removing an absent key does nothing, and a
''' Nothing key makes the dictionary throw ArgumentNullException.
''' </summary>
Friend Class LibraryServiceProviders

    Public Const LIBRARY_COMPONENT_SERVICE_PROVIDER_KEY As String = "{D1ACA5EE-031C-41FD-99D4-7F83E547BEC1}"

    Private Shared dataAccessToken As Integer = 0
    Private Shared serviceProviders As New Dictionary(Of String, System.IServiceProvider)

    Public Shared Function GetServiceProvider(ByVal key As String) As System.IServiceProvider

        Try
            Upload.Components.ThreadSafeAccessor.AcquireAccess(dataAccessToken)

            If serviceProviders.ContainsKey(key) Then Return serviceProviders.Item(key)
            Return Nothing

        Finally
            Upload.Components.ThreadSafeAccessor.ReturnAccess(dataAccessToken)
        End Try

    End Function

    Public Shared Sub AddServiceProvider(ByVal key As String, ByVal parentProvider As System.IServiceProvider)

        Try
            Upload.Components.ThreadSafeAccessor.AcquireAccess(dataAccessToken)

            If serviceProviders.ContainsKey(key) Then Throw New Exception("Key already exists.")

            serviceProviders.Add(key, parentProvider)

        Finally
            Upload.Components.ThreadSafeAccessor.ReturnAccess(dataAccessToken)
        End Try

    End Sub

    Public Shared Sub RemoveServiceProvider(ByVal key As String)

        Try
            Upload.Components.ThreadSafeAccessor.AcquireAccess(dataAccessToken)

            If serviceProviders.ContainsKey(key) Then serviceProviders.Remove(key)

        Finally
            Upload.Components.ThreadSafeAccessor.ReturnAccess(dataAccessToken)
        End Try

    End Sub

End Class
