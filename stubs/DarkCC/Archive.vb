' A stand-in for the game's DARK.CC archive, which cannot be had here: writes a small dark.cc into the
' folder named on the command line, in the archive's format as XeenUtilities.ProcessTOC and DoPatch read it.
' Its files: a small one, XEEN.MON (0xC5D8, 5400 bytes), DARK.MON (0x64A0, 5700 bytes) and a small one last.
' A second argument spoils it for the tests: "length" gives XEEN.MON another length, "nomon" leaves out both .MON ids.
Public Module Archive

    Sub Main(ByVal args As String())
        Write(args(0), If(args.Length > 1, args(1), ""))
    End Sub

    Public Sub Write(ByVal folder As String, ByVal spoil As String)
        Dim ids As UInt16() = {&H1, &HC5D8, &H64A0, &H2}
        Dim lengths As Integer() = {16, 5400, 5700, 16}
        If spoil = "length" Then lengths(1) = 5399
        If spoil = "nomon" Then ids(1) = &H3 : ids(2) = &H4

        Dim offset As Integer = 2 + 8 * ids.Length
        Dim data(offset + lengths.Sum() - 1) As Byte
        BitConverter.GetBytes(CUShort(ids.Length)).CopyTo(data, 0)
        Dim key As Integer = &HAC

        For i As Integer = 0 To ids.Length - 1
            'id, 24-bit offset, length, padding
            Dim entry(7) As Byte
            BitConverter.GetBytes(offset).CopyTo(entry, 2)
            BitConverter.GetBytes(ids(i)).CopyTo(entry, 0)
            BitConverter.GetBytes(CUShort(lengths(i))).CopyTo(entry, 5)
            entry(7) = 0

            'The inverse of DecryptTOC: subtract the running key, then rotate right by two
            For k As Integer = 0 To 7
                Dim b As Integer = (entry(k) - key) And &HFF
                data(2 + 8 * i + k) = CByte(((b >> 2) Or (b << 6)) And &HFF)
                key = (key + &H67) And &HFF
            Next

            For k As Integer = 0 To lengths(i) - 1
                data(offset + k) = CByte(((k * 7 + i) Mod 256) Xor &H35)
            Next
            offset += lengths(i)
        Next

        IO.File.WriteAllBytes(IO.Path.Combine(folder, "dark.cc"), data)
    End Sub

End Module
