'''<summary>
''' Tracks the spectrograph windows that are currently open, and spawns
''' additional client-mode windows.
'''</summary>

Public NotInheritable Class RssInstanceManager

    Private Sub New()
    End Sub

    Private Shared ReadOnly gate As New Object()
    ''' <summary>
    ''' Guarded by gate. Register does not check for duplicates, and Unregister of an unknown window
    ''' does nothing.
    ''' </summary>
    Private Shared ReadOnly windows As New List(Of Form1)

    '''<summary>
    ''' Records a newly created spectrograph window.
    '''</summary>

    Public Shared Sub Register(window As Form1)
        SyncLock gate
            windows.Add(window)
        End SyncLock
    End Sub

    '''<summary>
    ''' Removes a window as it is closed.
    '''</summary>

    Public Shared Sub Unregister(window As Form1)
        SyncLock gate
            windows.Remove(window)
        End SyncLock
    End Sub

    '''<summary>
    ''' Creates an additional client-mode spectrograph window, shows it and
    ''' returns it.
    '''</summary>

    Public Shared Function SpawnClientWindow() As Form1
        Dim fresh As New Form1(True)
        ' Show returns at once, leaving the window open without blocking the caller.
        fresh.Show()
        fresh.Activate()
        Return fresh
    End Function

End Class
