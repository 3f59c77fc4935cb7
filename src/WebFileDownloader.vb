''' <summary>
''' Downloads a file over HTTP; DownloadFileWithProgress raises events for its size, its progress and its end.
''' </summary>
Public Class WebFileDownloader

    ''' <summary>
    ''' All four events run on the caller's thread, in order: size, then progress, then complete. If
    ''' something goes wrong, failed is raised instead of complete.
    ''' </summary>
    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)

    ''' <summary>
    ''' This raises no events, and any exception goes straight to the caller.
    ''' </summary>
    Public Sub DownloadFile(ByVal URL As String, ByVal Location As String)
        Using client As New System.Net.WebClient()
            client.DownloadFile(URL, Location)
        End Using
    End Sub

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Try
            Using response As System.Net.WebResponse = System.Net.WebRequest.Create(URL).GetResponse()
                ' WebResponse reports -1 here when the server sends no length.
                RaiseEvent FileDownloadSizeObtained(response.ContentLength)
                Using source As System.IO.Stream = response.GetResponseStream(),
                      target As New System.IO.FileStream(Location, System.IO.FileMode.Create)
                    ' Each read takes at most 8192 bytes and raises one running total. A
                    ' 100000-byte file therefore gives at least 13 progress events, ending at
                    ' 100000.
                    Dim buffer(8191) As Byte
                    Dim iTotal As Long = 0
                    Dim iRead As Integer = source.Read(buffer, 0, buffer.Length)
                    Do While iRead > 0
                        target.Write(buffer, 0, iRead)
                        iTotal += iRead
                        RaiseEvent AmountDownloadedChanged(iTotal)
                        iRead = source.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
            End Using
            ' This is raised only after both streams are closed, so the file is complete on disk
            ' by then.
            RaiseEvent FileDownloadComplete()
        Catch ex As Exception
            ' Failures inside the handlers of the earlier events also end up here. Any file
            ' already created is left behind, and the exception is rethrown after the event.
            RaiseEvent FileDownloadFailed(ex)
            Throw
        End Try
    End Sub

End Class
