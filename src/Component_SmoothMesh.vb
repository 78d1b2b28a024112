' Smooths a mesh by moving each vertex part of the way toward the average of its connected
' vertices, repeated for a given number of passes. SolveInstance reads and corrects the inputs.
' Each pass then builds a new position array from the previous pass only, using AveragePoint for
' the target and SmoothPoint to apply the strength and the optional displacement limit. Naked
' vertices can be held in place. The final positions are written back into the mesh, and its
' normals are recomputed.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class Component_SmoothMesh
    Inherits GH_Component

#Region " Constructors "

    Public Sub New()
        MyBase.New("Smooth Mesh",
                   "MSmooth",
                   "Smooth the vertices of a mesh",
                   "Mesh",
                   "Util")
    End Sub

#End Region

#Region " Inputs/Outputs "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddMeshParameter("Mesh", "M", "Mesh to smooth", GH_ParamAccess.item)
        pManager.AddNumberParameter("Strength", "S", "Smoothing strength (0.0=none, 1.0=max)", GH_ParamAccess.item, 0.5)
        pManager.AddBooleanParameter("Skip Naked", "N", "Skip naked vertices", GH_ParamAccess.item, True)
        pManager.AddIntegerParameter("Iterations", "I", "Number of successive smoothing steps", GH_ParamAccess.item, 1)
        pManager.AddNumberParameter("Limit", "L", "Optional maximum displacement per point", GH_ParamAccess.item)
        ' Marked optional so the component solves without a limit; the Double.MaxValue default
        ' then stands for no limit.
        pManager(4).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddMeshParameter("Mesh", "M", "Smoothed mesh", GH_ParamAccess.item)
    End Sub

#End Region

#Region " Compute "

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Read inputs
        Dim mesh As Mesh = Nothing
        Dim strength As Double = 0
        Dim skipNaked As Boolean = True
        Dim iterations = 1
        Dim limit As Double = Double.MaxValue
        If Not DA.GetData(0, mesh) Then Return
        ' Strength is not range-checked. A value of 0 leaves vertices unmoved, 1 moves them onto
        ' the neighbour average, and other values are used as given.
        If Not DA.GetData(1, strength) Then Return
        If Not DA.GetData(2, skipNaked) Then Return
        If Not DA.GetData(3, iterations) Then Return
        ' The result is ignored: when Limit has no data, limit keeps Double.MaxValue.
        DA.GetData(4, limit)

        'Validate inputs
        If iterations < 1 Then
            AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, "Iteration count must be at least 1")
            iterations = 1
        End If
        ' Both a non-positive limit and the untouched default become -1, which SmoothPoint reads
        ' as no cap; only the non-positive case warns.
        If limit <= 0 Then
            AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, "Limit must be omitted or larger than zero")
            limit = -1
        End If
        If limit = Double.MaxValue Then limit = -1

        'Code
        Dim isNaked() As Boolean = mesh.GetNakedEdgePointStatus()
        Dim oldVertices() As Point3d = mesh.Vertices.ToPoint3dArray()
        ' Copy of the original positions that stays fixed across passes. SmoothPoint measures the
        ' limit from it, so the cap bounds the total drift over all iterations rather than each
        ' step.
        Dim vertices() As Point3d = oldVertices.Clone()
        For Iteration = 1 To iterations
            ' Each pass writes into a fresh copy and reads only oldVertices, so every vertex is
            ' smoothed from the previous pass's positions whatever the visiting order. Skipped
            ' vertices keep their previous position.
            Dim newVertices() As Point3d = oldVertices.Clone()
            For index As Integer = 0 To oldVertices.Count - 1

                'Check if skip naked
                If skipNaked And isNaked(index) Then Continue For

                'Find connected indices
                Dim connectedIndices As Integer() = mesh.Vertices.GetConnectedVertices(index)
                If connectedIndices Is Nothing Then Continue For
                ' A vertex with no neighbours stays where it is; this also keeps AveragePoint from
                ' dividing by zero.
                If connectedIndices.Length = 0 Then Continue For

                'Compute smoothing location
                Dim targetLocation As Point3d = AveragePoint(oldVertices, connectedIndices)
                newVertices(index) = SmoothPoint(oldVertices(index), targetLocation, vertices(index), strength, limit)
            Next
            oldVertices = newVertices
        Next

        'Smooth mesh
        For index As Integer = 0 To oldVertices.Count - 1
            ' Positions go back into the mesh as single-precision Point3f, so each coordinate is
            ' narrowed from Double.
            Dim x As Single = oldVertices(index).X
            Dim y As Single = oldVertices(index).Y
            Dim z As Single = oldVertices(index).Z
            mesh.Vertices(index) = New Point3f(x, y, z)
        Next
        ' The vertices moved, so normals are recomputed to match the new shape.
        mesh.Normals.ComputeNormals()

        'Set output
        DA.SetData(0, mesh)
    End Sub

    Private Function AveragePoint(vertices As Point3d(), vi As Integer()) As Point3d
        'Average all vertex targets together
        Dim targetLocation As Point3d = Point3d.Origin
        For ii As Integer = 0 To vi.Length - 1
            targetLocation += vertices(vi(ii))
        Next
        ' Sum divided by count: neighbours at (0,0,0) and (2,2,0) give (1,1,0).
        targetLocation /= vi.Length
        Return targetLocation
    End Function

    Private Function SmoothPoint(location As Point3d, target As Point3d, anchor As Point3d, strength As Double, limit As Double) As Point3d
        'Apply strength
        Dim movement As Vector3d = strength * (target - location)
        location += movement

        'Apply limit
        If limit > 0 Then
            Dim displacement As Vector3d = location - anchor
            If displacement.Length > limit Then
                displacement.Unitize()
                displacement *= limit
                location = anchor + displacement
            End If
        End If

        'Done
        Return location
    End Function

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{E45AA4A0-E40D-421c-A335-5185DD131836}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.MeshSmooth_24x24
        End Get
    End Property

#End Region

End Class
