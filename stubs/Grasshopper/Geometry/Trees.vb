' Stand-in for the host's node trees, leaves and proximity searches (Node2Tree, Node3Tree, ...), written from their callers.
Namespace Grasshopper.Kernel.Geometry

    ''' <summary>The quad tree (2 dimensions) or oct tree (3) behind Node2Tree and Node3Tree.</summary>
    Friend Class NodeTree
        Friend Class Cell
            Friend Lo As Double()
            Friend Hi As Double()
            ''' <summary>Indices into the point list; Nothing for an empty or divided cell.</summary>
            Friend Nodes As List(Of Integer)
            Friend Kids As Cell()
        End Class

        Friend ReadOnly Root As Cell
        Private ReadOnly m_pts As List(Of Double())
        Private ReadOnly m_dim As Integer

        ''' <summary>Bounds of the non-null points, grown by margin on every side, made square (cubic) about their centre when asked.</summary>
        Friend Shared Function Bounds(pts As List(Of Double()), margin As Double, square As Boolean, ByRef lo As Double(), ByRef hi As Double()) As Boolean
            lo = Nothing
            For Each p In pts
                If p Is Nothing Then Continue For
                If lo Is Nothing Then
                    lo = CType(p.Clone(), Double())
                    hi = CType(p.Clone(), Double())
                End If
                For d As Integer = 0 To p.Length - 1
                    lo(d) = Math.Min(lo(d), p(d))
                    hi(d) = Math.Max(hi(d), p(d))
                Next
            Next
            If lo Is Nothing Then Return False
            Dim size As Double = 0.0
            For d As Integer = 0 To lo.Length - 1
                size = Math.Max(size, hi(d) - lo(d))
            Next
            For d As Integer = 0 To lo.Length - 1
                Dim grow As Double = margin
                If square Then grow += 0.5 * (size - (hi(d) - lo(d)))
                lo(d) -= grow
                hi(d) += grow
            Next
            Return True
        End Function

        Friend Sub New(pts As List(Of Double()), dimension As Integer, margin As Double, square As Boolean, group As Integer)
            m_pts = pts
            m_dim = dimension
            Dim lo As Double() = Nothing, hi As Double() = Nothing
            If Not Bounds(pts, margin, square, lo, hi) Then Return
            Root = New Cell With {.Lo = lo, .Hi = hi, .Nodes = New List(Of Integer)}
            For i As Integer = 0 To pts.Count - 1
                If pts(i) IsNot Nothing Then Root.Nodes.Add(i)
            Next
            Divide(Root, Math.Max(1, group), 0)
        End Sub

        ''' <summary>Divides a cell holding more than group points into 2^dim equal children, down to 24 levels.</summary>
        Private Sub Divide(c As Cell, group As Integer, depth As Integer)
            Dim first As Double() = If(c.Nodes.Count = 0, Nothing, m_pts(c.Nodes(0)))
            If c.Nodes.Count <= group OrElse depth >= 24 OrElse
                c.Nodes.All(Function(i) m_pts(i).SequenceEqual(first)) Then
                If c.Nodes.Count = 0 Then c.Nodes = Nothing
                Return
            End If
            Dim mid As Double() = Enumerable.Range(0, m_dim).Select(Function(d) 0.5 * (c.Lo(d) + c.Hi(d))).ToArray()
            c.Kids = New Cell((1 << m_dim) - 1) {}
            For k As Integer = 0 To c.Kids.Length - 1
                Dim kid As New Cell With {.Lo = New Double(m_dim - 1) {}, .Hi = New Double(m_dim - 1) {}, .Nodes = New List(Of Integer)}
                For d As Integer = 0 To m_dim - 1
                    Dim upper As Boolean = ((k >> d) And 1) = 1
                    kid.Lo(d) = If(upper, mid(d), c.Lo(d))
                    kid.Hi(d) = If(upper, c.Hi(d), mid(d))
                Next
                c.Kids(k) = kid
            Next
            For Each i In c.Nodes
                Dim k As Integer = 0
                For d As Integer = 0 To m_dim - 1
                    If m_pts(i)(d) >= mid(d) Then k = k Or (1 << d)
                Next
                c.Kids(k).Nodes.Add(i)
            Next
            c.Nodes = Nothing
            For Each kid In c.Kids
                Divide(kid, group, depth + 1)
            Next
        End Sub

        ''' <summary>Calls action on every leaf, depth first, children x before y before z; stops when it returns False.</summary>
        Friend Function Visit(c As Cell, action As Func(Of Cell, Boolean)) As Boolean
            If c.Kids Is Nothing Then Return action(c)
            For Each kid In c.Kids
                If Not Visit(kid, action) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Up to count points nearest to p, other than self, with min ≤ distance ≤ max, nearest first.</summary>
        Friend Function Nearest(p As Double(), self As Integer, count As Integer, min As Double, max As Double) As List(Of Integer)
            Dim found As New List(Of KeyValuePair(Of Double, Integer))
            If p IsNot Nothing AndAlso count > 0 Then Search(Root, p, self, count, min, max, found)
            Return found.Select(Function(f) f.Value).ToList()
        End Function

        Private Function Distance(a As Double(), b As Double()) As Double
            Dim s As Double = 0.0
            For d As Integer = 0 To m_dim - 1
                s += (a(d) - b(d)) ^ 2
            Next
            Return Math.Sqrt(s)
        End Function

        Private Sub Search(c As Cell, p As Double(), self As Integer, count As Integer, min As Double, max As Double, found As List(Of KeyValuePair(Of Double, Integer)))
            ' Nearest and farthest distance from p to the cell's box prune the search.
            Dim near As Double() = New Double(m_dim - 1) {}, far As Double() = New Double(m_dim - 1) {}
            For d As Integer = 0 To m_dim - 1
                near(d) = Math.Min(Math.Max(p(d), c.Lo(d)), c.Hi(d))
                far(d) = If(p(d) - c.Lo(d) > c.Hi(d) - p(d), c.Lo(d), c.Hi(d))
            Next
            Dim dn As Double = Distance(p, near)
            If dn > max OrElse Distance(p, far) < min Then Return
            If found.Count = count AndAlso dn > found(count - 1).Key Then Return
            If c.Kids IsNot Nothing Then
                For Each kid In c.Kids.OrderBy(Function(k) Distance(p, k.Lo) + Distance(p, k.Hi))
                    Search(kid, p, self, count, min, max, found)
                Next
            ElseIf c.Nodes IsNot Nothing Then
                For Each i In c.Nodes
                    Dim dist As Double = Distance(p, m_pts(i))
                    If i = self OrElse dist < min OrElse dist > max Then Continue For
                    Dim at As Integer = found.FindIndex(Function(f) f.Key > dist OrElse (f.Key = dist AndAlso f.Value > i))
                    If at < 0 Then at = found.Count
                    If at >= count Then Continue For
                    found.Insert(at, New KeyValuePair(Of Double, Integer)(dist, i))
                    If found.Count > count Then found.RemoveAt(count)
                Next
            End If
        End Sub
    End Class

    Public Class Node2Leaf
        Public x_min, x_max, y_min, y_max As Double
        ''' <summary>Indices into the node list of the nodes in this leaf; Nothing when it holds none.</summary>
        Public Nodes As List(Of Integer)

        Public Interface ILeafAction
            Function LeafAction(leaf As Node2Leaf) As VorLeafRecursionResult
        End Interface

        Public Enum VorLeafRecursionResult
            [Continue]
            Abort
        End Enum

        Friend Sub New(c As NodeTree.Cell)
            x_min = c.Lo(0) : x_max = c.Hi(0)
            y_min = c.Lo(1) : y_max = c.Hi(1)
            Nodes = c.Nodes
        End Sub
    End Class

    Public Class Node3Leaf
        Public x_min, x_max, y_min, y_max, z_min, z_max As Double
        Public x_mid, y_mid, z_mid As Double
        ''' <summary>Indices into the node list of the nodes in this leaf; Nothing when it holds none.</summary>
        Public Nodes As List(Of Integer)

        Public Interface ILeafAction
            Function LeafAction(leaf As Node3Leaf) As VorLeafRecursionResult
        End Interface

        Public Enum VorLeafRecursionResult
            [Continue]
            Abort
        End Enum

        Friend Sub New(c As NodeTree.Cell)
            x_min = c.Lo(0) : x_max = c.Hi(0)
            y_min = c.Lo(1) : y_max = c.Hi(1)
            z_min = c.Lo(2) : z_max = c.Hi(2)
            x_mid = 0.5 * (x_min + x_max)
            y_mid = 0.5 * (y_min + y_max)
            z_mid = 0.5 * (z_min + z_max)
            Nodes = c.Nodes
        End Sub
    End Class

    Public Class Node2Tree
        Private ReadOnly m_tree As NodeTree

        Friend Sub New(tree As NodeTree)
            m_tree = tree
        End Sub

        ''' <summary>Calls action on every leaf, empty ones too, in one fixed order until it returns Abort. The flag is not used.</summary>
        Public Sub PerformAction(action As Node2Leaf.ILeafAction, flag As Boolean)
            m_tree.Visit(m_tree.Root, Function(c) action.LeafAction(New Node2Leaf(c)) = Node2Leaf.VorLeafRecursionResult.Continue)
        End Sub

        Public Sub SolveProximity(proximity As Node2Proximity)
            Dim n As Node2 = proximity.m_node
            proximity.IndexList = m_tree.Nearest(If(n Is Nothing, Nothing, New Double() {n.x, n.y}), proximity.m_index, proximity.m_group, proximity.m_min, proximity.m_max)
        End Sub
    End Class

    Public Class Node3Tree
        Private ReadOnly m_tree As NodeTree

        Friend Sub New(tree As NodeTree)
            m_tree = tree
        End Sub

        ''' <summary>Calls action on every leaf, empty ones too, in one fixed order until it returns Abort. The flag is not used.</summary>
        Public Sub PerformAction(action As Node3Leaf.ILeafAction, flag As Boolean)
            m_tree.Visit(m_tree.Root, Function(c) action.LeafAction(New Node3Leaf(c)) = Node3Leaf.VorLeafRecursionResult.Continue)
        End Sub

        Public Sub SolveProximity(proximity As Node3Proximity)
            Dim n As Node3 = proximity.m_node
            proximity.IndexList = m_tree.Nearest(If(n Is Nothing, Nothing, New Double() {n.x, n.y, n.z}), proximity.m_index, proximity.m_group, proximity.m_min, proximity.m_max)
        End Sub
    End Class

    ''' <summary>
    ''' A proximity query: after SolveProximity, IndexList holds up to group other nodes nearest to
    ''' node (index is its own position in the list), nearest first, with min ≤ distance ≤ max.
    ''' </summary>
    Public MustInherit Class NodeProximity(Of TNode)
        Friend ReadOnly m_node As TNode
        Friend ReadOnly m_index, m_group As Integer
        Friend ReadOnly m_min, m_max As Double
        Private m_list As New List(Of Integer)

        Protected Sub New(node As TNode, index As Integer, group As Integer, min As Double, max As Double)
            m_node = node : m_index = index : m_group = group : m_min = min : m_max = max
        End Sub

        Public Property IndexList As List(Of Integer)
            Get
                Return m_list
            End Get
            Friend Set(value As List(Of Integer))
                m_list = value
            End Set
        End Property

        Public ReadOnly Property CurrentCount As Integer
            Get
                Return m_list.Count
            End Get
        End Property
    End Class

    Public Class Node2Proximity
        Inherits NodeProximity(Of Node2)

        Public Sub New(node As Node2, index As Integer, group As Integer, min As Double, max As Double)
            MyBase.New(node, index, group, min, max)
        End Sub
    End Class

    Public Class Node3Proximity
        Inherits NodeProximity(Of Node3)

        Public Sub New(node As Node3, index As Integer, group As Integer, min As Double, max As Double)
            MyBase.New(node, index, group, min, max)
        End Sub
    End Class

End Namespace
