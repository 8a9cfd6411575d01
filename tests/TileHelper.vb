' One message box at a time on the display: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes small tiles in the layout of shared/jobs.md, starts the program as a user does and
''' reads back what it wrote.
''' </summary>
Public Module TileHelper
    ''' <summary>
    ''' Steps of 0.0625 are exact binary fractions, so tests can compare these values with =.
    ''' </summary>
    Public ReadOnly Lons As Double() = {9.0, 9.0625, 9.125}
    Public ReadOnly Lats As Double() = {45.0, 45.0625, 45.125}

    ''' <summary>
    ''' ReadTile fills this with each object's contents as stored; a tile written by -oGeod holds
    ''' longitude, latitude and height in Verts.
    ''' </summary>
    Public Class Tile
        Public Version As Integer
        Public Centre(2) As Double
        Public Verts As New List(Of Single())
        Public Normals As New List(Of Byte())
        Public Texs As New List(Of Single())
        Public Cols As New List(Of Single())
        ' Each element's indices as stored; a triangle holds vertex, normal, colour, texture per corner.
        Public Points As New List(Of UInteger())
        Public Tris As New List(Of UInteger())
    End Class

    Public Class Profile
        ''' <summary>
        ''' The Int32 written first; ReadProfile does not use it to bound Points.
        ''' </summary>
        Public Count As Integer
        Public Tag As String
        Public Border As Double
        Public Points As New List(Of Double())
    End Class

    ' An X connection held for the whole run: without one the display resets each time the last
    ' message box closes, and refuses a program that starts at that moment.
    Private Display As IntPtr
    ''' <summary>
    ''' With a zero name, Xlib opens the display named by the DISPLAY environment variable.
    ''' </summary>
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr

    Public Function NewFolder() As String
        ' Each call makes a fresh random folder under the temp path, and the tests leave it in
        ' place.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Runs the program in dir with an empty standard input, pressing Return on the display
    ''' every 300 ms to dismiss its message boxes; returns what it printed.
    ''' </summary>
    Public Function Run(dir As String, ParamArray args As String()) As String
        ' Opened on the first run and kept for the rest of the process.
        If Display = IntPtr.Zero Then Display = XOpenDisplay(IntPtr.Zero)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApplication1.exe")
        ' The program runs under mono from the test assembly's folder, with each argument wrapped
        ' in double quotes so a path with spaces stays one argument.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.WorkingDirectory = dir
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using child = Process.Start(info)
            ' Closing standard input at once makes any console read in the program see end of
            ' input rather than wait.
            child.StandardInput.Close()
            ' Both streams are drained asynchronously before waiting, so the child cannot stall on
            ' a full pipe while the loop polls.
            Dim out = child.StandardOutput.ReadToEndAsync()
            Dim err = child.StandardError.ReadToEndAsync()
            Dim clock = Stopwatch.StartNew()
            ' For every 300 ms the child is still running, xdotool sends one Return to the focused
            ' window; after 60 s the child is killed and the test fails.
            While Not child.WaitForExit(300)
                If clock.Elapsed.TotalSeconds > 60 Then
                    child.Kill()
                    Throw New TimeoutException("still running after a minute: " & String.Join(" ", args))
                End If
                Dim key As New ProcessStartInfo("xdotool", "key Return")
                key.UseShellExecute = False
                Process.Start(key).WaitForExit()
            End While
            child.WaitForExit()
            ' A non-zero exit fails the test with the arguments, the exit code and everything
            ' printed.
            If child.ExitCode <> 0 Then Throw New Exception(String.Join(" ", args) & " ended with " & child.ExitCode & ": " & out.Result & err.Result)
            Return out.Result
        End Using
    End Function

    Public Function ToEcef(g As Double()) As Double()
        ' Ellipsoidal conversion where n is the prime-vertical radius for semi-major axis 6378137
        ' m and eccentricity squared 0.00669437999014; longitude 0, latitude 0, height 0 gives
        ' (6378137, 0, 0).
        Dim lon = g(0) * Math.PI / 180, lat = g(1) * Math.PI / 180
        Dim n = 6378137.0 / Math.Sqrt(1 - 0.00669437999014 * Math.Sin(lat) ^ 2)
        Return {(n + g(2)) * Math.Cos(lat) * Math.Cos(lon), (n + g(2)) * Math.Cos(lat) * Math.Sin(lon), (n * (1 - 0.00669437999014) + g(2)) * Math.Sin(lat)}
    End Function

    ''' <summary>
    ''' Writes a tile whose vertex (i, j) lies at lons(i), lats(j) with height(i, j), as ECEF
    ''' offsets from the mean; normals alternate by row between +x and +y, colours and texture
    ''' coordinates grow with i and j; two counter-clockwise triangles per cell, with all four
    ''' index flags. Returns each vertex's longitude, latitude and height.
    ''' </summary>
    Public Function MakeTile(file As String, version As Integer, lons As Double(), lats As Double(), height As Func(Of Integer, Integer, Double), Optional points As Integer()() = Nothing) As List(Of Double())
        ' Vertices go row by row with latitude outer, so vertex k sits at i = k Mod nx, j = k \
        ' nx; on the usual grid, k = 5 is longitude 9.125, latitude 45.0625.
        Dim geo As New List(Of Double())
        For j = 0 To lats.Length - 1
            For i = 0 To lons.Length - 1
                geo.Add({lons(i), lats(j), height(i, j)})
            Next
        Next
        Dim ecef = geo.Select(AddressOf ToEcef).ToList()
        ' The mean ECEF position is both the bounding-sphere centre and the origin of every stored
        ' vertex offset.
        Dim centre = Enumerable.Range(0, 3).Select(Function(k) ecef.Average(Function(v) v(k))).ToArray()
        Dim nx = lons.Length
        Using w As New BinaryWriter(IO.File.Create(file))
            ' From version 10, every count and index is a UInt32; older versions use UInt16, and
            ' ReadTile applies the same rule.
            Dim count = Sub(n As Integer)
                            If version >= 10 Then w.Write(CUInt(n)) Else w.Write(CUShort(n))
                        End Sub
            Dim header = Sub(type As Byte, props As Integer, elements As Integer)
                             w.Write(type)
                             count(props)
                             count(elements)
                         End Sub
            ' Property type 0 holds the material name and type 1 holds one flag byte. Triangles
            ' pass 15, which has four bits set, and get four indices per corner; points pass 1 and
            ' get one index each.
            Dim properties = Sub(material As String, flags As Byte)
                                 w.Write(CByte(0)) : w.Write(CUInt(material.Length)) : w.Write(Text.Encoding.ASCII.GetBytes(material))
                                 w.Write(CByte(1)) : w.Write(1UI) : w.Write(flags)
                             End Sub
            Dim size = If(version >= 10, 4, 2)
            ' Bytes 4 to 7 hold the 32-bit 12345. The object count is six, or seven with points.
            w.Write(CUShort(version)) : w.Write(CUShort(&H5347)) : w.Write(12345UI)
            count(If(points Is Nothing, 6, 7))
            ' 28 bytes: three Double centre coordinates and a Single radius.
            header(0, 0, 1) : w.Write(28UI)
            w.Write(centre(0)) : w.Write(centre(1)) : w.Write(centre(2)) : w.Write(10000.0F)
            header(1, 0, 1) : w.Write(CUInt(geo.Count * 12))
            For Each v In ecef
                For k = 0 To 2 : w.Write(CSng(v(k) - centre(k))) : Next
            Next
            header(2, 0, 1) : w.Write(CUInt(geo.Count * 3))
            For k = 0 To geo.Count - 1
                ' k \ nx is the row j, so even rows get the first normal and odd rows the second.
                w.Write(If((k \ nx) Mod 2 = 0, New Byte() {255, 128, 128}, New Byte() {128, 255, 128}))
            Next
            header(3, 0, 1) : w.Write(CUInt(geo.Count * 8))
            For k = 0 To geo.Count - 1
                w.Write(CSng((k Mod nx) * 0.5)) : w.Write(CSng((k \ nx) * 0.5))
            Next
            header(4, 0, 1) : w.Write(CUInt(geo.Count * 16))
            For k = 0 To geo.Count - 1
                w.Write(CSng((k Mod nx) * 0.25)) : w.Write(CSng((k \ nx) * 0.25)) : w.Write(0.5F) : w.Write(1.0F)
            Next
            If points IsNot Nothing Then
                header(9, 2, points.Length) : properties("pts", 1)
                For Each p In points
                    w.Write(CUInt(p.Length * size))
                    For Each k In p : count(k) : Next
                Next
            End If
            header(10, 2, (lons.Length - 1) * (lats.Length - 1) * 2) : properties("Grass", 15)
            For j = 0 To lats.Length - 2
                For i = 0 To nx - 2
                    Dim p = j * nx + i
                    ' Each cell with lower-left corner p splits into p, p+1, p+nx+1 and p, p+nx+1,
                    ' p+nx. For p = 0 that gives 0, 1, 4 and 0, 4, 3, both counter-clockwise with
                    ' longitude east and latitude north.
                    For Each tri In {({p, p + 1, p + nx + 1}), ({p, p + nx + 1, p + nx})}
                        ' Three corners of four indices each: 48 bytes from version 10, 24 before.
                        w.Write(CUInt(12 * size))
                        For Each k In tri
                            ' The vertex index is written for all four indices, since there is one
                            ' normal, colour and texture coordinate per vertex.
                            For flag = 1 To 4 : count(k) : Next
                        Next
                    Next
                Next
            Next
        End Using
        Return geo
    End Function

    ''' <summary>The usual test tile's height at Lons(i), Lats(j).</summary>
    Public Function GridHeight(i As Integer, j As Integer) As Double
        Return 100 + 10 * i + 5 * j
    End Function

    ''' <summary>The usual test tile: a 3 × 3 grid with GridHeight.</summary>
    Public Function MakeGrid(file As String, version As Integer, Optional points As Integer()() = Nothing) As List(Of Double())
        Return MakeTile(file, version, Lons, Lats, AddressOf GridHeight, points)
    End Function

    Public Function ReadTile(file As String) As Tile
        Dim t As New Tile
        Using r As New BinaryReader(IO.File.OpenRead(file))
            ' Skips the second header word and the 32-bit field after it.
            t.Version = r.ReadUInt16() : r.ReadUInt16() : r.ReadUInt32()
            Dim wide = t.Version >= 10
            Dim count = Function() CInt(If(wide, r.ReadUInt32(), r.ReadUInt16()))
            Dim objects = count()
            For o = 1 To objects
                Dim type = r.ReadByte()
                Dim props = count(), elements = count()
                For p = 1 To props
                    r.ReadByte()
                    ' Each property is a type byte and a body prefixed by its UInt32 length;
                    ' neither is kept.
                    r.ReadBytes(CInt(r.ReadUInt32()))
                Next
                For e = 1 To elements
                    Dim length = CInt(r.ReadUInt32())
                    Select Case type
                        Case 0
                            For k = 0 To 2 : t.Centre(k) = r.ReadDouble() : Next
                            r.ReadSingle()
                        Case 1
                            ' The element's byte length sets how many records follow: 108 bytes
                            ' give 9 vertices.
                            For k = 1 To length \ 12 : t.Verts.Add({r.ReadSingle(), r.ReadSingle(), r.ReadSingle()}) : Next
                        Case 2
                            For k = 1 To length \ 3 : t.Normals.Add(r.ReadBytes(3)) : Next
                        Case 3
                            For k = 1 To length \ 8 : t.Texs.Add({r.ReadSingle(), r.ReadSingle()}) : Next
                        Case 4
                            For k = 1 To length \ 16 : t.Cols.Add({r.ReadSingle(), r.ReadSingle(), r.ReadSingle(), r.ReadSingle()}) : Next
                        Case Else
                            ' Types 9 and 10, and any other type, become index lists of the
                            ' version's width; only type 9 goes to Points.
                            Dim indices = Enumerable.Range(0, length \ If(wide, 4, 2)).Select(Function(x) CUInt(count())).ToArray()
                            If type = 9 Then t.Points.Add(indices) Else t.Tris.Add(indices)
                    End Select
                Next
            Next
        End Using
        Return t
    End Function

    ''' <summary>Runs the program's -oGeod on a tile it wrote and reads the result.</summary>
    Public Function Geodetic(dir As String, file As String) As Tile
        ' Path.Combine returns the second path unchanged when it is rooted, so file may be a full
        ' path or a name relative to dir.
        Run(dir, "-i", file, "-oGeod", file & ".geod")
        Return ReadTile(Path.Combine(dir, file & ".geod"))
    End Function

    Public Function ReadProfile(file As String) As Profile
        Dim p As New Profile
        Using r As New BinaryReader(IO.File.OpenRead(file))
            ' ReadString reads a length-prefixed string, the form BinaryWriter.Write(String)
            ' writes.
            p.Count = r.ReadInt32() : p.Tag = r.ReadString() : p.Border = r.ReadDouble()
            ' Points are read as pairs of Doubles until the stream ends.
            While r.BaseStream.Position < r.BaseStream.Length
                p.Points.Add({r.ReadDouble(), r.ReadDouble()})
            End While
        End Using
        Return p
    End Function

    Public Sub AssertNear(expected As Double, actual As Double, tolerance As Double)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub
End Module
