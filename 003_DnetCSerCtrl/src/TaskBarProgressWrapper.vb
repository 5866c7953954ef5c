' Wraps the shell taskbar COM object so that windows can show progress, an overlay icon and a
' thumbnail tooltip on their taskbar buttons, using shared methods only. Every public call ends up
' in one of the handle-based methods, which reject a zero handle, then call EnsureInstance and
' forward to the single shared ITaskbarList3 object. EnsureInstance creates that object under a
' lock on first use and caches success or failure for the rest of the process. Form overloads only
' pass on a window whose handle already exists. COM exceptions are caught and ignored, so callers
' never see failures.
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' 提供对 Windows 7 任务栏按钮（ITaskbarList3 接口）的轻量封装，包括进度条、Overlay 图标和缩略图提示。
''' </summary>
Public Class TaskBarProgressWrapper

    ''' <summary>
    ''' 当前平台是否支持（Windows 7/Server 2008 R2 及以上且 COM 可用）。
    ''' 首次访问时进行初始化检测。
    ''' </summary>
    Public Shared ReadOnly Property IsSupported As Boolean
        Get
            ' Reading this property runs the one-time detection if no earlier call has done so,
            ' and the answer never changes after that.
            EnsureInstance()
            Return _Supported
        End Get
    End Property

    ''' <summary>
    ''' 设置指定窗口在任务栏中的进度条状态。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。为 0 或不支持时不生效。</param>
    ''' <param name="State">要应用的任务栏进度条状态。</param>
    Public Shared Sub SetState(WindowHandle As IntPtr, State As TaskbarState)
        ' The handle is checked before EnsureInstance, so a zero handle returns without creating
        ' the COM object.
        If WindowHandle = IntPtr.Zero Then Exit Sub
        If Not EnsureInstance() Then Exit Sub

        Try
            _Instance.SetProgressState(WindowHandle, State)
        Catch ex As Exception
            ' 静默失败
        End Try
    End Sub

    ''' <summary>
    ''' 设置指定窗体（取其 Handle）在任务栏中的进度条状态。
    ''' </summary>
    ''' <param name="Owner">目标窗体，建议传入自身 Me。</param>
    ''' <param name="State">要应用的任务栏进度条状态。</param>
    Public Shared Sub SetState(Owner As Form, State As TaskbarState)
        ' Reading Handle on a form without one would create it, so an uncreated form is skipped
        ' instead.
        If Owner Is Nothing OrElse Not Owner.IsHandleCreated Then Exit Sub

        SetState(Owner.Handle, State)
    End Sub

    ''' <summary>
    ''' 设置指定窗口在任务栏中的进度值和最大值（具体显示百分比），自动正规化取值范围。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。为 0 或不支持时不生效。</param>
    ''' <param name="ProgressValue">当前进度值。自动裁剪到 [0, ProgressMax] 范围。</param>
    ''' <param name="ProgressMax">进度最大值。小于或等于 0 时将禁用进度条（NoProgress）。</param>
    Public Shared Sub SetValue(WindowHandle As IntPtr, ProgressValue As Long, ProgressMax As Long)
        If WindowHandle = IntPtr.Zero Then Exit Sub
        If Not EnsureInstance() Then Exit Sub

        ' A maximum of zero or less cannot give a ratio, so the bar is hidden instead of being
        ' sent a total of zero.
        If ProgressMax <= 0 Then
            SetState(WindowHandle, TaskbarState.NoProgress)
            Exit Sub
        End If
        ' Clamping example: value 150 with max 100 becomes 100, and -5 becomes 0. Both numbers are
        ' non-negative afterwards, so CULng cannot overflow.
        If ProgressValue < 0 Then ProgressValue = 0
        If ProgressValue > ProgressMax Then ProgressValue = ProgressMax

        Try
            _Instance.SetProgressValue(WindowHandle, CULng(ProgressValue), CULng(ProgressMax))
        Catch ex As Exception
            ' 静默失败
        End Try
    End Sub

    ''' <summary>
    ''' 设置指定窗体（取其 Handle）在任务栏中的进度值和最大值（具体显示百分比），自动正规化取值范围。
    ''' </summary>
    ''' <param name="Owner">目标窗体，建议传入自身 Me。</param>
    ''' <param name="ProgressValue">当前进度值。自动裁剪到 [0, ProgressMax] 范围。</param>
    ''' <param name="ProgressMax">进度最大值。小于或等于 0 时将禁用进度条（NoProgress）。</param>
    Public Shared Sub SetValue(Owner As Form, ProgressValue As Long, ProgressMax As Long)
        If Owner Is Nothing OrElse Not Owner.IsHandleCreated Then Exit Sub

        SetValue(Owner.Handle, ProgressValue, ProgressMax)
    End Sub

    ''' <summary>
    ''' 设置指定窗口在任务栏中的百分比。函数自动将百分比转换到0到10000中。<br/>设置了最大值为 10000。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。为 0 或不支持时不生效。</param>
    ''' <param name="Percentage">0–100 的浮点百分比，内部转换为 0–10000 刻度。</param>
    Public Shared Sub SetPercentage(WindowHandle As IntPtr, Percentage As Double)
        ' CLng rounds half to even, so 0.125 percent becomes 12.5 and then 12 out of 10000, and
        ' 37.5 percent gives 3750. Input above 100, such as 150, is clamped and sends 10000.
        If Percentage < 0.0 Then Percentage = 0.0
        If Percentage > 100.0 Then Percentage = 100.0
        SetValue(WindowHandle, CLng(Percentage * 100), 10000)
    End Sub

    ''' <summary>
    ''' 清除指定窗口在任务栏中的进度显示（设置为 NoProgress）。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。</param>
    Public Shared Sub Clear(WindowHandle As IntPtr)
        ' SetState does the zero-handle and support checks, so none are repeated here.
        SetState(WindowHandle, TaskbarState.NoProgress)
    End Sub

    ''' <summary>
    ''' 清除指定窗体（取其 Handle）在任务栏中的进度显示（设置为 NoProgress）。
    ''' </summary>
    ''' <param name="Owner">目标窗体。</param>
    Public Shared Sub Clear(Owner As Form)
        If Owner Is Nothing OrElse Not Owner.IsHandleCreated Then Exit Sub

        Clear(Owner.Handle)
    End Sub

    ''' <summary>
    ''' 在指定窗口的任务栏按钮上设置 Overlay 图标，可选描述（用于辅助功能/屏幕阅读器）。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。为 0 或不支持时不生效。</param>
    ''' <param name="Icon">图标（System.Drawing.Icon）。传入 Nothing 可清除现有 Overlay。</param>
    ''' <param name="Description">描述文本。可为空字符串。</param>
    Public Shared Sub SetOverlayIcon(WindowHandle As IntPtr, Icon As Icon, Optional Description As String = "")
        If WindowHandle = IntPtr.Zero Then Exit Sub
        If Not EnsureInstance() Then Exit Sub

        Dim hIcon As IntPtr = IntPtr.Zero

        Try
            ' The handle is read inside the Try, so an exception from the icon is swallowed like a
            ' COM failure. With no icon, a zero handle is sent, which removes the overlay.
            If Icon IsNot Nothing Then hIcon = Icon.Handle
            ' Nothing is replaced by an empty string so the marshaller passes a string pointer
            ' rather than a null one.
            _Instance.SetOverlayIcon(WindowHandle, hIcon, If(Description, ""))
        Catch ex As Exception
            ' 静默失败
        End Try
    End Sub

    ''' <summary>
    ''' 清除指定窗口任务栏按钮上的 Overlay 图标。
    ''' </summary>
    Public Shared Sub ClearOverlayIcon(WindowHandle As IntPtr)
        SetOverlayIcon(WindowHandle, Nothing)
    End Sub

    ''' <summary>
    ''' 设置指定窗口任务栏按钮的“缩略图工具提示”文本（悬停在任务栏缩略图时显示）。
    ''' </summary>
    ''' <param name="WindowHandle">目标窗口句柄（HWND）。为 0 或不支持时不生效。</param>
    ''' <param name="Tip">提示文本。可为空字符串。</param>
    Public Shared Sub SetThumbnailTooltip(WindowHandle As IntPtr, Tip As String)
        If WindowHandle = IntPtr.Zero Then Exit Sub
        If Not EnsureInstance() Then Exit Sub

        Try
            ' A Nothing tip is sent as an empty string, just as the overlay description is.
            _Instance.SetThumbnailTooltip(WindowHandle, If(Tip, ""))
        Catch ex As Exception
            ' 静默失败
        End Try
    End Sub


    ''' <summary>
    ''' Set only after HrInit succeeds, and it stays Nothing while _Supported is False.
    ''' </summary>
    Private Shared _Instance As ITaskbarList3 = Nothing
    ''' <summary>
    ''' Marks that detection has run, whatever its outcome.
    ''' </summary>
    Private Shared _Initialised As Boolean = False
    Private Shared _Supported As Boolean = False
    Private Shared ReadOnly Locker As New Object

    ''' <summary>
    ''' 确保已创建 ITaskbarList3 实例并完成 HrInit。旧系统不支持或 COM 失败时返回 False。
    ''' </summary>
    Private Shared Function EnsureInstance() As Boolean
        ' The lock keeps two threads from creating and initialising separate COM objects at the
        ' same time.
        SyncLock Locker
            If _Initialised Then Return _Supported
            ' This flag is set before any check, so a failed attempt is never retried. Each later
            ' call just returns the cached result.
            _Initialised = True
            _Supported = False

            Try
                If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return False
                ' Version 6.1 is the Windows 7 kernel, the first release with this taskbar
                ' interface.
                If Environment.OSVersion.Version < New Version(6, 1) Then Return False

                ' Creating the COM class instantiates the object, and TryCast asks it for the
                ' interface, giving Nothing if the interface is not available.
                Dim Instance As ITaskbarList3 = TryCast(New TaskbarInstance(), ITaskbarList3)
                If Instance Is Nothing Then Return False
                ' HrInit returns an HRESULT, and a negative value means failure.
                If Instance.HrInit() < 0 Then Return False

                _Instance = Instance
                _Supported = True
            Catch ex As Exception
                _Instance = Nothing
                _Supported = False
            End Try

            Return _Supported
        End SyncLock
    End Function

    ''' <summary>
    ''' Calls go through the native vtable by position, so the methods must stay in this exact
    ''' order, including the ones this class never calls.
    ''' </summary>
    <ComImport(), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ITaskbarList3
        ' Initializes the taskbar list object.
        <PreserveSig()>
        Function HrInit() As Integer

        ''' <summary>
        ''' These tab methods are declared only to hold their slots so that the later methods line
        ''' up.
        ''' </summary>
        <PreserveSig()>
        Sub AddTab(hwnd As IntPtr)
        <PreserveSig()>
        Sub DeleteTab(hwnd As IntPtr)
        <PreserveSig()>
        Sub ActivateTab(hwnd As IntPtr)
        <PreserveSig()>
        Sub SetActiveAlt(hwnd As IntPtr)

        <PreserveSig()>
        Sub MarkFullscreenWindow(hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> fFullscreen As Boolean)

        <PreserveSig()>
        Sub SetProgressValue(hwnd As IntPtr, ullCompleted As ULong, ullTotal As ULong)
        <PreserveSig()>
        Sub SetProgressState(hwnd As IntPtr, state As TaskbarState)
        <PreserveSig()>
        Sub RegisterTab(hwndTab As IntPtr, hwndMDI As IntPtr)
        <PreserveSig()>
        Sub UnregisterTab(hwndTab As IntPtr)
        <PreserveSig()>
        Sub SetTabOrder(hwndTab As IntPtr, hwndInsertBefore As IntPtr)
        <PreserveSig()>
        Sub SetTabActive(hwndTab As IntPtr, hwndMDI As IntPtr, dwReserved As UInteger)
        <PreserveSig()>
        Sub ThumbBarAddButtons(hwnd As IntPtr, cButtons As UInteger, pButton As IntPtr)
        <PreserveSig()>
        Sub ThumbBarUpdateButtons(hwnd As IntPtr, cButtons As UInteger, pButton As IntPtr)
        <PreserveSig()>
        Sub ThumbBarSetImageList(hwnd As IntPtr, himl As IntPtr)

        <PreserveSig()>
        Sub SetOverlayIcon(hwnd As IntPtr, hIcon As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> pszDescription As String)

        <PreserveSig()>
        Sub SetThumbnailTooltip(hwnd As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> pszTip As String)

        <PreserveSig()>
        Sub SetThumbnailClip(hwnd As IntPtr, prcClip As IntPtr)
    End Interface

    ''' <summary>
    ''' The class has no members. It exists so that New can create the COM object with this class
    ''' ID, after which it is used only through ITaskbarList3.
    ''' </summary>
    <ComImport, Guid("56fdf344-fd6d-11d0-958a-006097c9a090"), ClassInterface(ClassInterfaceType.None)>
    Private Class TaskbarInstance
    End Class

End Class
