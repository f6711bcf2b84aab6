' Working replacement for the KNX datapoint type conversion (DPT_info.DPT_info.DPT_conversion):
' the KNX encodings of the datapoint types the KNX plug-in uses. Raw data is the payload bytes
' as decimal numbers separated by spaces.

Namespace DPT_info.DPT_info

    Public Class DPT_conversion

        Private Shared ReadOnly dayNames As String() = {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

        Public Function toDPT(dpt As String, value As Object) As String
            Select Case dpt
                Case "1.001"
                    Return If(CBool(value), "1", "0")
                Case "5.001"
                    ' 0..100 % scaled to one byte 0..255
                    Return CByte(Math.Round(CDbl(value) * 255 / 100, MidpointRounding.AwayFromZero)).ToString
                Case "9.001"
                    ' 2-byte float: value = 0.01 * M * 2^E, M a 12-bit signed mantissa, E 0..15
                    Dim m = Math.Round(CDbl(value) * 100, MidpointRounding.AwayFromZero)
                    Dim e = 0
                    While m < -2048 OrElse m > 2047
                        m = Math.Round(m / 2, MidpointRounding.AwayFromZero)
                        e += 1
                    End While
                    Dim mantissa = CInt(m) And &HFFF
                    Return Bytes(((mantissa And &H800) << 4) Or (e << 11) Or (mantissa And &H7FF), 2)
                Case "10.001"
                    ' "Monday, 9.5:7": day 1 = Monday .. 7 = Sunday in the top 3 bits with the hour, then minutes, seconds
                    Dim part = CStr(value).Split({", ", ".", ":"}, StringSplitOptions.None)
                    Dim day = Array.IndexOf(dayNames, part(0)) + 1
                    Return Bytes(((day << 5 Or CInt(part(1))) << 16) Or (CInt(part(2)) << 8) Or CInt(part(3)), 3)
                Case "11.001"
                    Dim d = CDate(value)
                    Return Bytes((d.Day << 16) Or (d.Month << 8) Or (d.Year - 2000), 3)
            End Select
            Throw New ArgumentException("Datapoint type " & dpt & " is not supported")
        End Function

        Public Function fromDPT(dpt As String, raw As Object, flag As Boolean) As Object
            Dim b = Array.ConvertAll(CStr(raw).Split(" "c), AddressOf Byte.Parse)
            Select Case dpt
                Case "1.001"
                    If b.Length = 1 Then Return (b(0) And 1).ToString
                Case "5.001"
                    If b.Length = 1 Then Return CInt(Math.Round(b(0) * 100 / 255, MidpointRounding.AwayFromZero))
                Case "9.001"
                    If b.Length = 2 Then
                        Dim word = (CInt(b(0)) << 8) Or b(1)
                        If word = &H7FFF Then Return -999.0 ' the invalid value
                        Dim mantissa = (word And &H7FF) - If((word And &H8000) <> 0, 2048, 0)
                        Return Math.Round(0.01 * mantissa * 2 ^ ((word >> 11) And &HF), 2)
                    End If
                Case Else
                    Throw New ArgumentException("Datapoint type " & dpt & " is not supported")
            End Select
            Throw New FormatException("Raw data [" & CStr(raw) & "] does not fit datapoint type " & dpt)
        End Function

        ' The value's lowest count bytes, most significant first.
        Private Shared Function Bytes(value As Integer, count As Integer) As String
            Return String.Join(" ", Enumerable.Range(0, count).Select(Function(i) (value >> (8 * (count - 1 - i))) And &HFF))
        End Function

    End Class

End Namespace
