Imports System.BitConverter

Public Class XeenUtilities


    ''' <summary>
    ''' Given a reference to the data of a CC file, will parse from the TOC
    ''' </summary>
    ''' <param name="_data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ProcessTOC(ByRef _data As Byte()) As _XeenTOC()
        Dim ba As Byte()
        Dim filecount As UInt16
        Dim j As UInt32 = 0
        Dim toc() As _XeenTOC

        Try
            filecount = ToUInt16(_data, 0)
        Catch ex As Exception
            ErrorBox("Unable to determine the number of files in the 'table of contents' -- " & vbCrLf &
                     "the first two bytes of the file can't be converted to a UInt16." & vbCrLf &
                     "Corrupted file?")
            Return Nothing
        End Try
        If filecount = 0 Then
            ErrorBox("The first two bytes of the file convert to 0 which is casuing confusion.")
            Return Nothing
        End If

        'Array to hold the encrypted TOC
        ReDim ba(filecount * 8 - 1)
        'Return array
        ReDim toc(filecount - 1)

        Try
            For i As Integer = 0 To ba.Length - 1
                ba(i) = _data(i + 2)
            Next

            'Decrypt it!
            DecryptTOC(ba)

            'Move the data around
            Do While j < toc.Length
                toc(j).id = ToUInt16(ba, 8 * j)
                toc(j).entry.offset = UInt24(ToUInt32(ba, 8 * j + 2))
                toc(j).entry.length = ToUInt16(ba, 8 * j + 5)
                toc(j).padding = ba(8 * j + 7)

                j += 1
            Loop
        Catch ex As Exception
            ErrorBox(ex.ToString & vbNewLine & ex.Message & vbNewLine & "This is probably a corrupted file missing data. The file is smaller than the 'table of contents.'")
            Return Nothing
        End Try

        Return toc
    End Function

    ''' <summary>
    ''' Takes a byte and rotates its bits left by two
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns>byte</returns>
    ''' <remarks></remarks>
    Private Shared Function bitJumble_dec(ByVal value As Byte) As Byte
        Dim byteArray(7) As Byte
        Dim byteArray2(7) As Byte
        Dim power As Integer = 7
        Dim z As Integer = 0

        'Load source byte into byteArray
Load_loop:
        If value >= (2 ^ power) Then
            byteArray(z) = 1
            value = CByte(value - (2 ^ power))
        Else
            byteArray(z) = 0
        End If
        power -= 1
        z += 1
        If z > 7 Then GoTo Rotate_loop 'from 0 to 7 = 8 elements
        GoTo Load_loop

        'Rotate left 2x
Rotate_loop:
        byteArray2(0) = byteArray(2)
        byteArray2(1) = byteArray(3)
        byteArray2(2) = byteArray(4)
        byteArray2(3) = byteArray(5)
        byteArray2(4) = byteArray(6)
        byteArray2(5) = byteArray(7)
        byteArray2(6) = byteArray(0)
        byteArray2(7) = byteArray(1)

        'Write rotation back to value and return
        power = 7
        value = 0 'reinitialize value before writing to it
        z = 0
binaryToVar:
        value += CByte(byteArray2(z) * (2 ^ power))
        power -= 1
        z += 1
        If z > 7 Then Return value
        GoTo binaryToVar

    End Function

    ''' <summary>
    ''' Decrypts the TOC using the twos-complement + 103 method
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Private Shared Sub DecryptTOC(ByRef data As Byte())
        Dim key As Integer = 172
        Dim j As Integer = 0

        Do While j < data.Length
            Dim tmp As Integer = bitJumble_dec(data(j))
            tmp = tmp + key
            'No value can be greater than 0xFF, cap it
            If tmp > &HFF Then tmp = tmp - &H100

            key += &H67
            'Again, no value can be greater than 0xFF, twos complement + 103 with cap
            If key > &HFF Then key = key - &H100

            data(j) = Convert.ToByte(tmp)
            j += 1
        Loop
    End Sub

    Public Shared Function UInt24(ByVal input As UInt32) As UInt32
        'tried to do this in binary, but sometimes inputs are over 0xFFFFFF so we are automatically doing that conversion

        Dim bit As Integer = &H1F
        Do
            If input >= (2 ^ bit) Then
                input = CUInt(input - (2 ^ bit))
            End If
            bit += -1
        Loop While bit >= 24

        Return input
    End Function

    ''' <summary>
    ''' Returns a 6-byte val with the offset and filesize
    ''' </summary>
    ''' <param name="toc"></param>
    ''' <param name="id"></param>
    ''' <returns>_XeenTOCEntry -- Nothing if not found</returns>
    ''' <remarks></remarks>
    Public Shared Function LocateTOCEntry(ByRef toc As _XeenTOC(), ByVal id As UInt16) As _XeenTOCEntry
        Dim tmp As _XeenTOCEntry
        tmp.length = Nothing
        tmp.offset = Nothing


        For i As Integer = 0 To toc.Length - 1
            If toc(i).id = id Then
                Return toc(i).entry
            End If
        Next

        Return tmp
    End Function

End Class
