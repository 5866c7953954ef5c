Imports System.Runtime.InteropServices
Imports System.Drawing

''' <summary>
''' Process-wide icon cache with shared members only.
''' </summary>
Public NotInheritable Class CtrlIcons

    Private Sub New()
    End Sub

    '───────────────────────────────────────────────────────────────────────────────
    '  Unmanaged helper
    '───────────────────────────────────────────────────────────────────────────────
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    '───────────────────────────────────────────────────────────────────────────────
    '  Internal state
    '───────────────────────────────────────────────────────────────────────────────
    Private Shared ReadOnly _cache As New Dictionary(Of String, Icon)(StringComparer.Ordinal)
    Private Shared ReadOnly _handles As New List(Of IntPtr)
    Private Shared ReadOnly _gate As New Object

    '───────────────────────────────────────────────────────────────────────────────
    '  Public API
    '     ▪ FromBitmap – builds / returns a cached Icon
    '     ▪ ReleaseAll – frees every icon handle + disposes Icon objects
    '───────────────────────────────────────────────────────────────────────────────
    Public Shared Function FromBitmap(sKey As String, oBitmapFactory As Func(Of Bitmap)) As Icon
        ' The factory runs inside the lock and only on the first request for a key. Later calls
        ' return the same Icon, and concurrent callers for one key wait rather than build twice.
        SyncLock _gate
            Dim oIcon As Icon = Nothing
            If _cache.TryGetValue(sKey, oIcon) Then Return oIcon

            Try
                '── create the Bitmap that the caller provides
                ' The icon holds its own copy, so the bitmap is disposed once converted.
                Using oBmp As Bitmap = oBitmapFactory.Invoke()
                    ' Nothing and failures are not cached, so the factory is tried again next time.
                    If oBmp Is Nothing Then Return Nothing

                    '── convert to an HICON and wrap it
                    Dim hIcon As IntPtr = oBmp.GetHicon()
                    Dim oNewIcon As Icon = Icon.FromHandle(hIcon)

                    '── store for later cleanup
                    _handles.Add(hIcon)
                    _cache(sKey) = oNewIcon
                    Return oNewIcon
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Every Icon handed out before this call becomes unusable. Afterwards FromBitmap rebuilds on
    ''' demand.
    ''' </summary>
    Public Shared Sub ReleaseAll()
        SyncLock _gate
            '── destroy Icon wrappers
            For Each oIcon In _cache.Values
                Try
                    oIcon.Dispose()
                Catch ex As Exception

                End Try
            Next
            _cache.Clear()

            '── free the HICON handles
            For Each h In _handles
                Try
                    DestroyIcon(h)
                Catch ex As Exception

                End Try
            Next
            _handles.Clear()
        End SyncLock
    End Sub

End Class
