Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Frames a payload as one header byte (255 for GZip, 0 for raw), then the original byte count as a
''' 4-byte Int32, then the body. The Uncompress methods read the same layout back.
''' </summary>
Public Class BELMEVELCompression

    ''' <summary>
    ''' Each Compress call overwrites this from the input length, so the value given to the
    ''' constructor does not decide whether GZip is used.
    ''' </summary>
    Private Property UseCompression As Boolean

    Public Sub New(ByVal UseCompression As Boolean)
        Me.UseCompression = UseCompression
    End Sub

    Public Function CompressString(InputString As String) As Byte()

        Try
            ' Inputs under 200 characters go raw: a 150-character string becomes 1 + 4 + 150 = 155
            ' bytes.
            If InputString.Length < 200 Then
                UseCompression = False
            Else
                UseCompression = True
            End If

            Dim ms = New MemoryStream()
            ' UncompressString also uses Encoding.Default, so text round-trips only when both
            ' sides share the same default encoding.
            Dim data = System.Text.Encoding.Default.GetBytes(InputString)
            If UseCompression Then
                ms.WriteByte(255)
                BELMEVELCompressionBitWriter.WriteInt32(data.Length, ms)
                ' Closing the GZipStream flushes its final block and also closes ms.
                ' MemoryStream.ToArray still works after Close.
                Dim compressedzipStream As New GZipStream(ms, CompressionMode.Compress)
                compressedzipStream.Write(data, 0, data.Length)
                compressedzipStream.Close()
                ' When header plus GZip output exceeds the input length, the attempt is dropped
                ' and the data is re-framed raw with header 0.
                If ms.ToArray().Length > InputString.Length Then
                    ms.Close()
                    ms.Dispose()
                    ms = New MemoryStream()
                    ms.WriteByte(0)
                    BELMEVELCompressionBitWriter.WriteInt32(data.Length, ms)
                    ms.Write(data, 0, data.Length)
                    ms.Close()
                End If
            Else
                ms.WriteByte(0)
                BELMEVELCompressionBitWriter.WriteInt32(data.Length, ms)
                ms.Write(data, 0, data.Length)
                ms.Close()
            End If

            Return ms.ToArray()

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses the same framing and 200-byte threshold as CompressString, applied to raw bytes with no
    ''' text encoding.
    ''' </summary>
    Public Function CompressBytes(InputBytes As Byte()) As Byte()

        Try

            If InputBytes.Length < 200 Then
                UseCompression = False
            Else
                UseCompression = True
            End If

            Dim ms = New MemoryStream()
            If UseCompression Then
                ms.WriteByte(255)
                BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, ms)
                Dim compressedzipStream As New GZipStream(ms, CompressionMode.Compress)
                compressedzipStream.Write(InputBytes, 0, InputBytes.Length)
                compressedzipStream.Close()
                ' Example: 300 bytes that GZip expands to 320 give 325 framed bytes, which is over
                ' 300, so the output becomes 1 + 4 + 300 = 305 raw bytes.
                If ms.ToArray().Length > InputBytes.Length Then
                    ms.Close()
                    ms.Dispose()
                    ms = New MemoryStream()
                    ms.WriteByte(0)
                    BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, ms)
                    ms.Write(InputBytes, 0, InputBytes.Length)
                    ms.Close()
                End If
            Else
                ms.WriteByte(0)
                BELMEVELCompressionBitWriter.WriteInt32(InputBytes.Length, ms)
                ms.Write(InputBytes, 0, InputBytes.Length)
                ms.Close()
            End If
            Return ms.ToArray()

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reverses CompressString: it reads the header byte and stored length, inflates or copies that
    ''' many bytes, and decodes them with Encoding.Default.
    ''' </summary>
    Public Function UncompressString(CompressedBytes As Byte()) As String
        Try

            Dim ms = New MemoryStream(CompressedBytes)
            ms.Seek(0, SeekOrigin.Begin)
            ' Local header byte; it shadows the class property, which is not read here.
            Dim UseCompression As Byte = ms.ReadByte
            ' ReDim takes an upper bound, so the stored count is reduced by one. A stored 10 gives
            ' ReDim(9), a 10-element buffer; a stored 0 gives -1 and the empty result below.
            Dim length As Int32 = BELMEVELCompressionBitWriter.ReadInt32(ms) - 1

            If length >= 0 Then

                Dim SYSPROCOMMTEXTBytes As Byte() = Nothing
                If UseCompression = 255 Then
                    ReDim SYSPROCOMMTEXTBytes(length)

                    ' The GZipStream reads from ms's current position, just past the 5 header
                    ' bytes.
                    Dim decompressedzipStream As New GZipStream(ms, CompressionMode.Decompress)
                    BELMEVELCompressionBitWriter.ReadFully(decompressedzipStream, SYSPROCOMMTEXTBytes)
                    decompressedzipStream.Close()
                ElseIf UseCompression = 0 Then
                    ReDim SYSPROCOMMTEXTBytes(length)
                    ms.Read(SYSPROCOMMTEXTBytes, 0, length + 1)
                    ms.Close()

                Else
                    ' Any header other than 255 or 0 is treated as corrupt input.
                    Throw New Exception("The data block passed to the service is corrupt.")
                End If

                Return System.Text.Encoding.Default.GetString(SYSPROCOMMTEXTBytes)
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same layout as UncompressString but returns the bytes without decoding; a stored length of 0
    ''' yields an empty array rather than Nothing.
    ''' </summary>
    Public Function UncompressBytes(CompressedBytes As Byte()) As Byte()

        Try

            Dim ms = New MemoryStream(CompressedBytes)
            ms.Seek(0, SeekOrigin.Begin)
            Dim UseCompression As Byte = ms.ReadByte
            Dim length As Int32 = BELMEVELCompressionBitWriter.ReadInt32(ms) - 1

            If length >= 0 Then
                Dim SYSPROCOMMTEXTBytes As Byte() = Nothing
                If UseCompression = 255 Then
                    ReDim SYSPROCOMMTEXTBytes(length)

                    Dim decompressedzipStream As New GZipStream(ms, CompressionMode.Decompress)
                    BELMEVELCompressionBitWriter.ReadFully(decompressedzipStream, SYSPROCOMMTEXTBytes)
                    decompressedzipStream.Close()
                ElseIf UseCompression = 0 Then
                    ReDim SYSPROCOMMTEXTBytes(length)
                    ms.Read(SYSPROCOMMTEXTBytes, 0, length + 1)
                    ms.Close()

                Else
                    Throw New Exception("The data block passed to the service is corrupt.")
                End If

                Return SYSPROCOMMTEXTBytes
            Else
                Return New Byte() {}
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
''' <summary>
''' Reads and writes the 4-byte length field in BitConverter's machine byte order, so both ends must
''' share endianness.
''' </summary>
Public Module BELMEVELCompressionBitWriter


    ''' <summary>
    ''' Counterpart of WriteInt32; it consumes the four bytes after the header and leaves the stream
    ''' at the body.
    ''' </summary>
    Public Function ReadInt32(ByRef stream As System.IO.Stream) As Int32

        ' Allocate a temp buffer
        Dim tempBuffer As Byte() = New Byte(3) {}

        ' Read some bytes from the stream
        stream.Read(tempBuffer, 0, 4)

        ' Convert it to an integer
        Return BitConverter.ToInt32(tempBuffer, 0)

    End Function
    Public Sub ReadFully(ByVal stream As System.IO.Stream, ByVal buffer As Byte())

        ' One Read may return fewer bytes than asked for: read until the buffer is full or the stream ends
        Dim offset As Integer = 0
        Dim count As Integer = -1
        While offset < buffer.Length AndAlso count <> 0
            count = stream.Read(buffer, offset, buffer.Length - offset)
            offset += count
        End While

    End Sub
    Public Sub WriteInt32(value As Int32, ByRef stream As System.IO.Stream)
        stream.Write(BitConverter.GetBytes(value), 0, BitConverter.GetBytes(value).Length)
    End Sub

End Module
