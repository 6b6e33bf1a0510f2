''' <summary>
''' Checks the range decoder and the probability models against a short known stream and hand-built
''' byte runs, and checks the state machine's transitions. Each decoding test gets fresh decoders
''' through StartAfterIsMatch, which consumes the is-match bit first, so the tree decoders begin
''' where a literal would. The theory replays one start state through each kind of update and resets
''' it at the end.
''' </summary>
Public Class DecoderTests
    ' Body of `printf 'Hello, LZMA!' | xz --format=lzma` after its 13-byte header.
    Private Shared ReadOnly Hello As Byte() = {&H0, &H24, &H19, &H49, &H98, &H6F, &H16, &H2, &H87, &HB4, &HCF, &HE5}

    ' Starts a range decoder on the bytes and reads the is-match bit with a fresh ByteDecoder.
    Private Shared Function StartAfterIsMatch(ByVal bytes As Byte(), ByRef isMatch As UInt32) As RangeCoder.Decoder
        Dim rangeDecoder As New RangeCoder.Decoder()
        rangeDecoder.Init(New MemoryStream(bytes))
        Dim bit As New ByteDecoder()
        bit.Init()
        isMatch = bit.Decode(rangeDecoder)
        Return rangeDecoder
    End Function

    <Fact>
    Public Sub DecodeReadsTheFirstLiteral()
        Dim isMatch As UInt32
        Dim rangeDecoder = StartAfterIsMatch(Hello, isMatch)
        Dim tree As New BitTreeDecoder(8)
        tree.Init()
        ' A 0 is-match bit means the first packet is a literal.
        Assert.Equal(0UI, isMatch)
        Assert.Equal(72UI, tree.Decode(rangeDecoder))
    End Sub

    <Fact>
    Public Sub DecodeReverseAndReverseDecodePutTheFirstBitLowest()
        Dim tree As New BitTreeDecoder(8)
        tree.Init()
        Assert.Equal(18UI, tree.DecodeReverse(StartAfterIsMatch(Hello, Nothing)))
        ' Every model starts at the same even probability, as a fresh tree's models do, so both
        ' reverse decodes are expected to yield 18.
        Dim decoders(259) As ByteDecoder
        For I As Int32 = 0 To 259
            decoders(I).Init()
        Next I
        Assert.Equal(18UI, BitTreeDecoder.ReverseDecode(decoders, 3, StartAfterIsMatch(Hello, Nothing), 8))
    End Sub

    <Fact>
    Public Sub ByteDecoderSplitsOnTheBound()
        Dim isMatch As UInt32
        ' A code of 0 is below the bound, so the bit is 0, and an all-FF code of 0xFFFFFFFF is
        ' above 0x7FFFFC00, so the bit is 1.
        StartAfterIsMatch({0, 0, 0, 0, 0}, isMatch)
        Assert.Equal(0UI, isMatch)
        StartAfterIsMatch({0, &HFF, &HFF, &HFF, &HFF}, isMatch)
        Assert.Equal(1UI, isMatch)
    End Sub

    <Fact>
    Public Sub GetLenToPosStateCapsAtThree()
        ' Lengths 2 to 5 map to 0 to 3, and longer lengths stay at 3.
        Assert.Equal({0UI, 1UI, 2UI, 3UI, 3UI}, {2UI, 3UI, 4UI, 5UI, 9UI}.Select(Function(len) LzmaStateMachine.GetLenToPosState(len)))
    End Sub

    <Theory>
    <InlineData(0, 0, 7, 8, 9)>
    <InlineData(5, 2, 7, 8, 9)>
    <InlineData(11, 5, 10, 11, 11)>
    Public Sub StateFollowsTheLastPacket(ByVal start As UInt32, ByVal literal As UInt32, ByVal match As UInt32, ByVal rep As UInt32, ByVal shortRep As UInt32)
        ' Only states below 7 count as literal ones.
        Dim s As New LzmaStateMachine.State With {.Value = start}
        Assert.Equal(start < 7, s.IsLiteral())
        s.UpdateLiteral()
        Assert.Equal(literal, s.Value)
        s.Value = start : s.UpdateMatch()
        Assert.Equal(match, s.Value)
        s.Value = start : s.UpdateRep()
        Assert.Equal(rep, s.Value)
        s.Value = start : s.UpdateShortRep()
        Assert.Equal(shortRep, s.Value)
        s.Reset()
        Assert.Equal(0UI, s.Value)
    End Sub
End Class
