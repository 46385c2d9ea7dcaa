''' <summary>
''' Holds at most 100 ObjectList entries in the order they were added. Add quietly drops Nothing and
''' anything beyond the cap. Lookup is either by ServerName, which is case-insensitive and returns
''' the first match, or by position. Both lookups return Nothing when no entry fits.
''' </summary>
Friend Class ObjectSourceList

    Friend Const MAX_NUM_OBJECT_LIST = 100

    Private arrObjList As ArrayList

    Friend Sub New()
        Me.arrObjList = New ArrayList(MAX_NUM_OBJECT_LIST)
    End Sub

    Friend Sub Add(ByVal lpNewObj As ObjectList)
        If lpNewObj Is Nothing Then Return
        If arrObjList.Count < MAX_NUM_OBJECT_LIST Then arrObjList.Add(lpNewObj)
    End Sub

    Friend Function GetObjects() As ObjectList()
        Return CType(Me.arrObjList.ToArray(GetType(ObjectList)), ObjectList())
    End Function

    Friend Function NumberOfObjectLists() As Integer
        Return arrObjList.Count
    End Function

    Friend Function GetObjectList(ByVal lpStrSrcName As String) As ObjectList
        If lpStrSrcName Is Nothing Then Return Nothing
        For Each objList As ObjectList In Me.arrObjList
            If String.Compare(objList.ServerName, lpStrSrcName, True) = 0 Then Return objList
        Next
        Return Nothing
    End Function

    Friend Function GetObjectList(ByVal intItemIndex As Integer) As ObjectList
        If intItemIndex < Me.arrObjList.Count Then Return CType(Me.arrObjList(intItemIndex), ObjectList)
        Return Nothing
    End Function

End Class
