' Runs the built aqm2mobat.exe as its users do, under Mono with MONO_IOMAP=all on the display
' that xvfb-run provides, and drives its window and file dialog with xdotool.
Public Class Form1Tests
    Implements IDisposable

    ' Form1 lowercases the archive's path, so the folder's path is lowercase
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "aqm2mobat-" & Guid.NewGuid().ToString("N"))).FullName
    ' Mono's file dialog keeps its last folder under HOME, so each test starts with an empty one
    Private ReadOnly home As String = Directory.CreateDirectory(folder & "-home").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
        Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub ConvertWritesTilesMosaicsAndMaps()
        Dim archive As New AqmArchive
        archive.Level(3)
        archive.Tile("4_3", Color.Red) : archive.Tile("4_4", Color.Lime) : archive.Tile("5_3", Color.Blue) : archive.Tile("5_4", Color.Yellow)
        archive.Level(4)
        archive.Tile("8_7", Color.Lime) : archive.Tile("9_6", Color.Blue) : archive.Tile("10_7", Color.Red)
        archive.Save(Path.Combine(folder, "map.aqm"))

        Assert.True(Run("type --delay 20 " & Path.Combine(folder, "map.aqm"), "key Return"))

        ' tile x_y of zoom z is written as <z>/<x>/<2^z - y>.png
        For Each tile In {"3/4/5", "3/4/4", "3/5/5", "3/5/4", "4/8/9", "4/9/10", "4/10/9"}
            Assert.True(File.Exists(Path.Combine(folder, "map_aqmfiles", tile & ".png")), tile)
        Next
        ' x grows to the right, the highest y is the top row, a missing tile stays black
        AssertMosaic("map_1.png", 2, 2, Color.Lime, Color.Yellow, Color.Red, Color.Blue)
        AssertMosaic("map_2.png", 3, 2, Color.Lime, Color.Black, Color.Red, Color.Black, Color.Blue, Color.Black)
        Dim map = File.ReadAllLines(Path.Combine(folder, "map_1.map"))
        Assert.Contains("MMPLL,3,90.000000,-66.513260", map)
        Assert.Contains("IWH,Map Image Width/Height,00512,00512", map)
        Assert.Contains("IWH,Map Image Width/Height,00768,00512", File.ReadAllLines(Path.Combine(folder, "map_2.map")))
    End Sub

    <Fact>
    Public Sub CancelEndsAndWritesNothing()
        Dim archive As New AqmArchive
        archive.Level(3) : archive.Tile("4_4", Color.Lime)
        archive.Save(Path.Combine(folder, "map.aqm"))

        Assert.True(Run("key Escape"))

        Assert.Equal({Path.Combine(folder, "map.aqm")}, Directory.GetFileSystemEntries(folder))
    End Sub

    ' the mosaic's size in tiles, and the colour in the middle of each tile, row by row from the top
    Private Sub AssertMosaic(name As String, columns As Integer, rows As Integer, ParamArray colours As Color())
        Using mosaic As New Bitmap(Path.Combine(folder, name))
            Assert.Equal(New Size(columns * 256, rows * 256), mosaic.Size)
            For i = 0 To colours.Length - 1
                Assert.Equal(colours(i).ToArgb(), mosaic.GetPixel((i Mod columns) * 256 + 128, (i \ columns) * 256 + 128).ToArgb())
            Next
        End Using
    End Sub

    ' starts the program, clicks "Open AQM file", answers the file dialog with xdotool commands,
    ' and tells whether the program then ended
    Private Function Run(ParamArray answer As String()) As Boolean
        Dim start As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "aqm2mobat.exe")) With {.UseShellExecute = False, .WorkingDirectory = folder}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("HOME") = home
        Using program = Process.Start(start)
            Try
                Xdotool("mousemove --window " & WaitForWindow("Convert AQM to Mobile Atlas") & " 207 41 click 1")
                WaitForWindow("Select an File to Decode")
                For Each keys In answer
                    Xdotool(keys)
                Next
                Return program.WaitForExit(60000)
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Function

    Private Shared Function WaitForWindow(title As String) As String
        For tries = 1 To 150
            Dim window = Xdotool("search --onlyvisible --name """ & title & """").Trim()
            If window <> "" Then Return window.Split(ControlChars.Lf)(0)
            Threading.Thread.Sleep(200)
        Next
        Throw New TimeoutException("no window " & title)
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Using xdo = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = xdo.StandardOutput.ReadToEnd()
            xdo.WaitForExit()
            Return output
        End Using
    End Function
End Class

' writes an archive as Form1 reads it: "Flatpack1", the directory's length, the directory
' (the number of entries, then each name and offset), then each entry's length and data
Friend Class AqmArchive
    Private ReadOnly directory As New StringBuilder
    Private ReadOnly data As New MemoryStream
    Private count As Integer

    Private Sub Add(name As String, bytes As Byte())
        directory.Append(name & vbNullChar & data.Length & vbNullChar)
        count += 1
        Dim length = Encoding.ASCII.GetBytes(bytes.Length & vbNullChar)
        data.Write(length, 0, length.Length)
        data.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Level(zoom As Integer)
        Add("V2LEVEL", Encoding.ASCII.GetBytes("ID = " & zoom & vbLf & vbNullChar))
        Add("@LEVEL", New Byte() {})
    End Sub

    Public Sub Tile(name As String, colour As Color)
        Using bitmap As New Bitmap(256, 256), graphics = Drawing.Graphics.FromImage(bitmap), png As New MemoryStream
            graphics.Clear(colour)
            bitmap.Save(png, ImageFormat.Png)
            Add(name, png.ToArray())
        End Using
    End Sub

    ' the conversion stops one entry short of the last, so the archive ends with "@END"
    Public Sub Save(file As String)
        Add("@END", New Byte() {})
        Dim listing = count & vbNullChar & directory.ToString()
        Using output = IO.File.Create(file)
            Dim head = Encoding.ASCII.GetBytes("Flatpack1" & listing.Length & vbNullChar & listing)
            output.Write(head, 0, head.Length)
            data.WriteTo(output)
        End Using
    End Sub
End Class
