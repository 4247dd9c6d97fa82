' Claims a machine-wide named mutex on construction and releases it only if it was obtained.
Imports System.Threading

Public Class PpDLock

    Private ppdLock As Mutex
    Private ppdLockName As String
    Private ppdLocked As Boolean

    Public Sub New()
        ppdLockName = "Global\PpDLock"
        ' ppdLocked becomes True only when this call created the mutex and so owns it.
        ppdLock = New Mutex(True, ppdLockName, ppdLocked)
    End Sub
    Public Function Locked() As Boolean
        Return ppdLocked
    End Function
    Public Sub Release()
        If Me.Locked Then
            ppdLock.ReleaseMutex()
        End If
    End Sub
End Class
