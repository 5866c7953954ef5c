''' <summary>
''' Reads and writes INI entries through the Windows kernel32 private-profile functions. Every
''' INIRead overload funnels into the four-argument form, passing Nothing for the key or section to
''' ask for name lists instead of a value. INIWrite and INIDelete both go through
''' WritePrivateProfileString, where a Nothing value removes a key and a Nothing key removes a whole
''' section.
''' </summary>
Friend Class MyINI

    '声明读写INI文件的API函数 
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

#Disable Warning CA1838 ' 避免在循环中使用 StringBuilder 类型的参数来调用 P/Invokes。
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#Enable Warning CA1838 ' 避免在循环中使用 StringBuilder 类型的参数来调用 P/Invokes。

    '读INI文件 

    Public Shared Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim Size
        Dim TmpS As String = ""
        ' A 1024-character buffer that the API fills in place; longer results come back cut to fit
        ' it.
        Dim TmpV As String = Space(1024)
        Size = GetPrivateProfileString(SectionName, KeyName, DefaultValue, TmpV, TmpV.Length, INIPath)
        ' Size is the count of characters copied, so the Substring drops the unused padding; zero
        ' leaves the result empty.
        If Size > 0 Then '判断是否成功
            TmpS = TmpV.Substring(0, Size)
        End If
        INIRead = TmpS

    End Function

    Public Shared Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String
        INIRead = INIRead(INIPath, SectionName, KeyName, "")
    End Function

    Public Shared Function INIRead(ByVal INIPath As String, ByVal SectionName As String) As String
        ' A Nothing key returns every key name in the section, separated by null characters.
        INIRead = INIRead(INIPath, SectionName, Nothing, "")
    End Function

    Public Shared Function INIRead(ByVal INIPath As String) As String
        ' A Nothing section returns every section name, separated by null characters.
        INIRead = INIRead(INIPath, Nothing, Nothing, "")
    End Function


    '写INI文件 

    Public Shared Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)

        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)

    End Sub

    '删除INI文件的内容
    Public Shared Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String)

        ' A Nothing value deletes just this key.
        WritePrivateProfileString(SectionName, KeyName, Nothing, INIPath)

    End Sub
    Public Shared Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String)

        ' A Nothing key deletes the whole section.
        WritePrivateProfileString(SectionName, Nothing, Nothing, INIPath)

    End Sub

End Class
