Imports System.IO
Imports System.Threading

''' <summary>
''' The first step to opening a buffer file
''' and getting the header level data is opening the file,
''' reading its header, and checking its length vs its expected
''' length, to make sure we don't try to load a file that's still being written.
'''
''' This class does that, resulting in a BufferReading per file.
''' </summary>
Public NotInheritable Class DnetcBufferSource
    Private Const HeaderBytes As Long = 32
    Private Const RecordBytes As Long = 176

    Private Const MaxAttempts As Integer = 4
    Private Const RetryDelayMs As Integer = 40

    ' Diagnostics writer the host can wire up (does not show UI).
    Public Property TraceWriter As Action(Of String) = Sub(m)
                                                       End Sub

    ''' <summary>
    ''' Open one buffer read-only and return its identity and header totals.
    ''' If the file is locked, too short for its header or still being written,
    ''' wait a moment and retry, up to a fixed number of attempts.
    '''
    ''' If that still fails, or the header is invalid, the reading
    ''' carries an error message. A missing file is reported through Exists.
    ''' </summary>
    Public Function Read(sPath As String) As BufferReading

        Dim oReading As New BufferReading With {.FilePath = sPath}

        If String.IsNullOrEmpty(sPath) Then
            oReading.ErrorMessage = "No buffer path given."
            Return oReading
        End If

        ' A missing file is not an error; it returns with Exists False and zero totals.
        If Not File.Exists(sPath) Then
            oReading.Exists = False
            Return oReading
        End If
        oReading.Exists = True

        ' Counting starts at 1, so there are four reads in total with at most three 40 ms sleeps,
        ' about 120 ms.
        Dim iAttempt As Integer = 1
        Dim oFileInfo As FileInfo
        Dim iFileLen As Long

        Do
            Try
                ' A fresh FileInfo is made on each attempt because Length is cached once read, so
                ' reusing one would miss growth.
                oFileInfo = New FileInfo(sPath)
                iFileLen = oFileInfo.Length

                If iFileLen < HeaderBytes Then
                    ' Can't possibly get the header back yet
                    If iAttempt = MaxAttempts Then
                        oReading.ErrorMessage = "Buffer file is shorter than its header."
                        Return oReading
                    Else
                        Thread.Sleep(RetryDelayMs)
                    End If
                Else
                    Dim oSummary = DnetcBufferFile.LoadSummaryFast(sPath)

                    ' A producer writes the record block before
                    ' bumping the packet count in the header.
                    Dim iPacketCount As Long = oSummary.PacketCount
                    ' This is computed in Long so the unsigned count times 176 cannot overflow;
                    ' for example, 3 packets need 32 + 528 = 560 bytes.
                    Dim iExpectedLen = HeaderBytes + (iPacketCount * RecordBytes)
                    ' A file longer than expected is accepted; only a shorter one is treated as
                    ' incomplete and retried.
                    If iFileLen < iExpectedLen Then
                        If iAttempt = MaxAttempts Then
                            oReading.ErrorMessage = $"Buffer file is mid-write ({iFileLen} of {iExpectedLen} bytes)."
                            Return oReading
                        Else
                            ' Give the producer another chance
                            Thread.Sleep(RetryDelayMs)
                        End If
                    Else
                        oReading.Packets = iPacketCount
                        oReading.StatsUnits = oSummary.TotalStatsUnits
                        Return oReading
                    End If
                End If
            Catch ex As IOException
                ' The writer holds the file exclusively here, so .NET
                ' raises an IOException while it's locked. Retry
                ' transient locks; a persistent failure makes this
                ' buffer reading unusable.
                If iAttempt = MaxAttempts Then
                    oReading.ErrorMessage = "Buffer file is locked: " & ex.Message
                    Return oReading
                Else
                    Thread.Sleep(RetryDelayMs)
                End If
            Catch ex As InvalidDataException
                ' Header read OK, validation failed, will not improve
                oReading.ErrorMessage = ex.Message
                Return oReading
            Catch ex As Exception
                ' Any other failure returns at once without retrying; only IOException and short
                ' lengths are retried.
                oReading.ErrorMessage = ex.Message
                Return oReading
            End Try

            iAttempt += 1
        Loop While iAttempt <= MaxAttempts

        Return oReading
    End Function

    ''' <summary>
    ''' Append the project extension to the base name unless it already ends with it,
    ''' and return the full path to that file in the client folder.
    ''' </summary>
    Public Shared Function BufferPath(clientPath As String,
                                      baseName As String,
                                      projectExtension As String) As String

        ' This returns an empty path instead of letting Path.Combine throw on null.
        If String.IsNullOrEmpty(clientPath) OrElse String.IsNullOrEmpty(baseName) Then
            Return String.Empty
        End If

        Dim fileName As String = baseName
        ' The check is case-insensitive, so "buff.EXT" with ".ext" is left as is instead of
        ' getting the extension twice.
        If Not String.IsNullOrEmpty(projectExtension) AndAlso
           Not fileName.EndsWith(projectExtension, StringComparison.OrdinalIgnoreCase) Then
            fileName &= projectExtension
        End If
        Return Path.Combine(clientPath, fileName)
    End Function

End Class
