' Low-level stream helpers for PolyFileWriter. They write raw bytes, floats and three-float
' vectors into a MemoryStream, patch fixed-width hex fields in place, and turn byte buffers back
' into vectors in several numeric formats. LoadTextStream builds a text stream from a file's
' leading header lines and keeps it in the shared fields _cachedStream, _cachedSource and
' _cachedEndSegment. Text on both the read and write side goes through the same _textEncoding
' field. The byte helpers at the end split a byte into base-5 digits and rebuild a byte from them.
Option Compare Text

Imports System.Text
Imports OpenTK
Imports System.IO

Namespace BraveRia
Partial Public Class PolyFileWriter
    Private Sub WriteBytes(ByRef theStream As System.IO.MemoryStream, ByVal buff() As Byte)
        theStream.Write(buff, 0, buff.Length)
    End Sub
    ''' <summary>
    ''' Each value goes to WriteFloat in array order, so the layout is whatever that method writes,
    ''' one value after another.
    ''' </summary>
    Private Sub WriteFloats(ByRef theStream As System.IO.MemoryStream, ByVal buff() As Single)
        For Each f As Single In buff
            WriteFloat(theStream, f)
        Next
    End Sub
    ''' <summary>
    ''' Writes 12 bytes, X then Y then Z, each in BitConverter's platform byte order, which is the
    ''' layout ReadSingleVector3 reads back.
    ''' </summary>
    Private Sub WriteVector3(ByRef theStream As System.IO.MemoryStream, ByVal theValue As Vector3)
        Dim f() As Byte
        f = BitConverter.GetBytes(theValue.X)
        theStream.Write(f, 0, 4)
        f = BitConverter.GetBytes(theValue.Y)
        theStream.Write(f, 0, 4)
        f = BitConverter.GetBytes(theValue.Z)
        theStream.Write(f, 0, 4)
    End Sub
    ''' <summary>
    ''' Writes value at position as a run of hex digits, most significant first. Each byte gives
    ''' two digits, e.g. 0x1A2B with 8 digits gives "00001A2B". digits must be an even number from 2
    ''' to 16.
    ''' </summary>
    Private Sub WriteHexLongAt(ByRef theStream As System.IO.MemoryStream, ByVal value As Long, ByVal position As Long, ByVal digits As Integer)
        Dim bytes() As Byte
        bytes = BitConverter.GetBytes(value)
        Dim text As New System.Text.StringBuilder
        Dim j As Integer
        ' BitConverter lists a Long's bytes in platform order. On a little-endian machine index 0
        ' is the lowest byte, so counting down from digits\2-1 emits the high byte first. Hex
        ' drops leading zeros, so PadLeft turns a byte such as 0x0A into "0A".
        For j = digits \ 2 - 1 To 0 Step -1
            text.Append(Hex(bytes(j)).PadLeft(2, "0"c))
        Next
        bytes = _textEncoding.GetBytes(text.ToString)
        ' Overwrites text already at position, then restores the stream's own position so later
        ' writes carry on where they were.
        Dim savedPosition As Long = theStream.Position
        theStream.Position = position
        Dim UBnd As Integer = bytes.Length - 1
        For j = 0 To UBnd
            theStream.WriteByte(bytes(j))
        Next
        theStream.Position = savedPosition
    End Sub
    Private Function LoadTextStream(ByVal Path As String, Optional ByVal appendEndSegment As Boolean = True) As System.IO.MemoryStream
        Dim NewSegLine As String
        ' Returns the same cached instance, rewound, for the same path and end-segment choice.
        ' Option Compare Text makes the path match case-insensitive.
        If _cachedSource = Path AndAlso _cachedEndSegment = appendEndSegment AndAlso _cachedStream IsNot Nothing AndAlso _cachedStream.Length > 0 Then
            _cachedStream.Position = 0 'Start at beginning of file
            Return _cachedStream
        End If

        Dim buff(0 To 0) As Byte
        Dim result As New System.IO.MemoryStream
        Dim CurLine As String
        Dim NumChars As Integer = MyBRFSTandardSegment.Length
        Dim PatternMatch As String = MyBRFSTandardSegment.ToLowerInvariant
        Try
            Using SR As New System.IO.StreamReader(LoadFileAsStream(Path), _textEncoding)
                'Step one-process each line
                Do
                    CurLine = SR.ReadLine
                    ' Only the leading run of lines starting with MyBRFSTandardSegment is kept,
                    ' compared case-insensitively. The first line that does not match ends the
                    ' loop and is dropped along with the rest of the file.
                    If Mid(CurLine, 1, NumChars).ToLowerInvariant <> PatternMatch Then
                        Exit Do
                    End If
                    ' ReadLine strips line endings, so every kept line is re-terminated with CRLF
                    ' whatever the source used.
                    buff = _textEncoding.GetBytes(CurLine & vbCrLf)
                    result.Write(buff, 0, buff.Length)
                Loop Until SR.EndOfStream
            End Using
        Catch ex As Exception
            ' The exception is rethrown unchanged, so the cache fields keep their earlier values
            ' when reading fails.
            Throw
        End Try
        If appendEndSegment Then
            NewSegLine = BRFEndSegment
            buff = _textEncoding.GetBytes(NewSegLine & vbCrLf)
            result.Write(buff, 0, buff.Length)
        End If
        ' Callers get the cached instance itself, so reading it moves a shared position. A
        ' zero-length result, for example no header lines with appendEndSegment False, is stored
        ' but never reused, because the cache check needs Length > 0.
        result.Position = 0
        _cachedStream = result
        _cachedSource = Path
        _cachedEndSegment = appendEndSegment
        Return _cachedStream
    End Function
    ''' <summary>
    ''' Only the first byte of each 4-byte slot (offsets 0, 4 and 8) is read and scaled to 0..1. For
    ''' example, 255 gives 1.0 and 51 gives 0.2.
    ''' </summary>
    Private Function ReadNormalizedVector3(ByVal buff() As Byte) As Vector3
        Dim result As New Vector3
        result.X = buff(0) / 255.0
        result.Y = buff(4) / 255.0
        result.Z = buff(8) / 255.0
        Return result
    End Function
    ''' <summary>
    ''' Reads three 2-byte half-precision values at offsets 0, 2 and 4, so buff needs at least 6
    ''' bytes.
    ''' </summary>
    Private Function ReadHalfVector3(ByVal buff() As Byte) As Vector3
        Dim result As Vector3

        Dim hx As Half = Half.FromBytes(buff, 0)
        Dim hy As Half = Half.FromBytes(buff, 2)
        Dim hz As Half = Half.FromBytes(buff, 4)
        result = New Vector3(hx.ToSingle, hy.ToSingle, hz.ToSingle)
        Return result
    End Function
    Private Function ReadSingleVector3(ByVal buff() As Byte) As Vector3
        Dim result As Vector3

        Dim hx As Single = BitConverter.ToSingle(buff, 0)
        Dim hy As Single = BitConverter.ToSingle(buff, 4)
        Dim hz As Single = BitConverter.ToSingle(buff, 8)
        result = New Vector3(hx, hy, hz)
        Return result
    End Function
    ''' <summary>
    ''' Reads 24 bytes as three Doubles and narrows each with CSng, so precision beyond Single is
    ''' lost.
    ''' </summary>
    Private Function ReadDoubleVector3(ByVal buff() As Byte) As Vector3
        Dim result As Vector3

        Dim hx As Double = BitConverter.ToDouble(buff, 0)
        Dim hy As Double = BitConverter.ToDouble(buff, 8)
        Dim hz As Double = BitConverter.ToDouble(buff, 16)
        result = New Vector3(CSng(hx), CSng(hy), CSng(hz))
        Return result
    End Function
    ''' <summary>
    ''' Each non-overlapping block of bytesPerValue bytes gives one weighted sum. For example, 9
    ''' bytes with bytesPerValue 3 give 3 results. buff.Length must be a multiple of bytesPerValue.
    ''' </summary>
    Private Function ComputeConvolution(ByVal buff() As Byte, ByVal bytesPerValue As Integer, ByVal valueCount As Integer) As Integer()
        Dim result(0 To valueCount - 1) As Integer
        Dim i, k As Integer
        Dim j As Integer = 0
        Dim LastI As Integer = buff.Length - 1
        ' j counts blocks, so valueCount must be at least buff.Length / bytesPerValue, and
        ' _filterCoefficients needs bytesPerValue entries. For example, bytes 1,2,3 with
        ' coefficients 4,5,6 give 4+10+18 = 32.
        For i = 0 To LastI Step bytesPerValue
            result(j) = 0
            For k = 0 To bytesPerValue - 1
                result(j) += buff(i + k) * _filterCoefficients(k)
            Next k
            j += 1
        Next i
        Return result
    End Function
    ''' <summary>
    ''' Same split as the overload below, with the top digit discarded.
    ''' </summary>
    Private Function SplitIndex(ByVal buff As Byte, ByRef L As Integer, ByRef R As Integer) As Integer
        Dim result As Integer
        Return SplitIndex(buff, L, R, result)
    End Function
    ''' <summary>
    ''' Reads buff as debugval*25 + L*5 + R and returns L*R. For 87: debugval 3, R 2, L =
    ''' (87-75-2)\5 = 2, result 4.
    ''' </summary>
    Private Function SplitIndex(ByVal buff As Byte, ByRef L As Integer, ByRef R As Integer, ByRef debugval As Integer) As Integer
        debugval = buff \ 25
        R = buff Mod 5

        L = (buff - debugval * 25 - R) \ 5
        Return L * R
    End Function
    ''' <summary>
    ''' L and R in 0..4 give 126..150, below 255, so Mod leaves the sum unchanged.
    ''' </summary>
    Private Function HashByte(ByVal L As Integer, ByVal R As Integer) As Byte
        Return (126 + L * 5 + R) Mod 255
    End Function
    ''' <summary>
    ''' Fed SplitIndex's outputs it rebuilds the byte for inputs below 255, e.g. 3*25 + 2*5 + 2 =
    ''' 87.
    ''' </summary>
    Private Function HashByte(ByVal L As Integer, ByVal R As Integer, ByVal RxL As Integer) As Byte
        Return (RxL * 25 + L * 5 + R) Mod 255
    End Function
End Class
End Namespace
