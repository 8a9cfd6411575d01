Imports System.IO

Module Module1

''' <summary>
''' Format version of the file being processed. A value of 10 or higher selects 32-bit counts and
''' indices in every reader and writer; lower values select 16-bit ones. glue overwrites it with 10,
''' so Outbin then writes the 32-bit layout whatever the input version was.
''' </summary>
Dim BTGv As UInt16

Dim otype As Char
''' <summary>
''' Numeric code of the current top-level object's type character. Main sets it while reading;
''' Outbin and Gluetri reuse the same variable as they walk TopLevelObjList.
''' </summary>
Dim intobjtype As Integer
''' <summary>
''' Property and element counts of the top-level object being read. RBsphere, RPoints and
''' RTriangleind take numoel from here, so Main must set it before it dispatches to them.
''' </summary>
Dim numprop As UInteger
Dim numoel As UInteger

Dim PropType As Char
Dim intproptype As Integer
Dim PropDatabytesnum As UInteger
Dim PropDatabyte As Byte


''' <summary>
''' Byte counts and item counts of the list objects. On read, the item count is derived from the
''' byte count (12 bytes per vertex, 16 per colour, 3 per normal, 8 per texture pair). On write, the
''' byte count is recomputed from the list size.
''' </summary>
Dim Vertexbytesnum As UInteger
Dim numvert As Integer

Dim Colorbytesnum As UInteger
Dim numcol As Integer

Dim Normalbytesnum As UInteger
Dim numnorm As Integer

Dim Texturebytesnum As UInteger
Dim numtexture As Integer


''' <summary>
''' Writer for the script output. Main opens it before calling Outscr and closes it afterwards;
''' Outscr assumes it is already open.
''' </summary>
Dim GeomstreamWriter As StreamWriter

''' <summary>
''' Output paths. -o, -oGeod and -oECEF all assign fileout, so whichever of them comes last on the
''' command line names the BTG output.
''' </summary>
Dim fileout As String
Dim filescr As String
Dim filegeod As String
Dim filegLeft As String
Dim filegRight As String
Dim filegTop As String
Dim filegBottom As String
Dim glueflg As Boolean = False

''' <summary>
''' Boundary values in degrees from the -oTB* options. They are parsed with Convert.ToSingle, so
''' they carry single precision before Outboundary compares vertices with them within 0.0001 and
''' writes them as Double.
''' </summary>
Dim TBleft As Double
Dim TBright As Double
Dim TBtop As Double
Dim TBbottom As Double

''' <summary>
''' Output selectors set by the option parser; after reading, Main tests them to decide which
''' conversions and writers run.
''' </summary>
Dim oscr As Boolean
Dim oobj As Boolean
Dim oBTG As Boolean
Dim Geod As Boolean
Dim Ecef As Boolean

Dim filein As String = String.Empty

''' <summary>
''' Running total of triangles appended by all Gluetri calls; reset at the start of glue.
''' </summary>
Dim totalenuovitri As Integer

''' <summary>
''' Number of triangles appended for the boundary triangle Gluetri is currently splitting.
''' </summary>
Dim nuovitri As Integer


''' <summary>
''' One entry per top-level object, in file order. Outbin rewrites the object headers from it, and
''' Gluetri walks it to find the triangle objects.
''' </summary>
Dim TopLevelObjList As New List(Of BTGOBJ)

''' <summary>
''' Display names indexed by type code, 0 to 12. Codes 5 to 8 have no name set.
''' </summary>
Dim ObjName(12) As String

''' <summary>
''' The single bounding sphere. ECEFtoGEOD adds its centre to every vertex, GEODtoECEF subtracts it
''' again, and WBsphere writes it back unchanged.
''' </summary>
Dim BSphere1 As New BSOBJ

''' <summary>
''' Shared geometry pools. Index records in PntobjList and ItriobjList refer to entries by position,
''' so entries are only appended (by the readers and Gluetri) or edited in place; nothing here
''' removes or reorders them.
''' </summary>
Dim VertexList As New List(Of VERTEX)
Dim ColorList As New List(Of COLOR)
Dim NormalList As New List(Of NORMAL)
Dim TextureList As New List(Of TEXTURE)

''' <summary>
''' Points objects and individual-triangle objects, in file order. The k-th of each list pairs with
''' the k-th top-level object of type 9 or 10 respectively.
''' </summary>
Dim PntobjList As New List(Of PNTOBJ)
Dim ItriobjList As New List(Of ITRIOBJ)

Dim BcoordList As New List(Of BCOORD)
'Flag per indicare quale TB va interpolato
Dim Bleft As Boolean
Dim Bright As Boolean
Dim Btop As Boolean
Dim Bbottom As Boolean

''' <summary>
''' Scratch list for Gluetri: the new edge vertices of one boundary triangle, in ascending order
''' along the edge. It is cleared before each split.
''' </summary>
Dim BvertidxList As New List(Of BVERTIDX)

' Object type Values are:
' UNKNOWN_TYPE 		=	0
' BASE_OBJECT 		=	1
' BOUNDING_BOX 		=	2
' BOUNDING_SPHERE 		=	3
' AABBCC			= 		4
' MAX_STATIC_OBJECTS 	=	5
' CONTAINER   		=	5 	//  a generic node in the scene graph
' LOD       		=	6   //  a Level of Detail Node
' TILE			=		7	//  a generic node in the scene graph
' TILE_ROOT		=		8	//  a generic node in the scene graph
' OBJECTS		=		9	//  object types with higher values are
' INDEXED_TRIANGLES	=	10 	// triangles and points are the only
' TRIANGLE_STRIPS 	=	  11	// actual things that can be rendered
' TRIANGLE_FANS		=	  12 	// other objects are there for grouping/transparency


Dim PropName(2) As String

''' <summary>
''' Header of the input file. Outbin writes back the version, magic number and top-level count from
''' it, but puts the current time in place of the creation time.
''' </summary>
Dim BTG1 As New BTG

  ''' <summary>
  ''' Fields of the fixed BTG header, read by Main in declaration order.
  ''' </summary>
  Public Class BTG
      Public BTGver As UInt16 'File version
      Public magnum As UInt16 'Magic number
      Public creation_time As UInt32 'Creation time
      Public numtopobj32 As UInt32     ' Number of Top Level Objects (BTG Version 10 or latest)
  End Class
  ''' <summary>
  ''' Header of one top-level object: its type character and its property and element counts. These
  ''' are kept so Outbin can write the objects back in the same order; Outbin recomputes numobjel32
  ''' for triangle objects from the current triangle count.
  ''' </summary>
  Public Class BTGOBJ
      Public objtype As Char
      Public numobjprop32 As UInt32
      Public numobjel32 As UInt32
      Sub New(ByVal objtype As Char, ByVal numobjprop32 As UInt32, ByVal numobjel32 As UInt32)
          Me.objtype = objtype
          Me.numobjprop32 = numobjprop32
          Me.numobjel32 = numobjel32
      End Sub
  End Class

  ''' <summary>
  ''' Bounding sphere record. BSbytesnum is the stored byte count, read and written back as is.
  ''' </summary>
  Public Class BSOBJ
      Public BSbytesnum As UInt32
      Public BScenterx As Double
      Public BScentery As Double
      Public BScenterz As Double
      Public BSradius As Single
  End Class

  ''' <summary>
  ''' One vertex. As read, the coordinates are ECEF offsets from the bounding-sphere centre. After
  ''' ECEFtoGEOD, Vertx holds longitude and Verty latitude in degrees, and Vertz holds height in
  ''' metres.
  ''' </summary>
  Public Class VERTEX
      Public Vertx As Single
      Public Verty As Single
      Public Vertz As Single
      Sub New(ByVal Vertx As Single, ByVal Verty As Single, ByVal Vertz As Single)
          Me.Vertx = Vertx
          Me.Verty = Verty
          Me.Vertz = Vertz
      End Sub
  End Class

  ''' <summary>
  ''' Normal stored as three bytes, each mapping a component in -1..1 to 0..255; CheckByte encodes
  ''' and Gluetri decodes with /127.5 - 1. The constructor takes Single values and narrows them to
  ''' Byte on assignment.
  ''' </summary>
  Public Class NORMAL
      Public Normx As Byte
      Public Normy As Byte
      Public Normz As Byte
      Sub New(ByVal Normx As Single, ByVal Normy As Single, ByVal Normz As Single)
          Me.Normx = Normx
          Me.Normy = Normy
          Me.Normz = Normz
      End Sub
  End Class

  ''' <summary>
  ''' Texture coordinate pair, occupying 8 bytes in the file.
  ''' </summary>
  Public Class TEXTURE
      Public Textx As Single
      Public Texty As Single
      Sub New(ByVal Textx As Single, ByVal Texty As Single)
          Me.Textx = Textx
          Me.Texty = Texty
      End Sub
  End Class

  ''' <summary>
  ''' RGBA colour as four Singles, 16 bytes in the file.
  ''' </summary>
  Public Class COLOR
      Public Colred As Single
      Public Colgreen As Single
      Public Colblue As Single
      Public Colalpha As Single
      Sub New(ByVal Colred As Single, ByVal Colgreen As Single, ByVal Colblue As Single, ByVal Colalpha As Single)
          Me.Colred = Colred
          Me.Colgreen = Colgreen
          Me.Colblue = Colblue
          Me.Colalpha = Colalpha
      End Sub
  End Class

  ''' <summary>
  ''' Indices of one point into the vertex, normal, colour and texture lists. Only the kinds
  ''' selected by the owning object's PropDatabyte bits come from the file; the others stay 0.
  ''' </summary>
  Public Class POINTIDX
      Public Vertidx32 As UInt32
      Public Normidx32 As UInt32
      Public Colidx32 As UInt32
      Public Textidx32 As UInt32
  End Class

  ''' <summary>
  ''' Points object: a material property (type, byte length, name) followed by an index-type
  ''' property whose single data byte selects which index kinds each record carries.
  ''' </summary>
  Public Class PNTOBJ
      Public PropType1 As Char
      Public PropDatabytesnum1 As UInt32
      Public Material As String
      Public PropType2 As Char
      Public PropDatabytesnum2 As UInt32
      Public PropDatabyte As Byte
      Public PointidxList As List(Of POINTIDX)
  End Class



  ''' <summary>
  ''' Indices of one triangle corner. Three consecutive ITRIIDX entries form one triangle.
  ''' </summary>
  Public Class ITRIIDX
      Public Vertidx32 As UInt32
      Public Normidx32 As UInt32
      Public Colidx32 As UInt32
      Public Textidx32 As UInt32
  End Class

  ''' <summary>
  ''' Individual-triangles object with the same two properties as PNTOBJ. ItriidxList grows when
  ''' Gluetri splits boundary triangles.
  ''' </summary>
  Public Class ITRIOBJ
      Public PropType1 As Char
      Public PropDatabytesnum1 As UInt32
      Public Material As String
      Public PropType2 As Char
      Public PropDatabytesnum2 As UInt32
      Public PropDatabyte As Byte
      Public ItriidxList As List(Of ITRIIDX)
  End Class

  ''' <summary>
  ''' One boundary sample: xc is the coordinate along the edge and yc is the height there.
  ''' </summary>
  Public Class BCOORD
      Public xc As Double
      Public yc As Double
  End Class

  ''' <summary>
  ''' Contents of one boundary file. It holds the sample count, a tag ("fi" for edges found by
  ''' comparing Vertx, "lam" for edges found by comparing Verty), the edge's fixed coordinate, and
  ''' the samples sorted by xc.
  ''' </summary>
  Public Class BOUNDOBJ
      Public NumV As Integer
      Public BorderType As String
      Public BorderCoord As Double
      Public BcoordList As List(Of BCOORD)
  End Class

  ''' <summary>
  ''' A vertex created on the edge during a split. KBidx is its position among the boundary samples;
  ''' the other fields are its indices in the vertex, normal, colour and texture lists.
  ''' </summary>
  Public Class BVERTIDX
      Public KBidx As Integer
      Public KVidx As UInt32
      Public KNidx As UInt32
      Public KCidx As UInt32
      Public KTidx As UInt32

      Sub New(ByVal KBidx As Integer, ByVal KVidx As UInt32, ByVal KNidx As UInt32, ByVal KCidx As UInt32, ByVal KTidx As UInt32)
          Me.KBidx = KBidx
          Me.KVidx = KVidx
          Me.KNidx = KNidx
          Me.KCidx = KCidx
          Me.KTidx = KTidx

      End Sub
  End Class


Public Sub Main()

  ' Element 0 is the executable path, so options start at index 1.
  Dim args As String() = Environment.GetCommandLineArgs()
  ' These names are used only in console messages.
  ObjName(0) = "Bounding Sphere"
  ObjName(1) = "Vertex List"
  ObjName(2) = "Normal List"
  ObjName(3) = "Texture coordinates List"
  ObjName(4) = "Color List"
  ObjName(9) = "Points"
  ObjName(10) = "Individual Triangles"
  ObjName(11) = "Triangle Strips"
  ObjName(12) = "Triangle Fans"

  PropName(0) = "Material"
  PropName(1) = "Index type"
  'Flag default
  glueflg = False

  Dim commandLineCount As Integer = args.Count()

  Dim i As Integer

  ' Options are consumed in pairs: each token at an odd index is a switch, and the next token is
  ' its value. This includes -oobj, whose value is ignored. An unknown switch prints usage and
  ' ends Main before any file is read.
  For i = 1 To commandLineCount - 1 Step 2
     Dim arg As String = args(i)

    Select Case arg
      Case "-i"
        filein = args(i + 1)
      Case "-o"
        fileout = args(i + 1)
        oBTG = True
      Case "-oscr"
                  filescr = args(i + 1) 'output filename
                  oscr = True
              Case "-oobj"
                  oobj = True
      Case "-oTBleft"
          TBleft = Convert.ToSingle(args(i + 1)) 'Bound Left
          Bleft = True
      Case "-oTBright"
          TBright = Convert.ToSingle(args(i + 1)) 'Bound right
          Bright = True
      Case "-oTBtop"
          TBtop = Convert.ToSingle(args(i + 1)) 'Bound top
          Btop = True
      Case "-oTBbottom"
          TBbottom = Convert.ToSingle(args(i + 1)) 'Bound bottom
          Bbottom = True
      Case "-oGeod" 'file finale è geodetico
          filegeod = args(i + 1) 'Geodetic output filename
          ' -oGeod writes the BTG through fileout as well, but without setting oBTG; Main tests
          ' Geod separately when deciding whether to write.
          fileout = filegeod
          Geod = True
      Case "-oECEF"
          fileout = args(i + 1)
          oBTG = True
          ' -oECEF also sets oBTG, so the output is written after GEODtoECEF has run.
          Ecef = True
      Case "-gleft"
          filegLeft = args(i + 1) 'Boundary file to glue on left triangles
          glueflg = True
      Case "-gright"
          filegRight = args(i + 1) 'Boundary file to glue on right triangles
          glueflg = True
      Case "-gtop"
          filegTop = args(i + 1) 'Boundary file to glue on top triangles
          glueflg = True
      Case "-gbottom"
          filegBottom = args(i + 1) 'Boundary file to glue on bottom triangles
          glueflg = True
      Case Else
        Console.WriteLine("Unknown command " & arg)
        Console.WriteLine("")
        Usage()
        Exit Sub
    End Select

  Next i
  ' With no options the loop above does nothing, and only the usage text is printed.
  If args.Count < 2 Then
      Usage()
  Else

      ' The whole input is read in one pass. Each R* routine leaves the stream positioned at the
      ' start of the next top-level object.
      Using reader As BinaryReader = New BinaryReader(File.Open(filein, FileMode.Open, FileAccess.Read))

        Dim length As Integer = CInt(reader.BaseStream.Length)

        ' Header layout: version, magic number and creation time in seconds since the Unix epoch,
        ' each little-endian as BinaryReader reads it.
        BTG1.BTGver = reader.ReadUInt16()
        BTGv = BTG1.BTGver
        BTG1.magnum = reader.ReadUInt16()
        BTG1.creation_time = reader.ReadUInt32()
        Dim creation As DateTime = UnixToDateTime(BTG1.creation_time)
      Dim creationstring As String = creation.ToShortDateString() + " " + creation.ToShortTimeString()
        Console.WriteLine("File header: BTG Vers.: " & BTG1.BTGver & " Magic Number: " & BTG1.magnum & " Creation time (*NIX): " & BTG1.creation_time & " Creation time (date time): " & creationstring)
        ' Versions 10 and later store counts as UInt32, older versions as UInt16. The same split
        ' repeats below for the property and element counts.
        If BTGv >= 10 Then
          BTG1.numtopobj32 = reader.ReadUInt32()
        Else
          BTG1.numtopobj32 = reader.ReadUInt16()
        End If
          Console.WriteLine("Numero oggetti top level:" & BTG1.numtopobj32)

        Dim j As Integer
        'Loop che legge tutti gli oggetti top level del file
        For j = 0 To BTG1.numtopobj32 - 1
          Console.WriteLine("Top level object n:" & j)
          ' ReadChar decodes one character with the reader's default UTF-8 encoding, which is a
          ' single byte for codes below 128. Asc turns it into the numeric type code.
          otype = reader.ReadChar()
          intobjtype = Asc(otype)
          ' A type code above 12 lies outside ObjName, so this lookup throws
          ' IndexOutOfRangeException before the dispatch below is reached.
          Console.WriteLine("type: " & intobjtype & " " & ObjName(intobjtype))

          If BTGv >= 10 Then
             numprop = reader.ReadUInt32()
          Else
             numprop = reader.ReadUInt16()
          End If
          Console.WriteLine("numprop: " & numprop)
          If BTGv >= 10 Then
            numoel = reader.ReadUInt32()
            Else
            numoel = reader.ReadUInt16()
          End If
          Console.WriteLine("numoel: " & numoel)

          Console.WriteLine("TL object n: " & j & " type: " & intobjtype & " " & ObjName(intobjtype) & " numprop: " & numprop & " numoel: " & numoel)
          ' The header is kept even for types that have no reader, so Outbin reproduces the same
          ' sequence of objects.
          Dim TopLevelobj As New BTGOBJ(otype, numprop, numoel)
          TopLevelObjList.Add(TopLevelobj)


          'Chiamata in base al tipo di oggetto top level alla sottoroutine che lo legge

          Select Case intobjtype
            ' Dispatch by type code; each reader consumes that object's properties and elements.
            ' Codes 11 and 12 only show a message and call no reader. Any other code stops Main
            ' without writing anything.
            Case 0
              RBsphere(reader)
            Case 1
              RVertex(reader)
            Case 2
              RNormal(reader)
            Case 3
              RTexture(reader)
            Case 4
              RColor(reader)
            Case 9
              RPoints(reader)
            Case 10
              RTriangleind(reader)
            Case 11
              MsgBox("Triangle strips")
            Case 12
              MsgBox("Triangle fans")
            Case Else
              MsgBox("Oops something going wrong! Exiting")
              Exit Sub
          End Select

        Next
        ' Comparing the position with the length shows whether every byte of the file was
        ' consumed.
        Console.WriteLine("Readed " & reader.BaseStream.Position & "bytes of " & reader.BaseStream.Length)
        MsgBox("Readed " & reader.BaseStream.Position & " bytes of " & reader.BaseStream.Length)

      End Using


      'gestione argomenti di uscita e operazioni conseguenti non tanto semplici
      If Geod Or Bleft Or Bright Or Btop Or Bbottom Or glueflg Then
          'Prima conversione necessaria per compatibilita con Glue e TB

          ECEFtoGEOD()
      End If
      ' Outboundary compares vertices with degree values, so it must run after the
      ' ECEF-to-geodetic conversion above.
      If Bleft Or Bright Or Btop Or Bbottom Then
          Outboundary()

      End If
      ' glue also works in degrees and may append vertices, normals, colours, texture coordinates
      ' and triangles before any output is produced.
      If glueflg Then
          glue()
      End If

      ' The script is written from the vertices in their current state: geodetic if a conversion
      ' above ran, ECEF offsets otherwise.
      If oscr Then
          GeomstreamWriter = New StreamWriter(filescr, False)
          Outscr()
          GeomstreamWriter.WriteLine("")
          GeomstreamWriter.Close()

      End If
      ' GEODtoECEF treats the current vertex values as longitude, latitude and height. It
      ' therefore belongs after the geodetic steps and before the BTG is written.
      If Ecef Then
          GEODtoECEF()
      End If
      ' With -oGeod and no -oECEF, the file is written with geodetic coordinates in the vertex
      ' list.
      If oBTG Or Geod Then
          Using writer As BinaryWriter = New BinaryWriter(File.Open(fileout, FileMode.Create))
              Outbin(writer)
          End Using
      End If

  End If

End Sub

Function UnixToDateTime(ByVal strUnixTime As String) As DateTime
  ' Parses the value as a number of seconds and adds it to the Unix epoch; the caller passes the
  ' UInt32 creation time, which is converted to String implicitly. For example, 86400 gives
  ' midnight of the day after the epoch.
  Dim dblSeconds As Double = CDbl(strUnixTime)
  Dim dt As New DateTime(1970, 1, 1, 0, 0, 0, 0)
  dt = dt.AddSeconds(dblSeconds)
  Return dt
End Function

Function DateTimetoUnix() As Integer
  ' Returns the seconds from the Unix epoch to Date.Now, rounded by CInt; Outbin writes this value
  ' as the creation time.
  Dim dt As Date = Date.Now
  Dim startDate As New Date(1970, 1, 1, 0, 0, 0)
  Dim nFinishDate As Integer = CInt(dt.Subtract(startDate).TotalSeconds())
  Return nFinishDate
End Function

'Function di conversione notazione numerica da computer a locale
Public Function ConvLocal(ByVal outstr As String) As String
  ' Callers join coordinates with ';', and the numbers are formatted by the current culture.
  ' Commas (decimal separators in comma-decimal cultures) become dots first, then the ';'
  ' separators become commas, so "1,5;2,25;3" turns into "1.5,2.25,3". Doing the two steps the
  ' other way round would turn every separator into a dot.
  Dim outstrnew As String = outstr.Replace(",", ".")
  outstrnew = outstrnew.Replace(";", ",")
  Return outstrnew
End Function

  'Function di estrapolazione nome tile per nomi file TBL TBR TBT TBB
  Public Function Tilename(ByVal nomefile As String) As String

      ' Keeps the text before the last dot, because finalpos is overwritten at every '.'; for
      ' example, "dir\tile.v2.btg" gives "dir\tile.v2".
      Dim filelength As Integer = nomefile.Length
      Dim carattere As Char
      Dim finalpos As Integer
      For i As Integer = 0 To filelength - 1
          carattere = nomefile.Substring(i, 1)
          If carattere = "." Then
              finalpos = i
          End If
      Next
      Return (nomefile.Substring(0, finalpos))


  End Function
'Function boolean calcolo senso rotazione triangolo indicato da indici
Public Function clockwise(ByVal vi1 As UInt32, ByVal vi2 As UInt32, ByVal vi3 As UInt32) As Boolean

  ' Uses only the x and y of the three vertices. acalc is twice the signed area with the opposite
  ' sign of the usual counter-clockwise-positive formula, so a positive value means clockwise
  ' order in an x-right, y-up plane. Example: (0,0),(0,1),(1,0) gives 0·(0-1)+1·(1-0)+0·(0-0) = 1,
  ' so True. (0,0),(1,0),(0,1) gives -1, so False. Collinear points give 0 and therefore False.
  Dim x1 As Double = VertexList(CInt(vi1)).Vertx
  Dim y1 As Double = VertexList(CInt(vi1)).Verty
  Dim x2 As Double = VertexList(CInt(vi2)).Vertx
  Dim y2 As Double = VertexList(CInt(vi2)).Verty
  Dim x3 As Double = VertexList(CInt(vi3)).Vertx
  Dim y3 As Double = VertexList(CInt(vi3)).Verty

  Dim acalc As Double = y1 * (x2 - x3) + y2 * (x3 - x1) + y3 * (x1 - x2)
  If acalc > 0 Then
    Return True
  Else
    Return False
  End If

End Function


  'Function boolean calcolo senso rotazione triangolo indicato da indici
Public Function clockwise2(ByVal vi1 As UInt32, ByVal vi2 As UInt32, ByVal vi3 As UInt32) As Boolean

  ' Starting value for the min/max search; any coordinate with magnitude below 1e7 replaces it at
  ' the first vertex.
  Dim dimaxmin As Double = 10000000.0
  Dim dimin As Double
  Dim damin As Double
  Dim dh As Double

  Dim vx(3) As Double
  Dim xmin As Double
  Dim xmax As Double
  Dim vy(3) As Double
  Dim ymin As Double
  Dim ymax As Double
  Dim vh(3) As Double
  Dim hmin As Double
  Dim hmax As Double

  Dim Ndouble As Double

  vx(1) = VertexList(CInt(vi1)).Vertx
  vy(1) = VertexList(CInt(vi1)).Verty
  vh(1) = VertexList(CInt(vi1)).Vertz

  vx(2) = VertexList(CInt(vi2)).Vertx
  vy(2) = VertexList(CInt(vi2)).Verty
  vh(2) = VertexList(CInt(vi2)).Vertz

  vx(3) = VertexList(CInt(vi3)).Vertx
  vy(3) = VertexList(CInt(vi3)).Verty
  vh(3) = VertexList(CInt(vi3)).Vertz

  xmin = dimaxmin
  xmax = -1 * dimaxmin
  ymin = dimaxmin
  ymax = -1 * dimaxmin
  hmin = dimaxmin
  hmax = -1 * dimaxmin

  Dim i As Integer
  For i = 1 To 3
    If vx(i) < xmin Then
      xmin = vx(i)
    End If
    If vx(i) > xmax Then
      xmax = vx(i)
    End If
    If vy(i) < ymin Then
      ymin = vy(i)
    End If
    If vy(i) > ymax Then
      ymax = vy(i)
    End If
    If vh(i) < hmin Then
      hmin = vh(i)
    End If
    If vh(i) > hmax Then
      hmax = vh(i)
    End If
  Next

  ' Extents of the triangle's bounding box along each axis. The axis with the smallest extent is
  ' dropped, and the winding is computed in the plane of the other two.
  dimin = xmax - xmin
  damin = ymax - ymin
  dh = hmax - hmin

  ' Each branch needs a strict minimum. When two extents tie for smallest, no branch runs, Ndouble
  ' keeps its default 0 and the result is False.
  If (dimin < damin) And (dimin < dh) Then
    ' x extent smallest: the same form as clockwise, with y taking the role of x and height the
    ' role of y.
    Ndouble = vh(1) * (vy(2) - vy(3)) + vh(2) * (vy(3) - vy(1)) + vh(3) * (vy(1) - vy(2))
  End If


  If (damin < dimin) And (damin < dh) Then
    ' y extent smallest: x keeps its role and height takes the role of y.
    Ndouble = vh(1) * (vx(2) - vx(3)) + vh(2) * (vx(3) - vx(1)) + vh(3) * (vx(1) - vx(2))
  End If

  If (dh < dimin) And (dh < damin) Then
    ' Height extent smallest: the same x/y test as clockwise.
    Ndouble = vy(1) * (vx(2) - vx(3)) + vy(2) * (vx(3) - vx(1)) + vy(3) * (vx(1) - vx(2))
  End If

  If Ndouble > 0.0 Then
    Return True
  Else
    Return False
  End If

End Function

'Function di controllo per conversione da singolo a byte
Public Function CheckByte(ByVal Nc As Single) As Byte
  Dim Nbyte As Integer
  ' Encodes a component in -1..1 as a byte: (Nc + 1) × 127.5 maps -1 to 0 and 1 to 255. CInt
  ' rounds half to even, so 0 gives 127.5, which becomes 128. Values outside the range are
  ' clamped; for example, 1.2 gives 280.5, which rounds to 280 and is stored as 255.
  Nbyte = CInt((Nc + 1) * 127.5)
  If Nbyte > 255 Then
    Nbyte = 255
  End If
  If Nbyte < 0 Then
    Nbyte = 0
  End If
  Return CByte(Nbyte)
End Function

'Subroutine di stampa istruzioni d'uso
Public Sub Usage()
  ' Prints the help text, then waits for a key so the console stays open.
  Console.WriteLine("Usage:")
  Console.WriteLine("<command> <parameter> ... <command> <parameter>")
  Console.WriteLine("commands:")
  Console.WriteLine("-i <input file>")
  Console.WriteLine("")
  Console.WriteLine("example: -i C:\TEST\3104954.btg")
  Console.WriteLine("")
  Console.WriteLine("-o <outputfile>")
  Console.WriteLine("")
  Console.WriteLine("example: -o C:\TEST\3104954mod.btg")
  Console.WriteLine("")
  Console.WriteLine("-oTB<side> <boundary geodetic coord>")
  Console.WriteLine("")
  Console.WriteLine("Could be -oTBright -oTBleft - oTBtop -oTBbottom ")
  Console.WriteLine("example: -oTBleft 9.5 calculate and save Tile Boundary left at 9.5 degrees latitude")
  Console.WriteLine("The output file has the same name of input file and suffix TBL or TBR or TBT or TBB")
  Console.WriteLine("for Tile boundary left, right, top, or bottom and .dat extension")
  Console.WriteLine("")
  Console.WriteLine("-oGeod <outputfile> performs transformation of coordinates from ECEF to Geodetic and saves")
  Console.WriteLine("")
  Console.WriteLine("example: -oGeod C:\TEST\3104954geod.btg")
  Console.WriteLine("")
  Console.WriteLine("-oECEF <outputfile> performs transformation of coordinates from Geodetic to ECEF and saves")
  Console.WriteLine("")
  Console.WriteLine("example: -o C:\TEST\3104954ECEF.btg")
  Console.WriteLine("")
  Console.WriteLine("-g<side> <boundary file>")
  Console.WriteLine("")
  Console.WriteLine("Could be -gright -gleft -gtop -gbottom ")
  Console.WriteLine("example: -gright C:\TEST\3104953TBR.dat glue tile to left tile")
  Console.WriteLine("")
  Console.WriteLine("-oscr <filename> Output btg file in autocad script (scr) format for visualization")
  Console.WriteLine("")
  Console.WriteLine("Press a key to exit")
  Console.ReadKey()
End Sub


'Subroutine di lettura sfera
Sub RBsphere(ByRef reader)

      ' The sphere record is read only when the object declares at least one element. Only one
      ' sphere is kept, so a later sphere object overwrites BSphere1. Layout: UInt32 byte count,
      ' three Doubles for the centre, and a Single radius.
      If numoel > 0 Then
          BSphere1.BSbytesnum = reader.ReadUint32()
          BSphere1.BScenterx = reader.ReadDouble()
          BSphere1.BScentery = reader.ReadDouble()
          BSphere1.BScenterz = reader.ReadDouble()
          BSphere1.BSradius = reader.ReadSingle()


          Console.WriteLine("BS bytes num: " & BSphere1.BSbytesnum & " BS center x: " & BSphere1.BScenterx & " BS center y: " & BSphere1.BScentery & " BS center z: " & BSphere1.BScenterz & " BS radius: " & BSphere1.BSradius)
      End If


  End Sub

'Subroutine di lettura vertici
Sub RVertex(ByRef reader)

      ' The element starts with its byte length. Vertices are appended, so all vertex objects
      ' share one index space in VertexList.
      Vertexbytesnum = reader.ReadUint32()

      ' Each vertex is three Singles (12 bytes), so 36 bytes give 3 vertices. The division is done
      ' in Double and CInt rounds to the nearest integer.
      numvert = CInt(Vertexbytesnum / 12)

      For i As Integer = 0 To numvert - 1
          Dim Vertx As Single = reader.ReadSingle()
          Dim Verty As Single = reader.ReadSingle()
          Dim Vertz As Single = reader.ReadSingle()
          VertexList.Add(New VERTEX(Vertx, Verty, Vertz))

      Next
      Console.WriteLine("Byte vertici: " & Vertexbytesnum & " Numero vertici: " & numvert)

  End Sub

'Subroutine di lettura colori
Sub RColor(ByRef reader)

      ' Four Singles per colour, 16 bytes each, so 32 bytes give 2 colours.
      Colorbytesnum = reader.ReadUint32()

      numcol = CInt(Colorbytesnum / 16)

      For i As Integer = 0 To numcol - 1
          Dim Colred As Single = reader.ReadSingle()
          Dim Colgreen As Single = reader.ReadSingle()
          Dim Colblue As Single = reader.ReadSingle()
          Dim Colalpha As Single = reader.ReadSingle()
          ColorList.Add(New COLOR(Colred, Colgreen, Colblue, Colalpha))

      Next
      Console.WriteLine("Byte colori: " & Colorbytesnum & " Numero colori: " & numcol)
  End Sub

'Subroutine di lettura normali
Sub RNormal(ByRef reader)
      ' Three bytes per normal, one per component in the 0..255 encoding; 9 bytes give 3 normals.
      Normalbytesnum = reader.ReadUint32()
      numnorm = CInt(Normalbytesnum / 3)
      For i As Integer = 0 To numnorm - 1
          Dim Normx As Byte = reader.ReadByte()
          Dim Normy As Byte = reader.ReadByte()
          Dim Normz As Byte = reader.ReadByte()

          NormalList.Add(New NORMAL(Normx, Normy, Normz))

      Next
      Console.WriteLine("Normal Bytes n: " & Normalbytesnum & " Numero normali: " & numnorm)

  End Sub

'Subroutine di lettura texture coordinates
Sub RTexture(ByRef reader)
      ' Two Singles per texture pair, 8 bytes each; 24 bytes give 3 pairs.
      Texturebytesnum = reader.ReadUint32()

      numtexture = CInt(Texturebytesnum / 8)

      For i As Integer = 0 To numtexture - 1
          Dim Textx As Single = reader.ReadSingle()
          Dim Texty As Single = reader.ReadSingle()

          TextureList.Add(New TEXTURE(Textx, Texty))

      Next
      Console.WriteLine("Byte texture: " & Texturebytesnum & " Numero texture coords: " & numtexture)
  End Sub

'Subroutine di lettura punti
Sub RPoints(ByRef reader)
      ' Reads one points object (two properties, then numoel elements) into one PNTOBJ that is
      ' added to PntobjList.
      Dim point As New PNTOBJ
      Dim vertp32 As UInt32
      Dim normp32 As UInt32
      Dim colorp32 As UInt32
      Dim texturep32 As UInt32

      ' First property: type character, UInt32 byte length, then that many characters forming the
      ' material name.
      Dim PropType1 As Char = reader.ReadChar
      Dim Propt1 As Integer = Asc(PropType1)




      Dim PropDatabytesnum1 As UInt32 = reader.ReadUint32()
      Dim Material As String = ""
      ' Characters are read one at a time and concatenated. With single-byte characters, the loop
      ' reads exactly PropDatabytesnum1 bytes.
      For i As Integer = 1 To PropDatabytesnum1

          Dim pd As Char = reader.ReadChar()

          Material = Material + pd
      Next

      ' Second property: type character, UInt32 length, and one data byte. Its low four bits
      ' select vertex (1), normal (2), colour (4) and texture (8) indices in each element.
      Dim PropType2 As Char = reader.ReadChar
      Dim Propt2 As Integer = Asc(PropType2)


      Dim PropDatabytesnum2 As UInt32 = reader.ReadUint32()
      Dim PropDatabyte As Byte = reader.ReadByte()

      point.PropType1 = PropType1
      point.PropDatabytesnum1 = PropDatabytesnum1
      point.Material = Material
      point.PropType2 = PropType2
      point.PropDatabytesnum2 = PropDatabytesnum2
      point.PropDatabyte = PropDatabyte
      point.PointidxList = New List(Of POINTIDX)

  ' PropName is indexed by the property type codes; only codes 0 and 1 have names.
  Console.WriteLine(PropName(Propt1) & " Pname: " & Material & " " & PropName(Propt2) & " pDatabytesnum2 " & PropDatabytesnum2 & " Propdatabyte: " & PropDatabyte)

      ' The index variables are reset once per object, not per element. An index kind absent from
      ' PropDatabyte therefore stays 0 for every point.
      vertp32 = 0
      colorp32 = 0
      normp32 = 0
      texturep32 = 0

      If BTGv >= 10 Then

          ' Each element is a UInt32 byte length followed by one UInt32 per selected index kind.
          ' Example: PropDatabyte 9 (vertex and texture) reads 8 bytes of indices.
          For ob As Integer = 0 To numoel - 1
              Dim oblen As UInt32 = reader.ReadUInt32()
      Dim propdatabytes As Integer = 0
              Dim pointidx As New POINTIDX

          If (1 And PropDatabyte) Then
                  vertp32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
              End If
              If (2 And PropDatabyte) Then
                  normp32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
              End If
              If (4 And PropDatabyte) Then
                  colorp32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
              End If
              If (8 And PropDatabyte) Then
                  texturep32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
              End If

              ' Bytes beyond the selected indices are skipped, so an element longer than the
              ' indices still leaves the stream at the next element.
              For j As Integer = 0 To oblen - propdatabytes - 1
                  Dim iv As Byte = reader.ReadByte()
              Next

              pointidx.Vertidx32 = vertp32
              pointidx.Normidx32 = normp32
              pointidx.Colidx32 = colorp32
              pointidx.Textidx32 = texturep32
              point.PointidxList.Add(pointidx)
          Next

          PntobjList.Add(point)

      Else
          ' Older versions use UInt16 indices, 2 bytes per selected kind, widened into the 32-bit
          ' fields. The element length itself is still read as UInt32.
          For ob As Integer = 0 To numoel - 1

              Dim oblen As UInteger = reader.ReadUInt32()

      Dim propdatabytes As Integer = 0
      Dim pointidx As New POINTIDX

          If (1 And PropDatabyte) Then
                  vertp32 = reader.ReadUint16
                  propdatabytes = propdatabytes + 2
              End If
              If (2 And PropDatabyte) Then
                  normp32 = reader.ReadUint16
                  propdatabytes = propdatabytes + 2
              End If
              If (4 And PropDatabyte) Then
                  colorp32 = reader.ReadUint16
                  propdatabytes = propdatabytes + 2
              End If
              If (8 And PropDatabyte) Then
                  texturep32 = reader.ReadUint16
                  propdatabytes = propdatabytes + 2
              End If
              For j As Integer = 0 To oblen - propdatabytes - 1
                  Dim iv As Byte = reader.ReadByte()
              Next
              pointidx.Vertidx32 = vertp32
              pointidx.Normidx32 = normp32
              pointidx.Colidx32 = colorp32
              pointidx.Textidx32 = texturep32
              point.PointidxList.Add(pointidx)
          Next

          PntobjList.Add(point)
      End If


      Console.WriteLine("Readed " & numoel & " index records and " & point.PointidxList.Count & " points")

  End Sub

'Subroutine di lettura indici triangoli
Sub RTriangleind(ByRef reader)
      ' Reads one individual-triangles object into an ITRIOBJ. The properties are read as in
      ' RPoints, then each element supplies three corners.
      Dim itriob As New ITRIOBJ
      Dim itria32 As UInt32
      Dim itrib32 As UInt32
      Dim itric32 As UInt32
      Dim texturep32 As UInt32

      Dim PropType1 As Char = reader.ReadChar
      Dim Propt1 As Integer = Asc(PropType1)

      Dim PropDatabytesnum1 As UInt32 = reader.ReadUint32()
      Dim Material As String = ""
      For i As Integer = 1 To PropDatabytesnum1

          Dim pd As Char = reader.ReadChar()

          Material = Material + pd
      Next

      Dim PropType2 As Char = reader.ReadChar()

      Dim Propt2 As Integer = Asc(PropType2)

      Dim PropDatabytesnum2 As UInt32 = reader.ReadUint32()
      Dim PropDatabyte As Byte = reader.ReadByte

      itriob.PropType1 = PropType1
      itriob.PropDatabytesnum1 = PropDatabytesnum1
      itriob.Material = Material
      itriob.PropType2 = PropType2
      itriob.PropDatabytesnum2 = PropDatabytesnum2
      itriob.PropDatabyte = PropDatabyte
      itriob.ItriidxList = New List(Of ITRIIDX)

      Console.WriteLine(PropName(Propt1) & " Pname: " & Material & " " & PropName(Propt2) & " pDatabytesnum2 " & PropDatabytesnum2 & " Propdatabyte: " & PropDatabyte)
  ' The index variables are reset once per object; kinds not selected by PropDatabyte stay 0 in
  ' every corner.
  itrib32 = 0
  itric32 = 0
  itria32 = 0
  texturep32 = 0

  'reperisco e calcolo la lunghezza delle righe del byte propdatabyte
      If BTGv >= 10 Then

          ' Each element is a UInt32 byte length, then three corners, each with one UInt32 per
          ' selected index kind. With PropDatabyte 3 (vertex and normal), a triangle takes 24
          ' bytes after the length.
          For ob As Integer = 0 To numoel - 1

              Dim oblen As UInt32 = reader.ReadUInt32()
      Dim propdatabytes As Integer = 0

          ' Three ITRIIDX entries per element keep the list in triples, which Outscr, Outbin and
          ' Gluetri rely on.
          For i As Integer = 0 To 2
          Dim itriang32 As New ITRIIDX

          If (1 And PropDatabyte) Then
                  itria32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
          End If
          If (2 And PropDatabyte) Then
                  itrib32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
          End If
          If (4 And PropDatabyte) Then
                  itric32 = reader.ReadUint32
              propdatabytes = propdatabytes + 4
          End If
          If (8 And PropDatabyte) Then
                  texturep32 = reader.ReadUint32
                  propdatabytes = propdatabytes + 4
              End If

          itriang32.Vertidx32 = itria32
          itriang32.Normidx32 = itrib32
          itriang32.Colidx32 = itric32
          itriang32.Textidx32 = texturep32
          itriob.ItriidxList.Add(itriang32)

      Next

      Next
      ItriobjList.Add(itriob)
      Else
          ' Older versions use a UInt16 per selected index per corner, so PropDatabyte 3 gives 12
          ' bytes per triangle after the length.
          For ob As Integer = 0 To numoel - 1
              Dim oblen As UInt32 = reader.ReadUInt32()
              Dim propdatabytes As Integer = 0

              For i As Integer = 0 To 2
          Dim itriang16 As New ITRIIDX
          If (1 And PropDatabyte) Then
              itria32 = reader.ReadUint16
              propdatabytes = propdatabytes + 2
          End If
          If (2 And PropDatabyte) Then
              itrib32 = reader.ReadUint16
              propdatabytes = propdatabytes + 2
          End If
          If (4 And PropDatabyte) Then
              itric32 = reader.ReadUint16
              propdatabytes = propdatabytes + 2
          End If
          If (8 And PropDatabyte) Then
            texturep32 = reader.ReadUint16
            propdatabytes = propdatabytes + 2
          End If

          itriang16.Vertidx32 = itria32
          itriang16.Normidx32 = itrib32
          itriang16.Colidx32 = itric32
          itriang16.Textidx32 = texturep32

          itriob.ItriidxList.Add(itriang16)

              Next

          Next
          ItriobjList.Add(itriob)
      End If

      Console.WriteLine("Readed " & numoel & " triangle index records and " & itriob.ItriidxList.Count & " triangle index count")
  End Sub

'Subroutine di scrittura file SCR visualizzazione oggetti su autocad
  Sub Outscr()
      ' Writes drawing-script commands. For each object, a layer command is written with the
      ' material name; then one PUNTO command per point, or one closed three-point _LINE per
      ' triangle. Coordinates go through ConvLocal, so each point is written as x,y,z.
      Dim PointStr As String
      MsgBox("numero oggetti punto: " & PntobjList.Count)
  For Each point As PNTOBJ In PntobjList
          GeomstreamWriter.WriteLine("-layer N " & point.Material & " R " & point.Material)
          ' The empty line ends the layer command.
          GeomstreamWriter.WriteLine()
    For Each pntidx As POINTIDX In point.PointidxList
              ' Only the vertex index is used; normals, colours and texture coordinates are not
              ' written.
              Dim vpi As Integer = CInt(pntidx.Vertidx32)
              PointStr = "PUNTO " & VertexList(vpi).Vertx & ";" & VertexList(vpi).Verty & ";" & VertexList(vpi).Vertz
              PointStr = ConvLocal(PointStr)
              GeomstreamWriter.WriteLine(PointStr)

          Next

      Next

  For Each itriob As ITRIOBJ In ItriobjList
          GeomstreamWriter.WriteLine("-layer N " & itriob.Material & " R " & itriob.Material)
          GeomstreamWriter.WriteLine()
          ' The list holds whole triangles, so Count / 3 is exact.
          Dim lines As Integer = CInt(itriob.ItriidxList.Count / 3)
    For riga As Integer = 0 To lines - 1
              ' Entries 3·riga to 3·riga+2 are the three corners of triangle riga.
              Dim vpi As Integer = CInt(itriob.ItriidxList(3 * riga).Vertidx32)
      Dim vpi1 As Integer = CInt(itriob.ItriidxList(3 * riga + 1).Vertidx32)
      Dim vpi2 As Integer = CInt(itriob.ItriidxList(3 * riga + 2).Vertidx32)
      PointStr = "_LINE " & VertexList(vpi).Vertx & ";" & VertexList(vpi).Verty & ";" & VertexList(vpi).Vertz _
                     & " " & VertexList(vpi1).Vertx & ";" & VertexList(vpi1).Verty & ";" & VertexList(vpi1).Vertz _
                     & " " & VertexList(vpi2).Vertx & ";" & VertexList(vpi2).Verty & ";" & VertexList(vpi2).Vertz _
                     & " " & "_Close"
              PointStr = ConvLocal(PointStr)
              GeomstreamWriter.WriteLine(PointStr)

          Next

      Next


  End Sub


'Subroutine di scrittura file BTG
Sub Outbin(ByRef writer)
  ' Writes the header, then every top-level object in TopLevelObjList order, delegating each
  ' object's body to a W* writer.
  Console.WriteLine("Writing BTG output file...")
  Dim creation32 As Integer
  ' Running positions in PntobjList and ItriobjList. WPoints and WTriangleind take them ByRef and
  ' advance them, which pairs the k-th points or triangle object with the k-th top-level object of
  ' that type.
  Dim nump As Integer = 0
  Dim numt As Integer = 0

  ' The version written is BTGv, which glue may have raised to 10, so the header matches the
  ' layout used below.
  writer.Write(BTGv)
      writer.Write(BTG1.magnum)
      ' The creation time is replaced by the current time.
      creation32 = DateTimetoUnix()

  writer.Write(creation32)

  If BTGv >= 10 Then
    writer.Write(BTG1.numtopobj32)
  Else
    Dim numtopobj16 As UInt16
    ' CUShort throws OverflowException for counts above 65535.
    numtopobj16 = CUShort(BTG1.numtopobj32)
    writer.Write(numtopobj16)
  End If

  ' intobjtype is shared module state; Outbin reuses it here after reading has finished.
  For Each topobj As BTGOBJ In TopLevelObjList
    writer.Write(topobj.objtype)

    intobjtype = Asc(topobj.objtype)

    ' The triangle count is recomputed from the index list, so triangles added by Gluetri are
    ' included. numt still points at this object's ITRIOBJ because the writer below advances it
    ' only afterwards.
    If intobjtype = 10 Then
      topobj.numobjel32 = CUInt((ItriobjList(numt).ItriidxList.Count) / 3)
    End If

    If BTGv >= 10 Then
      writer.Write(topobj.numobjprop32)
      writer.Write(topobj.numobjel32)
    Else
      Dim numobjprop16 As UInt16
      Dim numobjel16 As UInt16
      numobjprop16 = CUShort(topobj.numobjprop32)
      numobjel16 = CUShort(topobj.numobjel32)
      writer.Write(numobjprop16)
      writer.Write(numobjel16)
    End If

    ' Same dispatch as in Main. Codes 11 and 12 write no body, and any other code stops writing
    ' after this object's header.
    Select Case intobjtype

      Case 0
        WBsphere(writer)

      Case 1
        WVertex(writer)

      Case 2
        WNormal(writer)

      Case 3
        WTexture(writer)

      Case 4
        WColor(writer)

      Case 9
        WPoints(writer, nump)

      Case 10
        WTriangleind(writer, numt)

      Case 11
        MsgBox("Triangle strips")

      Case 12
        MsgBox("Triangle fans")

      Case Else
        MsgBox("Oops something going wrong! Exiting")
        Exit Sub


    End Select
  Next

End Sub

'Subroutine scrittura bounding sphere
Public Sub WBsphere(ByRef writer)
  ' Writes the sphere read from the input unchanged, including its stored byte count; the
  ' conversions do not update the centre or radius.
  With BSphere1
    writer.Write(.BSbytesnum)
    writer.Write(.BScenterx)
    writer.Write(.BScentery)
    writer.Write(.BScenterz)
    writer.Write(.BSradius)
  End With

End Sub

'Subroutine di scrittura vertici
Public Sub WVertex(ByRef writer)
  ' The byte length is recomputed from the list, so vertices appended by Gluetri are included; 3
  ' vertices give 36.
  Vertexbytesnum = CUInt(VertexList.Count * 12)
  writer.Write(Vertexbytesnum)
  For Each vx As VERTEX In VertexList
    writer.Write(vx.Vertx)
    writer.Write(vx.Verty)
    writer.Write(vx.Vertz)
  Next


End Sub

'Subroutine di scrittura normali
Public Sub WNormal(ByRef writer)
  ' 3 bytes per normal; the bytes are written as stored.
  Normalbytesnum = CUInt(NormalList.Count * 3)
  writer.Write(Normalbytesnum)
  For Each ns As NORMAL In NormalList
    writer.Write(ns.Normx)
    writer.Write(ns.Normy)
    writer.Write(ns.Normz)
  Next

End Sub

'Subroutine di scrittura Texture coordinates
Public Sub WTexture(ByRef writer)
  ' 8 bytes per texture pair.
  Texturebytesnum = CUInt(TextureList.Count * 8)
  writer.Write(Texturebytesnum)
  For Each tex As TEXTURE In TextureList
    writer.Write(tex.Textx)
    writer.Write(tex.Texty)
  Next

End Sub

'Subroutine scrittura colori
Public Sub WColor(ByRef writer)
  ' 16 bytes per colour.
  Colorbytesnum = CUInt(ColorList.Count * 16)
  writer.Write(Colorbytesnum)
  For Each col As COLOR In ColorList
    writer.Write(col.Colred)
    writer.Write(col.Colgreen)
    writer.Write(col.Colblue)
    writer.Write(col.Colalpha)
  Next

End Sub

'Subroutine di scrittura punti
Public Sub WPoints(ByRef writer, ByRef nump)
  Dim pntobj As POINTIDX
  Dim propdatabytes As UInt32
  ' Writes the two properties back as read: material type, length, and one character per byte of
  ' the stored length, then the index-type property and its data byte.
  writer.Write(PntobjList(nump).PropType1)
  writer.Write(PntobjList(nump).PropDatabytesnum1)
  Dim Materialname As String = PntobjList(nump).Material
  For i As Integer = 1 To PntobjList(nump).PropDatabytesnum1
    ' Mid is 1-based, so i runs from 1 to the length. BinaryWriter writes each Char with its UTF-8
    ' encoding.
    writer.Write(CChar(Mid(Materialname, i, 1)))
  Next
  writer.Write(PntobjList(nump).PropType2)
  writer.Write(PntobjList(nump).PropDatabytesnum2)
  writer.Write(PntobjList(nump).PropDatabyte)
  Dim props As Byte
  props = PntobjList(nump).PropDatabyte
  propdatabytes = 0 'Numero bytes proprieta da leggere
  ' The element length is the sum of 4 bytes (version 10 and later) or 2 bytes (older) per
  ' selected index kind; props 9 gives 8 or 4.
  If BTGv >= 10 Then
    If (1 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (2 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (4 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (8 And props) Then
      propdatabytes = propdatabytes + 4
    End If
  Else
    If (1 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (2 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (4 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (8 And props) Then
      propdatabytes = propdatabytes + 2
    End If
  End If


  If BTGv >= 10 Then
    For Each pntobj In PntobjList(nump).PointidxList

      ' propdatabytes is UInt32, so each element length is written as 4 bytes in both layouts,
      ' matching RPoints, which reads it as UInt32.
      writer.Write(propdatabytes)
      If (1 And props) Then
        writer.Write(pntobj.Vertidx32)
      End If
      If (2 And props) Then
        writer.Write(pntobj.Normidx32)
      End If
      If (4 And props) Then
        writer.Write(pntobj.Colidx32)
      End If
      If (8 And props) Then
        writer.Write(pntobj.Textidx32)
      End If
    Next
  Else
    For Each pntobj In PntobjList(nump).PointidxList

      writer.Write(propdatabytes)
      If (1 And props) Then
        Dim vertidx16 As UInt16
        ' CUShort throws OverflowException if an index exceeds 65535.
        vertidx16 = CUShort(pntobj.Vertidx32)
        writer.Write(vertidx16)
      End If
      If (2 And props) Then
        Dim normidx16 As UInt16
        normidx16 = CUShort(pntobj.Normidx32)
        writer.Write(normidx16)
      End If
      If (4 And props) Then
        Dim coloridx16 As UInt16
        coloridx16 = CUShort(pntobj.Colidx32)
        writer.Write(coloridx16)
      End If
      If (8 And props) Then
        Dim textidx16 As UInt16
        textidx16 = CUShort(pntobj.Textidx32)
        writer.Write(textidx16)
      End If

    Next
  End If
  ' Advances the caller's counter, so the next points object in TopLevelObjList writes the next
  ' PNTOBJ.
  nump = nump + 1
End Sub

'Subroutine di scrittura indici triangoli
Public Sub WTriangleind(ByRef writer, ByRef numt)
  Dim out As Integer
  Dim itriang As ITRIIDX
  Dim propdatabytes As UInt32
  ' The properties are written back as in WPoints.
  writer.Write(ItriobjList(numt).PropType1)
  writer.Write(ItriobjList(numt).PropDatabytesnum1)
  Dim Materialname As String = ItriobjList(numt).Material
  For i As Integer = 1 To ItriobjList(numt).PropDatabytesnum1
    writer.Write(CChar(Mid(Materialname, i, 1)))
  Next
  writer.Write(ItriobjList(numt).PropType2)
  writer.Write(ItriobjList(numt).PropDatabytesnum2)
  writer.Write(ItriobjList(numt).PropDatabyte)
  Dim props As Byte
  props = ItriobjList(numt).PropDatabyte
  propdatabytes = 0 'Numero bytes proprieta da leggere
  If BTGv >= 10 Then
    If (1 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (2 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (4 And props) Then
      propdatabytes = propdatabytes + 4
    End If
    If (8 And props) Then
      propdatabytes = propdatabytes + 4
    End If
  Else
    If (1 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (2 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (4 And props) Then
      propdatabytes = propdatabytes + 2
    End If
    If (8 And props) Then
      propdatabytes = propdatabytes + 2
    End If
  End If
  ' One element is a whole triangle, so its length covers three corners; with props 3 in version
  ' 10, 8 bytes per corner give 24.
  propdatabytes = propdatabytes * 3
  If BTGv >= 10 Then
    out = 0
    For Each itriang In ItriobjList(numt).ItriidxList

      ' A length prefix is written before every third corner, that is once per triangle, matching
      ' the element layout RTriangleind reads.
      If out Mod 3 = 0 Then
        writer.Write(propdatabytes)
      End If

      out = out + 1
      If (1 And props) Then
        writer.Write(itriang.Vertidx32)
      End If
      If (2 And props) Then
        writer.Write(itriang.Normidx32)
      End If
      If (4 And props) Then
        writer.Write(itriang.Colidx32)
      End If
      If (8 And props) Then
        writer.Write(itriang.Textidx32)
      End If
    Next
  Else
    ' Older layout: indices are narrowed to UInt16. out starts at 0 here too, because locals are
    ' zero-initialised.
    Dim vertidx16 As UInt16
    Dim normidx16 As UInt16
    Dim coloridx16 As UInt16
    Dim textidx16 As UInt16
    For Each itriang In ItriobjList(numt).ItriidxList

      If out Mod 3 = 0 Then
        writer.Write(propdatabytes)
      End If
      out = out + 1
      If (1 And props) Then
        vertidx16 = CUShort(itriang.Vertidx32)
        writer.Write(vertidx16)
      End If
      If (2 And props) Then
        normidx16 = CUShort(itriang.Normidx32)
        writer.Write(normidx16)
      End If
      If (4 And props) Then
        coloridx16 = CUShort(itriang.Colidx32)
        writer.Write(coloridx16)
      End If
      If (8 And props) Then
        textidx16 = CUShort(itriang.Textidx32)
        writer.Write(textidx16)
      End If

    Next
  End If

  ' Advances the caller's counter so the next triangle object writes the next ITRIOBJ.
  numt = numt + 1
End Sub

'Subroutine di conversione file da ECEF a coordinate geodetiche

Public Sub ECEFtoGEOD()

  'Parametri standard per coordinate geodetiche
  Dim semimajoraxes As Double
  Dim semiminoraxes As Double
  Dim eccentsquared As Double

  ' Ellipsoid semi-major axis a and semi-minor axis b in metres, and the first eccentricity
  ' squared e².
  semimajoraxes = 6378137.0
  semiminoraxes = 6356752.3142
  eccentsquared = 0.00669437999014

  Dim Xa As Double
  Dim Ya As Double
  Dim Za As Double
  Dim Fila As Double
  Dim Lamb As Double
  Dim Halt As Double

  Dim asquare As Double
  Dim bsquare As Double
  Dim C As Double
  Dim d1 As Double
  Dim d2 As Double
  Dim beta As Double
  Dim p2a2 As Double
  Dim p As Double
  Dim psq As Double
  Dim u As Double
  Dim s As Double
  Dim R As Double
  Dim H As Double

  Dim down0 As Double
  Dim right0 As Double
  Dim up0 As Double
  Dim left0 As Double
  Dim below0 As Double
  Dim above0 As Double

  Console.WriteLine("Converting coords from ECEF to Geodetic")
  ' a² and b², reused for every vertex.
  asquare = semimajoraxes * semimajoraxes
  bsquare = semiminoraxes * semiminoraxes

  ' Starting extremes for the min/max tracking; any real latitude, longitude or height replaces
  ' them.
  Dim dimaxmin As Double = 10000000000.0

  down0 = dimaxmin
  right0 = -1 * dimaxmin
  up0 = -1 * dimaxmin
  left0 = dimaxmin
  below0 = dimaxmin
  above0 = -1 * dimaxmin

  For Each ver As VERTEX In VertexList
    ' Vertices are stored as offsets from the bounding-sphere centre, so the centre is added to
    ' get absolute ECEF coordinates.
    Xa = ver.Vertx + BSphere1.BScenterx
    Ya = ver.Verty + BSphere1.BScentery
    Za = ver.Vertz + BSphere1.BScenterz

    ' p2a2 is x² + y², and p is the distance from the polar axis.
    p2a2 = (Xa * Xa) + (Ya * Ya)
    p = Math.Sqrt(p2a2)

    ' Closed-form, non-iterative solution. d1 is the second eccentricity squared (a²-b²)/b², d2 is
    ' 54b²z², u is the G term, and C is c. s is a cube root, beta is the intermediate P, and R
    ' first holds Q; psq is the foot-point radius r0.
    d1 = ((asquare - bsquare) / bsquare)
    d2 = 54.0 * bsquare * Za * Za
    u = p2a2 + (1.0 - eccentsquared) * Za * Za - eccentsquared * (asquare - bsquare)
    C = ((eccentsquared * eccentsquared) * d2 * p2a2) / (u * u * u)
    s = (1 + C + Math.Sqrt((C * C) + (2 * C))) ^ (1 / 3)
    beta = d2 / (3.0 * ((s + (1.0 / s) + 1.0) ^ 2) * u * u)
    R = Math.Sqrt(1.0 + (2.0 * eccentsquared * eccentsquared * beta))
    psq = -(beta * eccentsquared * p) / (1.0 + R) + Math.Sqrt((asquare * (1.0 + 1.0 / R)) / 2.0 - ((beta * (1.0 - eccentsquared) * Za * Za) / ((R * (1.0 + R)))) - ((beta * p2a2) / 2.0))

    ' sommasq1 (U) and sommasq (V) are the two distances that yield the height and the auxiliary
    ' z.
    Dim sommasq1 As Double = Math.Sqrt(((p - eccentsquared * psq) * (p - eccentsquared * psq)) + (Za * Za))
    Dim sommasq As Double = Math.Sqrt(((p - eccentsquared * psq) * (p - eccentsquared * psq)) + ((1.0 - eccentsquared) * Za * Za))

    ' R is reused here for z0 = b²z/(aV); it no longer holds the Q value above.
    R = bsquare * Za / (semimajoraxes * sommasq)

    ' Height above the ellipsoid: H = U(1 - b²/(aV)). Check: absolute (a, 0, 0) gives p = a, r0 =
    ' a, U = V = a(1-e²), and since b² = a²(1-e²), H = 0.
    H = sommasq1 * (1.0 - bsquare / (semimajoraxes * sommasq))

    ' Latitude comes from atan((z + e'²z0)/p) and longitude from Atan2, both converted to degrees.
    ' Atan2 keeps the quadrant, giving -180..180; the equatorial point above yields latitude 0 and
    ' longitude 0.
    Fila = Math.Atan((Za + d1 * R) / p) * (180.0 / Math.PI)
    Lamb = Math.Atan2(Ya, Xa) * (180.0 / Math.PI)
    Halt = H

    'Calcolo max e min per stampa altrimenti inutile
    If Fila < down0 Then
      down0 = Fila
    End If
    If Fila > up0 Then
      up0 = Fila
    End If
    If Lamb < left0 Then
      left0 = Lamb
    End If
    If Lamb > right0 Then
      right0 = Lamb
    End If
    If Halt < below0 Then
      below0 = Halt
    End If
    If Halt > above0 Then
      above0 = Halt
    End If

    ' Vertices are overwritten in place as longitude, latitude and height, narrowed to Single.
    ' Every later step depends on this x = longitude, y = latitude order.
    ver.Vertx = CSng(Lamb)
          ver.Verty = CSng(Fila)
          ver.Vertz = CSng(Halt)

  Next

  ' Write without a newline, so the three ranges run together on one console line.
  Console.Write("fi min max: " & down0 & " " & up0)
  Console.Write("lam min max: " & left0 & " " & right0)
  Console.Write("h min max: " & below0 & " " & above0)
  ' The message box pauses the run until it is dismissed.
  MsgBox("fine")
End Sub

'Subroutine di conversione coordinate da geodetico a ecef

Public Sub GEODtoECEF()

  'Parametri standard per coordinate geodetiche
  Dim semimajoraxes As Double
  Dim semiminoraxes As Double
  Dim eccentsquared As Double

  ' Same ellipsoid constants as ECEFtoGEOD, so a round trip returns close to the original values,
  ' limited by Single storage.
  semimajoraxes = 6378137.0
  semiminoraxes = 6356752.3142
  eccentsquared = 0.00669437999014


  Console.WriteLine("Converting coords from Geodetic to ECEF")
  Dim X0 As Double
  Dim Y0 As Double
  Dim Lam As Double
  Dim Fi As Double
  Dim H As Double
  Dim v1 As Double


  For Each ver As VERTEX In VertexList
          ' Reads x as longitude and y as latitude, the order ECEFtoGEOD stores.
          Lam = ver.Vertx
          Fi = ver.Verty
          H = ver.Vertz
          'Conversione da coordinate geodetiche a ECEF
          X0 = Lam * (Math.PI / 180.0)
          Y0 = Fi * (Math.PI / 180.0)

          ' v1 is the prime-vertical radius of curvature N = a / sqrt(1 - e² sin²φ); at latitude 0
          ' it equals a, so longitude 0, latitude 0, height 0 gives X = 6378137, Y = 0, Z = 0.
          v1 = semimajoraxes / Math.Sqrt(1.0 - eccentsquared * Math.Sin(Y0) * Math.Sin(Y0))

          'compute X, Y and Z
          Dim X1 As Double = (v1 + H) * Math.Cos(Y0) * Math.Cos(X0)
          Dim Y1 As Double = (v1 + H) * Math.Cos(Y0) * Math.Sin(X0)
          ' b²/a² equals 1 - e², so this is Z = ((1 - e²)N + h) sin φ.
          Dim Z1 As Double = ((semiminoraxes * semiminoraxes) / (semimajoraxes * semimajoraxes) * v1 + H) * Math.Sin(Y0)
          ' The centre is the one read from the file, not recomputed.
          ver.Vertx = CSng(X1 - BSphere1.BScenterx)
          ver.Verty = CSng(Y1 - BSphere1.BScentery)
          ver.Vertz = CSng(Z1 - BSphere1.BScenterz)
  Next

End Sub

'Subroutine di calcolo coordinate di bordo
Sub Outboundary()
  ' Per-side sample lists; each side selected on the command line produces its own file.
  Dim BcoordListlc As New List(Of BCOORD)
  Dim BcoordListrc As New List(Of BCOORD)
  Dim BcoordListtc As New List(Of BCOORD)
  Dim BcoordListbc As New List(Of BCOORD)
  Dim fiX As Double
  Dim lamY As Double
  Dim Hh As Double
  ' Output files are named after the input path without its extension, plus TBL, TBR, TBT or TBB
  ' and .dat; for example, dir\tile.btg gives dir\tileTBL.dat.
  Dim nomefilebase As String = Tilename(filein)


  'Costruzione lista coordinate tile boundary sinistro
  If Bleft Then
    For Each ver As VERTEX In VertexList

      fiX = ver.Vertx
      lamY = ver.Verty
      Hh = ver.Vertz

          ' A vertex is on the left boundary when its x coordinate (longitude after ECEFtoGEOD) is
          ' within 0.0001 degrees of TBleft; its y coordinate and its height become the sample.
          ' Duplicate vertices at the same place each add a sample.
          If (Math.Abs(fiX - TBleft) < 0.0001) Then
          Dim BC1 As New BCOORD
          BC1.xc = lamY
          BC1.yc = Hh
          BcoordListlc.Add(BC1)
        End If
    Next
    MsgBox("Punti bordo sinistro: " & BcoordListlc.Count)
    'ordinamento lista di coord in ordine crescente lat/long
    BcoordListlc.Sort(Function(x, y) x.xc.CompareTo(y.xc))
    'scrittura su file
    Dim numpunti As Integer = BcoordListlc.Count
    ' File layout read back by glue: Int32 count, length-prefixed string tag, Double boundary
    ' value, then that many pairs of Doubles sorted ascending along the edge.
    Using TBLstream As BinaryWriter = New BinaryWriter(File.Open(nomefilebase + "TBL.dat", FileMode.Create))
      TBLstream.Write(numpunti)
      ' The tag "fi" tells Gluetri to match vertices by x and to read the along-edge position from
      ' y.
      TBLstream.Write("fi")
      TBLstream.Write(TBleft)
      For Each bcout As BCOORD In BcoordListlc
        TBLstream.Write(bcout.xc)
        TBLstream.Write(bcout.yc)
      Next
    End Using


  End If
  'Costruzione lista coordinate tile boundary destro
  If Bright Then
          For Each ver As VERTEX In VertexList
              fiX = ver.Vertx
              lamY = ver.Verty
              Hh = ver.Vertz

              ' Same test against TBright, also on x, with the same tag and file layout.
              If (Math.Abs(fiX - TBright) < 0.0001) Then
                  Dim BC2 As New BCOORD
                  BC2.xc = lamY
                  BC2.yc = Hh
                  BcoordListrc.Add(BC2)

      End If
    Next
    MsgBox("Punti bordo destro: " & BcoordListrc.Count)
    ' Ascending order along the edge is what Gluetri's bracket search and interpolation assume.
    BcoordListrc.Sort(Function(x, y) x.xc.CompareTo(y.xc))
    Dim numpunti As Integer = BcoordListrc.Count
    Using TBRstream As BinaryWriter = New BinaryWriter(File.Open(nomefilebase + "TBR.dat", FileMode.Create))
      TBRstream.Write(numpunti)
      TBRstream.Write("fi")
      TBRstream.Write(TBright)

      For Each bcout As BCOORD In BcoordListrc

              TBRstream.Write(bcout.xc)
              TBRstream.Write(bcout.yc)

          Next
    End Using

      End If
    'Costruzione lista coordinate tile boundary superiore
    If Btop Then
          For Each ver As VERTEX In VertexList
              fiX = ver.Vertx
              lamY = ver.Verty
              Hh = ver.Vertz

              ' Top and bottom edges test y against the bound and take x as the along-edge
              ' coordinate; their files are tagged "lam".
              If (Math.Abs(lamY - TBtop) < 0.0001) Then
                  Dim BC3 As New BCOORD
                  BC3.xc = fiX
                  BC3.yc = Hh
                  BcoordListtc.Add(BC3)

              End If
          Next
          MsgBox("Punti bordo superiore: " & BcoordListtc.Count)
          BcoordListtc.Sort(Function(x, y) x.xc.CompareTo(y.xc))
          Dim numpunti As Integer = BcoordListtc.Count
          Using TBTstream As BinaryWriter = New BinaryWriter(File.Open(nomefilebase + "TBT.dat", FileMode.Create))
              TBTstream.Write(numpunti)
              TBTstream.Write("lam")
              TBTstream.Write(TBtop)
              For Each bcout As BCOORD In BcoordListtc
                  TBTstream.Write(bcout.xc)
                  TBTstream.Write(bcout.yc)

              Next
          End Using

      End If
    'Costruzione lista coordinate tile boundary inferiore
    If Bbottom Then
          For Each ver As VERTEX In VertexList
              fiX = ver.Vertx
              lamY = ver.Verty
              Hh = ver.Vertz

              ' Same as the top edge, but against TBbottom.
              If (Math.Abs(lamY - TBbottom) < 0.0001) Then
                  Dim BC4 As New BCOORD
                  BC4.xc = fiX
                  BC4.yc = Hh
                  BcoordListbc.Add(BC4)

              End If
          Next
          MsgBox("Punti bordo inferiore: " & BcoordListbc.Count)
          BcoordListbc.Sort(Function(x, y) x.xc.CompareTo(y.xc))
          Dim numpunti As Integer = BcoordListbc.Count
          Using TBBstream As BinaryWriter = New BinaryWriter(File.Open(nomefilebase + "TBB.dat", FileMode.Create))
              TBBstream.Write(numpunti)
              TBBstream.Write("lam")
              TBBstream.Write(TBbottom)
              For Each bcout As BCOORD In BcoordListbc
                  TBBstream.Write(bcout.xc)
                  TBBstream.Write(bcout.yc)

              Next
          End Using

      End If


  End Sub

'Subroutine di glueing dei tiles
  Sub glue()

      ' One descriptor per side; only sides whose file option was given are loaded.
      Dim LeftBnd As New BOUNDOBJ
      Dim RightBnd As New BOUNDOBJ
      Dim TopBnd As New BOUNDOBJ
      Dim BottomBnd As New BOUNDOBJ
      Console.WriteLine("Glue")
      ' The total is summed over all sides. BTGv is then set to 10, so Outbin writes 32-bit counts
      ' and indices whatever the input version was.
      totalenuovitri = 0
      'Creazione forzata file btg versione 10
      BTGv = 10
      'Estrazione negli opportuni oggetti delle coordinate di bordo da file di tile boundary
      If filegLeft <> "" Then
          ' Reads the layout written by Outboundary. The side option only chooses the file; the
          ' tag inside it decides which axis Gluetri matches.
          Using reader As BinaryReader = New BinaryReader(File.Open(filegLeft, FileMode.Open, FileAccess.Read))

              LeftBnd.NumV = reader.ReadInt32
              LeftBnd.BorderType = reader.ReadString
              LeftBnd.BorderCoord = reader.ReadDouble
              LeftBnd.BcoordList = New List(Of BCOORD)
              For count As Integer = 1 To LeftBnd.NumV
                  Dim blc As New BCOORD
                  blc.xc = reader.ReadDouble
                  blc.yc = reader.ReadDouble
                  LeftBnd.BcoordList.Add(blc)
              Next
          End Using
          ' Sides are glued one after another against the same lists, so a later side also sees
          ' triangles and vertices added by an earlier one.
          Gluetri(LeftBnd)
      End If

      If filegRight <> "" Then
          Using reader As BinaryReader = New BinaryReader(File.Open(filegRight, FileMode.Open, FileAccess.Read))

              RightBnd.NumV = reader.ReadInt32
              RightBnd.BorderType = reader.ReadString
              RightBnd.BorderCoord = reader.ReadDouble
              RightBnd.BcoordList = New List(Of BCOORD)
              For count As Integer = 1 To RightBnd.NumV
                  Dim brc As New BCOORD
                  brc.xc = reader.ReadDouble
                  brc.yc = reader.ReadDouble
                  RightBnd.BcoordList.Add(brc)
              Next
          End Using
          Gluetri(RightBnd)
      End If


      If filegTop <> "" Then
          Using reader As BinaryReader = New BinaryReader(File.Open(filegTop, FileMode.Open, FileAccess.Read))

              TopBnd.NumV = reader.ReadInt32
              TopBnd.BorderType = reader.ReadString
              TopBnd.BorderCoord = reader.ReadDouble
              TopBnd.BcoordList = New List(Of BCOORD)
              For count As Integer = 1 To TopBnd.NumV
                  Dim btc As New BCOORD
                  btc.xc = reader.ReadDouble
                  btc.yc = reader.ReadDouble
                  TopBnd.BcoordList.Add(btc)
              Next
          End Using
          Gluetri(TopBnd)
      End If

      If filegBottom <> "" Then

          Using reader As BinaryReader = New BinaryReader(File.Open(filegBottom, FileMode.Open, FileAccess.Read))

              BottomBnd.NumV = reader.ReadInt32
              BottomBnd.BorderType = reader.ReadString
              BottomBnd.BorderCoord = reader.ReadDouble
              BottomBnd.BcoordList = New List(Of BCOORD)
              For count As Integer = 1 To BottomBnd.NumV
                  Dim bbc As New BCOORD
                  bbc.xc = reader.ReadDouble
                  bbc.yc = reader.ReadDouble
                  BottomBnd.BcoordList.Add(bbc)
              Next
          End Using
          Gluetri(BottomBnd)
      End If


      Console.WriteLine("Totale nuovi triangoli " & totalenuovitri)

  End Sub

'Subroutine generale ultimo step glueing

Sub Gluetri(ByRef _bobj As BOUNDOBJ)

  ' Slots 1 to 3 hold positions in ItriidxList of a triangle's corners: the two on the boundary,
  ' then the remaining one. A value of -1 marks an unused slot.
  Dim itripuntivert(3) As Integer
  Dim Vstim As Single
  Dim Vstima As Double
  Dim Vstimb As Single
  Dim Vstimc As Single
  Dim Nstim As Byte
  Dim Nstimb As Byte
  Dim Nstimc As Byte
  Dim Tstim As Double
  Dim Tstimb As Double

  Dim vert1 As Integer
  Dim vert2 As Integer
  Dim vert3 As Integer
  Dim vertnew As UInt32

  Dim norm1 As UInt32
  Dim norm2 As UInt32
  Dim norm3 As UInt32


  Dim pcolorr As Single
  Dim pcolorg As Single
  Dim pcolorb As Single
  Dim pcolora As Single
  Dim col3 As UInt32

  Dim text1 As UInt32
  Dim text2 As UInt32
  Dim text3 As UInt32


  Dim idx As Integer
  Dim idy As Integer
  Dim prog As Integer
  Dim nrows As Integer

  Dim coordinata2 As Double


  Dim boundtype As String

  Dim bndmin As Double
  Dim zdiffbound(3) As Double
  ' Switches on the detailed console tracing below; False leaves only the summary lines.
  Dim verev As Boolean = False 'False se sorgente

  Dim countbound As Integer

  ' Tolerance in degrees for a vertex to count as lying on the boundary.
  Dim accuracy As Double = 0.00001

  ' Position in ItriobjList, advanced at each triangle object so it tracks the object being
  ' visited in TopLevelObjList.
  Dim nuovitr As Integer = 0

  ' bndmin is the edge's fixed coordinate. A tag other than "fi" or "lam" matches no corner, so
  ' nothing is glued.
  boundtype = _bobj.BorderType
  bndmin = _bobj.BorderCoord
  For Each topobj As BTGOBJ In TopLevelObjList

    countbound = 0
    intobjtype = Asc(topobj.objtype)
    If intobjtype = 10 Then
      Dim tmaterial As String
      Dim propertybyte As Byte
      tmaterial = ItriobjList(nuovitr).Material    'Nome oggetto materiale da gluare
      propertybyte = ItriobjList(nuovitr).PropDatabyte  'propertybyte return bitwise value

      Console.WriteLine("Searching boundary triangle in " & tmaterial)
      ' The row count is taken before the loop, so triangles appended while splitting are not
      ' examined again.
      nrows = CInt(ItriobjList(nuovitr).ItriidxList.Count / 3)
      nuovitri = 0
      For idx = 0 To nrows - 1
        For idy = 1 To 3
          itripuntivert(idy) = -1
        Next

        ' Corner vertex indices of triangle idx.
        vert1 = CInt(ItriobjList(nuovitr).ItriidxList(3 * idx).Vertidx32)
        vert2 = CInt(ItriobjList(nuovitr).ItriidxList(3 * idx + 1).Vertidx32)
        vert3 = CInt(ItriobjList(nuovitr).ItriidxList(3 * idx + 2).Vertidx32)

        prog = 0
        If boundtype = "fi" Then 'bound left: check for longitude constant
          ' Each corner whose x matches the boundary is recorded with its list position, and its y
          ' is stored as the along-edge coordinate. prog counts the matches in corner order.
          If Math.Abs(bndmin - VertexList(vert1).Vertx) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx
            zdiffbound(prog) = VertexList(vert1).Verty
          End If
          If Math.Abs(bndmin - VertexList(vert2).Vertx) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx + 1
            zdiffbound(prog) = VertexList(vert2).Verty
          End If
          If Math.Abs(bndmin - VertexList(vert3).Vertx) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx + 2
            zdiffbound(prog) = VertexList(vert3).Verty
          End If

        ElseIf boundtype = "lam" Then
          ' For "lam" the roles swap: y is compared with the bound and x is the along-edge
          ' coordinate.
          If Math.Abs(bndmin - VertexList(vert1).Verty) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx
            zdiffbound(prog) = VertexList(vert1).Vertx
          End If
          If Math.Abs(bndmin - VertexList(vert2).Verty) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx + 1
            zdiffbound(prog) = VertexList(vert2).Vertx
          End If
          If Math.Abs(bndmin - VertexList(vert3).Verty) < accuracy Then
            prog = prog + 1
            itripuntivert(prog) = 3 * idx + 2
            zdiffbound(prog) = VertexList(vert3).Vertx
          End If
        End If

        ' Only triangles with exactly two corners on the boundary are split; triangles with one or
        ' three matching corners are left unchanged.
        If prog = 2 Then
          'Trovato triangolo già su bordo a triangoli non solo con 1 vertice su bordo
          If (itripuntivert(1) = 3 * idx) And (itripuntivert(2) = 3 * idx + 1) Then
            ' The third slot gets the corner not on the boundary. Because corners are recorded in
            ' order, these three pairings cover all cases.
            itripuntivert(3) = 3 * idx + 2
          End If
          If (itripuntivert(1) = 3 * idx) And (itripuntivert(2) = 3 * idx + 2) Then
            itripuntivert(3) = 3 * idx + 1
          End If
          If (itripuntivert(1) = 3 * idx + 1) And (itripuntivert(2) = 3 * idx + 2) Then
            itripuntivert(3) = 3 * idx
          End If

          'Adesso ordino i due estremi in modo crescente

          If zdiffbound(1) > zdiffbound(2) Then
            ' Sorts the two boundary corners so slot 1 holds the smaller along-edge coordinate;
            ' vb1 and vb2 below follow this order.
            Dim temp As Double
            Dim tempval As Integer
            temp = zdiffbound(1)
            tempval = itripuntivert(1)
            zdiffbound(1) = zdiffbound(2)
            itripuntivert(1) = itripuntivert(2)
            zdiffbound(2) = temp
            itripuntivert(2) = tempval
          End If


          ' Diagnostic dump, active only when verev is True.
          If verev Then
            Console.WriteLine("trovato triangolo boundary " & ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)
            Console.WriteLine("vertice 1: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Vertz)
            Console.WriteLine("vertice 2: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Vertz)
            Console.WriteLine("vertice 3: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Vertz)
            Console.WriteLine("vertice 1: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normz)
            Console.WriteLine("vertice 2: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normz)
            Console.WriteLine("vertice 3: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normz)
            Console.WriteLine("vertice 1: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Textidx32)).Texty)
            Console.WriteLine("vertice 2: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32)).Texty)
            Console.WriteLine("vertice 3: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32)).Texty)
            Console.WriteLine("Righe itriidx: " & itripuntivert(1) & " " & itripuntivert(2) & " " & itripuntivert(3))
            Console.WriteLine("Clockwise: " & clockwise(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32))
            Console.WriteLine("Clockwise scambiato: " & clockwise(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32))
          End If


          'Incremento indice interpolatore z sui bordi
          Dim kb As Integer = 0
          ' kb1 and kb2 will bracket the triangle's edge within the sorted boundary samples. kb2
          ' starts at the last sample for the case where no sample lies below vb2.
          Dim kb1 As Integer = 0
          Dim kb2 As Integer = _bobj.BcoordList.Count - 1
          'Trovo i vertici del bordo da cui interpolare z
          Dim vb1 As UInt32
          Dim vb2 As UInt32
          vb1 = ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32
          vb2 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32

          ' kb1 ends as the last sample strictly below vb1's along-edge coordinate, and kb2 as the
          ' last strictly below vb2's; if none is below vb1, kb1 stays 0. Example: samples 10.0,
          ' 10.2, 10.4, 10.6 with vb1 at 10.1 and vb2 at 10.5 give kb1 = 0 and kb2 = 2.
          For Each bcc As BCOORD In _bobj.BcoordList
            coordinata2 = bcc.xc
            If boundtype = "fi" Then
              If coordinata2 < VertexList(CInt(vb1)).Verty Then
                kb1 = kb
              End If
              If coordinata2 < VertexList(CInt(vb2)).Verty Then
                kb2 = kb
              End If
            ElseIf boundtype = "lam" Then
              If coordinata2 < VertexList(CInt(vb1)).Vertx Then
                kb1 = kb
              End If
              If coordinata2 < VertexList(CInt(vb2)).Vertx Then
                kb2 = kb
              End If
            End If
            kb = kb + 1
          Next
          'Interpolazione lineare e attribuzione quota ai vertici originali dei triangoli
          kb2 = kb2 + 1
          ' After the increment, kb2 is the first sample at or above vb2 (3 in the example).
          ' Clamping keeps it inside the list when vb2 lies beyond the last sample.
          If kb2 > _bobj.BcoordList.Count - 1 Then
            kb2 = _bobj.BcoordList.Count - 1
          End If

          If verev Then
            Console.WriteLine("kb1 kb2 " & kb1 & " " & kb2)
          End If
          ' Adjacent brackets mean no sample lies strictly between the two corners, so only their
          ' heights are replaced, by linear interpolation over that one segment. Example: samples
          ' (10.0, 100) and (10.2, 110) with a corner at 10.1 give 100 + 10/0.2 × 0.1 = 105.
          If ((kb2 - kb1) = 1) Then
            Dim zmin As Double
            Dim zmax As Double
            Dim q1 As Double
            Dim q2 As Double
            Dim h1 As Double
            Dim h2 As Double
            zmin = _bobj.BcoordList(kb1).xc
            zmax = _bobj.BcoordList(kb2).xc
            q1 = _bobj.BcoordList(kb1).yc
            q2 = _bobj.BcoordList(kb2).yc
            h1 = q1 + (q2 - q1) / (zmax - zmin) * (zdiffbound(1) - zmin)
            h2 = q1 + (q2 - q1) / (zmax - zmin) * (zdiffbound(2) - zmin)
            VertexList(CInt(vb1)).Vertz = CSng(h1)
            VertexList(CInt(vb2)).Vertz = CSng(h2)
            If verev Then
              Console.WriteLine("modificate sole altezze")
              Console.WriteLine("x1 y1 x2 y2 prog(1) prog(2) " & zmin & " " & q1 & " " & zmax & " " & q2 & " " & zdiffbound(1) & " " & zdiffbound(2))
              Console.WriteLine("h1 h2 " & h1 & " " & h2)
            End If
          Else
            If verev Then
              MsgBox("kb1 kb2 " & kb1 & " " & kb2)
            End If
            Dim zmin As Double
            Dim zmax As Double
            Dim q1 As Double
            Dim q2 As Double
            Dim h1 As Double
            Dim h2 As Double
            ' Otherwise vb1 is interpolated on the segment starting at kb1 and vb2 on the segment
            ' ending at kb2. The samples kb1+1 to kb2-1 then become new vertices; in the example
            ' these are 10.2 and 10.4.
            zmin = _bobj.BcoordList(kb1).xc
            zmax = _bobj.BcoordList(kb1 + 1).xc
            q1 = _bobj.BcoordList(kb1).yc
            q2 = _bobj.BcoordList(kb1 + 1).yc
            h1 = q1 + (q2 - q1) / (zmax - zmin) * (zdiffbound(1) - zmin)
            VertexList(CInt(vb1)).Vertz = CSng(h1)

            If verev Then
              Console.WriteLine("sostituita altezza vertice 1")
              Console.WriteLine("x1 y1 x2 y2 prog(1) " & zmin & " " & q1 & " " & zmax & " " & q2 & " " & zdiffbound(1))
              Console.WriteLine("h1 " & h1)
            End If
            zmin = _bobj.BcoordList(kb2 - 1).xc
            zmax = _bobj.BcoordList(kb2).xc
            q1 = _bobj.BcoordList(kb2 - 1).yc
            q2 = _bobj.BcoordList(kb2).yc
            h2 = q1 + (q2 - q1) / (zmax - zmin) * (zdiffbound(2) - zmin)
            VertexList(CInt(vb2)).Vertz = CSng(h2)
            If verev Then
              Console.WriteLine("sostituita altezza vertice 2")
              Console.WriteLine("x1 y1 x2 y2 prog(1) " & zmin & " " & q1 & " " & zmax & " " & q2 & " " & zdiffbound(2))
              Console.WriteLine("h2 " & h2)
            End If


            'Nuovi vertici di bordo per il triangolo boundary, quello da suddividere

            BvertidxList.Clear()

            ' Each interior sample becomes a vertex on the boundary: (bound, xc, yc) for "fi" and
            ' (xc, bound, yc) for "lam", with the sample height as z. Vstima is its along-edge
            ' coordinate, used as the interpolation parameter.
            For kv As Integer = kb1 + 1 To kb2 - 1
              If boundtype = "fi" Then
                Vstim = CSng(bndmin)
                Vstimb = CSng(_bobj.BcoordList(kv).xc)
                Vstimc = CSng(_bobj.BcoordList(kv).yc)
                Vstima = Vstimb
              ElseIf boundtype = "lam" Then
                Vstim = CSng(_bobj.BcoordList(kv).xc)
                Vstimb = CSng(bndmin)
                Vstimc = CSng(_bobj.BcoordList(kv).yc)
                Vstima = Vstim
              End If


              ' A vertex is added only when the object carries vertex indices. Otherwise vertnew,
              ' norm3, col3 and text3 keep their previous values, initially 0.
              If (1 And propertybyte) Then
                VertexList.Add(New VERTEX(Vstim, Vstimb, Vstimc))
                vertnew = CUInt(VertexList.Count - 1) 'Calcolo indice nuovo vertice inserito
              End If
              ' Tstim and Tstimb are the along-edge coordinates of vb1 and vb2, the two ends
              ' between which normals, colours and texture coordinates are interpolated.
              If boundtype = "fi" Then
                Tstim = VertexList(CInt(vb1)).Verty
                Tstimb = VertexList(CInt(vb2)).Verty
              ElseIf boundtype = "lam" Then
                Tstim = VertexList(CInt(vb1)).Vertx
                Tstimb = VertexList(CInt(vb2)).Vertx
              End If


              ' Normals are decoded from bytes to -1..1, interpolated component by component at
              ' Vstima, rescaled to unit length and encoded again with CheckByte. Example: x bytes
              ' 0 and 255 decode to -1 and 1; halfway between the corners the x component is 0,
              ' which stays 0 after renormalising and encodes to 128.
              If (2 And propertybyte) Then
                norm1 = ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32
                norm2 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32
                Dim Nstimaf As Single
                Dim Nstimbf As Single
                Dim Nstimcf As Single
                q1 = NormalList(CInt(norm1)).Normx
                q2 = NormalList(CInt(norm2)).Normx
                q1 = (q1 / 127.5) - 1.0
                q2 = (q2 / 127.5) - 1.0
                Nstimaf = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = NormalList(CInt(norm1)).Normy
                q2 = NormalList(CInt(norm2)).Normy
                q1 = (q1 / 127.5) - 1.0
                q2 = (q2 / 127.5) - 1.0
                Nstimbf = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = NormalList(CInt(norm1)).Normz
                q2 = NormalList(CInt(norm2)).Normz
                q1 = (q1 / 127.5) - 1.0
                q2 = (q2 / 127.5) - 1.0
                Nstimcf = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                Dim Nlen As Single = CSng(Math.Sqrt(Nstimaf * Nstimaf + Nstimbf * Nstimbf + Nstimcf * Nstimcf))
                Nstimaf = Nstimaf / Nlen
                Nstimbf = Nstimbf / Nlen
                Nstimcf = Nstimcf / Nlen

                Nstim = CheckByte(Nstimaf)
                Nstimb = CheckByte(Nstimbf)
                Nstimc = CheckByte(Nstimcf)

                NormalList.Add(New NORMAL(Nstim, Nstimb, Nstimc))

                norm3 = CUInt(NormalList.Count - 1)
              End If
              'Interpolazione colore
              If (4 And propertybyte) Then
                Dim colidx1 As UInt32
                Dim colidx2 As UInt32
                ' Each RGBA channel is interpolated linearly between the two boundary corners'
                ' colours at the new vertex's along-edge position.
                colidx1 = ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Colidx32
                colidx2 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Colidx32
                q1 = ColorList(CInt(colidx1)).Colred
                q2 = ColorList(CInt(colidx2)).Colred
                pcolorr = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = ColorList(CInt(colidx1)).Colgreen
                q2 = ColorList(CInt(colidx2)).Colgreen
                pcolorg = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = ColorList(CInt(colidx1)).Colblue
                q2 = ColorList(CInt(colidx2)).Colblue
                pcolorb = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = ColorList(CInt(colidx1)).Colalpha
                q2 = ColorList(CInt(colidx2)).Colalpha
                pcolora = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                ColorList.Add(New COLOR(pcolorr, pcolorg, pcolorb, pcolora))

                col3 = CUInt(ColorList.Count - 1)

              End If

              ' Texture coordinates are interpolated the same way, so the texture runs
              ' continuously along the split edge.
              If (8 And propertybyte) Then
                text1 = ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Textidx32
                text2 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32
                Dim ctextx As Single
                Dim ctexty As Single
                q1 = TextureList(CInt(text1)).Textx
                q2 = TextureList(CInt(text2)).Textx
                ctextx = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                q1 = TextureList(CInt(text1)).Texty
                q2 = TextureList(CInt(text2)).Texty
                ctexty = CSng(q1 + (q2 - q1) / (Tstimb - Tstim) * (Vstima - Tstim))
                TextureList.Add(New TEXTURE(ctextx, ctexty))

                text3 = CUInt(TextureList.Count - 1)

              End If
              ' Records the new corner in edge order; kv increases, so BvertidxList stays sorted
              ' along the edge.
              BvertidxList.Add(New BVERTIDX(kv, vertnew, norm3, col3, text3))

              If verev Then
                Console.WriteLine("aggiunto nuovo vertice i kv kn kc kt " & kv & " " & vertnew & " " & norm3 & " " & col3 & " " & text3)
                Console.WriteLine("vx vy vz " & Vstim & " " & Vstimb & " " & Vstimc)
              End If
            Next
            ' The triangle (vb1, vb2, apex) is replaced by a fan around the apex. The original row
            ' becomes (vb1, first new vertex, apex), each pair of consecutive new vertices forms a
            ' triangle with the apex, and the last new vertex forms one with vb2. With two new
            ' vertices, this appends 2 triangles.
            If BvertidxList.Count > 0 Then
              nuovitri = 0
              For ke As Integer = 0 To BvertidxList.Count - 2
                Dim itriidx1 As New ITRIIDX
                Dim itriidx2 As New ITRIIDX
                Dim itriidx3 As New ITRIIDX
                itriidx1.Vertidx32 = BvertidxList(ke).KVidx
                itriidx1.Normidx32 = BvertidxList(ke).KNidx
                itriidx1.Colidx32 = BvertidxList(ke).KCidx
                itriidx1.Textidx32 = BvertidxList(ke).KTidx
                itriidx2.Vertidx32 = BvertidxList(ke + 1).KVidx
                itriidx2.Normidx32 = BvertidxList(ke + 1).KNidx
                itriidx2.Colidx32 = BvertidxList(ke + 1).KCidx
                itriidx2.Textidx32 = BvertidxList(ke + 1).KTidx
                itriidx3.Vertidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32
                itriidx3.Normidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32
                itriidx3.Colidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Colidx32
                itriidx3.Textidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32
                ' New triangles are stored so that clockwise on their stored order is False: when
                ' the computed order is clockwise, the first two corners are swapped.
                If clockwise(itriidx1.Vertidx32, itriidx2.Vertidx32, itriidx3.Vertidx32) Then
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx2)
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx1)
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx3)
                Else
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx1)
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx2)
                  ItriobjList(nuovitr).ItriidxList.Add(itriidx3)
                End If

                If verev Then
                  Console.WriteLine("creato triangolo intermedio " & itriidx1.Vertidx32 & " " & itriidx2.Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)
                  Console.WriteLine("vertice 1: X " & VertexList(CInt(itriidx1.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx1.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx1.Vertidx32)).Vertz)
                  Console.WriteLine("vertice 2: X " & VertexList(CInt(itriidx2.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx2.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx2.Vertidx32)).Vertz)
                  Console.WriteLine("vertice 3: X " & VertexList(CInt(itriidx3.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx3.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx3.Vertidx32)).Vertz)
                  Console.WriteLine("vertice 1: NX " & NormalList(CInt(itriidx1.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx1.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx1.Normidx32)).Normz)
                  Console.WriteLine("vertice 2: NX " & NormalList(CInt(itriidx2.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx2.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx2.Normidx32)).Normz)
                  Console.WriteLine("vertice 3: NX " & NormalList(CInt(itriidx3.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx3.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx3.Normidx32)).Normz)
                  Console.WriteLine("vertice 1: TX " & TextureList(CInt(itriidx1.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx1.Textidx32)).Texty)
                  Console.WriteLine("vertice 2: TX " & TextureList(CInt(itriidx2.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx2.Textidx32)).Texty)
                  Console.WriteLine("vertice 3: TX " & TextureList(CInt(itriidx3.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx3.Textidx32)).Texty)
                  Console.WriteLine("Righe itriidx: " & ItriobjList(nuovitr).ItriidxList.Count - 2 & " " & ItriobjList(nuovitr).ItriidxList.Count - 1 & " " & ItriobjList(nuovitr).ItriidxList.Count)
                  Console.WriteLine("Clockwise: " & clockwise(itriidx1.Vertidx32, itriidx2.Vertidx32, itriidx3.Vertidx32))
                End If

                nuovitri = nuovitri + 1
              Next

              Dim itriidx11 As New ITRIIDX
              Dim itriidx12 As New ITRIIDX
              Dim itriidx13 As New ITRIIDX
              ' prog is reused as the index of the last new vertex.
              prog = BvertidxList.Count - 1
              itriidx11.Vertidx32 = BvertidxList(prog).KVidx
              itriidx11.Normidx32 = BvertidxList(prog).KNidx
              itriidx11.Colidx32 = BvertidxList(prog).KCidx
              itriidx11.Textidx32 = BvertidxList(prog).KTidx
              itriidx12.Vertidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32
              itriidx12.Normidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32
              itriidx12.Colidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Colidx32
              itriidx12.Textidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32
              itriidx13.Vertidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32
              itriidx13.Normidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32
              itriidx13.Colidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Colidx32
              itriidx13.Textidx32 = ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32
              ' The closing triangle, from the last new vertex to vb2 and the apex, oriented like
              ' the others.
              If clockwise(itriidx11.Vertidx32, itriidx12.Vertidx32, itriidx13.Vertidx32) Then
                ItriobjList(nuovitr).ItriidxList.Add(itriidx12)
                ItriobjList(nuovitr).ItriidxList.Add(itriidx11)
                ItriobjList(nuovitr).ItriidxList.Add(itriidx13)
              Else
                ItriobjList(nuovitr).ItriidxList.Add(itriidx11)
                ItriobjList(nuovitr).ItriidxList.Add(itriidx12)
                ItriobjList(nuovitr).ItriidxList.Add(itriidx13)
              End If

              If verev Then
                Console.WriteLine("creato ultimo triangolo " & itriidx11.Vertidx32 & " " & itriidx12.Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)
                Console.WriteLine("vertice 1: X " & VertexList(CInt(itriidx11.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx11.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx11.Vertidx32)).Vertz)
                Console.WriteLine("vertice 2: X " & VertexList(CInt(itriidx12.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx12.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx12.Vertidx32)).Vertz)
                Console.WriteLine("vertice 3: X " & VertexList(CInt(itriidx13.Vertidx32)).Vertx & " Y " & VertexList(CInt(itriidx13.Vertidx32)).Verty & " Z " & VertexList(CInt(itriidx13.Vertidx32)).Vertz)
                Console.WriteLine("vertice 1: NX " & NormalList(CInt(itriidx11.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx11.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx11.Normidx32)).Normz)
                Console.WriteLine("vertice 2: NX " & NormalList(CInt(itriidx12.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx12.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx12.Normidx32)).Normz)
                Console.WriteLine("vertice 3: NX " & NormalList(CInt(itriidx13.Normidx32)).Normx & " NY " & NormalList(CInt(itriidx13.Normidx32)).Normy & " NZ " & NormalList(CInt(itriidx13.Normidx32)).Normz)
                Console.WriteLine("vertice 1: TX " & TextureList(CInt(itriidx11.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx11.Textidx32)).Texty)
                Console.WriteLine("vertice 2: TX " & TextureList(CInt(itriidx12.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx12.Textidx32)).Texty)
                Console.WriteLine("vertice 3: TX " & TextureList(CInt(itriidx13.Textidx32)).Textx & " TY " & TextureList(CInt(itriidx13.Textidx32)).Texty)
                Console.WriteLine("Righe itriidx: " & ItriobjList(nuovitr).ItriidxList.Count - 2 & " " & ItriobjList(nuovitr).ItriidxList.Count - 1 & " " & ItriobjList(nuovitr).ItriidxList.Count)
                Console.WriteLine("Clockwise: " & clockwise(itriidx11.Vertidx32, itriidx12.Vertidx32, itriidx13.Vertidx32))
              End If

              ' Modifica triangolo originale a triangolo sinistro del rettangolo iniziale
              ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32 = BvertidxList(0).KVidx
              ' The replaced corner takes all four indices of the first new vertex, so its normal,
              ' colour and texture are the interpolated ones. The row keeps its original corner
              ' order.
              ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32 = BvertidxList(0).KNidx
              ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Colidx32 = BvertidxList(0).KCidx
              ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32 = BvertidxList(0).KTidx
              If verev Then
                Console.WriteLine("modificato primo triangolo " & ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32 & " " & ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)
                Console.WriteLine("vertice 1: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32)).Vertz)
                Console.WriteLine("vertice 2: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32)).Vertz)
                Console.WriteLine("vertice 3: X " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Vertx & " Y " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Verty & " Z " & VertexList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32)).Vertz)
                Console.WriteLine("vertice 1: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Normidx32)).Normz)
                Console.WriteLine("vertice 2: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Normidx32)).Normz)
                Console.WriteLine("vertice 3: NX " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normx & " NY " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normy & " NZ " & NormalList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Normidx32)).Normz)
                Console.WriteLine("vertice 1: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Textidx32)).Texty)
                Console.WriteLine("vertice 2: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Textidx32)).Texty)
                Console.WriteLine("vertice 3: TX " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32)).Textx & " TY " & TextureList(CInt(ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Textidx32)).Texty)
                Console.WriteLine("Righe itriidx: " & itripuntivert(1) & " " & itripuntivert(2) & " " & itripuntivert(3))
                Console.WriteLine("Clockwise: " & clockwise(ItriobjList(nuovitr).ItriidxList(itripuntivert(1)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(2)).Vertidx32, ItriobjList(nuovitr).ItriidxList(itripuntivert(3)).Vertidx32))
              End If
              ' Counts the closing triangle, so nuovitri equals both the number of appended
              ' triangles and the number of new vertices.
              nuovitri = nuovitri + 1
              countbound = countbound + nuovitri
            End If

          End If

        End If ' fine if su triangolo di bordo

      Next ' Ciclo su indici righe tabella triangoli
      ' Reports, per material, how many triangles were appended.
      Console.WriteLine(tmaterial + ": aggiunti " & countbound & " nuovi triangoli")
      totalenuovitri = totalenuovitri + countbound
      ' Moves to the next ITRIOBJ, keeping nuovitr aligned with the type-10 objects of
      ' TopLevelObjList.
      nuovitr = nuovitr + 1
    End If ' fine if su oggetti triangolo

  Next ' Fine ciclo su oggetti top level
  ' Pauses the run so the console output can be read or copied before it continues.
  MsgBox("fine gluetri copiare console se desiderato")
  End Sub
End Module
