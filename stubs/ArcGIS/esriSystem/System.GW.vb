' Stand-in for the host's ESRI.ArcGIS.esriSystem helpers used by the groundwater part: names,
' sets, variant arrays, statistics results, progress bars, memory blob
' streams and zip archives.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IName
        Function Open() As Object
    End Interface

    Partial Public Interface ISet
        ReadOnly Property Count As Integer
        Sub Add(ByVal unk As Object)
        Sub Remove(ByVal unk As Object)
        Sub RemoveAll()
        Function Find(ByVal unk As Object) As Boolean
        Function [Next]() As Object
        Sub Reset()
    End Interface

    ''' <summary>An unordered collection walked with Next after Reset.</summary>
    Partial Public Class SetClass
        Implements ISet

        Private ReadOnly m_items As New List(Of Object)
        Private m_pos As Integer

        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            If Not m_items.Contains(unk) Then m_items.Add(unk)
        End Sub

        Public Sub Remove(ByVal unk As Object) Implements ISet.Remove
            m_items.Remove(unk)
        End Sub

        Public Sub RemoveAll() Implements ISet.RemoveAll
            m_items.Clear()
        End Sub

        Public Function Find(ByVal unk As Object) As Boolean Implements ISet.Find
            Return m_items.Contains(unk)
        End Function

        Public Function [Next]() As Object Implements ISet.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function

        Public Sub Reset() Implements ISet.Reset
            m_pos = 0
        End Sub
    End Class

    Partial Public Interface IVariantArray
        ReadOnly Property Count As Integer
        Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal element As Object)
        Sub Insert(ByVal index As Integer, ByVal element As Object)
        Sub Remove(ByVal index As Integer)
        Sub RemoveAll()
    End Interface

    ''' <summary>An ordered list of values handed to a geoprocessing tool.</summary>
    Partial Public Class VarArray
        Implements IVariantArray

        Private ReadOnly m_items As New List(Of Object)

        Public ReadOnly Property Count As Integer Implements IVariantArray.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public Property Element(ByVal index As Integer) As Object Implements IVariantArray.Element
            Get
                Return m_items(index)
            End Get
            Set(ByVal value As Object)
                m_items(index) = value
            End Set
        End Property

        Public Sub Add(ByVal element As Object) Implements IVariantArray.Add
            m_items.Add(element)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal element As Object) Implements IVariantArray.Insert
            m_items.Insert(index, element)
        End Sub

        Public Sub Remove(ByVal index As Integer) Implements IVariantArray.Remove
            m_items.RemoveAt(index)
        End Sub

        Public Sub RemoveAll() Implements IVariantArray.RemoveAll
            m_items.Clear()
        End Sub
    End Class

    Partial Public Class VarArrayClass
        Inherits VarArray
    End Class

    Partial Public Interface IStatisticsResults
        ReadOnly Property Count As Integer
        ReadOnly Property Maximum As Double
        ReadOnly Property Minimum As Double
        ReadOnly Property Sum As Double
    End Interface

    Partial Public Interface IProgressBar
    End Interface

    Partial Public Interface IStepProgressor
        Inherits IProgressBar
    End Interface

    Partial Public Interface IMemoryBlobStream
        ReadOnly Property Size As Integer
        Sub LoadFromFile(ByVal fileName As String)
        Sub SaveToFile(ByVal fileName As String)
    End Interface

    ''' <summary>A stream of bytes held in memory, loaded from and saved to files.</summary>
    Partial Public Class MemoryBlobStreamClass
        Implements IMemoryBlobStream

        Public Property Bytes As Byte() = New Byte() {}

        Public ReadOnly Property Size As Integer Implements IMemoryBlobStream.Size
            Get
                Return Bytes.Length
            End Get
        End Property

        Public Sub LoadFromFile(ByVal fileName As String) Implements IMemoryBlobStream.LoadFromFile
            Bytes = System.IO.File.ReadAllBytes(fileName)
        End Sub

        Public Sub SaveToFile(ByVal fileName As String) Implements IMemoryBlobStream.SaveToFile
            System.IO.File.WriteAllBytes(fileName, Bytes)
        End Sub
    End Class

    Partial Public Interface IZipArchive
        Sub CreateArchive(ByVal archiveName As String)
        Sub OpenArchive(ByVal archiveName As String)
        Sub AddFile(ByVal fileName As String)
        Sub CloseArchive()
    End Interface

    ''' <summary>A zip archive on disk: files added go in under their own names.</summary>
    Partial Public Class ZipArchiveClass
        Implements IZipArchive

        Private m_name As String
        Private ReadOnly m_files As New List(Of String)

        Public Sub CreateArchive(ByVal archiveName As String) Implements IZipArchive.CreateArchive
            m_name = archiveName
            m_files.Clear()
        End Sub

        Public Sub OpenArchive(ByVal archiveName As String) Implements IZipArchive.OpenArchive
            m_name = archiveName
        End Sub

        Public Sub AddFile(ByVal fileName As String) Implements IZipArchive.AddFile
            m_files.Add(fileName)
        End Sub

        ''' <summary>Writes the archive: each file added, under its own name.</summary>
        Public Sub CloseArchive() Implements IZipArchive.CloseArchive
            If String.IsNullOrEmpty(m_name) Then Return
            Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.Open(m_name, If(System.IO.File.Exists(m_name), System.IO.Compression.ZipArchiveMode.Update, System.IO.Compression.ZipArchiveMode.Create))
                For Each f As String In m_files
                    System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, f, System.IO.Path.GetFileName(f))
                Next
            End Using
            m_files.Clear()
        End Sub
    End Class

End Namespace
