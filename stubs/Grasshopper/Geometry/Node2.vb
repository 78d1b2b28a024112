' Stand-in for the host's Grasshopper.Kernel.Geometry.Node2 and Node2List, written from their callers.
Namespace Grasshopper.Kernel.Geometry

    Public Class Node2
        Public x As Double
        Public y As Double
        ''' <summary>Caller's own number for the node; MapPointsToPlane sets it to the input index.</summary>
        Public Tag As Integer

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.x = x
            Me.y = y
        End Sub

        Public Shared Operator -(a As Node2, b As Node2) As Vec2
            Return New Vec2(a.x - b.x, a.y - b.y)
        End Operator
    End Class

    ''' <summary>
    ''' A list of 2D nodes. Entries may be Nothing (null input points, nullified duplicates) and
    ''' every solver skips them, so node index and list position stay equal.
    ''' </summary>
    Public Class Node2List
        Implements IEnumerable(Of Node2)

        Private ReadOnly m_nodes As New List(Of Node2)

        Public Sub New()
        End Sub

        Public Sub New(nodes As IEnumerable(Of Node2))
            m_nodes.AddRange(nodes)
        End Sub

        Public ReadOnly Property InternalList As List(Of Node2)
            Get
                Return m_nodes
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_nodes.Count
            End Get
        End Property

        Public Property Capacity As Integer
            Get
                Return m_nodes.Capacity
            End Get
            Set(value As Integer)
                m_nodes.Capacity = Math.Max(value, m_nodes.Count)
            End Set
        End Property

        Default Public Property Item(index As Integer) As Node2
            Get
                Return m_nodes(index)
            End Get
            Set(value As Node2)
                m_nodes(index) = value
            End Set
        End Property

        Public ReadOnly Property Node(index As Integer) As Node2
            Get
                Return m_nodes(index)
            End Get
        End Property

        Public Sub Append(node As Node2)
            m_nodes.Add(node)
        End Sub

        ''' <summary>Sets the later of two coincident nodes to Nothing; returns how many were.</summary>
        Public Function NullifyDuplicates() As Integer
            Dim ids = Enumerable.Range(0, m_nodes.Count).Where(Function(i) m_nodes(i) IsNot Nothing).
                OrderBy(Function(i) m_nodes(i).x).ThenBy(Function(i) m_nodes(i).y).ThenBy(Function(i) i).ToList()
            Dim count As Integer = 0
            For k As Integer = 0 To ids.Count - 1
                Dim a As Node2 = m_nodes(ids(k))
                If a Is Nothing Then Continue For
                For j As Integer = k + 1 To ids.Count - 1
                    Dim b As Node2 = m_nodes(ids(j))
                    If b Is Nothing Then Continue For
                    If b.x - a.x > 1.0E-12 Then Exit For
                    If Math.Abs(b.y - a.y) <= 1.0E-12 Then
                        m_nodes(Math.Max(ids(k), ids(j))) = Nothing
                        count += 1
                        If ids(j) < ids(k) Then Exit For
                    End If
                Next
            Next
            Return count
        End Function

        ''' <summary>
        ''' The rectangle around all nodes, grown by margin on every side and made square about its
        ''' centre when square is True. False when the list holds no node.
        ''' </summary>
        Public Function BoundingBox(margin As Double, square As Boolean, ByRef x_min As Double, ByRef x_max As Double, ByRef y_min As Double, ByRef y_max As Double) As Boolean
            Dim lo As Double() = Nothing, hi As Double() = Nothing
            If Not NodeTree.Bounds(Coordinates(), margin, square, lo, hi) Then Return False
            x_min = lo(0) : x_max = hi(0)
            y_min = lo(1) : y_max = hi(1)
            Return True
        End Function

        ''' <summary>
        ''' A quad tree over the nodes, its root the BoundingBox(margin, square) rectangle; a leaf
        ''' holding more than group nodes is divided. Nothing when the list holds no node.
        ''' </summary>
        Public Function CreateTree(margin As Double, square As Boolean, group As Integer) As Node2Tree
            Dim tree As New NodeTree(Coordinates(), 2, margin, square, group)
            If tree.Root Is Nothing Then Return Nothing
            Return New Node2Tree(tree)
        End Function

        Private Function Coordinates() As List(Of Double())
            Return m_nodes.Select(Function(n) If(n Is Nothing, Nothing, New Double() {n.x, n.y})).ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Node2) Implements IEnumerable(Of Node2).GetEnumerator
            Return m_nodes.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_nodes.GetEnumerator()
        End Function
    End Class

End Namespace
