' Decodes LZMA bit-tree symbols and tracks the coder state that chooses the next probability
' models. BitTreeDecoder keeps one ByteDecoder per tree node, starting at index 1, and each
' decoded bit moves node m to child 2m or 2m+1. LzmaStateMachine maps match lengths to
' length-state slots, and State records the recent mix of literals, matches and repeats.
#Region "Lzma"
Friend Structure BitTreeDecoder
    Private ReadOnly m_Decoders() As ByteDecoder
    Private ReadOnly m_NumBitLevels As Integer

    Public Sub Init()
        ' Node 0 is never reached, so only nodes 1 to 2^n-1 are reset.
        For I As UInt32 = 1 To (1UI << m_NumBitLevels) - 1
            m_Decoders(CInt(I)).Init()
        Next I
    End Sub

    ''' <summary>
    ''' Works like DecodeReverse, but on a slice of a shared array that begins at startIndex.
    ''' </summary>
    Public Shared Function ReverseDecode(ByVal decoders() As ByteDecoder, ByVal startIndex As UInt32,
                                         ByVal rangeDecoder As RangeCoder.Decoder, ByVal numBitLevels As Int32) As UInt32
        Dim m As UInt32 = 1
        Dim symbol As UInt32 = 0
        For bitIndex As Int32 = 0 To numBitLevels - 1
            Dim bit As UInt32 = decoders(CInt(startIndex + m)).Decode(rangeDecoder)
            m <<= 1
            m += bit
            symbol = symbol Or (bit << bitIndex)
        Next bitIndex
        Return symbol
    End Function

    Public Function Decode(ByVal rangeDecoder As RangeCoder.Decoder) As UInt32
        Dim m As UInt32 = 1
        For bitIndex As Int32 = m_NumBitLevels To 1 Step -1
            m = (m << 1) + m_Decoders(CInt(m)).Decode(rangeDecoder)
        Next bitIndex
        ' After n bits, m carries a leading 1 bit. For example, with n=3 and bits 1,0,1, m goes
        ' 1→3→6→13, and 13-8 gives 5.
        Return m - (1UI << m_NumBitLevels)
    End Function

    Public Function DecodeReverse(ByVal rangeDecoder As RangeCoder.Decoder) As UInt32
        Dim m As UInt32 = 1
        Dim symbol As UInt32 = 0
        For bitIndex As Int32 = 0 To m_NumBitLevels - 1
            Dim bit As UInt32 = m_Decoders(CInt(m)).Decode(rangeDecoder)
            m <<= 1
            m += bit
            ' The first bit read becomes the lowest bit of the symbol, though the tree walk still
            ' starts at the root.
            symbol = symbol Or (bit << bitIndex)
        Next bitIndex
        Return symbol
    End Function

    Public Sub New(ByVal numBitLevels As Integer)
        m_NumBitLevels = numBitLevels
        ReDim m_Decoders((1 << numBitLevels) - 1)
    End Sub
End Structure
#End Region

Friend MustInherit Class LzmaStateMachine

    Public Shared Function GetLenToPosState(ByVal len As UInt32) As UInt32
        len -= kMatchMinLen
        ' A length of 2 maps to 0, 3 to 1, 4 to 2, and 5 or more to 3.
        If (len < kNumLenToPosStates) Then
            Return len
        End If
        Return kNumLenToPosStates - 1UI
    End Function

#Region "State"
    Public Structure State
        Public Value As UInt32
        Public Sub UpdateLiteral()
            ' Values 0-6 mean the last packet was a literal. For example, a literal decoded in
            ' state 7 moves it to 4.
            If (Value < 4) Then
                Value = 0
            ElseIf (Value < 10) Then
                Value -= 3
            Else
                Value -= 6
            End If
        End Sub
        Public Sub UpdateMatch()
            ' The result is 7 after a literal and 10 otherwise.
            Value = CType(IIf(Value < 7, 7, 10), UInt32)
        End Sub
        Public Sub UpdateRep()
            Value = CType(IIf(Value < 7, 8, 11), UInt32)
        End Sub
        Public Sub UpdateShortRep()
            Value = CType(IIf(Value < 7, 9, 11), UInt32)
        End Sub
        Public Function IsLiteral() As Boolean
            Return Value < 7
        End Function
        Public Sub Reset()
            Value = 0
        End Sub
    End Structure
#End Region

    Protected Const kNumLenToPosStatesBits As Int32 = 2
    Protected Const kNumLenToPosStates As UInt32 = 1 << kNumLenToPosStatesBits

    Protected Const kMatchMinLen As UInt32 = 2

End Class
