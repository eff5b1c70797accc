''' <summary>
''' Runs the built program as a user does: in its own process, in a folder of its own, on the X
''' display, clicked and typed into with xdotool. Windows are found by their names.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own unique temporary folder, which is also the started program's
    ''' HOME, and Dispose deletes it; every path the tests use lies under it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bspwater-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' These are anchored regular expressions that xdotool matches against window names, so a title
    ''' only counts when it matches the whole pattern.
    ''' </summary>
    Private ReadOnly MainWindow As String = "^BSP Water Tool ::: -SelviFen-$"
    Private ReadOnly MessageWindow As String = "^BSPWaterTool$"

    ' Copies the built program, with or without its template, into a new folder and starts it there.
    Private Function Start(folderName As String, withTemplate As Boolean) As Process
        Dim built = AppDomain.CurrentDomain.BaseDirectory
        Dim program = Path.Combine(Folder, folderName)
        Directory.CreateDirectory(program)
        ' File.Copy throws if any of these is missing from the build output, and it also throws if
        ' the target already exists, so each folderName can be started only once per test.
        For Each name In {"BSPWaterTool.exe", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll",
                          "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            File.Copy(Path.Combine(built, name), Path.Combine(program, name))
        Next
        If withTemplate Then File.Copy(Path.Combine(built, "WaterAssistant.dll"), Path.Combine(program, "WaterAssistant.dll"))
        ' The path is quoted so that a temp path with spaces still reaches mono as one argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(program, "BSPWaterTool.exe") & """") With {.UseShellExecute = False}
        ' Mono's MONO_IOMAP set to all makes Mono's file lookups ignore case and path-separator
        ' differences.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("HOME") = Folder
        Dim started = Process.Start(info)
        ' When the template is absent, the program shows its message box instead of the main
        ' window, so Start waits for whichever one is expected.
        Assert.NotEqual("", WaitWindow(If(withTemplate, MainWindow, MessageWindow)))
        Return started
    End Function

    Private Shared Function Xdo(arguments As String) As String
        Using xdotool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' All of standard output is read before WaitForExit, so xdotool can never block on a
            ' full pipe while the test waits on it.
            Dim output = xdotool.StandardOutput.ReadToEnd()
            xdotool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ' The id of a shown window whose name matches the pattern, or "" when none shows in time.
    Private Shared Function WaitWindow(pattern As String, Optional seconds As Integer = 30) As String
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do
            Dim found = Xdo("search --onlyvisible --name """ & pattern & """")
            If found <> "" Then
                ' The half-second pause gives a newly found window time to take input before the
                ' caller clicks or types into it.
                Threading.Thread.Sleep(500)
                ' The search prints one id per line, and only the first match is used.
                Return found.Split(ControlChars.Lf)(0)
            End If
            Threading.Thread.Sleep(200)
        Loop While DateTime.Now < deadline
        Return ""
    End Function

    Private Shared Sub Click(pattern As String)
        Dim window = WaitWindow(pattern)
        Assert.NotEqual("", window)
        ' The click lands 8 pixels in from the window's top-left corner.
        Xdo("mousemove --window " & window & " 8 8 click 1")
    End Sub

    ' Clicks "...", types the path into the file dialog's name box and lets the dialog close.
    Private Shared Sub Browse(sbsp As String)
        Click("^\.\.\.$")
        Assert.NotEqual("", WaitWindow("^Open an Entity Extracted SBSP file\.$"))
        Xdo("type --delay 20 """ & sbsp & """")
        Xdo("key Return")
        Threading.Thread.Sleep(1000)
    End Sub

    ' An extracted .sbsp of 9000 bytes, no block at &H224, with its companions laid out as Button2_Click reads them.
    Private Function MakeMap() As String
        Dim sbsp = Path.Combine(Folder, "map", "level.sbsp")
        Directory.CreateDirectory(Path.GetDirectoryName(sbsp))
        Dim data(8999) As Byte
        ' Every seventh byte gets i Mod 251, which keeps it below 256 for CByte; the rest stay
        ' zero.
        For i = 0 To data.Length - 1 Step 7
            data(i) = CByte(i Mod 251)
        Next
        File.WriteAllBytes(sbsp, data)
        File.WriteAllText(sbsp & ".xml", "<sbsp name=""level"" type=""sbsp"" offset=""1000"" size=""9000"" magic=""123"">" & vbCrLf & "</sbsp>" & vbCrLf)
        File.WriteAllBytes(sbsp & "raw", New Byte(499) {})
        File.WriteAllText(sbsp & "rawxml", "<rawdata name=""level"" type=""raw"" version=""1"" rawchunkcount=""9"">" & vbCrLf & "</rawdata>" & vbCrLf)
        Return sbsp
    End Function

    <Fact>
    Public Sub StartOpensTheWindowOnlyBesideTheTemplate()
        Start("program", True).Kill()
        ' With no template, the main window must not appear, and clicking OK must end the process.
        Dim bare = Start("bare", False)
        Assert.Equal("", Xdo("search --onlyvisible --name """ & MainWindow & """"))
        Click("^OK$")
        Assert.True(bare.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub ConvertTextToIntegerReadsTheNumberInTheText()
        Using form As New Form1
            Assert.Equal(1000L, form.ConvertTextToInteger("1000"))
            Assert.Equal(0L, form.ConvertTextToInteger(""))
        End Using
    End Sub

    <Fact>
    Public Sub AddWaterAppendsTheBlockAndPatchesTheCompanions()
        Dim sbsp = MakeMap()
        Dim program = Start("program", True)
        Browse(sbsp)
        ' Clicking the box that shows -3 focuses it; End and two BackSpaces erase both characters,
        ' so typing 25 leaves 25, later read back as a float at Block + &H84.
        Click("^-3$")
        Xdo("key End BackSpace BackSpace")
        Xdo("type 25")
        Click("^Add water to this \.sbsp file!$")
        Assert.NotEqual("", WaitWindow(MessageWindow))
        Click("^OK$")
        Assert.True(program.WaitForExit(30000))
        ' The program exits after OK, yet the main window comes back, which is the restarted
        ' instance that Dispose also ends.
        Assert.NotEqual("", WaitWindow(MainWindow))

        Const Block As Integer = 9000, Magic As Integer = 123, Offset As Integer = 1000
        Using reader As New BinaryReader(File.OpenRead(sbsp))
            Assert.Equal(0L, reader.BaseStream.Length Mod 4096)
            reader.BaseStream.Position = &H224
            Assert.Equal(1, reader.ReadInt32())
            ' The header now points at 9000 + 123 + 1000 = 10123.
            Assert.Equal(CLng(Block + Magic + Offset), reader.ReadInt64())
            reader.BaseStream.Position = Block + &H24
            ' The block's own pointer is 9000 + 172 + 1123 = 10295.
            Assert.Equal(CLng(Block + &HAC + Magic + Offset), reader.ReadInt64())
            reader.BaseStream.Position = Block + &H84
            Assert.Equal(25.0F, reader.ReadSingle())
        End Using
        Assert.Equal(500 + 70876, New FileInfo(sbsp & "raw").Length)
        Assert.Contains("rawchunkcount=""10""", File.ReadAllText(sbsp & "rawxml"))
        Dim xml = File.ReadAllText(sbsp & ".xml")
        Assert.Contains("size=""12288""", xml)
        ' The xml must list the values 9000, 9004, 9032, 9172 and 9040.
        For Each place In {0, 4, &H20, &HAC, &H28}
            Assert.Contains("value=""" & (Block + place) & """", xml)
        Next
        Dim programFolder = Path.Combine(Folder, "program")
        Assert.False(File.Exists(Path.Combine(programFolder, "Water Assistant.dll")))
        Assert.False(File.Exists(Path.Combine(programFolder, "tmp.tmp")))

        ' A second run on the same files reads the header as the first did and appends after the padding.
        Browse(sbsp)
        Click("^Add water to this \.sbsp file!$")
        Assert.NotEqual("", WaitWindow(MessageWindow))
        Using reader As New BinaryReader(File.OpenRead(sbsp))
            reader.BaseStream.Position = &H228
            ' The second block starts after the padding, so the pointer is 12288 + 1123 = 13411,
            ' and the size grows by another 4096 to 16384.
            Assert.Equal(CLng(12288 + Magic + Offset), reader.ReadInt64())
        End Using
        xml = File.ReadAllText(sbsp & ".xml")
        Assert.StartsWith("<sbsp name=""level"" type=""sbsp"" offset=""1000"" size=""16384"" magic=""123"">", xml)
    End Sub

    <Fact>
    Public Sub AddWaterNeedsAFileAndAllItsCompanions()
        Dim sbsp = MakeMap()
        File.Delete(sbsp & "raw")
        Dim before = File.ReadAllBytes(sbsp)
        Dim program = Start("program", True)
        Click("^Add water to this \.sbsp file!$")
        ' Without a chosen file, no message box appears within 3 seconds.
        Assert.Equal("", WaitWindow(MessageWindow, 3))
        Browse(sbsp)
        Click("^Add water to this \.sbsp file!$")
        Assert.NotEqual("", WaitWindow(MessageWindow))
        Click("^OK$")
        Assert.Equal("", WaitWindow(MessageWindow, 2))
        Assert.False(program.HasExited)
        ' With the raw companion missing, the run only reports: the process stays up, the sbsp is
        ' unchanged and the raw file is not created.
        Assert.Equal(before, File.ReadAllBytes(sbsp))
        Assert.False(File.Exists(sbsp & "raw"))
    End Sub

    ' Ends every instance started in this test's folder, the restarted ones too.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' pkill -f matches full command lines, and each started mono command carries this folder
        ' in its path; the processes are ended before the folder is deleted.
        Process.Start("pkill", "-f " & Folder).WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
