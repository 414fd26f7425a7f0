Imports System.IO
Imports System.IO.Compression

Namespace ZipDbClass
    ''' <summary>
    ''' The compressed byte form in which the version table travels to the update service and
    ''' back: the table and its schema as DataSet XML, gzipped.
    ''' </summary>
    Public Class DSClass
        Public Shared Function ZipDataTable(ByVal dt As DataTable) As Byte()
            ' A DataSet names a table that has no name, which WriteXml needs.
            Dim ds As New DataSet
            ds.Tables.Add(dt.Copy())
            Dim ms As New MemoryStream
            Using gz As New GZipStream(ms, CompressionMode.Compress)
                ds.WriteXml(gz, XmlWriteMode.WriteSchema)
            End Using
            Return ms.ToArray()
        End Function

        Public Shared Function UnZipDataTable(ByVal bData() As Byte) As DataTable
            Dim ds As New DataSet
            Using gz As New GZipStream(New MemoryStream(bData), CompressionMode.Decompress)
                ds.ReadXml(gz, XmlReadMode.ReadSchema)
            End Using
            Return ds.Tables(0)
        End Function
    End Class
End Namespace
