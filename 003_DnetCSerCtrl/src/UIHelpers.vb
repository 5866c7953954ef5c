Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Public Module UiHelpers

    ''' <summary>
    ''' Users can only scroll to Maximum - LargeChange + 1. For example, 0..100 with LargeChange 10
    ''' gives 91. Math.Max keeps the result at least Minimum when LargeChange spans the whole range.
    ''' </summary>
    Public Function UsableMaximum(oBar As ScrollBar) As Integer
        Return Math.Max(oBar.Minimum, oBar.Maximum - oBar.LargeChange + 1)
    End Function

    ''' <summary>
    ''' The bar is always set, even when clamped. False means the wanted value was out of range.
    ''' </summary>
    Public Function SetValueClamped(oBar As ScrollBar, iWanted As Integer) As Boolean
        Dim iMax = UsableMaximum(oBar)
        Dim iSet = iWanted
        If iSet < oBar.Minimum Then iSet = oBar.Minimum
        If iSet > iMax Then iSet = iMax
        oBar.Value = iSet
        Return iSet = iWanted          '  True when no clamping was needed
    End Function

    ''' <summary>
    ''' Assigns lValue to a ProgressBar regardless of how large lMaximum is.
    ''' When lMaximum exceeds Integer.MaxValue the method rescales both
    ''' numbers into the 0-10000 range so that Value <= Maximum and no
    ''' ArgumentOutOfRangeException can be thrown.  Any other unexpected
    ''' fault is swallowed and the bar is reset to Minimum.
    ''' </summary>
    ''' <param name="oBar">The ProgressBar to update.</param>
    ''' <param name="lValue">Desired progress value (in caller units).</param>
    ''' <param name="lMaximum">
    ''' Maximum possible value (in the same caller units).  Values less than
    ''' 1 are treated as 1.
    ''' </param>
    Public Sub SetProgress(oBar As ProgressBar, lValue As Long, lMaximum As Long)

        '── 1.	First line of defence : on any unexpected exception
        '	   we attempt to reset the bar to a safe state.
        Try

            '── 2.	Clamp inputs before doing any arithmetic.
            Dim lMax As Long = If(lMaximum <= 0, 1, lMaximum)
            ' Negative values become 0, and values above the maximum become the maximum.
            Dim lVal As Long = Math.Max(0, Math.Min(lValue, lMax))

            '── 3a.  Standard path – we can push the real numbers straight
            '        through to the control because Maximum fits in Int32.
            If lMax <= Integer.MaxValue Then
                ' Maximum is set before Value, because a Value above the old Maximum would throw.
                oBar.Maximum = CInt(lMax)
                oBar.Value = CInt(lVal)
                Exit Sub
            End If

            '── 3b.  Large-range path – lMaximum exceeds Int32, so we scale
            '        everything into the 0-10000 space that ProgressBar likes.
            Dim dRatio As Double = CDbl(lVal) / CDbl(lMax)   ' Result is 0.0 .. 1.0
            oBar.Maximum = 10000
            ' The ratio is at most 1, so the result stays within 0..10000. For example, 3e9 of 6e9
            ' gives 5000.
            oBar.Value = CInt(dRatio * 10_000)       ' Round to an integer

            '── 4.   Handles any remaining, unexpected Control-level faults.
        Catch ex As Exception

            '   As a last resort, try to snap the bar back to its minimum.
            Try
                oBar.Value = oBar.Minimum
            Catch ex1 As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    '''  Turns lValue / lMaximum into a 0.0 - 1.0 fraction, protecting
    '''  against divide-by-zero and clamping to the valid range.
    ''' </summary>
    ''' <param name="lValue">The part (e.g. packets read so far).</param>
    ''' <param name="lMaximum">The whole (e.g. total packets).</param>
    ''' <returns>A Double between 0 and 1.</returns>
    Public Function SafeFraction(lValue As Long, lMaximum As Long) As Double
        If lMaximum <= 0 Then Return 0.0#
        ' For example, 5 of 0 gives 0, 15 of 10 gives 1.0, and -3 of 10 gives 0.
        Return Math.Max(0.0, Math.Min(1.0, CDbl(lValue) / CDbl(lMaximum)))
    End Function

    ''' <summary>
    ''' Ensures that every UI update is executed on the correct thread.  
    ''' If the call comes from a background task, it is marshalled
    ''' onto the owning control's message loop. Calls are silently
    ''' ignored when the target control has already been disposed.
    ''' </summary>
    ''' <param name="oControl">Any control owned by the form – used
    '''                         to locate the correct thread.</param>
    ''' <param name="oAction">The code to run on the UI thread.</param>
    Public Sub RunOnUi(oControl As Control, oAction As Action)
        If oControl Is Nothing OrElse oAction Is Nothing Then Return

        Try
            ' A control without a handle drops the action; it is not queued. On the UI thread the
            ' action runs synchronously, so its own ObjectDisposed or InvalidOperation exceptions
            ' are swallowed here too. Through BeginInvoke the caller returns before it runs.
            If oControl.IsDisposed OrElse Not oControl.IsHandleCreated Then Return
            If oControl.InvokeRequired Then
                oControl.BeginInvoke(oAction)
            Else
                oAction()
            End If
        Catch ex As ObjectDisposedException

        Catch ex As InvalidOperationException

        End Try
    End Sub

    ''' <summary>
    ''' Reading t.Exception marks the fault as observed. oOnError runs on the continuation's
    ''' scheduler, not on the UI thread, so UI work inside it needs RunOnUi.
    ''' </summary>
    Public Sub Observe(oTask As Task, oOnError As Action(Of Exception))
        If oTask Is Nothing Then Exit Sub

        oTask.ContinueWith(
        Sub(t)
            Dim ex As Exception = t.Exception
            ' Follows only the first inner chain, so the other exceptions of a multi-fault
            ' AggregateException are not reported.
            While ex IsNot Nothing AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            If ex IsNot Nothing AndAlso oOnError IsNot Nothing Then oOnError(ex)
        End Sub,
        TaskContinuationOptions.OnlyOnFaulted
    )
    End Sub

End Module
