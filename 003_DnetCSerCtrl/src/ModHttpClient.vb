' Module fields shared program-wide: one HttpClient reference and a list of IP-tagged messages.
Imports System.Net.Http
Module ModHttpClient

    ''' <summary>
    ''' Starts as Nothing, since this module never creates the client itself.
    ''' </summary>
    Public ClientHttp As HttpClient

    Public ReturnMessage As List(Of ClsReturnMessage) = New List(Of ClsReturnMessage)
    Class ClsReturnMessage

        Public IP As String
        Public Message As String

    End Class


End Module
