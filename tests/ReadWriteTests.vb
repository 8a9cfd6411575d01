''' <summary>Jobs 1 to 4: usage, unknown option, reading and rewriting a tile.</summary>
Public Class ReadWriteTests
    <Fact>
    Public Sub NoOptionsPrintUsage()
        ' Run's closed input and key presses let the program finish even though its usage text
        ' asks for a key press.
        Dim out = Run(NewFolder())
        Assert.StartsWith("Usage:", out)
        Assert.Contains("-oscr <filename>", out)
        Assert.Contains("Press a key to exit", out)
    End Sub

    <Fact>
    Public Sub UnknownOptionIsNamedBeforeUsage()
        Dim out = Run(NewFolder(), "-x", "1")
        Assert.StartsWith("Unknown command -x" & Environment.NewLine & Environment.NewLine & "Usage:", out)
    End Sub

    <Theory, InlineData(10), InlineData(7)>
    Public Sub ReadReportsEveryObject(version As Integer)
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        ' Adding points makes seven objects, reported in file order and numbered from 0.
        MakeGrid(file, version, {({0}), ({1})})
        Dim out = Run(dir, "-i", file)
        Dim objects = {"0 Bounding Sphere numprop: 0 numoel: 1", "1 Vertex List numprop: 0 numoel: 1",
                       "2 Normal List numprop: 0 numoel: 1", "3 Texture coordinates List numprop: 0 numoel: 1",
                       "4 Color List numprop: 0 numoel: 1", "9 Points numprop: 2 numoel: 2",
                       "10 Individual Triangles numprop: 2 numoel: 8"}
        For n = 0 To objects.Length - 1
            Assert.Contains("TL object n: " & n & " type: " & objects(n) & Environment.NewLine, out)
        Next
        Assert.Contains("Numero vertici: 9", out)
        ' Eight triangles, two per cell of the 3 × 3 grid, with three corners each, give 24.
        Assert.Contains("Readed 8 triangle index records and 24 triangle index count", out)
        Dim length = New FileInfo(file).Length
        ' The final line reports the file's full length as both the bytes read and the total, so
        ' the reader must consume every byte.
        Assert.EndsWith("Readed " & length & "bytes of " & length & Environment.NewLine, out)
    End Sub

    <Theory, InlineData(10), InlineData(7)>
    Public Sub RewriteKeepsAllButTheCreationTime(version As Integer)
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        MakeGrid(file, version, {({0}), ({4})})
        Run(dir, "-i", file, "-o", "out.btg")
        Dim original = IO.File.ReadAllBytes(file), written = IO.File.ReadAllBytes(Path.Combine(dir, "out.btg"))
        ' Bytes 4 to 7 are the 32-bit field that MakeTile writes after the version and the second
        ' header word; only that field may differ.
        Array.Clear(original, 4, 4)
        Array.Clear(written, 4, 4)
        Assert.Equal(original, written)
    End Sub

    <Fact>
    Public Sub RewriteKeepsThePointsFirstIndex()
        Dim dir = NewFolder(), file = Path.Combine(dir, "t.btg")
        MakeGrid(file, 10, {({0}), ({5, 7})})
        Run(dir, "-i", file, "-o", "out.btg")
        Dim written = ReadTile(Path.Combine(dir, "out.btg"))
        ' The element {5, 7} comes back holding only its first index.
        Assert.Equal({({0UI}), ({5UI})}, written.Points)
        Assert.Equal(ReadTile(file).Verts, written.Verts)
    End Sub
End Class
