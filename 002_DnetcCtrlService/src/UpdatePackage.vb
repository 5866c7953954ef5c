Imports System.IO
Imports System.Net
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public NotInheritable Class UpdatePackage
    ''' <summary>
    ''' 1024 * 1024 = 1,048,576 bytes, reported to the client as 1024 KB.
    ''' </summary>
    Private Const MaxUploadBytes As Long = 1024 * 1024

    ' Everything this class accepts is code that is about to run with high privileges
    ' after the updateme swap. The uploaded file is only copied into place when its
    ' SHA-256 matches the one the upload request announced, when its Authenticode
    ' signature is valid and when it was signed with the certificate that signed the
    ' running executable.
    '
    ' When the running build is not signed there is nothing to pin to, and no upload
    ' is staged.
    Private ReadOnly _context As IControllerContext
    ''' <summary>
    ''' Guards the single shared ".incoming" temp file for the whole hash and signature check.
    ''' </summary>
    Private ReadOnly _sync As New Object()

    ''' <summary>
    ''' Fields must keep the native order and types, because they are marshaled field by field
    ''' into unmanaged memory.
    ''' </summary>
    Private Structure WINTRUST_FILE_INFO
        Public cbStruct As UInt32
        <MarshalAs(UnmanagedType.LPWStr)> Public pcwszFilePath As String
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    Private Structure WINTRUST_DATA
        Public cbStruct As UInt32
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As UInt32
        Public fdwRevocationChecks As UInt32
        Public dwUnionChoice As UInt32
        Public pFile As IntPtr
        Public dwStateAction As UInt32
        Public hWVTStateData As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public pwszURLReference As String
        Public dwProvFlags As UInt32
        Public dwUIContext As UInt32
    End Structure

    ''' <summary>
    ''' Returns 0 only when the file is trusted. Any other value is an error code.
    ''' </summary>
    <DllImport("wintrust.dll", EntryPoint:="WinVerifyTrust", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function WinVerifyTrust(hwnd As IntPtr, ByRef pgActionID As Guid, pWVTData As IntPtr) As Integer
    End Function

    ' WINTRUST_ACTION_GENERIC_VERIFY_V2, returns trusted only when the certificate chain is valid
    Private Shared ReadOnly ActionGenericVerifyV2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")
    Private Const WTD_UI_NONE As UInt32 = 2
    Private Const WTD_REVOKE_WHOLECHAIN As UInt32 = 1
    Private Const WTD_CHOICE_FILE As UInt32 = 1
    Private Const WTD_STATEACTION_VERIFY As UInt32 = 1
    Private Const WTD_STATEACTION_CLOSE As UInt32 = 2
    ''' <summary>
    ''' Revocation checking uses only cached URL data and does not fetch over the network.
    ''' </summary>
    Private Const WTD_CACHE_ONLY_URL_RETRIEVAL As UInt32 = 4096

    Public Sub New(context As IControllerContext)
        _context = context
    End Sub

    Private ReadOnly Property Log As IServiceLog
        Get
            Return _context.Log
        End Get
    End Property

    ' Takes a freshly built dnetc executable from the upload endpoint. The body is
    ' copied into a temporary file next to the staged path. The hash announced by the
    ' request decides whether the file may become the staged update that the updateme
    ' logic is then allowed to swap into place.
    Public Sub Receive(ctx As RequestContext, argument As String)
        If Not String.Equals(ctx.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(ctx.HttpMethod, "PUT", StringComparison.OrdinalIgnoreCase) Then
            ctx.SendError("Send the new executable as the body of a POST or PUT", HttpStatusCode.MethodNotAllowed)
            Exit Sub
        End If

        Dim expectedHash = ReadHashArgument(argument)
        ' 64 hex characters are the 32-byte digest. Non-hex input never equals the lowercase
        ' hex from Sha256, so Verify rejects it.
        If expectedHash.Length <> 64 Then
            ctx.SendError("Give the expected hash: upload?sha256=<64 hex characters>", HttpStatusCode.BadRequest)
            Exit Sub
        End If

        ' The temp file is the same for every upload, so only one upload may write it
        ' at a time. A second upload submitted while the first is hashed and verified
        ' gets a clear answer instead of clearing the file the other request still uses.
        If Not Monitor.TryEnter(_sync, TimeSpan.FromSeconds(1)) Then
            ctx.SendError("An upload is already in progress", HttpStatusCode.Conflict)
            Exit Sub
        End If

        Try
            ReceiveLocked(ctx, expectedHash)
        Finally
            Monitor.Exit(_sync)
        End Try
    End Sub

    Private Sub ReceiveLocked(ctx As RequestContext, expectedHash As String)
        Dim sIncoming As String = SelfUpdate.StagedUpdatePath & ".incoming"
        Try
            Dim bytes As Long
            Dim signatureFault As String

            ' FileShare.None keeps other readers off the file while the body is written.
            Using dest As New FileStream(sIncoming, FileMode.Create, FileAccess.Write, FileShare.None)
                bytes = ctx.CopyBodyTo(dest, MaxUploadBytes)
            End Using

            ' A negative count means the limit was hit, the truncated file is never kept
            If bytes < 0 Then
                Discard(sIncoming)
                ctx.SendError("Upload exceeds " & (MaxUploadBytes \ 1024) & " KB", HttpStatusCode.RequestEntityTooLarge)
                Exit Sub
            ElseIf bytes = 0 Then
                Discard(sIncoming)
                ctx.SendError("Empty body", HttpStatusCode.BadRequest)
                Exit Sub
            End If

            ' Hash and signature are only checked after the dispose flushed the whole
            ' body to disk, so the completed bytes are what gets authenticated.
            signatureFault = Verify(sIncoming, expectedHash)
            If signatureFault IsNot Nothing Then
                Discard(sIncoming)
                Log.Write(ctx.ClientIp & " :: update upload rejected: " & signatureFault)
                ctx.SendError(signatureFault, HttpStatusCode.BadRequest)
                Exit Sub
            End If

            ' Overwrites any previously staged update. This line is reached only after Verify
            ' returned Nothing.
            File.Copy(sIncoming, SelfUpdate.StagedUpdatePath, True)
            Discard(sIncoming)
            ' Only the first 16 hex characters of the hash are logged.
            Log.Write(ctx.ClientIp & " :: update staged, " & bytes & " bytes, sha256 " & expectedHash.Substring(0, 16) & "...")
            ctx.SendObject(New Dictionary(Of String, String) From {{"Message", "Update staged and verified. Send updateme to apply it."}, {"Bytes", bytes.ToString()}, {"Error", ""}}, HttpStatusCode.OK)

        Catch ex As Exception
            ' Any failure removes the temp file. The staged file is replaced only if the copy
            ' itself ran.
            Discard(sIncoming)
            Log.WriteError(ex, "UpdatePackage.Receive")
            ctx.SendError("Upload failed, check log book", HttpStatusCode.InternalServerError)
        End Try
    End Sub

    ' Accepts the hash either as the bare argument or as sha256=<hash>, dashes are ignored
    Private Shared Function ReadHashArgument(argument As String) As String
        If String.IsNullOrEmpty(argument) Then Return ""

        For Each part In argument.Split("&"c)
            ' Splits at the first "=" only, so the value part stays whole.
            Dim keyValue = part.Split({"="c}, 2)
            If keyValue.Length = 2 AndAlso String.Equals(keyValue(0).Trim(), "sha256", StringComparison.OrdinalIgnoreCase) Then
                Return keyValue(1).Trim().Replace("-", "")
            End If
        Next

        ' Fallback for a bare hash, e.g. "AB-CD..." becomes "ABCD...".
        Return argument.Trim().Replace("-", "")
    End Function

    Private Sub Discard(sPath As String)
        Try
            If File.Exists(sPath) Then File.Delete(sPath)
        Catch ex As Exception
            Log.Write("UpdatePackage: could not remove " & sPath & ": " & ex.Message)
        End Try
    End Sub

    ' Gives the final decision before updateme. Returns Nothing when the file may run, a
    ' reason for rejection otherwise. The hash comparison is skipped only when no hash
    ' is given, the signature check runs either way.
    Public Function Verify(sPath As String, expectedHash As String) As String
        If Not File.Exists(sPath) Then Return "Staged file is missing"

        Dim actualHash = Sha256(sPath)
        If actualHash Is Nothing Then Return "Could not hash the staged file"

        ' expectedHash must be "" rather than Nothing to skip the hash check, because .Length
        ' is read. Case is ignored since Sha256 returns lowercase.
        If expectedHash.Length > 0 AndAlso Not String.Equals(actualHash, expectedHash, StringComparison.OrdinalIgnoreCase) Then
            Return "SHA-256 mismatch: expected " & expectedHash & ", got " & actualHash
        End If

        Dim signatureFault = VerifySignature(sPath)
        If signatureFault IsNot Nothing Then Return signatureFault

        Return Nothing
    End Function

    Public Shared Function Sha256(sPath As String) As String
        Try
            Using stream As FileStream = File.OpenRead(sPath)
                Using hash As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                    Dim array = hash.ComputeHash(stream)
                    Dim sb = New StringBuilder(array.Length * 2)
                    For Each b In array
                        ' Two lowercase hex digits per byte, so 32 bytes give 64 characters.
                        sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
                    Next
                    Return sb.ToString()
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' The uploaded file must carry a valid signature, and that signature must come from
    ' the same publisher certificate that signed the running build.
    Private Function VerifySignature(sPath As String) As String
        Dim result = WinVerifyTrustFile(sPath)
        ' A result of -1 from WinVerifyTrustFile's catch shows here as FFFFFFFF.
        If result <> 0 Then Return "Authenticode check failed (0x" & result.ToString("X8") & ")"

        Dim uploaded = SignerThumbprint(sPath)
        If uploaded Is Nothing Then
            Return "Uploaded file carries no readable certificate"
        End If

        ' When there is no entry assembly, ?. yields Nothing, SignerThumbprint returns Nothing
        ' and the upload is rejected.
        Dim publisher = SignerThumbprint(System.Reflection.Assembly.GetEntryAssembly()?.Location)
        If publisher Is Nothing Then
            Log.Write("UpdatePackage: running executable is unsigned, there is no publisher to compare the upload with")
            Return "Running executable is unsigned, the publisher of the upload cannot be confirmed"
        End If

        If Not String.Equals(uploaded, publisher, StringComparison.OrdinalIgnoreCase) Then
            Return "Signed by a different publisher than the running executable"
        End If

        Return Nothing
    End Function

    Private Shared Function SignerThumbprint(sPath As String) As String
        If String.IsNullOrEmpty(sPath) Then Return Nothing
        Try
            ' CreateFromSignedFile throws on a file without a signature, and the catch turns
            ' that into Nothing.
            Using cert As New X509Certificate2(X509Certificate.CreateFromSignedFile(sPath))
                Return cert.Thumbprint
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Standard two phase call of WinVerifyTrust, the trust state is always closed again
    ' after the verify call and the unmanaged memory is always freed
    Private Shared Function WinVerifyTrustFile(sPath As String) As Integer
        Dim fileInfo = New WINTRUST_FILE_INFO With {
            .cbStruct = CUInt(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO))),
            .pcwszFilePath = sPath,
            .hFile = IntPtr.Zero,
            .pgKnownSubject = IntPtr.Zero
        }

        Dim filePtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO)))
        Dim dataPtr As IntPtr = IntPtr.Zero

        Try
            ' False because the block is freshly allocated and holds no earlier data to
            ' release.
            Marshal.StructureToPtr(fileInfo, filePtr, False)

            Dim wtd = New WINTRUST_DATA With {
                .cbStruct = CUInt(Marshal.SizeOf(GetType(WINTRUST_DATA))),
                .dwUIChoice = WTD_UI_NONE,
                .fdwRevocationChecks = WTD_REVOKE_WHOLECHAIN,
                .dwUnionChoice = WTD_CHOICE_FILE,
                .pFile = filePtr,
                .dwStateAction = WTD_STATEACTION_VERIFY,
                .dwProvFlags = WTD_CACHE_ONLY_URL_RETRIEVAL
            }

            dataPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_DATA)))
            Marshal.StructureToPtr(wtd, dataPtr, False)

            Dim res = WinVerifyTrust(IntPtr.Zero, ActionGenericVerifyV2, dataPtr)

            ' Reads the structure back because the verify call stored hWVTStateData in native
            ' memory, and the close call needs that handle.
            wtd = CType(Marshal.PtrToStructure(dataPtr, GetType(WINTRUST_DATA)), WINTRUST_DATA)
            wtd.dwStateAction = WTD_STATEACTION_CLOSE
            ' True releases the string fields of the earlier marshaled copy before it is
            ' overwritten.
            Marshal.StructureToPtr(wtd, dataPtr, True)
            WinVerifyTrust(IntPtr.Zero, ActionGenericVerifyV2, dataPtr)

            Return res
        Catch ex As Exception
            ' Any managed exception maps to -1, which VerifySignature treats as a failed
            ' check.
            Return -1
        Finally
            If dataPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(dataPtr)
            If filePtr <> IntPtr.Zero Then
                ' DestroyStructure frees the native copy of the path that StructureToPtr made.
                Marshal.DestroyStructure(filePtr, GetType(WINTRUST_FILE_INFO))
                Marshal.FreeHGlobal(filePtr)
            End If
        End Try
    End Function
End Class
