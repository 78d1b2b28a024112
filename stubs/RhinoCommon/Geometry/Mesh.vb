' Stand-in for the host kernel's Rhino.Geometry.Mesh and its vertex, face and normal lists, written from their callers.
Imports Rhino.Geometry.Collections

Namespace Rhino.Geometry

    Public Class Mesh
        Public ReadOnly Property Vertices As MeshVertexList
        Public ReadOnly Property Faces As New MeshFaceList()
        Public ReadOnly Property Normals As MeshVertexNormalList

        Public Sub New()
            Vertices = New MeshVertexList(Me)
            Normals = New MeshVertexNormalList(Me)
        End Sub

        ''' <summary>One flag per vertex: True when it lies on an edge that only one face uses.</summary>
        Public Function GetNakedEdgePointStatus() As Boolean()
            Dim uses As New Dictionary(Of Long, Integer)
            For Each f In Faces.L
                For Each e In f.Edges
                    Dim k = EdgeKey(e.Item1, e.Item2)
                    Dim n As Integer
                    uses.TryGetValue(k, n)
                    uses(k) = n + 1
                Next
            Next
            Dim naked(Vertices.Count - 1) As Boolean
            For Each kv In uses
                If kv.Value <> 1 Then Continue For
                For Each i In {CInt(kv.Key >> 32), CInt(kv.Key And &HFFFFFFFFL)}
                    If i < naked.Length Then naked(i) = True
                Next
            Next
            Return naked
        End Function

        Friend Shared Function EdgeKey(a As Integer, b As Integer) As Long
            Return (CLng(Math.Min(a, b)) << 32) Or CLng(Math.Max(a, b))
        End Function

        Public Function GetBoundingBox(accurate As Boolean) As BoundingBox
            If Vertices.Count = 0 Then Return BoundingBox.Empty
            Return New BoundingBox(Vertices.ToPoint3dArray())
        End Function

        Public Function DuplicateMesh() As Mesh
            Dim m As New Mesh()
            m.Vertices.L.AddRange(Vertices.L)
            m.Faces.L.AddRange(Faces.L)
            m.Normals.L.AddRange(Normals.L)
            Return m
        End Function
    End Class

    ''' <summary>Corner indices of a mesh face; D = C for a triangle.</summary>
    Public Structure MeshFace
        Public ReadOnly A, B, C, D As Integer

        ''' <summary>
        ''' Friend in this stub, unlike RhinoCommon, where MeshFace has public constructors taking
        ''' three or four corner indices.
        ''' </summary>
        Friend Sub New(a As Integer, b As Integer, c As Integer, d As Integer)
            Me.A = a : Me.B = b : Me.C = c : Me.D = d
        End Sub

        Public ReadOnly Property IsTriangle As Boolean
            Get
                Return C = D
            End Get
        End Property

        Public ReadOnly Property IsQuad As Boolean
            Get
                Return C <> D
            End Get
        End Property

        Friend ReadOnly Property Corners As Integer()
            Get
                Return If(IsQuad, {A, B, C, D}, {A, B, C})
            End Get
        End Property

        Friend Iterator Function Edges() As IEnumerable(Of Tuple(Of Integer, Integer))
            Dim c = Corners
            For i = 0 To c.Length - 1
                Yield Tuple.Create(c(i), c((i + 1) Mod c.Length))
            Next
        End Function
    End Structure

    Public Structure Vector3f
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

End Namespace

Namespace Rhino.Geometry.Collections

    Public Class MeshVertexList
        Private ReadOnly m As Mesh
        Friend ReadOnly L As New List(Of Point3f)

        Friend Sub New(owner As Mesh)
            m = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public Property Item(i As Integer) As Point3f
            Get
                Return L(i)
            End Get
            Set(value As Point3f)
                L(i) = value
            End Set
        End Property

        Public Function Add(x As Double, y As Double, z As Double) As Integer
            L.Add(New Point3f(CSng(x), CSng(y), CSng(z)))
            Return L.Count - 1
        End Function

        Public Function Add(pt As Point3d) As Integer
            Return Add(pt.X, pt.Y, pt.Z)
        End Function

        ''' <summary>Replaces vertex i, or appends when i = Count.</summary>
        Public Function SetVertex(i As Integer, pt As Point3d) As Boolean
            If i < 0 OrElse i > L.Count Then Return False
            If i = L.Count Then Add(pt) Else L(i) = New Point3f(CSng(pt.X), CSng(pt.Y), CSng(pt.Z))
            Return True
        End Function

        Public Function ToPoint3dArray() As Point3d()
            Return L.Select(Function(p) New Point3d(p.X, p.Y, p.Z)).ToArray()
        End Function

        ''' <summary>The vertices joined to vertex i by a face edge.</summary>
        Public Function GetConnectedVertices(i As Integer) As Integer()
            Dim r As New List(Of Integer)
            For Each f In m.Faces.L
                For Each e In f.Edges
                    If e.Item1 = i AndAlso e.Item2 <> i Then r.Add(e.Item2)
                    If e.Item2 = i AndAlso e.Item1 <> i Then r.Add(e.Item1)
                Next
            Next
            Return r.Distinct().ToArray()
        End Function
    End Class

    Public Class MeshFaceList
        Friend ReadOnly L As New List(Of MeshFace)

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub, unlike RhinoCommon, where the face list's indexer can also
        ''' replace the face at a valid index.
        ''' </summary>
        Default Public ReadOnly Property Item(i As Integer) As MeshFace
            Get
                Return L(i)
            End Get
        End Property

        Public Function AddFace(a As Integer, b As Integer, c As Integer) As Integer
            Return AddFace(a, b, c, c)
        End Function

        Public Function AddFace(a As Integer, b As Integer, c As Integer, d As Integer) As Integer
            L.Add(New MeshFace(a, b, c, d))
            Return L.Count - 1
        End Function

        Public Function SetFace(i As Integer, a As Integer, b As Integer, c As Integer) As Boolean
            Return SetFace(i, a, b, c, c)
        End Function

        ''' <summary>Replaces face i, or appends when i = Count.</summary>
        Public Function SetFace(i As Integer, a As Integer, b As Integer, c As Integer, d As Integer) As Boolean
            If i < 0 OrElse i > L.Count Then Return False
            If i = L.Count Then AddFace(a, b, c, d) Else L(i) = New MeshFace(a, b, c, d)
            Return True
        End Function
    End Class

    Public Class MeshVertexNormalList
        Private ReadOnly m As Mesh
        Friend ReadOnly L As New List(Of Vector3f)

        Friend Sub New(owner As Mesh)
            m = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ''' <summary>One unit normal per vertex: the area-weighted sum of the normals of the faces using it.</summary>
        Public Function ComputeNormals() As Boolean
            Dim p = m.Vertices.ToPoint3dArray()
            Dim n(p.Length - 1) As Vector3d
            For Each f In m.Faces.L
                Dim fn = Vector3d.CrossProduct(p(f.C) - p(f.A), p(f.D) - p(f.B))
                If f.IsTriangle Then fn = Vector3d.CrossProduct(p(f.B) - p(f.A), p(f.C) - p(f.A))
                For Each i In f.Corners
                    n(i) = n(i) + fn
                Next
            Next
            L.Clear()
            For Each v In n
                v.Unitize()
                L.Add(New Vector3f(CSng(v.X), CSng(v.Y), CSng(v.Z)))
            Next
            Return m.Faces.Count > 0
        End Function
    End Class

End Namespace
