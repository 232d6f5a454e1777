' Compresses a byte array with GZip in memory and records the input and output sizes in the
' inherited CMP.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports ValraBex

Namespace Archive
Public Class Compressions
    Inherits ArchHelper
    Public Sub New()

    End Sub

    Public Function CompressByteArray(Ary() As Byte) As Byte()
        Dim RetAry() As Byte = Nothing
        Dim MS As New MemoryStream()
        Try
            CMP.InitCount = Ary.Length
            Dim Compr As New GZipStream(MS, CompressionMode.Compress)
            Compr.Write(Ary, 0, Ary.Length)
            Compr.Flush()
            Compr.Close()
            Compr.Dispose()
        Catch ex As Exception

        Finally
            ' Read after Close so the final GZip block is in MS; on an exception, whatever MS
            ' holds is returned.
            RetAry = MS.ToArray()
            CMP.OutCount = RetAry.Length
        End Try
        Return RetAry
    End Function
End Class
End Namespace
