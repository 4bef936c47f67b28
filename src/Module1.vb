Module Module1

    Dim CCData() As Byte
    Dim TOC() As _XeenTOC
    Dim MONTOCs(1) As _XeenTOCEntry
    Dim MONFiles(3) As ByteArray
    Dim fName As String

    Sub Main()
        LogIt("XeenXPPatch", True)
        LogIt("This will patch the World of Xeen DARK.CC file to cut *all*", True)
        LogIt("(Clouds and Darkside) monster XP in half.", True)
        LogIt("", True)
        LogIt("Use at your own risk -- !!!BACKUP YOUR FILES BEFORE PATCHING!!!", True)
        LogIt("", True)
        LogIt("20-Nov-2013 someone@mail.example", True)
        LogIt("", True)
        LogIt("", True)
        LogIt("Enter path for dark.cc (or just press enter for the current path)--", True)
        LogIt(">>", False)

        If Not ReadCCFile(Console.ReadLine()) Then Exit Sub

        LogIt("", True)
        LogIt("Gathering .MON resources", True)

        MONFiles(Constants.bCloudsOriginal).data = ReadResource(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("XeenXPPatch._xeen.mon.original"))
        MONFiles(Constants.bCloudsHalf).data = ReadResource(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("XeenXPPatch._xeen.mon.half"))
        MONFiles(Constants.bDarksideOriginal).data = ReadResource(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("XeenXPPatch._dark.mon.original"))
        MONFiles(Constants.bDarksideHalf).data = ReadResource(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("XeenXPPatch._dark.mon.half"))

        If Not VerifyResources() Then Exit Sub

        LogIt("Processing (XOring) .MON resources", True)
        XORFiles()

        LogIt("Processing 'table of contents'", True)
        TOC = Nothing
        TOC = XeenUtilities.ProcessTOC(CCData)
        If TOC Is Nothing Then Exit Sub

        LogIt("Searching 'table of contents'", True)
        If Not FindTOCs() Then Exit Sub

        LogIt("", True)
        LogIt("!!!BACKUP YOUR CC FILE NOW!!!", True)
        LogIt("!!!BACKUP YOUR CC FILE NOW!!!", True)
        LogIt("", True)
        LogIt("Please select--", True)


        Dim menuChoice As Integer = ShowMenu()
        If menuChoice < 0 Or menuChoice > 1 Then Exit Sub

        LogIt("", True)
        LogIt("Patching!", True)
        DoPatch(menuChoice)

        LogIt("", True)
        LogIt("Writing file", True)
        If Not WriteFile() Then Exit Sub

        LogIt("", True)
        LogIt("File: " & fName, True)
        LogIt("", True)
        LogIt("Complete! Have fun!", True)
        LogIt("...press any key...", True)

        Console.ReadKey()

    End Sub

    Private Function WriteFile()
        Try
            IO.File.WriteAllBytes(fName, CCData)
        Catch ex As Exception
            ErrorBox(ex.ToString & vbNewLine & ex.Message)
            Return False
        End Try

        Return True
    End Function

    Private Sub DoPatch(ByVal selection As Integer)
        Dim j As UInt32
        If selection = 0 Then
            j = 0
            Console.WriteLine(vbTab & "XEEN.MON (half)")
            Do While j < MONFiles(Constants.bCloudsHalf).data.Length
                CCData(MONTOCs(Constants.bCloudsTOC).offset + j) = MONFiles(Constants.bCloudsHalf).data(j)
                j += 1
            Loop

            j = 0
            Console.WriteLine(vbTab & "DARK.MON (half)")
            Do While j < MONFiles(Constants.bDarksideHalf).data.Length
                CCData(MONTOCs(Constants.bDarksideTOC).offset + j) = MONFiles(Constants.bDarksideHalf).data(j)
                j += 1
            Loop
        End If
        If selection = 1 Then
            j = 0
            Console.WriteLine(vbTab & "XEEN.MON (original)")
            Do While j < MONFiles(Constants.bCloudsOriginal).data.Length
                CCData(MONTOCs(Constants.bCloudsTOC).offset + j) = MONFiles(Constants.bCloudsOriginal).data(j)
                j += 1
            Loop

            j = 0
            Console.WriteLine(vbTab & "DARK.MON (original)")
            Do While j < MONFiles(Constants.bDarksideOriginal).data.Length
                CCData(MONTOCs(Constants.bDarksideTOC).offset + j) = MONFiles(Constants.bDarksideOriginal).data(j)
                j += 1
            Loop
        End If
    End Sub

    Private Sub XORFiles()
        Dim j As UInt32

        For i As Byte = 0 To MONFiles.Length - 1
            j = 0
            Do While j < MONFiles(i).data.Length
                MONFiles(i).data(j) = MONFiles(i).data(j) Xor &H35
                j += 1
            Loop
        Next i
    End Sub

    Private Function ShowMenu() As Integer

        Console.CursorVisible = False

        Dim s As String() = {" Half Values ",
                            " Original Values ",
                            " Exit "}
        Dim selection As Integer = 0
        Dim key As ConsoleKeyInfo
        Dim menuTop As Integer

        Console.CursorLeft = 0
        For i As Integer = 0 To s.Length - 1
            Console.WriteLine(s(i))
            If i = 0 Then
                Console.CursorLeft = 0
                Console.CursorTop -= 1
                Console.Write(">")
                Console.CursorLeft = 0
                Console.CursorTop += 1
            End If
        Next i

        menuTop = Console.CursorTop - s.Length

        Do
            key = Console.ReadKey()
            If key.Key = ConsoleKey.UpArrow Or key.Key = ConsoleKey.PageUp Then
                selection -= 1
                If selection < 0 Then
                    selection = s.Length - 1
                End If
            ElseIf key.Key = ConsoleKey.DownArrow Or key.Key = ConsoleKey.PageDown Then
                selection += 1
                If selection > s.Length - 1 Then
                    selection = 0
                End If
            ElseIf key.Key = ConsoleKey.Enter Then
                Exit Do
            ElseIf key.Key = ConsoleKey.Escape Then
                selection = -1
                Exit Do
            End If
            Console.CursorLeft = 0
            Console.CursorTop = menuTop

            For Each item As String In s
                Console.WriteLine(item)
            Next
            Console.CursorTop = menuTop + selection
            Console.CursorLeft = 0
            Console.Write(">")
            Console.CursorTop = menuTop + s.Length
            Console.CursorLeft = 0
        Loop

        Console.CursorVisible = True

        If selection = s.Length - 1 Then selection = -1

        Return selection

    End Function

    Private Function FindTOCs() As Boolean
        'Find our XeenTOC entries
        MONTOCs(Constants.bCloudsTOC) = XeenUtilities.LocateTOCEntry(TOC, &HC5D8) 'Xeen.mon
        MONTOCs(Constants.bDarksideTOC) = XeenUtilities.LocateTOCEntry(TOC, &H64A0) 'Dark.mon

        Dim f As Boolean = False
        'If IDs aren't found xeen.mon=50648 decimal dark.mon=25760 decimal
        If MONTOCs(Constants.bCloudsTOC).offset = Nothing Then
            LogIt("ERROR: XEEN.MON 0xC5D8 [50648] not found in table of contents")
            f = True
        End If
        If MONTOCs(Constants.bDarksideTOC).offset = Nothing Then
            LogIt("ERROR: DARK.MON 0x64A0 [25760] not found in table of contents")
            f = True
        End If
        If f Then
            ErrorBox("Unable to process the table of contents -- correct DARK.CC file?")
            Return False
        End If

        If MONTOCs(Constants.bCloudsTOC).length = MONFiles(Constants.bCloudsOriginal).data.Length Then
        Else
            LogIt("ERROR: XEEN.MON length is unexpected (not 5400) -- customized XEEN.MON?")
            f = True
        End If
        If MONTOCs(Constants.bDarksideTOC).length = MONFiles(Constants.bDarksideOriginal).data.Length Then
        Else
            LogIt("ERROR: DARK.MON length is unexpected (not 5700) -- customized DARK.MON?")
            f = True
        End If
        If f Then
            ErrorBox("Confused by file lengths -- correct DARK.CC file?")
            Return False
        End If
        If MONTOCs(Constants.bCloudsTOC).offset + MONTOCs(Constants.bCloudsTOC).length > CCData.Length Or MONTOCs(Constants.bDarksideTOC).offset + MONTOCs(Constants.bDarksideTOC).length > CCData.Length Then
            ErrorBox("The .MON entries run past the end of the file -- corrupted file missing data?")
            Return False
        End If

        Return True
    End Function

    Private Function ReadCCFile(ByVal path As String)
        Console.WriteLine("Reading CC file")
        CCData = Nothing

        If String.IsNullOrEmpty(path) Then
            path = "dark.cc"
        End If
        path = path.ToLower()
        If Not path.EndsWith("dark.cc") Then
            If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path += IO.Path.DirectorySeparatorChar
            path += "dark.cc"
            LogIt("WARNING: FilePath updated as follows--", True)
            LogIt(path)
        End If

        fName = path

        If Not IO.File.Exists(path) Then
            ErrorBox("File not found--" & vbNewLine & path)
            Return False
        End If

        Try
            CCData = IO.File.ReadAllBytes(path)
        Catch ex As Exception
            ErrorBox(ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Return False
        End Try

        If CCData Is Nothing Then
            ErrorBox("CC Data is Null (wtfm?)")
            Return False
        End If

        Return True
    End Function

    Function ReadResource(ByRef st As IO.Stream) As Byte()
        Dim data() As Byte

        Try
            Dim tmpLen As Integer = Convert.ToInt32(st.Length)
            ReDim data(tmpLen - 1)

            st.Read(data, 0, tmpLen)
            st.Close()

            Return data
        Catch ex As Exception
            LogIt("ERROR: " & ex.ToString & vbNewLine & vbNewLine & ex.Message)
        End Try

        Return Nothing

    End Function

    Private Function VerifyResources()
        For i As Byte = 0 To MONFiles.Length - 1
            If MONFiles(i).data Is Nothing Then
                LogIt("Something went wrong... Press any key to exit...")
                Console.ReadKey
                Return False
            End If
        Next
        Return True
    End Function

    Public Sub ErrorBox(ByVal msg As String)
        Console.WriteLine("ERROR: " & msg)
        LogIt("Something went wrong... Press any key to exit...")
        Console.ReadKey
    End Sub

    Private Sub LogIt(ByVal msg As String, Optional ByVal newLine As Boolean = True)
        If newLine Then msg &= vbNewLine
        Console.Write(msg)
    End Sub

    Private Sub SeeResourceNames()
        Dim resources = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames
        For Each s As String In resources
            Console.WriteLine(s)
        Next
    End Sub

End Module

Friend Structure ByteArray
    Public data() As Byte
End Structure

Public Structure _XeenTOC
    Public id As UInt16
    Public entry As _XeenTOCEntry
    Public padding As Byte
End Structure

Public Structure _XeenTOCEntry
    Public offset As UInt32
    Public length As UInt16
End Structure
