' Converts a bitmap into tile files of per-pixel tags, inside a folder the user names. Main reads
' the folder name and the output format, then splits GeometryMap.bmp into 32-pixel tiles. For each
' tile, CreateColorMap builds a color-to-tag lookup from ColorMap.ini, CreateGeometryList maps
' every pixel to a tag, and WriteAreaMap saves the result as Block\N.ini. After all tiles are
' written, Block.ini lists each tile's bounds with its index. Main catches and prints any failure,
' then waits for a key.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Drawing

Public Module MainMod
    Private Function CreateColorMap(ByVal filePath As String) As Dictionary(Of Integer, Integer)
        Dim map As New Dictionary(Of Integer, Integer)(256)
        Using reader As New StreamReader(New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read), System.Text.Encoding.ASCII)
            Dim sLine As String = reader.ReadLine()
            While sLine IsNot Nothing
                ' Lines without four comma-separated integers are skipped. The pattern is
                ' unanchored, so leading text and anything after the fourth number are ignored.
                Dim match As Match = Regex.Match(sLine, "\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)", RegexOptions.Compiled)
                If match.Success Then
                    Dim r, g, b, t As Integer
                    r = Integer.Parse(match.Groups(1).Value)
                    g = Integer.Parse(match.Groups(2).Value)
                    b = Integer.Parse(match.Groups(3).Value)
                    t = Integer.Parse(match.Groups(4).Value)
                    ' Keys are opaque ARGB values, matching what GetPixel returns for opaque
                    ' pixels. A later line for the same color overwrites the earlier tag, and a
                    ' component above 255 makes FromArgb throw.
                    map(Color.FromArgb(r, g, b).ToArgb()) = t
                End If
                match = Nothing
                sLine = reader.ReadLine()
            End While
        End Using
        Return map
    End Function

    ''' <summary>
    ''' One tagged pixel, in whole-bitmap coordinates rather than tile-relative ones.
    ''' </summary>
    Private Class GeometryData
        Public X, Y, T As Integer
    End Class

    Private Function CreateGeometryList(ByVal map As Bitmap, ByVal bounds As Rectangle, ByVal colorMap As Dictionary(Of Integer, Integer)) As List(Of GeometryData)
        Dim list As New List(Of GeometryData)(map.Width * map.Height - 1)
        For y As Integer = bounds.Top To bounds.Bottom - 1
            For x As Integer = bounds.Left To bounds.Right - 1
                ' A color absent from the map throws KeyNotFoundException, and a color mapped to 0
                ' is rejected below. On success, each pixel of the tile therefore yields one
                ' entry, in row-major order.
                Dim t As Integer = colorMap(map.GetPixel(x, y).ToArgb())
                If t <> 0 Then
                    Dim data As New GeometryData()
                    With data
                        .X = x
                        .Y = y
                        .T = t
                    End With
                    list.Add(data)
                Else
                    Throw New ApplicationException("Invalid color.")
                End If
            Next x
        Next y
        Return list
    End Function

    Private Sub WriteAreaMap(ByVal filePath As String, ByVal geometryList As List(Of GeometryData), ByVal binary As Boolean)
        If binary Then
            Using writer As New BinaryWriter(New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None))
                writer.BaseStream.SetLength(0L)
                ' Each entry is four 32-bit integers, 16 bytes: x, y, a constant 0, then the tag.
                For Each item As GeometryData In geometryList
                    With item
                        writer.Write(.X)
                        writer.Write(.Y)
                        writer.Write(0)
                        writer.Write(.T)
                    End With
                Next item
            End Using
        Else
            Using writer As New StreamWriter(New FileStream(filePath, FileMode.Create, FileAccess.Write), System.Text.Encoding.ASCII)
                writer.BaseStream.SetLength(0L)
                For Each item As GeometryData In geometryList
                    With item
                        ' Uses the same field order as the binary form, one entry per line, e.g.
                        ' 5,3,0,2.
                        writer.WriteLine("{0},{1},{2},{3}", .X, .Y, 0, .T)
                    End With
                Next item
            End Using
        End If
    End Sub

    Public Sub Main()
        Console.WriteLine("Input tag.")
        Dim sTag As String = Console.ReadLine()
        Dim bBinary As Boolean = False
        ' ReadKey echoes the key. Any key other than B or T, in either case, prints a newline and
        ' asks again.
        Do
            Console.WriteLine("[B]inary or [T]ext?")
            Dim key As ConsoleKeyInfo = Console.ReadKey()
            Dim chUpper As Char = Char.ToUpperInvariant(key.KeyChar)
            If chUpper = "B"c Then
                bBinary = True
                Exit Do
            ElseIf chUpper = "T"c Then
                bBinary = False
                Exit Do
            End If
            Console.WriteLine()
        Loop
        Console.WriteLine()

        Dim list As New List(Of Rectangle)()
        Console.WriteLine("Making geometry now. Please wait... ")
        Try
            Using map As New Bitmap(Path.Combine(sTag, "GeometryMap.bmp"))
                Dim index As Integer = 0
                For my As Integer = 0 To map.Height - 1 Step 32
                    For mx As Integer = 0 To map.Width - 1 Step 32
                        ' Edge tiles are clipped to the bitmap. With width 70, mx runs 0, 32, 64,
                        ' and the last tile is 70 - 64 = 6 pixels wide.
                        Dim r As New Rectangle(mx, my, Math.Min(mx + 32, map.Width) - mx, Math.Min(my + 32, map.Height) - my)
                        Console.WriteLine("{0,4} ({1,4},{2,4})", index, mx, my)
                        ' The color map is re-read from disk for every tile. An exception here
                        ' ends the run, leaving earlier tile files on disk but writing no
                        ' Block.ini.
                        WriteAreaMap(Path.Combine(Path.Combine(sTag, "Block"), String.Format("{0}.ini", index)), CreateGeometryList(map, r, CreateColorMap(Path.Combine(sTag, "ColorMap.ini"))), bBinary)
                        list.Add(r)
                        index += 1
                    Next mx
                Next my
            End Using

            Using writer As New StreamWriter(New FileStream(Path.Combine(sTag, "Block.ini"), FileMode.Create, FileAccess.Write, FileShare.None), System.Text.Encoding.ASCII)
                For i As Integer = 0 To list.Count - 1
                    With list(i)
                        ' Right and bottom are written inclusive. The 6-pixel tile above, at top 0
                        ' in a bitmap at least 32 tall, gives 64,0,69,31,2.
                        writer.WriteLine("{0},{1},{2},{3},{4}", .Left, .Top, .Right - 1, .Bottom - 1, i)
                    End With
                Next i
            End Using
            Console.WriteLine("OK.")
        Catch ex As Exception
            Console.Write("ERROR!")
            Console.WriteLine(ex)
        End Try
        Console.WriteLine("Push any key to exit.")
        Console.ReadKey(True)
    End Sub

End Module
