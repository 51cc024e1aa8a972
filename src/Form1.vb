Imports System.IO
Imports FreeImageAPI

Public Class Form1
    Dim filenoa, filenop As Integer
    Dim i, j, k As Integer
    Dim l, li As Integer
    Dim s As String
    Dim apath, bpath, ppath As String
    Dim level(20) As String
    Dim nof As Integer
    Dim s1, s2 As String


    Dim fp As Integer = 1
    Dim sfp As Integer
    Dim entryname(10000) As String
    Dim entryoffset(10000) As Integer


    Dim ll As Integer
    Dim bb() As Byte
    Dim minx(20) As Integer
    Dim maxx(20) As Integer
    Dim miny(20) As Integer
    Dim maxy(20) As Integer
    Dim mmx As Integer
    Dim mmy As Integer
    Dim dib As FreeImageAPI.FIBITMAP
    Dim diba, dibb As FreeImageAPI.FIBITMAP

    Dim jpts As Integer

    Dim pix(34) As Integer
    Dim piy(34) As Integer
    Dim pmx(4) As Integer
    Dim pmy(4) As Integer
    Dim wide As Integer
    Dim high As Integer
    Dim lat(34) As Double
    Dim lon(34) As Double


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        apath = getfile()

        If (apath = "") Then End

        filenoa = FreeFile()
        FileOpen(filenoa, apath, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, -1)
        ' Output names are built from the lowercased path with ".aqm" removed, so
        ' "C:\Maps\Area.aqm" gives the base "c:\maps\area", from which the tile folder
        ' "c:\maps\area_aqmfiles" and the per-level "c:\maps\area_1.png" and ".map" are derived.
        bpath = LCase(apath)
        bpath = Replace(bpath, ".aqm", "")

        ' read flatpack version
        s = "Flatpack1"
        ' FileGet fills the string's current length, so the nine-character placeholder reads
        ' exactly nine bytes of the header, and fp then moves from 1 to 10, where the
        ' null-terminated directory fields begin.
        FileGet(filenoa, s)
        fp = fp + Len(s)

        ' read map directory location
        s = getstring()
        ll = s

        ' read number of files
        s = getstring()
        nof = s

        ' The first pass walks the directory only to find each level's tile bounds: "@LEVEL" opens
        ' a new level slot, and every "x_y" name widens that slot's minimum and maximum x and y,
        ' so the second pass can size each mosaic before any tile is read.
        l = 0
        For i = 1 To s
            s1 = getstring()
            s2 = getstring()
            entryname(i) = s1
            entryoffset(i) = s2
            If entryname(i) = "@LEVEL" Then
                l = l + 1
                minx(l) = 99999999
                maxx(l) = -1
                miny(l) = 99999999
                maxy(l) = -1
            ElseIf InStr(entryname(i), "_") Then
                mmx = Split(entryname(i), "_")(0)
                mmy = Split(entryname(i), "_")(1)
                If (mmx < minx(l)) Then minx(l) = mmx
                If (mmx > maxx(l)) Then maxx(l) = mmx
                If (mmy < miny(l)) Then miny(l) = mmy
                If (mmy > maxy(l)) Then maxy(l) = mmy
            End If
        Next

        ' l now counts "V2LEVEL" entries to fill level(), while li counts "@LEVEL" entries to
        ' index the bounds, so the n-th "V2LEVEL" supplies the ID of the n-th "@LEVEL" and must
        ' appear before it.
        l = 0
        li = 0
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = s
        For i = 1 To s - 1
            ProgressBar1.Value = i

            If InStr(entryname(i), "_") Then

                sfp = fp
                ' Entry data starts after the header: nine bytes of "Flatpack1", the digits of ll,
                ' its null terminator, plus one for one-based positions, added to ll and the entry
                ' offset; with ll = 500 this is entryoffset + 514.
                fp = entryoffset(i) + ll + 11 + Len(CStr(ll))
                s1 = getstring()

                mmx = Split(entryname(i), "_")(0)
                mmy = Split(entryname(i), "_")(1)

                ' The entry begins with its byte size as a null-terminated string; getstring left
                ' fp just past it, so the array of exactly that many bytes is read from there.
                ReDim bb(CInt(s1) - 1)
                FileGet(filenoa, bb, fp)

                filenop = FreeFile()
                ppath = bpath + "_aqmfiles"
                If Not System.IO.Directory.Exists(ppath) Then System.IO.Directory.CreateDirectory(ppath)
                ppath = ppath & "\" & level(li)
                ' Level IDs and tile names come from the archive, so each built path is resolved
                ' and required to stay under the "_aqmfiles" folder before anything is written.
                If Not isinside(bpath + "_aqmfiles", ppath) Then Throw New InvalidDataException("Invalid level ID in map archive")
                If Not System.IO.Directory.Exists(ppath) Then System.IO.Directory.CreateDirectory(ppath)
                ppath = ppath & "\" & CStr(mmx)
                If Not System.IO.Directory.Exists(ppath) Then System.IO.Directory.CreateDirectory(ppath)
                ' Subtraction binds tighter than concatenation, so the file is named 2^level minus
                ' y; at level 10 and y 300 it is "724.png".
                ppath = ppath & "\" & (2 ^ level(li)) - mmy & ".png"
                If Not isinside(bpath + "_aqmfiles", ppath) Then Throw New InvalidDataException("Invalid tile name in map archive")

                FileOpen(filenop, ppath, OpenMode.Binary, OpenAccess.Write, OpenShare.Default, -1)
                FilePut(filenop, bb)
                FileClose(filenop)

                ' hole ja bild

                diba = FreeImageAPI.FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, ppath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                dibb = FreeImageAPI.FreeImage.ConvertTo24Bits(diba)
                FreeImage.Unload(diba)

                ' Tiles are 256 pixels square; columns grow with x and rows grow as y falls, so
                ' with minx 100 and maxy 205 tile "102_203" lands at (512, 512).
                FreeImageAPI.FreeImage.Paste(dib, dibb, (mmx - minx(li)) * 256, (maxy(li) - mmy) * 256, 256)

                FreeImage.Unload(dibb)
                s = "xxxxxxxxxxxx"
                FileGet(filenoa, s, entryoffset(i) + ll + 13)
                fp = sfp

            ElseIf entryname(i) = "V2LEVEL" Then
                sfp = fp
                fp = entryoffset(i) + ll + 11 + Len(CStr(ll))
                s1 = getstring()
                s1 = getstring()
                ' The second string is the level's text; the ID is the text after "ID = " up to
                ' the next line feed, so "ID = 15" followed by a line feed gives "15".
                j = InStr(UCase(s1), "ID =")
                k = InStr(j, s1, vbLf)
                l = l + 1
                level(l) = Mid(s1, j + 5, k - (j + 5))
                fp = sfp

            ElseIf entryname(i) = "@LEVEL" Then

                ' li is zero until the first "@LEVEL", when no mosaic is open yet; the previous
                ' level's image and map are written here, before its size and corner values below
                ' are overwritten, since putmap reads them from the fields.
                If ((Not li = 0) And Not dib.IsNull) Then

                    FreeImageAPI.FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, bpath & "_" & li & ".png", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                    FreeImageAPI.FreeImage.Unload(dib)
                    putmap(bpath & "_" & li & ".map")
                    ' save it;
                End If

                li = li + 1
                ' With minx 100 and maxx 103 the mosaic is 4 tiles, 1024 pixels, wide.
                wide = (maxx(li) - minx(li) + 1) * 256
                high = (maxy(li) - miny(li) + 1) * 256

                dib = FreeImageAPI.FreeImage.Allocate(wide, high, 24)

                ' The four image corners run clockwise from the top left; the matching tile
                ' corners use maxx + 1 and miny - 1 because a tile's right and bottom edges belong
                ' to the next tile.
                pix(1) = 0
                piy(1) = 0

                pix(2) = wide - 1
                piy(2) = 0

                pix(3) = wide - 1
                piy(3) = high - 1

                pix(4) = 0
                piy(4) = high - 1

                pmx(1) = minx(li)
                pmy(1) = maxy(li)

                pmx(2) = maxx(li) + 1
                pmy(2) = maxy(li)

                pmx(3) = maxx(li) + 1
                pmy(3) = miny(li) - 1

                pmx(4) = minx(li)
                pmy(4) = miny(li) - 1

                ' Each tile corner's y is flipped by 2^level before conversion, as in the tile
                ' file names, and the corners are copied into slots 31 to 34 for the moving-map
                ' lines of putmap.
                For j = 1 To 4
                    pmy(j) = (2 ^ level(li)) - pmy(j)
                    xyz2ll(pmx(j), pmy(j), level(li), lat(j), lon(j))
                    pix(30 + j) = pix(j)
                    piy(30 + j) = piy(j)
                    lat(30 + j) = lat(j)
                    lon(30 + j) = lon(j)
                Next
            End If
        Next

        ' The last level has no following "@LEVEL", so its mosaic and map are written after the
        ' loop.
        If Not dib.IsNull Then
            FreeImageAPI.FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, bpath & "_" & li & ".png", FREE_IMAGE_SAVE_FLAGS.DEFAULT)
            FreeImageAPI.FreeImage.Unload(dib)
            putmap(bpath & "_" & li & ".map")
            ' save it;
        End If

        ' close fil
        FileClose(filenoa)

        End
    End Sub

    ''' <summary>
    ''' Reads one byte at a time from fp until a null byte, leaving fp just past the terminator, so
    ''' repeated calls walk consecutive fields; the null itself is not returned.
    ''' </summary>
    Function getstring() As String
        Dim s As String
        Dim c As String
        s = ""
        c = "x"
        Do While (Not c = vbNullChar)
            FileGet(filenoa, c, fp)
            fp = fp + 1
            If (Not c = vbNullChar) Then
                s = s + c
            End If
        Loop
        Return s
    End Function

    Function getfile() As String

        ' Any dialog error returns an empty path, as does cancelling, and the caller then ends the
        ' program.
        On Error GoTo exitsub

        dlgfileopen.Title = "Select an File to Decode"
        dlgfileopen.FileName = ""
        dlgfileopen.DefaultExt = "*.*"
        dlgfileopen.Filter = "aqm (*.aqm)|*.aqm"
        dlgfileopen.ShowDialog()

        getfile = dlgfileopen.FileName
        Exit Function

exitsub:
        getfile = ""
        Exit Function
    End Function

    ' convert tile x, y at zoom z to latitude / longitude in degrees
    Private Sub xyz2ll(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer, ByRef lat As Double, ByRef lon As Double)

        Dim pi As Double = 3.14159265358979
        Dim deg2rad As Double = pi / 180
        Dim C As Double
        Dim tlat As Double
        Dim tlon As Double

        ' Tile coordinates become Mercator radians: x spans minus pi to pi, y runs from pi at the
        ' top, and 2·atan(exp(t)) − pi/2 turns that into latitude; at zoom 1, tile (1, 1) gives 0,
        ' 0 and tile (0, 0) gives −180 longitude and about 85.05 latitude.
        C = (2 ^ z)
        tlon = (x / (C / (pi * 2))) - pi
        tlat = pi - (y / (C / (pi * 2)))

        lon = tlon / deg2rad

        lat = (2 * Math.Atan(Math.Exp(tlat)) - pi / 2) / deg2rad

        Exit Sub

    End Sub

    Private Sub putmap(ByVal mmpath As String)
        ' writes an OziExplorer Map Data File for the saved image

        Dim extension As String
        Dim fname As String
        Dim dir As String
        Dim fn As Integer
        Dim s As String
        Dim minutes As Double
        Dim d As Double

        Dim i As Integer

        extension = "png"
        fname = System.IO.Path.GetFileNameWithoutExtension(mmpath)
        dir = System.IO.Path.GetDirectoryName(mmpath)

        fn = FreeFile()
        FileOpen(fn, mmpath, OpenMode.Output)

        PrintLine(fn, "OziExplorer Map Data File Version 2.2")
        PrintLine(fn, fname & "." & extension)
        PrintLine(fn, dir & "\" & fname & "." & extension)

        PrintLine(fn, "1 ,Map Code,")
        PrintLine(fn, "WGS 84,WGS 84,   0.0000,   0.0000,WGS 84")
        PrintLine(fn, "Reserved 1")
        PrintLine(fn, "Reserved 2")
        PrintLine(fn, "Magnetic Variation, , , E")

        PrintLine(fn, "Map Projection, Latitude / Longitude, Polycal, No, AutoCalOnly, No, BSBUseWPX, No")

        ' Each corner is written as whole degrees and decimal minutes with a hemisphere letter;
        ' latitude 52.5 gives "52" and "30.000000" with "N", while exactly zero latitude is marked
        ' "S" and zero longitude "E".
        For i = 1 To 4

            s = "Pointii,xy,  aaa,  bbb,in, deg,  ccc ,eee ,NN,  ddd, fff ,WW, grid,   ,           ,           ,N"
            s = Replace(s, "ii", Format(i, "00"))
            s = Replace(s, "aaa", pix(i))
            s = Replace(s, "bbb", piy(i))

            ' lat

            s = Replace(s, "ccc", Format(Int(Math.Abs(lat(i))), "##0"))
            If (lat(i) > 0) Then
                s = Replace(s, "NN", "N")
            Else
                s = Replace(s, "NN", "S")
            End If

            d = Math.Abs(lat(i))
            minutes = d - Int(d)
            minutes = minutes * 60

            s = Replace(s, "eee", lformat(minutes, "00.000000"))

            ' lon
            s = Replace(s, "ddd", Format(Int(Math.Abs(lon(i))), "##0"))
            If (lon(i) < 0) Then
                s = Replace(s, "WW", "W")
            Else
                s = Replace(s, "WW", "E")
            End If

            d = Math.Abs(lon(i))
            minutes = d - Int(d)
            minutes = minutes * 60

            s = Replace(s, "fff", lformat(minutes, "00.000000"))

            PrintLine(fn, s)
        Next

        ' Points 5 to 30 are written empty so the file always lists thirty calibration points.
        For i = 5 To 30
            s = "Pointii,xy,  ,  ,in, deg,   , ,N, ,  ,W, grid,   ,           ,           ,N"
            s = Replace(s, "ii", Format(i, "00"))
            PrintLine(fn, s)
        Next

        PrintLine(fn, "Projection Setup,,,,,,,,,,")
        PrintLine(fn, "Map Feature = MF ; Map Comment = MC     These follow if they exist")
        PrintLine(fn, "Track File = TF      These follow if they exist")
        PrintLine(fn, "Moving Map Parameters = MM?    These follow if they exist")
        PrintLine(fn, "MM0 , Yes")
        PrintLine(fn, "MMPNUM,4")
        For i = 1 To 4
            s = "MMPXY,ii,xx,yy"
            s = Replace(s, "ii", Format(i, "0"))
            s = Replace(s, "xx", Format(pix(30 + i), "000000"))
            s = Replace(s, "yy", Format(piy(30 + i), "000000"))
            PrintLine(fn, s)
        Next


        ' The moving-map corners repeat the four calibration corners as plain signed decimal
        ' degrees, longitude first.
        For i = 1 To 4
            s = "MMPLL,ii,xx,yy"
            s = Replace(s, "ii", Format(i, "0"))
            s = Replace(s, "xx", lformat(lon(30 + i), "###0.000000"))
            s = Replace(s, "yy", lformat(lat(30 + i), "###0.000000"))
            PrintLine(fn, s)
        Next

        s = "MM1B,mmmm"
        s = Replace(s, "mmmm", lformat(0, "000.000000"))
        PrintLine(fn, s)
        PrintLine(fn, "MOP,Map Open Position,0,0")
        s = "IWH,Map Image Width/Height,wwww,hhhh"
        s = Replace(s, "wwww", Format(wide, "00000"))
        s = Replace(s, "hhhh", Format(high, "00000"))
        PrintLine(fn, s)

        FileClose(fn)

        Exit Sub
    End Sub

    Private Function lformat(ByVal v As Double, ByVal s As String) As String
        ' Format follows the current culture, so a decimal comma is replaced with a point to keep
        ' the written numbers readable as decimal points whatever the locale.
        Return Replace(Format(v, s), ",", ".")
    End Function

    Private Function lstr(ByVal v As Double) As String
        ' Same comma-to-point replacement as lformat, applied to the default string form of the
        ' value.
        Return Replace(v.ToString, ",", ".")
    End Function

    Private Function isinside(ByVal basedir As String, ByVal target As String) As Boolean
        Dim sep As String = Path.DirectorySeparatorChar.ToString()
        ' Both paths are fully resolved and end in exactly one separator, so "..\" segments are
        ' collapsed and a sibling such as "area_aqmfiles2" does not match the base; the base
        ' folder itself counts as inside.
        Dim fullbase As String = Path.GetFullPath(basedir).TrimEnd(Path.DirectorySeparatorChar) & sep
        Dim fulltarget As String = Path.GetFullPath(target).TrimEnd(Path.DirectorySeparatorChar) & sep
        Return fulltarget.StartsWith(fullbase, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
