' Decodes the literals at the start of a .lzma file and stops at the first match.
Module Program
    Sub Main(ByVal args() As String)
        Dim input As Stream = File.OpenRead(args(0))
        Dim p As Int32 = input.ReadByte()
        ' p packs (pb*5+lp)*9+lc, so p = 93 gives lc 3, lp 0 and pb 2, making pbMask 3 and lpMask
        ' 0.
        Dim lc As Int32 = p Mod 9, lp As Int32 = (p \ 9) Mod 5
        Dim lpMask As UInt32 = (1UI << lp) - 1UI, pbMask As UInt32 = (1UI << (p \ 45)) - 1UI
        ' Skips the rest of the 13-byte header.
        input.Position = 13
        Dim rangeDecoder As New RangeCoder.Decoder()
        rangeDecoder.Init(input)
        ' There is one model per state and position slot, indexed as state*16 plus (pos And
        ' pbMask).
        Dim isMatch((12 << 4) - 1) As ByteDecoder
        For I As Int32 = 0 To isMatch.Length - 1
            isMatch(I).Init()
        Next I
        Dim literals((1 << (lc + lp)) - 1) As BitTreeDecoder
        For I As Int32 = 0 To literals.Length - 1
            literals(I) = New BitTreeDecoder(8)
            literals(I).Init()
        Next I
        Dim state As New LzmaStateMachine.State()
        Dim decoded As New List(Of Byte)
        Dim pos As UInt32 = 0, prev As UInt32 = 0
        ' A 0 bit means a literal follows, and the first 1 ends decoding.
        While isMatch(CInt((state.Value << 4) + (pos And pbMask))).Decode(rangeDecoder) = 0
            ' The context comes from the low position bits and the top lc bits of prev, so lc 3
            ' with prev 104 gives c = 3.
            Dim c As Int32 = CInt(((pos And lpMask) << lc) + (prev >> (8 - lc)))
            prev = literals(c).Decode(rangeDecoder)
            decoded.Add(CByte(prev))
            state.UpdateLiteral()
            pos += 1UI
        End While
        Console.WriteLine(Text.Encoding.UTF8.GetString(decoded.ToArray()))
    End Sub
End Module
