''' <summary>
''' Job 8: gluing the usual tile to profiles that job 7 writes from neighbouring tiles. The
''' tile's right-border corners lie at latitudes 45, 45.0625 and 45.125, its top-border corners
''' at longitudes 9, 9.0625 and 9.125.
''' </summary>
Public Class GlueTests
    ''' <summary>Writes a neighbour tile, heights 200 + 3 (i + j), and runs job 7 on it.</summary>
    Private Function Neighbour(dir As String, name As String, lons As Double(), lats As Double(), side As String, border As String) As String
        MakeTile(Path.Combine(dir, name & ".btg"), 10, lons, lats, Function(i, j) 200 + 3 * (i + j))
        Run(dir, "-i", name & ".btg", side, border)
        Return name & If(side = "-oTBleft", "TBL", "TBB") & ".dat"
    End Function

    ''' <summary>
    ''' Glues the usual tile to the profile of a right neighbour whose border vertices lie at
    ''' lats (written as rightTBL.dat) and reads the glued tile.
    ''' </summary>
    Private Function GlueRight(dir As String, version As Integer, lats As Double(), ByRef out As String) As Tile
        MakeGrid(Path.Combine(dir, "t.btg"), version)
        Dim dat = Neighbour(dir, "right", {9.125, 9.25}, lats, "-oTBleft", "9.125")
        out = Run(dir, "-i", "t.btg", "-gright", dat, "-oECEF", "out.btg")
        Return ReadTile(Path.Combine(dir, "out.btg"))
    End Function

    Private Function Added(out As String) As Integer()
        Return Regex.Matches(out, "Grass: aggiunti (\d+) nuovi triangoli").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
    End Function

    <Theory, InlineData(10), InlineData(7)>
    Public Sub GlueSplitsBorderTrianglesAtTheProfile(version As Integer)
        Dim dir = NewFolder(), out As String = Nothing
        Dim glued = GlueRight(dir, version, {45.0, 45.03125, 45.09375, 45.125}, out)
        Assert.Equal(10, glued.Version)
        Assert.Equal({2}, Added(out))
        Assert.Equal(8 + 2, glued.Tris.Count)
        Dim verts = Geodetic(dir, "out.btg").Verts
        Dim profile = ReadProfile(Path.Combine(dir, "rightTBL.dat")).Points
        ' The two new vertices, then the corners, with the profile's positions and heights.
        Dim expected = {profile(1), profile(2), profile(0), New Double() {45.0625, (profile(1)(1) + profile(2)(1)) / 2}, profile(3)}
        Dim index = {9, 10, 2, 5, 8}
        Assert.Equal(11, verts.Count)
        For k = 0 To 4
            AssertNear(9.125, verts(index(k))(0), 0.00001)
            AssertNear(expected(k)(0), verts(index(k))(1), 0.00001)
            AssertNear(expected(k)(1), verts(index(k))(2), 0.05)
        Next
        For Each tri In glued.Tris
            Dim a = verts(CInt(tri(0))), b = verts(CInt(tri(4))), c = verts(CInt(tri(8)))
            Assert.True((b(0) - a(0)) * (c(1) - a(1)) - (b(1) - a(1)) * (c(0) - a(0)) > 0, "clockwise: " & String.Join(" ", tri))
        Next
    End Sub

    <Fact>
    Public Sub TotalCountsEverySide()
        Dim dir = NewFolder()
        MakeGrid(Path.Combine(dir, "t.btg"), 10)
        Dim right = Neighbour(dir, "right", {9.125, 9.25}, {45.0, 45.03125, 45.09375, 45.125}, "-oTBleft", "9.125")
        Dim top = Neighbour(dir, "top", {9.0, 9.03125, 9.09375, 9.125}, {45.125, 45.25}, "-oTBbottom", "45.125")
        Dim out = Run(dir, "-i", "t.btg", "-gtop", top, "-gright", right, "-oECEF", "out.btg")
        Assert.Equal({2, 2}, Added(out))
        Assert.Contains("Totale nuovi triangoli 4" & Environment.NewLine, out)
        Assert.Equal(12, ReadTile(Path.Combine(dir, "out.btg")).Tris.Count)
    End Sub

    <Fact>
    Public Sub ProfileWithoutInnerPointsOnlyMovesTheCorners()
        Dim dir = NewFolder(), out As String = Nothing
        Assert.Equal(8, GlueRight(dir, 10, {45.0, 45.125}, out).Tris.Count)
        Assert.Equal({0}, Added(out))
        Dim verts = Geodetic(dir, "out.btg").Verts
        Assert.Equal(9, verts.Count)
        ' The profile runs from 200 m at latitude 45 to 203 m at 45.125.
        For k = 0 To 8
            Dim i = k Mod 3, j = k \ 3
            Dim height = If(i = 2, 200 + 3 * (Lats(j) - 45) / 0.125, GridHeight(i, j))
            AssertNear(height, verts(k)(2), 0.05)
        Next
    End Sub

    <Fact>
    Public Sub NewVertexInterpolatesNormalColourAndTexture()
        ' One profile point halfway between corner 2 (normal +x) and corner 5 (normal +y).
        Dim glued = GlueRight(NewFolder(), 10, {45.0, 45.03125, 45.125}, Nothing)
        Assert.Equal(10, glued.Verts.Count)
        For Each tri In glued.Tris
            For k = 0 To 8 Step 4
                If tri(k) = 9 Then Assert.Equal({9UI, 9UI, 9UI}, tri.Skip(k + 1).Take(3))
            Next
        Next
        For c = 0 To 3
            AssertNear((glued.Cols(2)(c) + glued.Cols(5)(c)) / 2, glued.Cols(9)(c), 0.0001)
        Next
        For c = 0 To 1
            AssertNear((glued.Texs(2)(c) + glued.Texs(5)(c)) / 2, glued.Texs(9)(c), 0.0001)
        Next
        Dim decode = Function(n As Byte()) n.Select(Function(b) b / 127.5 - 1).ToArray()
        Dim normal = decode(glued.Normals(9))
        Dim mean = Enumerable.Range(0, 3).Select(Function(c) decode(glued.Normals(2))(c) + decode(glued.Normals(5))(c)).ToArray()
        Dim length = Math.Sqrt(mean.Sum(Function(x) x * x))
        AssertNear(1, Math.Sqrt(normal.Sum(Function(x) x * x)), 1 / 127.5)
        For c = 0 To 2
            AssertNear(mean(c) / length, normal(c), 1 / 127.5)
        Next
    End Sub
End Class
