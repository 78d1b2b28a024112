' Stand-in for the host's Grasshopper.Kernel.Geometry.Node3 and Node3List, written from their callers.
Namespace Grasshopper.Kernel.Geometry

    Public Class Node3
        Public x As Double
        Public y As Double
        Public z As Double
        ''' <summary>Caller's own number for the node; MapPointsToPlane sets it to the input index.</summary>
        Public Tag As Integer

        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x
            Me.y = y
            Me.z = z
        End Sub
    End Class

    ''' <summary>A list of 3D nodes; entries may be Nothing and the tree skips them.</summary>
    Public Class Node3List
        Private ReadOnly m_nodes As New List(Of Node3)

        Public ReadOnly Property Count As Integer
            Get
                Return m_nodes.Count
            End Get
        End Property

        Public ReadOnly Property Node(index As Integer) As Node3
            Get
                Return m_nodes(index)
            End Get
        End Property

        Public Sub Append(node As Node3)
            m_nodes.Add(node)
        End Sub

        ''' <summary>
        ''' An oct tree over the nodes, its root their bounding box grown by margin (made cubic when
        ''' cubic is True); a leaf holding more than group nodes is divided. Nothing without nodes.
        ''' </summary>
        Public Function CreateTree(margin As Double, cubic As Boolean, group As Integer) As Node3Tree
            Dim pts = m_nodes.Select(Function(n) If(n Is Nothing, Nothing, New Double() {n.x, n.y, n.z})).ToList()
            Dim tree As New NodeTree(pts, 3, margin, cubic, group)
            If tree.Root Is Nothing Then Return Nothing
            Return New Node3Tree(tree)
        End Function
    End Class

End Namespace
