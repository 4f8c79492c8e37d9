' Turns an encoded stream into plain bytes. After a fixed header, a flag byte selects DES
' decryption, deflate decompression, both in that order, or neither. Decrypted and inflated data
' go into two shared memory streams, so DecodeLocked serializes callers on a shared lock, and
' DecodeWithFallback retries without the lock when the host forbids locking. When the key bytes in
' the stream are all zero, _GetKey supplies a key from the running assembly's public key token.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Reflection


Namespace Bootstrap
    Friend Class StreamDecoder

        ''' <summary>
        ''' Guards the shared buffers below, because overlapping decodes would overwrite each
        ''' other's output.
        ''' </summary>
        Private Shared ReadOnly _syncObject As New Object
        ''' <summary>
        ''' Holds the decrypted bytes; it is reused across calls and rewound to position zero each
        ''' time.
        ''' </summary>
        Private Shared ReadOnly _InflateBuffer As MemoryStream = New MemoryStream(0)
        Private Shared ReadOnly _maxI As Integer = Integer.MaxValue
        Private Shared ReadOnly _minI As Integer = Integer.MinValue

        ''' <summary>
        ''' Holds the inflated bytes and is reused in the same way.
        ''' </summary>
        Private Shared ReadOnly _flateOut As MemoryStream = New MemoryStream(0)


        ''' <summary>
        ''' Returns the part of the full assembly name before the first comma, or the whole name
        ''' when there is no comma.
        ''' </summary>
        Private Shared Function _GetModuleName(ByVal assembly As System.Reflection.Assembly) As String
            Dim moduleName As String = assembly.FullName
            Dim i As Integer = moduleName.IndexOf(","c)

            If (i >= 0) Then
                moduleName = moduleName.Substring(0, i)
            End If

            Return moduleName
        End Function


        Private Shared Function _GetKey(ByVal assembly As System.Reflection.Assembly) As Byte()
            Try
                Dim fulln As String = assembly.FullName
                ' Both spellings are tried because the token label may appear in either case.
                Dim i As Integer = fulln.IndexOf("PublicKeyToken=")

                If (i < 0) Then
                    i = fulln.IndexOf("publickeytoken=")
                End If

                If (i < 0) Then

                    Return Nothing
                End If

                ' Skips the 15 characters of the label so i points at the token value.
                i += 15

                ' A value starting with n stands for a null token, so there is no key.
                If (fulln.Chars(i) = "n"c) OrElse (fulln.Chars(i) = "N"c) Then

                    Return Nothing
                End If

                ' Sixteen hex digits make eight bytes. Reversing the BitConverter output on
                ' little-endian hardware puts them in text order, so "0102030405060708" yields
                ' bytes 01 through 08. A short or malformed value throws, and the method returns
                ' Nothing.
                Dim l As Long = Long.Parse(fulln.Substring(i, 16), System.Globalization.NumberStyles.HexNumber)
                Dim a As Byte() = System.BitConverter.GetBytes(l)

                System.Array.Reverse(a)
                Return a
            Catch

                ' swallow this error.
            End Try

            Return Nothing
        End Function

        Friend Shared Function DecodeLocked(ByVal istream As Stream) As Byte()
            SyncLock _syncObject
                Return DecodeStream(97L, istream)
            End SyncLock
        End Function


        Friend Shared Function DecodeWithFallback(ByVal magicKey As Long, ByVal istream As Stream) As Byte()
            Try
                Return DecodeLocked(istream)

            Catch sphe As System.Security.HostProtectionException
                Return DecodeStream(97L, istream)
            End Try
        End Function


        Friend Shared Function DecodeStream(ByVal magicKey As Long, ByVal istream As Stream) As Byte()
            Dim xstream As Stream = istream
            Dim ms As MemoryStream = Nothing

            ' The first three header bytes are skipped unread.
            For i As Integer = 1 To 3

                istream.ReadByte()

            Next


            Dim flags As UShort = CUShort(istream.ReadByte())
            ' The flag byte is stored inverted. For example, a stored 0xF5 becomes 0xFF0A after
            ' Not, which has both the 0x2 (decrypt) and 0x8 (inflate) bits set.
            flags = Not flags


            If (flags And &H2) <> 0 Then

                Dim des As New DESCryptoServiceProvider
                Dim biv(7) As Byte
                ' After the flag byte the layout is an 8-byte IV, then an 8-byte key, then the
                ' cipher text.
                Dim nr As Integer = istream.Read(biv, 0, 8)
                des.IV = biv


                Dim key(7) As Byte
                nr = istream.Read(key, 0, 8)
                Dim keyIsAllZero As Boolean = True

                For Each b As Byte In key

                    If (b <> 0) Then
                        keyIsAllZero = False

                        Exit For
                    End If

                Next

                ' In that case the key comes from the executing assembly's public key token.
                If keyIsAllZero Then
                    key = _GetKey(System.Reflection.Assembly.GetExecutingAssembly)
                End If

                des.Key = key

                If _InflateBuffer Is Nothing Then
                    If _maxI = Integer.MaxValue Then
                        _InflateBuffer.Capacity = (CInt(istream.Length))
                    Else
                        _InflateBuffer.Capacity = (_maxI)
                    End If
                End If

                _InflateBuffer.Position = 0

                Dim xform As ICryptoTransform = des.CreateDecryptor()
                Dim blocksize As Integer = xform.InputBlockSize
                Dim outBuf As Byte() = New Byte(xform.OutputBlockSize - 1) {}
                Dim inBuf As Byte() = New Byte(xform.InputBlockSize - 1) {}
                Dim n As Integer
                Dim k As Integer = CInt(istream.Position)


                ' Every full block except the last goes through TransformBlock. For example, with
                ' cipher text starting at position 20 in a 44-byte stream, the blocks at 20 and 28
                ' are handled here and the block at 36 is left over, because 36 + 8 is not less
                ' than 44.
                While k + blocksize < istream.Length
                    istream.Read(inBuf, 0, blocksize)
                    Dim outCount As Integer = xform.TransformBlock(inBuf, 0, blocksize, outBuf, 0)
                    _InflateBuffer.Write(outBuf, 0, outCount)
                    k += blocksize
                End While


                n = istream.Read(inBuf, 0, CInt(istream.Length - k))
                ' The last piece goes through TransformFinalBlock, which also handles padding, so
                ' it must not be fed through the loop.
                Dim chunk As Byte() = xform.TransformFinalBlock(inBuf, 0, CInt(istream.Length - k))
                _InflateBuffer.Write(chunk, 0, chunk.Length)
                ' The decrypted buffer becomes the input for the inflate step.
                xstream = _InflateBuffer
                xstream.Position = 0
                ms = _InflateBuffer
            End If

            If (flags And &H8) <> 0 Then

                If _flateOut Is Nothing Then

                    If _minI = Integer.MinValue Then
                        _flateOut.Capacity = (CInt(xstream.Length)) * 2
                    Else

                        _flateOut.Capacity = _minI

                    End If

                End If

                _flateOut.Position = (0L)
                Dim deflate1 As System.IO.Compression.DeflateStream = New DeflateStream(xstream, CompressionMode.Decompress)
                Dim WriteBuffSize As Integer = 1000
                Dim buffer As Byte() = New Byte(WriteBuffSize - 1) {}
                Dim n As Integer

                ' Reads in 1000-byte chunks and stops once a read returns fewer bytes than that.
                Do
                    n = deflate1.Read(buffer, 0, WriteBuffSize)

                    If n > 0 Then
                        _flateOut.Write(buffer, 0, n)
                    End If

                Loop While (n >= WriteBuffSize)

                ' ms ends up holding the output of the last step performed.
                ms = _flateOut
            End If

            If ms IsNot Nothing Then
                Return ms.ToArray()
            End If

            ' With neither flag set, the bytes after the header are returned as they stand. A VB
            ' array bound is the upper index, so the array size is Length minus Position.
            Dim buf As Byte() = New Byte(CInt(istream.Length - istream.Position - 1)) {}
            istream.Read(buf, 0, buf.Length)

            Return buf
        End Function
    End Class
End Namespace
