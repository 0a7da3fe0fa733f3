Namespace WebData
    Public Class Access
        ''' <summary>
        ''' Downloads the text at Url synchronously. Returns Nothing when the server cannot be
        ''' reached or answers with an error.
        ''' </summary>
        Public Function DownloadSync(ByVal Url As String) As String
            Try
                Using Client As New System.Net.WebClient
                    Return Client.DownloadString(Url)
                End Using
            Catch ex As System.Net.WebException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
