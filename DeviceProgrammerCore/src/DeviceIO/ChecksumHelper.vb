Namespace DeviceIO
    Public NotInheritable Class ChecksumHelper
        ''' <summary>
        ''' Mode used by every overload that is not given a mode argument.
        ''' </summary>
        Private Shared DefaultMode As ChecksumMode = ChecksumMode.TwosComplement
        Private Sub New()

        End Sub
        Public Overloads Shared Function MakeChecksum(ByVal total As Integer) As Byte
            Return MakeChecksum(total, DefaultMode)
        End Function
        ''' <summary>
        ''' Only the low byte of total counts, so the result is the same for any total with the same
        ''' remainder modulo 256.
        ''' </summary>
        Public Overloads Shared Function MakeChecksum(ByVal total As Integer, ByVal mode As ChecksumMode) As Byte
            Select Case mode
                Case ChecksumMode.TwosComplement
                    ' The low byte is subtracted from 256, and the outer mask turns 256 into 0.
                    ' For example, total 0x1F3 has low byte 243, giving 13, while total 0x200 has
                    ' low byte 0, giving 256 and then 0. Without the outer mask, CByte(256) would
                    ' throw.
                    Return CByte((256 - (total And 255)) And 255)
                Case ChecksumMode.StraightAdd
                    Return CByte(total And 255)
            End Select
        End Function
        Public Overloads Shared Function MakeChecksum(ByVal buffer() As Byte) As Byte
            Return MakeChecksum(buffer, DefaultMode)
        End Function
        ''' <summary>
        ''' Every byte in the buffer is summed, including the last. An empty buffer sums to 0.
        ''' </summary>
        Public Overloads Shared Function MakeChecksum(ByVal buffer() As Byte, ByVal mode As ChecksumMode) As Byte
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            Dim acc As Integer
            For i As Integer = 0 To buffer.Length - 1
                acc += buffer(i)
            Next
            Return MakeChecksum(acc, mode)
        End Function
        Public Overloads Shared Sub FillChecksum(ByVal buffer() As Byte)
            FillChecksum(buffer, DefaultMode)
        End Sub
        Public Overloads Shared Sub FillChecksum(ByVal buffer() As Byte, ByVal mode As ChecksumMode)
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            Dim acc As Integer
            ' The loop stops one short of the end because the last byte is reserved for the
            ' checksum and is overwritten below. An empty buffer makes that index -1 and throws
            ' IndexOutOfRangeException.
            For i As Integer = 0 To buffer.Length - 2
                acc += buffer(i)
            Next
            buffer(buffer.Length - 1) = MakeChecksum(acc, mode)
        End Sub
        Public Overloads Shared Function ValidateChecksum(ByVal buffer() As Byte) As Boolean
            Return ValidateChecksum(buffer, DefaultMode)
        End Function
        Public Overloads Shared Function ValidateChecksum(ByVal buffer() As Byte, ByVal mode As ChecksumMode) As Boolean
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            Dim acc As Integer
            For i As Integer = 0 To buffer.Length - 2
                acc += buffer(i)
            Next
            ' As in FillChecksum, the sum leaves out the last byte, which must equal the checksum
            ' of the rest in either mode. For example, 0x10, 0x20 is filled with 0xD0 in two's
            ' complement mode and with 0x30 in StraightAdd mode.
            Return MakeChecksum(acc, mode) = buffer(buffer.Length - 1)
        End Function

        Public Enum ChecksumMode
            TwosComplement
            StraightAdd
        End Enum
    End Class
End Namespace
