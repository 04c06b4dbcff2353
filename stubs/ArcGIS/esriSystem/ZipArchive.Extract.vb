' Stand-in for the host's zip archive (esriSystem IZipArchive): the files of an archive taken out
' into a folder, as a compressed output file stored in a BLOB is read back.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IZipArchive
        Sub ExtractFiles(ByVal outputFolder As String)
    End Interface

    Partial Public Class ZipArchiveClass

        ''' <summary>Writes every file of the opened archive into the folder (made when missing),
        ''' under its own name.</summary>
        Public Sub ExtractFiles(ByVal outputFolder As String) Implements IZipArchive.ExtractFiles
            System.IO.Directory.CreateDirectory(outputFolder)
            Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(m_name)
                For Each entry As System.IO.Compression.ZipArchiveEntry In zip.Entries
                    If entry.Name = "" Then Continue For
                    System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, System.IO.Path.Combine(outputFolder, entry.Name), True)
                Next
            End Using
        End Sub
    End Class

End Namespace
