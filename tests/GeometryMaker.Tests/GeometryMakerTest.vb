''' <summary>
''' Runs GeometryMaker.exe as its users do: in a terminal (a pty made by script(1)), answering
''' the tag prompt and the [B]inary or [T]ext key.
''' </summary>
Public Class GeometryMakerTest

    ''' <summary>
    ''' Builds a throwaway folder holding the tag folder t with an empty Block subfolder, the map
    ''' image and the colour table, and returns its root so the caller can run the maker there and
    ''' delete the folder afterwards.
    ''' </summary>
    Private Shared Function MakeTag(ByVal colors As Color(), ByVal colorMap As String) As String
        Dim root = Path.Combine(Path.GetTempPath(), "gm" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "t", "Block"))
        ' 40 x 8 pixels: two blocks, the second clipped to 8 pixels wide. Column 0 and 1 take the
        ' first colour, x = 39 of row 7 the last one, the rest the second.
        Using map As New Bitmap(40, 8)
            For y = 0 To 7
                For x = 0 To 39
                    map.SetPixel(x, y, If(x < 2, colors(0), colors(1)))
                Next
            Next
            ' The last colour overwrites only pixel (39, 7); with two colours that is colours(1)
            ' again, but with Lime as a third colour it is the single odd pixel.
            map.SetPixel(39, 7, colors(colors.Length - 1))
            map.Save(Path.Combine(root, "t", "GeometryMap.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        File.WriteAllText(Path.Combine(root, "t", "ColorMap.ini"), colorMap)
        Return root
    End Function

    Private Shared Function RunMaker(ByVal root As String, ByVal mode As String) As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GeometryMaker.exe")
        ' script -qec runs mono under a pseudo-terminal, so the maker sees a terminal, and its
        ' typescript goes to /dev/null.
        Dim info As New ProcessStartInfo("script", "-qec ""mono '" & exe & "'"" /dev/null")
        info.WorkingDirectory = root
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Using p = Process.Start(info)
            ' Answers the tag prompt with t and a line feed, then sends the mode key followed by
            ' x, all before any output is read.
            p.StandardInput.Write("t" & vbLf & mode & "x")
            p.StandardInput.Flush()
            ' Output is read to its end before waiting, so the child cannot block on a full pipe;
            ' the 30-second wait turns a hang into a failed assertion.
            Dim output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(30000))
            Return output
        End Using
    End Function

    <Theory>
    <InlineData("T")>
    <InlineData("b")>
    Public Sub MakesBlockFiles(ByVal mode As String)
        ' Blue maps to type 2 and red to type 1; the spaces, the trailing word and the line with
        ' no colour test how loosely the table is read.
        Dim root = MakeTag({Color.Blue, Color.Red}, "255, 0, 0, 1" & vbLf & "0,0,255,2 wall" & vbLf & "no colour here" & vbLf)
        Dim output = RunMaker(root, mode)
        Assert.Contains("OK.", output)

        Assert.Equal({"0,0,31,7,0", "32,0,39,7,1"}, File.ReadAllLines(Path.Combine(root, "t", "Block.ini")))
        Dim block0 = Path.Combine(root, "t", "Block", "0.ini")
        Dim block1 = Path.Combine(root, "t", "Block", "1.ini")
        Dim records As New List(Of String)
        If mode = "T" Then
            records.AddRange(File.ReadAllLines(block0))
            records.AddRange(File.ReadAllLines(block1))
        Else
            For Each blockFile In {block0, block1}
                Using reader As New BinaryReader(File.OpenRead(blockFile))
                    ' Binary records are read as four Int32 values until the stream ends, then
                    ' joined like the text lines so both modes are checked alike.
                    While reader.BaseStream.Position < reader.BaseStream.Length
                        records.Add(String.Join(",", reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32()))
                    End While
                End Using
            Next
        End If
        ' Row-major cells, absolute coordinates, the type from the colour table.
        Assert.Equal(256 + 64, records.Count)
        Assert.Equal({"0,0,0,2", "1,0,0,2", "2,0,0,1"}, records.Take(3))
        ' Block 0 holds 32 by 8 cells, which is 256 records, so index 256 is the first cell of
        ' block 1 at x = 32.
        Assert.Equal("32,0,0,1", records(256))
        Assert.Equal("39,7,0,1", records.Last())
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub ColourOutsideTheTableOrOfTypeZeroIsAnError()
        ' The first table has no entry for Lime and the second gives it type 0; both must fail
        ' before Block.ini is written.
        For Each colorMap In {"255,0,0,1" & vbLf & "0,0,255,2", "255,0,0,1" & vbLf & "0,0,255,2" & vbLf & "0,255,0,0"}
            Dim root = MakeTag({Color.Blue, Color.Red, Color.Lime}, colorMap)
            Dim output = RunMaker(root, "T")
            Assert.Contains("ERROR!", output)
            Assert.DoesNotContain("OK.", output)
            Assert.False(File.Exists(Path.Combine(root, "t", "Block.ini")))
            Directory.Delete(root, True)
        Next
    End Sub

End Class
