' ByteDecoder decodes one bit with an adaptive 11-bit probability, and RangeCoder.Decoder
' holds the range, the code and the stream that the bits are read from.
Friend Structure ByteDecoder
    Private Const kNumBitModelTotalBits As Int32 = 11
    Private Const kBitModelTotal As UInt32 = 1 << kNumBitModelTotalBits
    Private Const kNumMoveBits As Int32 = 5
    Private Const kTopValue As UInt32 = 1 << 24

    ''' <summary>
    ''' The probability, out of 2048, that the next bit is 0.
    ''' </summary>
    Private m_Prob As UInt32

    Public Sub Init()
        m_Prob = kBitModelTotal >> 1
    End Sub

    Public Function Decode(ByVal rangeDecoder As RangeCoder.Decoder) As UInt32
        ' Splits the range in proportion to m_Prob, so a fresh model on a full range gives a bound
        ' of 0x7FFFFC00.
        Dim bound As UInt32 = (rangeDecoder.Range >> kNumBitModelTotalBits) * m_Prob
        Dim bit As UInt32 = 0
        If (rangeDecoder.Code < bound) Then
            rangeDecoder.Range = bound
            ' Moves the probability 1/32 of the way toward its limit: 1024 becomes 1056 after a 0
            ' and 992 after a 1.
            m_Prob += (kBitModelTotal - m_Prob) >> kNumMoveBits
        Else
            rangeDecoder.Range -= bound
            rangeDecoder.Code -= bound
            m_Prob -= m_Prob >> kNumMoveBits
            bit = 1
        End If
        ' Shifts in bytes until Range is at least 2^24, which keeps precision for the next bound.
        While (rangeDecoder.Range < kTopValue)
            rangeDecoder.Range <<= 8
            rangeDecoder.Code = (rangeDecoder.Code << 8) Or CUInt(rangeDecoder.Stream.ReadByte())
        End While
        Return bit
    End Function
End Structure

Namespace RangeCoder
    Friend Class Decoder
        Public Range As UInt32
        Public Code As UInt32
        Public Stream As Stream

        Public Sub Init(ByVal stream As Stream)
            Me.Stream = stream
            Code = 0
            Range = &HFFFFFFFFUI
            ' After five 8-bit shifts the first byte has left the 32-bit code, so Code holds only
            ' the last four bytes.
            For I As Int32 = 1 To 5
                Code = (Code << 8) Or CUInt(stream.ReadByte())
            Next I
        End Sub
    End Class
End Namespace
