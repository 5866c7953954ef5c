''' <summary>
''' Adapts MyINI's INIRead and INIWrite to IIniFile, turning read exceptions and empty values into
''' the caller's default and ignoring write failures, so neither method passes an exception on.
''' </summary>
Public NotInheritable Class MyIniAdapter
    Implements IIniFile

    Public Function Read(sPath As String, section As String, key As String, defaultValue As String) As String Implements IIniFile.Read
        Try
            Dim value = MyINI.INIRead(sPath, section, key, defaultValue)
            Return If(String.IsNullOrEmpty(value), defaultValue, value)
        Catch
            Return defaultValue
        End Try
    End Function

    Public Sub Write(sPath As String, section As String, key As String, value As String) Implements IIniFile.Write
        Try
            MyINI.INIWrite(sPath, section, key, value)
        Catch
        End Try
    End Sub
End Class
