''' <summary>Jobs 5, 6, 7 and 9: coordinate conversion, tile-boundary profiles, AutoCAD script.</summary>
Public Class ConversionTests
    <Fact>
    Public Sub GeodeticGivesLongitudeLatitudeAndHeight()
        ' MakeGrid returns the longitude, latitude and height it used for each vertex, in the
        ' order written, so the converted tile must keep both the vertex count and the vertex
        ' order.
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        Dim geo = MakeGrid(file, 10)
        Dim verts = Geodetic(dir, file).Verts
        Assert.Equal(geo.Count, verts.Count)
        For k = 0 To geo.Count - 1
            AssertNear(geo(k)(0), verts(k)(0), 0.00001)
            AssertNear(geo(k)(1), verts(k)(1), 0.00001)
            AssertNear(geo(k)(2), verts(k)(2), 0.05)
        Next
    End Sub

    <Fact>
    Public Sub EcefRestoresTheOffsetsFromTheCentre()
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        MakeGrid(file, 10)
        Run(dir, "-i", file, "-oGeod", "geod.btg")
        ' Converts the geodetic output back, so this checks that -oECEF undoes -oGeod on the same
        ' tile.
        Run(dir, "-i", "geod.btg", "-oECEF", "back.btg")
        Dim original = ReadTile(file), back = ReadTile(Path.Combine(dir, "back.btg"))
        ' The centre must come back exactly, and the vertices are offsets from it. With equal
        ' centres, the offset distance below is the distance between the absolute positions, and
        ' it may be at most 0.1.
        Assert.Equal(original.Centre, back.Centre)
        Assert.Equal(original.Verts.Count, back.Verts.Count)
        For k = 0 To original.Verts.Count - 1
            Dim a = original.Verts(k), b = back.Verts(k)
            Assert.InRange(Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2 + (a(2) - b(2)) ^ 2), 0, 0.1)
        Next
    End Sub

    <Fact>
    Public Sub ProfilesHoldTheBorderVerticesSorted()
        Dim dir = NewFolder(), file = Path.Combine(dir, "tile.btg")
        ' Vertices in descending longitude and latitude, so that each profile must be sorted.
        Dim geo = MakeTile(file, 10, Lons.Reverse().ToArray(), Lats.Reverse().ToArray(), Function(i, j) GridHeight(2 - i, 2 - j))
        ' GridHeight(2 - i, 2 - j) on reversed axes gives each position its usual-grid height: i =
        ' 0 is longitude 9.125 and gets GridHeight(2, j). Each border's profile is written to tile
        ' plus its suffix plus .dat.
        Run(dir, "-i", file, "-oTBleft", "9", "-oTBright", "9.125", "-oTBtop", "45.125", "-oTBbottom", "45")
        ' Suffix, tag, border value, the vertices on the border as (position along it, height).
        Dim sides = {Tuple.Create("TBL", "fi", 9.0, geo.Where(Function(g) g(0) = 9.0).Select(Function(g) {g(1), g(2)})),
                     Tuple.Create("TBR", "fi", 9.125, geo.Where(Function(g) g(0) = 9.125).Select(Function(g) {g(1), g(2)})),
                     Tuple.Create("TBT", "lam", 45.125, geo.Where(Function(g) g(1) = 45.125).Select(Function(g) {g(0), g(2)})),
                     Tuple.Create("TBB", "lam", 45.0, geo.Where(Function(g) g(1) = 45.0).Select(Function(g) {g(0), g(2)}))}
        For Each side In sides
            Dim profile = ReadProfile(Path.Combine(dir, "tile" & side.Item1 & ".dat"))
            ' Ascending position is the order the program must produce. For example, the left
            ' border's vertices are stored at latitudes 45.125, 45.0625 and 45, and must read back
            ' as 45, 45.0625 and 45.125.
            Dim expected = side.Item4.OrderBy(Function(p) p(0)).ToList()
            ' Left and right profiles run along latitude and carry tag fi; top and bottom profiles
            ' run along longitude and carry lam.
            Assert.Equal(side.Item2, profile.Tag)
            Assert.Equal(side.Item3, profile.Border)
            Assert.Equal(3, profile.Count)
            Assert.Equal(3, profile.Points.Count)
            For k = 0 To 2
                AssertNear(expected(k)(0), profile.Points(k)(0), 0.00001)
                AssertNear(expected(k)(1), profile.Points(k)(1), 0.05)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ProfileOffTheTileIsEmpty()
        Dim dir = NewFolder(), file = Path.Combine(dir, "tile.btg")
        MakeGrid(file, 10)
        ' 8.5 lies west of the tile's 9 to 9.125 span, so no vertex is on that border, yet a file
        ' with a zero count and no points is still expected.
        Run(dir, "-i", file, "-oTBleft", "8.5")
        Dim profile = ReadProfile(Path.Combine(dir, "tileTBL.dat"))
        Assert.Equal(0, profile.Count)
        Assert.Empty(profile.Points)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ScriptDrawsPointsAndTriangles(geodetic As Boolean)
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        ' Two point elements, holding vertex 0 and vertex 4, the grid's middle.
        Dim geo = MakeGrid(file, 10, {({0}), ({4})})
        Dim tile = ReadTile(file)
        ' The expected coordinates are the geodetic values when -oGeod goes with the script,
        ' otherwise the stored offsets widened to Double.
        Dim coords = If(geodetic, geo, tile.Verts.Select(Function(v) v.Select(Function(x) CDbl(x)).ToArray()).ToList())
        Dim tolerance = If(geodetic, {0.00001, 0.00001, 0.05}, {0.01, 0.01, 0.01})
        ' Started in a culture that writes decimal commas, which the script must turn into dots.
        Dim lang = Environment.GetEnvironmentVariable("LANG")
        Environment.SetEnvironmentVariable("LANG", "it_IT.UTF-8")
        Try
            If geodetic Then Run(dir, "-i", file, "-oscr", "out.scr", "-oGeod", "geod.btg") Else Run(dir, "-i", file, "-oscr", "out.scr")
        Finally
            ' Restored even if Run throws, so later tests start with the caller's LANG.
            Environment.SetEnvironmentVariable("LANG", lang)
        End Try
        Dim lines = IO.File.ReadAllLines(Path.Combine(dir, "out.scr"))
        ' Fifteen lines: layer pts and a blank, two PUNTO lines, layer Grass and a blank, one
        ' _LINE for each of the 8 triangles, and a final blank.
        Assert.Equal(15, lines.Length)
        Assert.Equal({"-layer N pts R pts", ""}, lines.Take(2))
        Assert.Equal({"-layer N Grass R Grass", ""}, lines.Skip(4).Take(2))
        ' Each drawn line: the command, then x,y,z per corner with '.' decimals.
        Dim drawn = Sub(line As String, command As String, corners As IEnumerable(Of UInteger))
                        Dim words = line.Split(" "c)
                        Assert.Equal(command, words(0))
                        Dim k = 1
                        For Each corner In corners
                            Dim xyz = words(k).Split(","c)
                            Assert.Equal(3, xyz.Length)
                            For c = 0 To 2
                                ' A decimal comma would split a number into extra fields, so both
                                ' the length check and the invariant-culture parse catch it.
                                AssertNear(coords(CInt(corner))(c), Double.Parse(xyz(c), CultureInfo.InvariantCulture), tolerance(c))
                            Next
                            k += 1
                        Next
                        ' k ends one past the last corner word. A _LINE line also has the _Close
                        ' word, giving 5 words for 3 corners, while a PUNTO line has exactly 2.
                        Assert.Equal(k, words.Length - If(command = "_LINE", 1, 0))
                    End Sub
        drawn(lines(2), "PUNTO", tile.Points(0))
        drawn(lines(3), "PUNTO", tile.Points(1))
        For t = 0 To 7
            ' Indices 0, 4 and 8 are the vertex indices of the three corners, because each corner
            ' stores four indices.
            drawn(lines(6 + t), "_LINE", {tile.Tris(t)(0), tile.Tris(t)(4), tile.Tris(t)(8)})
            Assert.EndsWith(" _Close", lines(6 + t))
        Next
        Assert.Equal("", lines(14))
    End Sub
End Class
