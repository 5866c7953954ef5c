Imports System.IO
Imports System.Text

''' <summary>
''' Reads the header of a client buffer file (.r72 / .og2). The header is 32 bytes,
''' little-endian: the magic "DNB1", a UInt32 packet count at offset 4 and a UInt64 total of
''' stats units at offset 8; the rest is zero. The 176-byte packet records follow it.
''' </summary>
Public NotInheritable Class DnetcBufferFile
    Private Const Magic As String = "DNB1"

    ''' <summary>
    ''' Reads only the header. An IOException (file locked by the client) is let through so the
    ''' caller can retry; a header that isn't one throws InvalidDataException.
    ''' </summary>
    Public Shared Function LoadSummaryFast(sPath As String) As BufferSummary
        Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim bHeader(31) As Byte
            If oStream.Read(bHeader, 0, 32) < 32 OrElse Encoding.ASCII.GetString(bHeader, 0, 4) <> Magic Then
                Throw New InvalidDataException("Buffer file has no valid header: " & sPath)
            End If
            Return New BufferSummary With {
                .PacketCount = BitConverter.ToUInt32(bHeader, 4),
                .TotalStatsUnits = BitConverter.ToUInt64(bHeader, 8)
            }
        End Using
    End Function
End Class
