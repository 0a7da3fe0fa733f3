Imports System.Windows.Media.Media3D
Imports System.Windows

Module modMesh
#Region "OBJ Class"
    ''' <summary>
    ''' A quadrilateral given by four indices into DataGroup.Vertices, plus one texture point per
    ''' corner in the same order.
    ''' </summary>
    Public Class OBJ
        Public Verts() As Integer 'Indices of Quad4 in Vertices list
        Public Textures() As Point
        Public Normal As Vector3D

        Public Sub New(ByVal Vertices() As Integer, ByVal Texts() As Point)
            ' Cloned so later changes to the caller's arrays do not reach this quad.
            Verts = Vertices.Clone
            Textures = Texts.Clone
        End Sub
        ''' <summary>
        ''' Splits along the 0–2 diagonal, so corners 0 and 2 are required; without either one, or
        ''' without both 1 and 3, the result is Nothing, and callers must handle that. An unused
        ''' corner 3 leaves triangle 0-1-2, and an unused corner 1 leaves triangle 0-2-3.
        ''' </summary>
        Public Function ToSTL(ByRef Vertices As List(Of Vertex)) As STL()
            If Not Vertices(Verts(0)).IsUsed OrElse Not Vertices(Verts(2)).IsUsed OrElse Not (Vertices(Verts(1)).IsUsed OrElse Vertices(Verts(3)).IsUsed) Then Return Nothing
            If Not Vertices(Verts(3)).IsUsed Then
                Dim Triangle1 As New STL(Vertices(Verts(0)).Location, Vertices(Verts(1)).Location, Vertices(Verts(2)).Location,
                                    Textures(0), Textures(1), Textures(2),
                                    Vertices(Verts(0)).Normal, Vertices(Verts(1)).Normal, Vertices(Verts(2)).Normal)
                Return {Triangle1}
            ElseIf Not Vertices(Verts(1)).IsUsed Then
                Dim Triangle2 As New STL(Vertices(Verts(0)).Location, Vertices(Verts(2)).Location, Vertices(Verts(3)).Location,
                                    Textures(0), Textures(2), Textures(3),
                                    Vertices(Verts(0)).Normal, Vertices(Verts(2)).Normal, Vertices(Verts(3)).Normal)
                Return {Triangle2}
            Else
                Dim Triangle1 As New STL(Vertices(Verts(0)).Location, Vertices(Verts(1)).Location, Vertices(Verts(2)).Location,
                                     Textures(0), Textures(1), Textures(2),
                                     Vertices(Verts(0)).Normal, Vertices(Verts(1)).Normal, Vertices(Verts(2)).Normal)
                Dim Triangle2 As New STL(Vertices(Verts(0)).Location, Vertices(Verts(2)).Location, Vertices(Verts(3)).Location,
                                         Textures(0), Textures(2), Textures(3),
                                         Vertices(Verts(0)).Normal, Vertices(Verts(2)).Normal, Vertices(Verts(3)).Normal)
                Return {Triangle1, Triangle2}
            End If
        End Function
        Public Sub CalculateNormal(ByRef Vertices As List(Of Vertex))
            Dim Vector1, Vector2 As Vector3D
            ' Uses only corners 0, 1 and 2. The cross product is not normalized: its length is
            ' twice the area of triangle 0-1-2.
            Vector1 = Point3D.Subtract(Vertices(Verts(0)).Location, Vertices(Verts(1)).Location)
            Vector2 = Point3D.Subtract(Vertices(Verts(0)).Location, Vertices(Verts(2)).Location)
            Normal = Vector3D.CrossProduct(Vector1, Vector2)
        End Sub
    End Class
#End Region
#Region "STL Class"
    Public Class STL
        Public Positions() As Point3D 'Location of points on triangle (Vertices)
        Public Texture() As Point 'Location of texture information pertaining to precise point in image
        Public Norm() As Vector3D 'Normal vector at each point
        Public Material As MaterialGroup
        Public Sub New(ByVal V1 As Point3D, ByVal V2 As Point3D, ByVal V3 As Point3D, ByVal T1 As Point, ByVal T2 As Point, ByVal T3 As Point, ByVal Norm1 As Vector3D, ByVal Norm2 As Vector3D, ByVal Norm3 As Vector3D)
            Positions = {V1, V2, V3}
            Texture = {T1, T2, T3}
            Norm = {Norm1, Norm2, Norm3}
        End Sub
        ''' <summary>
        ''' Builds a separate three-point mesh with indices 0, 1, 2, so no positions are shared with
        ''' other triangles.
        ''' </summary>
        Public ReadOnly Property GetMesh As MeshGeometry3D
            Get
                Dim ConvertMe As New MeshGeometry3D
                With ConvertMe
                    For Index As Integer = 0 To 2
                        .Positions.Add(Positions(Index))
                        .Normals.Add(Norm(Index))
                        .TriangleIndices.Add(Index)
                        .TextureCoordinates.Add(Texture(Index))
                    Next
                End With
                Return ConvertMe
            End Get
        End Property
        ''' <summary>
        ''' Returns a new array, so changing its entries leaves Positions unchanged.
        ''' </summary>
        Public ReadOnly Property GetPositions As Point3D()
            Get
                Return {Positions(0), Positions(1), Positions(2)}
            End Get
        End Property
        Public ReadOnly Property GetNormals As Vector3D()
            Get
                Return {Norm(0), Norm(1), Norm(2)}
            End Get
        End Property
        Public ReadOnly Property GetTextureCoords As Point()
            Get
                Return {Texture(0), Texture(1), Texture(2)}
            End Get
        End Property
    End Class
#End Region
#Region "Vertex Class"
    Public Class Vertex
        Public Location As Point3D
        Public Normal As Vector3D
        Public Tag As Object
        ''' <summary>
        ''' Starts empty, so AssociateVertices only appends.
        ''' </summary>
        Public UsedBy As New List(Of Integer) 'An index of the OBJ that this vertex is used by
        Public TextureCoordinate As Point
        ''' <summary>
        ''' Starts True. UpdateDataRange clears it for vertices outside the depth band.
        ''' </summary>
        Public IsUsed As Boolean = True
        Public Sub New(ByVal NewLocation As Point3D)
            Location = NewLocation
        End Sub
        Public Sub New(ByVal NewLocation As Point3D, ByVal NewNormal As Vector3D)
            Location = NewLocation
            Normal = NewNormal
        End Sub
        ''' <summary>
        ''' Places a pixel seen at the given vertical and horizontal angles (radians) and depth (mm):
        ''' -Z is the depth, as UpdateDataRange and the cutoffs read it. X and Y point against the
        ''' angles, because SetCenter turns the view half a turn: the top of the image (VertAngle
        ''' > 0) lies at -Y and shows at the top, and HorAngle growing along a row shows left to
        ''' right, as in the 2D preview.
        ''' </summary>
        Public Sub New(ByVal VertAngle As Double, ByVal HorAngle As Double, ByVal Depth As Double)
            Location = New Point3D(-Depth * Math.Tan(HorAngle), -Depth * Math.Tan(VertAngle), -Depth)
        End Sub
    End Class

#End Region
    Public Class DataGroup
        Public Children As List(Of OBJ)
        Public Vertices As List(Of Vertex)
        Public TextureImg As Controls.Image

        Public Sub New(ByVal Quads As List(Of OBJ), ByVal Verts As List(Of Vertex))
            ' Copies only the lists. The OBJ and Vertex objects stay shared with the caller's
            ' lists.
            Children = New List(Of OBJ)(Quads)
            Vertices = New List(Of Vertex)(Verts)
        End Sub
        Public Property MeshTexture As Controls.Image
            Get
                Return TextureImg
            End Get
            Set(value As Controls.Image)
                TextureImg = value
            End Set
        End Property
    End Class

End Module
