' Stand-in for the RAR library that the updater calls as RARNET: only what the updater calls,
' the work handed to the SharpCompress package.

Public Class Decompressor

    Private ReadOnly m_archivePath As String

    Public Sub New(ByVal archivePath As String)
        m_archivePath = archivePath
    End Sub

    ' Unpacks every entry into destinationFolder, keeping its folders and overwriting files already there.
    Public Sub UnPackAll(ByVal destinationFolder As String)
        Using archive As RarArchive = RarArchive.Open(m_archivePath)
            For Each entry As RarArchiveEntry In archive.Entries
                If Not entry.IsDirectory Then
                    entry.WriteToDirectory(destinationFolder, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                End If
            Next
        End Using
    End Sub

End Class
