Imports System.Reflection

''' <summary>
''' Version and time helpers shared by the three parts (linked into each).
''' </summary>
Public Module modInfo

    ''' <summary>
    ''' The version of the part this module is built into: Major.Minor.Build, or all four parts
    ''' when Full is True.
    ''' </summary>
    Public Function VersionX(Optional ByVal Full As Boolean = False) As String
        Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
        Return If(Full, v.ToString(), v.ToString(3))
    End Function

    ''' <summary>The file version a file carries, or Nothing when it carries none.</summary>
    Public Function GetFileVersionInfo(ByVal FilePath As String) As String
        Return FileVersionInfo.GetVersionInfo(FilePath).FileVersion
    End Function

    ''' <summary>
    ''' When MS is True, iTime is taken as milliseconds, otherwise as seconds. For example, 90061000
    ''' ms gives " 1D 1:01:01.0".
    ''' </summary>
    Public Function Clock(ByVal iTime As Long, Optional ByVal GiveDays As Boolean = True, Optional ByVal GiveWeeks As Boolean = True, Optional ByVal MS As Boolean = True, Optional ByVal GiveMs As Boolean = True) As String
        Dim days As Long, weeks As Long, months As String, Millisecs As Integer, hrs As Long, mins As Integer, secs As Integer


        months = ""

        weeks = 0

        days = 0

        Millisecs = 0

        If MS Then
            Millisecs = CInt(iTime Mod 1000)
            iTime = CLng(iTime / 1000)
        End If

        hrs = iTime \ 3600
        mins = CInt((iTime - hrs * 3600) \ 60)
        secs = CInt(iTime - hrs * 3600 - mins * 60)

        If GiveDays Then
            days = hrs \ 24
            hrs = hrs - (days * 24)
        End If

        ' Weeks come only from days, so without GiveDays no weeks or months appear. A month counts
        ' as 4 weeks, so 9 weeks shows "2 Months 1W".
        If GiveWeeks Then
            weeks = days \ 7
            days = days - (weeks * 7)
            months = CStr(weeks \ 4)

            If CDbl(months) = 0 Then
                months = ""
            Else
                weeks = CInt(weeks - (CDbl(months) * 4))
                months = months & " Months "
            End If
        End If

        Clock = months & (If(GiveWeeks And weeks > 0, weeks & "W" & If(weeks = 1, "", "s") & " ", " ")) & (If(GiveDays AndAlso days > 0, days & "D ", "")) & hrs & ":" & If(mins < 10, "0", "") & mins & ":" & If(secs < 10, "0", "") & secs & If(GiveMs, "." & Millisecs, "")
    End Function

End Module
