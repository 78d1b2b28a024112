' Stand-in for the host's Grasshopper.Kernel.GH_Component, written from its callers.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' Component base. New registers inputs then outputs. ExpireSolution(True) runs one solution over
    ''' the data a caller put into the inputs; results land in the outputs' VolatileData.
    ''' </summary>
    Public MustInherit Class GH_Component

        Private ReadOnly m_messages As New List(Of KeyValuePair(Of GH_RuntimeMessageLevel, String))

        ''' <summary>
        ''' The description argument is dropped in this stub, so nothing keeps it, whereas
        ''' Grasshopper's component stores it as its Description.
        ''' </summary>
        Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            Me.Name = name
            Me.NickName = nickname
            Me.Category = category
            Me.SubCategory = subCategory
            Params = New GH_ComponentParamServer(Me)
            RegisterInputParams(New GH_InputParamManager(Me))
            RegisterOutputParams(New GH_OutputParamManager(Me))
        End Sub

        Public Property Name As String
        Public Property NickName As String
        Public Property Category As String
        Public Property SubCategory As String
        ''' <summary>Short text shown under the component.</summary>
        Public Property Message As String
        Public ReadOnly Property Params As GH_ComponentParamServer

        Public Overridable ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Public MustOverride ReadOnly Property ComponentGuid As Guid

        Protected Overridable ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Icon_24x24 As System.Drawing.Bitmap
            Get
                Return Icon
            End Get
        End Property

        Protected MustOverride Sub RegisterInputParams(pManager As GH_InputParamManager)
        Protected MustOverride Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        Protected MustOverride Sub SolveInstance(DA As IGH_DataAccess)

        ''' <summary>
        ''' This stub gives a fixed 0.01 whatever document is open; Grasshopper reads the absolute
        ''' tolerance of the active Rhino document instead.
        ''' </summary>
        Public Shared Function DocumentTolerance() As Double
            Return 0.01
        End Function

        Public Sub AddRuntimeMessage(level As GH_RuntimeMessageLevel, text As String)
            m_messages.Add(New KeyValuePair(Of GH_RuntimeMessageLevel, String)(level, text))
        End Sub

        Public Function RuntimeMessages(level As GH_RuntimeMessageLevel) As IList(Of String)
            Return m_messages.Where(Function(m) m.Key = level).Select(Function(m) m.Value).ToList()
        End Function

        ''' <summary>
        ''' Clears the outputs and messages; with recompute, solves again: every non-optional input
        ''' must hold data (else a warning and no solution), then SolveInstance runs once.
        ''' An exception thrown by SolveInstance becomes an Error message.
        ''' </summary>
        Public Sub ExpireSolution(recompute As Boolean)
            m_messages.Clear()
            For Each p In Params.Output
                p.ClearData()
            Next
            If Not recompute Then Return
            Dim collected As Boolean = True
            For Each p In Params.Input
                If Not p.Optional AndAlso DirectCast(p, GH_Param).CollectedData.DataCount = 0 Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Input parameter {0} failed to collect data", p.NickName))
                    collected = False
                End If
            Next
            If Not collected Then Return
            ' This stub solves at once, with a single SolveInstance call over all collected data,
            ' while Grasshopper schedules a document solution and calls SolveInstance once per
            ' iteration over the matched items and branches.
            Try
                SolveInstance(New GH_DataAccess(Me))
            Catch ex As Exception
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception:" & ex.Message)
            End Try
        End Sub

#Region "Menu"

        ''' <summary>Fills a context menu with this component's items.</summary>
        Public Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
            ' Only the component's own items are added in this stub; Grasshopper's component first
            ' adds its standard items, such as Preview, Enabled and Bake.
            AppendAdditionalComponentMenuItems(menu)
            Return True
        End Function

        Protected Overridable Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
        End Sub

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler, enabled As Boolean, checked As Boolean) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text)
            item.Enabled = enabled
            item.Checked = checked
            If click IsNot Nothing Then AddHandler item.Click, click
            menu.Items.Add(item)
            Return item
        End Function

#End Region

#Region "Persistence"

        ''' <summary>
        ''' Nothing is written in this stub, while Grasshopper's base stores the component's own
        ''' state, such as its nickname and parameters.
        ''' </summary>
        Public Overridable Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Nothing is read in this stub, while Grasshopper's base restores the state that Write
        ''' stored.
        ''' </summary>
        Public Overridable Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            Return True
        End Function

#End Region

#Region "Parameter managers"

        ''' <summary>Adds inputs during RegisterInputParams. A default value becomes the persistent data.</summary>
        Public Class GH_InputParamManager
            Private ReadOnly m_owner As GH_Component

            Friend Sub New(owner As GH_Component)
                m_owner = owner
            End Sub

            Default Public ReadOnly Property Item(index As Integer) As IGH_Param
                Get
                    Return m_owner.Params.Input(index)
                End Get
            End Property

            Public Function Param(index As Integer) As IGH_Param
                Return m_owner.Params.Input(index)
            End Function

            Private Function Add(p As GH_Param, name As String, nickname As String, description As String, access As GH_ParamAccess, value As Object) As Integer
                p.Name = name : p.NickName = nickname : p.Description = description : p.Access = access
                If value IsNot Nothing Then p.SetPersistentData(value)
                m_owner.Params.RegisterInputParam(p)
                Return m_owner.Params.Input.Count - 1
            End Function

            Public Function AddBooleanParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Boolean, name, nickname, description, access, [default])
            End Function

            Public Function AddBoxParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Box, name, nickname, description, access, Nothing)
            End Function

            Public Function AddCurveParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Curve, name, nickname, description, access, Nothing)
            End Function

            Public Function AddGeometryParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Geometry, name, nickname, description, access, Nothing)
            End Function

            Public Function AddIntegerParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Integer, name, nickname, description, access, [default])
            End Function

            Public Function AddLineParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Line, name, nickname, description, access, Nothing)
            End Function

            Public Function AddMeshParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Mesh, name, nickname, description, access, Nothing)
            End Function

            Public Function AddNumberParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Number, name, nickname, description, access, [default])
            End Function

            Public Function AddPlaneParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Plane, name, nickname, description, access, [default])
            End Function

            Public Function AddPointParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Point, name, nickname, description, access, Nothing)
            End Function

            Public Function AddRectangleParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Rectangle, name, nickname, description, access, [default])
            End Function

            Public Function AddVectorParameter(name As String, nickname As String, description As String, access As GH_ParamAccess, Optional [default] As Object = Nothing) As Integer
                Return Add(New Param_Vector, name, nickname, description, access, [default])
            End Function
        End Class

        ''' <summary>Adds outputs during RegisterOutputParams.</summary>
        Public Class GH_OutputParamManager
            Private ReadOnly m_owner As GH_Component

            Friend Sub New(owner As GH_Component)
                m_owner = owner
            End Sub

            Private Function Add(p As GH_Param, name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                p.Name = name : p.NickName = nickname : p.Description = description : p.Access = access
                m_owner.Params.RegisterOutputParam(p)
                Return m_owner.Params.Output.Count - 1
            End Function

            Public Function AddBooleanParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Boolean, name, nickname, description, access)
            End Function

            Public Function AddBoxParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Box, name, nickname, description, access)
            End Function

            Public Function AddBrepParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Brep, name, nickname, description, access)
            End Function

            Public Function AddCurveParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Curve, name, nickname, description, access)
            End Function

            Public Function AddIntegerParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Integer, name, nickname, description, access)
            End Function

            Public Function AddLineParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Line, name, nickname, description, access)
            End Function

            Public Function AddMeshParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Mesh, name, nickname, description, access)
            End Function

            Public Function AddNumberParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Number, name, nickname, description, access)
            End Function

            Public Function AddPointParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Point, name, nickname, description, access)
            End Function

            Public Function AddSurfaceParameter(name As String, nickname As String, description As String, access As GH_ParamAccess) As Integer
                Return Add(New Param_Surface, name, nickname, description, access)
            End Function

            ''' <summary>Turns off the output's preview; there is no viewport here, so nothing changes.</summary>
            Public Sub HideParameter(index As Integer)
            End Sub
        End Class

#End Region

    End Class

End Namespace
