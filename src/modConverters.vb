' Turns one Kinect depth frame into a textured mesh of vertices and quads for the modMesh types.
' The caller first hands in depth pixels through AddDepthData, which fills unknown readings. It
' picks a texture source and a surface type, then calls Update3D. Update3D builds either a
' stitched grid that shares vertices or one separate quad per pixel, computes quad and vertex
' normals, and copies texture coordinates onto vertices. UpdateDataRange can run afterwards as
' often as needed, flagging vertices in or out of a depth band without rebuilding anything.
Imports Microsoft.Kinect
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Resources
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Module modConverters
    Partial Public Class ImageData
        Dim _visImage As Image
        ''' <summary>
        ''' Depth in millimetres per pixel, row by row from the top of the frame, with one entry per
        ''' DepthImagePixel given to AddDepthData.
        ''' </summary>
        Dim _depthData As UShort()
        Dim _sensor As KinectSensor
        Dim _3DData As modMesh.DataGroup
        Dim _imgType As ImageType
        Dim _Offset As Vector3D
        Dim _NullOffset As Vector3D
        ''' <summary>
        ''' False until MeshSurfaceType is set to Floating, so a new ImageData builds a stitched
        ''' mesh.
        ''' </summary>
        Dim _generateFloating3D As Boolean
        ''' <summary>
        ''' VisImage is the texture, Nothing when the texture is off. The colour camera sits 25 mm
        ''' along X from the depth camera, so a colour texture shifts every vertex by _Offset.
        ''' </summary>
        Public Sub New(ByVal Sensor As KinectSensor, ByVal VisImage As Image)
            _sensor = Sensor
            _visImage = VisImage
            _NullOffset = New Vector3D(0, 0, 0)
            _Offset = New Vector3D(25, 0, 0)
        End Sub
        Public WriteOnly Property AddDepthData As DepthImagePixel()
            Set(ByVal value As DepthImagePixel())
                ' The buffer is rebuilt on every set, so its length always matches the frame just
                ' given.
                ReDim _depthData(0 To value.Length - 1)
                For index As Integer = 0 To value.Length - 1
                    If value(index).IsKnownDepth Then
                        _depthData(index) = value(index).Depth
                    Else
                        ' An unknown pixel copies the value already stored before it, so a run of
                        ' unknowns takes the last known depth, even across the end of a row: 800,
                        ' unknown, unknown becomes 800, 800, 800. Only an unknown first pixel has
                        ' no predecessor and takes the stream's MinDepth.
                        If index > 0 Then
                            _depthData(index) = _depthData(index - 1)
                        Else
                            _depthData(index) = _sensor.DepthStream.MinDepth
                        End If
                    End If
                Next
            End Set
        End Property
        Public Property SetTextureImage As ImageType
            Get
                Return _imgType
            End Get
            Set(ByVal value As ImageType)
                _imgType = value
            End Set
        End Property
        ''' <summary>
        ''' AddDepthData must have run first. SetTextureImage should also be set first, because
        ''' Generate3DData reads it to choose the vertex offset. AssociateVertices must fill UsedBy,
        ''' and CalcQuadNormals must fill each quad's Normal, before CalcVertNormals averages them.
        ''' </summary>
        Public Sub Update3D()
            _3DData = Generate3DData()

            AssociateVertices()
            CalcQuadNormals()
            CalcVertNormals()

            ' Visual and IR both attach the same image given to the constructor; None, or any
            ' other value, leaves the mesh untextured.
            If _imgType = ImageType.Visual Then
                _3DData.TextureImg = _visImage
            ElseIf _imgType = ImageType.IR Then
                _3DData.TextureImg = _visImage
            Else
                _3DData.TextureImg = Nothing
            End If

            ' Runs last because it reads the quads' texture points from the freshly built _3DData.
            GenerateVertTextures()
        End Sub
        ''' <summary>
        ''' Walks each row of _depthData and replaces a value above Max or below Min. The
        ''' replacement is the average of the last in-range value to its left (X1) and the next
        ''' in-range value to its right (X2), or whichever one exists. With Max 3000, the row 900,
        ''' 5000, 1100 becomes 900, 1000, 1100. When neither side has a value, Y keeps whatever it
        ''' last held. Replaced values never become X1.
        ''' </summary>
        Private Sub BoundDataToMaxMin(ByVal Max As Int16, ByVal Min As Int16)
            Dim X1 As UInt16
            Dim X2 As UInt16
            Dim Y As UInt16

            For index As Integer = 0 To _depthData.Length - 1 Step _sensor.DepthStream.FrameWidth
                X1 = UInt16.MaxValue
                X2 = UInt16.MaxValue
                For LineIndex As Integer = index To index + _sensor.DepthStream.FrameWidth - 1
                    ' Stops the whole pass if the data ends partway through a row.
                    If LineIndex > _depthData.Length - 1 Then
                        Exit Sub
                    End If
                    If _depthData(LineIndex) > Max Then                 'reassign depth values in a line that either extend beyond the max depth value (ie floor) or occur before the min depth value (since the floor value will trick the average algorithem)
                        For MaxIndex As Integer = LineIndex + 1 To index + _sensor.DepthStream.FrameWidth - 1
                            If _depthData(MaxIndex) < Max Then
                                X2 = _depthData(MaxIndex)
                                Exit For
                            End If
                        Next
                        If X1 < UInt16.MaxValue AndAlso X2 < UInt16.MaxValue Then
                            Y = ((X1 + X2) / 2)
                        ElseIf X1 = UInt16.MaxValue AndAlso X2 < UInt16.MaxValue Then
                            Y = X2
                        ElseIf X1 < UInt16.MaxValue AndAlso X2 = UInt16.MaxValue Then
                            Y = X1
                        Else
                            Y = Y
                        End If
                        _depthData(LineIndex) = Y
                    ElseIf _depthData(LineIndex) < Min Then
                        For MinIndex As Integer = LineIndex + 1 To index + _sensor.DepthStream.FrameWidth - 1
                            If _depthData(MinIndex) > Min Then
                                X2 = _depthData(MinIndex)
                                Exit For
                            End If
                        Next
                        If X1 < UInt16.MaxValue AndAlso X2 < UInt16.MaxValue Then
                            Y = ((X1 + X2) / 2)
                        ElseIf X1 = UInt16.MaxValue AndAlso X2 < UInt16.MaxValue Then
                            Y = X2
                        ElseIf X1 < UInt16.MaxValue AndAlso X2 = UInt16.MaxValue Then
                            Y = X1
                        Else
                            Y = Y
                        End If
                        _depthData(LineIndex) = Y
                    Else
                        X1 = _depthData(LineIndex)
                    End If
                Next
            Next

        End Sub
        ''' <summary>
        ''' Nothing until Update3D has run at least once.
        ''' </summary>
        Public ReadOnly Property Get3DData As modMesh.DataGroup
            Get
                Return _3DData
            End Get
        End Property
        Public ReadOnly Property GetTextureType As ImageType
            Get
                Return _imgType
            End Get
        End Property
        Public Property MeshSurfaceType() As SurfaceType
            Get
                If _generateFloating3D Then
                    Return SurfaceType.Floating
                Else
                    Return SurfaceType.Stitched
                End If
            End Get
            Set(ByVal value As SurfaceType)
                ' Only Floating selects floating quads. Any other value gives Stitched, which is
                ' also the default.
                If value = SurfaceType.Floating Then
                    _generateFloating3D = True
                Else
                    _generateFloating3D = False
                End If
            End Set
        End Property
        Public Enum SurfaceType
            Floating = 0
            Stitched = 1
        End Enum
        Public Enum ImageType
            IR = 0
            Visual = 1
            None = 2
        End Enum
        ''' <summary>
        ''' Depth is read back as -Z because the Vertex constructor stores -Depth in Z; the colour
        ''' offset moves only X, so it does not change this. A cutoff of -1 removes that bound.
        ''' Bounds are inclusive, and each call resets every vertex, so earlier ranges do not
        ''' accumulate. Example: cutoffs 500 and 1500 mark a vertex at Z = -2000 (depth 2000) as
        ''' unused.
        ''' </summary>
        Public Sub UpdateDataRange(ByVal LowerCutoff As Double, ByVal UpperCutoff As Double)
            If _3DData Is Nothing Then Exit Sub
            If UpperCutoff = -1 Then UpperCutoff = Double.MaxValue
            If LowerCutoff = -1 Then LowerCutoff = Double.MinValue
            For Index As Integer = 0 To _3DData.Vertices.Count - 1
                Dim Depth As Double = -1 * _3DData.Vertices(Index).Location.Z
                If Depth > UpperCutoff OrElse Depth < LowerCutoff Then
                    _3DData.Vertices(Index).IsUsed = False
                Else
                    _3DData.Vertices(Index).IsUsed = True
                End If
            Next
        End Sub
#Region "Private Subs"
        ''' <summary>
        ''' Quads and vertices must come from the matching generator pair, since each quad's indices
        ''' assume that generator's vertex layout.
        ''' </summary>
        Private Function Generate3DData() As modMesh.DataGroup
            If _generateFloating3D Then
                Return New modMesh.DataGroup(GenerateFloatOBJs, GenerateFloatVerts)
            Else
                Return New modMesh.DataGroup(GenerateOBJs, GenerateVerts)
            End If
        End Function
        Private Function GenerateOBJs() As List(Of modMesh.OBJ)                                     'Generate a list of potential quadrilaterals in the mesh
            Dim ImgWidth, ImgHeight, X, Y As Integer
            Dim CurrentObj As modMesh.OBJ
            Dim VertIndices(0 To 3) As Int32
            Dim Textures(0 To 3) As Point
            ImgWidth = _sensor.DepthStream.FrameWidth
            ImgHeight = _sensor.DepthStream.FrameHeight
            GenerateOBJs = New List(Of modMesh.OBJ)
            ' Stops one short of the last row and column because each quad joins a vertex to its
            ' right and lower neighbours; a 640×480 frame gives 639×479 quads sharing 307200
            ' vertices.
            For Y = 0 To ImgHeight - 2
                For X = 0 To ImgWidth - 2
                    ' Indices are positions in GenerateVerts' list, which starts at the bottom
                    ' image row, so list row Y holds image row ImgHeight-1-Y. At X=0, Y=0, width
                    ' 640, the corners are 0, 640, 641, 1.
                    VertIndices = {X + Y * ImgWidth, X + (Y + 1) * ImgWidth, X + 1 + (Y + 1) * ImgWidth, X + 1 + Y * ImgWidth}
                    ' U runs 0 to 1 across the frame, and V falls by 1/ImgHeight per list row. A
                    ' vertex touched by several quads gets the same point from each of them; for
                    ' example, corner 0 of quad X equals corner 3 of quad X-1.
                    Textures = {New Windows.Point(X / ImgWidth, (ImgHeight - Y) / ImgHeight),
                                 New Windows.Point(X / ImgWidth, (ImgHeight - Y - 1) / ImgHeight),
                                 New Windows.Point((X + 1) / ImgWidth, (ImgHeight - Y - 1) / ImgHeight),
                                 New Windows.Point((X + 1) / ImgWidth, (ImgHeight - Y) / ImgHeight)}
                    CurrentObj = New modMesh.OBJ(VertIndices, Textures)
                    GenerateOBJs.Add(CurrentObj)
                Next
            Next

        End Function
        Private Function GenerateVerts() As List(Of modMesh.Vertex)
            Dim HorFoV, VertFoV As Single
            Dim HorAngle, VertAngle, VertAnglePer, HorAnglePer As Double
            Dim ImgWidth, ImgHeight As Integer
            Dim X, Y As Integer
            Dim CurrentVert As modMesh.Vertex
            Dim Offset As Vector3D

            ImgWidth = _sensor.DepthStream.FrameWidth
            ImgHeight = _sensor.DepthStream.FrameHeight
            ' Every depth resolution images the sensor's whole nominal field of view.
            HorFoV = _sensor.DepthStream.NominalHorizontalFieldOfView
            VertFoV = _sensor.DepthStream.NominalVerticalFieldOfView
            ' Degrees per pixel, assuming the field of view spreads evenly across the frame; for
            ' example, a 60° field over 640 columns gives 0.09375° per column.
            HorAnglePer = HorFoV / ImgWidth
            VertAnglePer = VertFoV / ImgHeight
            ' Only Visual shifts vertices by the 25 mm offset; IR and None leave them in place.
            If _imgType = ImageType.IR OrElse _imgType = ImageType.None Then
                Offset = _NullOffset
            Else
                Offset = _Offset
            End If
            GenerateVerts = New List(Of modMesh.Vertex)
            For Y = ImgHeight - 1 To 0 Step -1
                VertAngle = VertAnglePer * (ImgHeight \ 2 - Y) 'cycle from bottom-up, so, when going down the y axis, same as going up on the vertical angle
                For X = 0 To ImgWidth - 1
                    ' The column at ImgWidth\2 has angle 0, and column 0 sits half the field of
                    ' view to one side.
                    HorAngle = HorAnglePer * (X - ImgWidth \ 2)
                    ' Angles go from degrees to radians here, and the depth index uses the real
                    ' image row Y even though rows are emitted bottom first.
                    CurrentVert = New modMesh.Vertex(VertAngle / 180 * Math.PI, HorAngle / 180 * Math.PI, _depthData(X + Y * ImgWidth))
                    CurrentVert.Location = Point3D.Add(CurrentVert.Location, Offset)
                    GenerateVerts.Add(CurrentVert)
                Next
            Next
        End Function
        Private Function GenerateFloatOBJs() As List(Of modMesh.OBJ)                                     'Generate a list of potential quadrilaterals in the mesh
            Dim ImgWidth, ImgHeight, X, Y As Integer
            Dim Index As Integer = 0
            Dim CurrentObj As modMesh.OBJ
            Dim VertIndices(0 To 3) As Int32
            Dim Textures(0 To 3) As Point
            ImgWidth = _sensor.DepthStream.FrameWidth
            ImgHeight = _sensor.DepthStream.FrameHeight
            GenerateFloatOBJs = New List(Of modMesh.OBJ)
            ' Every pixel, edges included, gets its own quad with four private vertices, so Index
            ' moves by 4 each time. A 640×480 frame gives 307200 quads and 1228800 vertices.
            For Y = 0 To ImgHeight - 1
                For X = 0 To ImgWidth - 1
                    VertIndices = {Index, Index + 1, Index + 2, Index + 3}
                    ' Texture corners sit half a pixel either side of the pixel's centre, so each
                    ' quad samples just its own pixel's area.
                    Textures = {New Windows.Point((X - 0.5) / ImgWidth, (ImgHeight - Y + 0.5) / ImgHeight),
                                 New Windows.Point((X - 0.5) / ImgWidth, (ImgHeight - Y - 0.5) / ImgHeight),
                                 New Windows.Point((X + 0.5) / ImgWidth, (ImgHeight - Y - 0.5) / ImgHeight),
                                 New Windows.Point((X + 0.5) / ImgWidth, (ImgHeight - Y + 0.5) / ImgHeight)}
                    CurrentObj = New modMesh.OBJ(VertIndices, Textures)
                    GenerateFloatOBJs.Add(CurrentObj)
                    Index += 4
                Next
            Next

        End Function
        Private Function GenerateFloatVerts() As List(Of modMesh.Vertex)
            Dim HorFoV, VertFoV As Single
            Dim HorAngle, VertAngle, VertAnglePer, HorAnglePer As Double
            Dim ImgWidth, ImgHeight As Integer
            Dim X, Y As Integer
            Dim CurrentVert As modMesh.Vertex
            Dim Offset As Vector3D

            ImgWidth = _sensor.DepthStream.FrameWidth
            ImgHeight = _sensor.DepthStream.FrameHeight
            HorFoV = _sensor.DepthStream.NominalHorizontalFieldOfView
            VertFoV = _sensor.DepthStream.NominalVerticalFieldOfView
            HorAnglePer = HorFoV / ImgWidth
            VertAnglePer = VertFoV / ImgHeight
            If _imgType = ImageType.IR OrElse _imgType = ImageType.None Then
                Offset = _NullOffset
            Else
                Offset = _Offset
            End If
            GenerateFloatVerts = New List(Of modMesh.Vertex)
            For Y = ImgHeight - 1 To 0 Step -1
                VertAngle = VertAnglePer * (ImgHeight \ 2 - Y) 'cycle from bottom-up, so, when going down the y axis, same as going up on the vertical angle
                For X = 0 To ImgWidth - 1
                    HorAngle = HorAnglePer * (X - ImgWidth \ 2)

                    ' The four corners follow the order of the quad's texture points: lower-left,
                    ' upper-left, upper-right, lower-right.
                    CurrentVert = New modMesh.Vertex((VertAngle - (VertAnglePer / 2)) / 180 * Math.PI, (HorAngle - (HorAnglePer / 2)) / 180 * Math.PI, _depthData(X + Y * ImgWidth))
                    CurrentVert.Location = Point3D.Add(CurrentVert.Location, Offset)
                    GenerateFloatVerts.Add(CurrentVert)

                    ' All four corners take the same pixel depth and differ only by half an angle
                    ' step, so each quad faces the sensor flat and spans exactly one pixel's
                    ' angular width.
                    CurrentVert = New modMesh.Vertex((VertAngle + (VertAnglePer / 2)) / 180 * Math.PI, (HorAngle - (HorAnglePer / 2)) / 180 * Math.PI, _depthData(X + Y * ImgWidth))
                    CurrentVert.Location = Point3D.Add(CurrentVert.Location, Offset)
                    GenerateFloatVerts.Add(CurrentVert)

                    CurrentVert = New modMesh.Vertex((VertAngle + (VertAnglePer / 2)) / 180 * Math.PI, (HorAngle + (HorAnglePer / 2)) / 180 * Math.PI, _depthData(X + Y * ImgWidth))
                    CurrentVert.Location = Point3D.Add(CurrentVert.Location, Offset)
                    GenerateFloatVerts.Add(CurrentVert)

                    CurrentVert = New modMesh.Vertex((VertAngle - (VertAnglePer / 2)) / 180 * Math.PI, (HorAngle + (HorAnglePer / 2)) / 180 * Math.PI, _depthData(X + Y * ImgWidth))
                    CurrentVert.Location = Point3D.Add(CurrentVert.Location, Offset)
                    GenerateFloatVerts.Add(CurrentVert)
                Next
            Next

        End Function
        ''' <summary>
        ''' The first quad that lists a vertex sets that vertex's texture point; later quads are
        ''' skipped. A vertex that no quad uses keeps its default TextureCoordinate.
        ''' </summary>
        Private Sub GenerateVertTextures()
            Dim TextHash As New Dictionary(Of Integer, Windows.Point)
            Dim UsePoint As Windows.Point
            For Index As Integer = 0 To _3DData.Children.Count - 1
                For VertIndex As Integer = 0 To _3DData.Children(Index).Verts.Length - 1
                    If Not TextHash.ContainsKey(_3DData.Children(Index).Verts(VertIndex)) Then
                        TextHash.Add(_3DData.Children(Index).Verts(VertIndex), _3DData.Children(Index).Textures(VertIndex))
                    End If
                Next
            Next
            For Index As Integer = 0 To _3DData.Vertices.Count - 1
                If TextHash.TryGetValue(Index, UsePoint) Then _3DData.Vertices(Index).TextureCoordinate = UsePoint
            Next
        End Sub
        ''' <summary>
        ''' Vertex already starts UsedBy as an empty list, and _3DData is rebuilt by every Update3D,
        ''' so each quad index is added once per vertex corner. In a stitched grid an inner vertex
        ''' gets four quads and a frame corner gets one.
        ''' </summary>
        Private Sub AssociateVertices()
            If _3DData Is Nothing OrElse _3DData.Children Is Nothing OrElse _3DData.Vertices Is Nothing Then Exit Sub
            Dim CurrentObj As modMesh.OBJ
            For index As Integer = 0 To _3DData.Children.Count - 1                  'Associate each vertex with quadrilateral that uses it (this information is used to calculate the vertex normal)
                CurrentObj = _3DData.Children(index)
                For VertIndex As Integer = 0 To CurrentObj.Verts.Length - 1
                    If _3DData.Vertices(CurrentObj.Verts(VertIndex)).UsedBy Is Nothing Then _3DData.Vertices(CurrentObj.Verts(VertIndex)).UsedBy = New List(Of Integer)
                    _3DData.Vertices(CurrentObj.Verts(VertIndex)).UsedBy.Add(index)
                Next
            Next
        End Sub
        Private Sub CalcQuadNormals()
            If _3DData Is Nothing OrElse _3DData.Children Is Nothing OrElse _3DData.Vertices Is Nothing Then Exit Sub
            For index As Integer = 0 To _3DData.Children.Count - 1                  'Each quad's normal, which CalcVertNormals averages into its vertices
                _3DData.Children(index).CalculateNormal(_3DData.Vertices)
            Next
        End Sub
        Private Sub CalcVertNormals()
            If _3DData Is Nothing OrElse _3DData.Children Is Nothing OrElse _3DData.Vertices Is Nothing Then Exit Sub
            Dim CurrentVert As modMesh.Vertex
            Dim CombinedVector, TempVector As Vector3D
            For index As Integer = 0 To _3DData.Vertices.Count - 1
                CurrentVert = _3DData.Vertices(index)
                ' Setting the structure to Nothing zeroes it, so each vertex's sum starts fresh.
                CombinedVector = Nothing
                For Quad As Integer = 0 To CurrentVert.UsedBy.Count - 1
                    TempVector = _3DData.Children(CurrentVert.UsedBy(Quad)).Normal
                    CombinedVector.X += TempVector.X
                    CombinedVector.Y += TempVector.Y
                    CombinedVector.Z += TempVector.Z
                Next
                ' The average of the quads' cross-product normals is not normalised, so larger
                ' quads weigh more and the result's length varies.
                CombinedVector.X /= CurrentVert.UsedBy.Count
                CombinedVector.Y /= CurrentVert.UsedBy.Count
                CombinedVector.Z /= CurrentVert.UsedBy.Count
                CurrentVert.Normal = CombinedVector
            Next
        End Sub
#End Region
    End Class
End Module
