Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Grasshopper.Kernel.Geometry

''' <summary>
''' Grasshopper component that reads a border rectangle, line count, base angles, deviation and
''' seed, passes them to a Substrate instance, and outputs the resulting lines placed on the
''' border's plane.
''' </summary>
Public Class Component_Substrate
	Inherits Grasshopper.Kernel.GH_Component

	Public Sub New()
		MyBase.New("Substrate", "Substrate", "Substrate algorithm inspired by Jane Example (patterns.example)", "Mesh", "Triangulation")
	End Sub

	Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
		Get
			' Primary placement combined with the obscure flag.
			Return Grasshopper.Kernel.GH_Exposure.primary Or Grasshopper.Kernel.GH_Exposure.obscure
		End Get
	End Property

	Public Overrides ReadOnly Property ComponentGuid As Guid
		Get
			' Grasshopper uses this fixed identifier to recognize the component in saved
			' definitions, so changing it breaks links to existing files.
			Return New Guid("{415750FD-C0EC-4411-84D0-01F28AB23066}")
		End Get
	End Property

	Protected Overrides ReadOnly Property Icon As Bitmap
		Get
			Return My.Resources.Substrate_24x24
		End Get
	End Property
	Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
		' The default border is a 20 by 5 rectangle on the world XY plane.
		pManager.AddRectangleParameter("Border", "B", "Border for substrate", Grasshopper.Kernel.GH_ParamAccess.item, New Rhino.Geometry.Rectangle3d(Rhino.Geometry.Plane.WorldXY, 20.0, 5.0))
		pManager.AddIntegerParameter("Count", "N", "Number of lines in substrate", Grasshopper.Kernel.GH_ParamAccess.item, 100)
		pManager.AddNumberParameter("Angles", "A", "Base angles (in radians) in substrate", Grasshopper.Kernel.GH_ParamAccess.list)
		pManager.AddNumberParameter("Deviation", "D", "Angular deviation (in radians) of new lines", Grasshopper.Kernel.GH_ParamAccess.item, 0.0)
		pManager.AddIntegerParameter("Seed", "S", "Random seed for solution", Grasshopper.Kernel.GH_ParamAccess.item, 5)
		' Index 2 is the Angles parameter only because it is the third one added above; reordering
		' the Add calls would make this cast target a different parameter.
		Dim p As Grasshopper.Kernel.Parameters.Param_Number = DirectCast(pManager(2), Grasshopper.Kernel.Parameters.Param_Number)
		' Default base angles in radians, used when nothing is connected.
		p.SetPersistentData(0.1, 0.3, 0.5)
	End Sub
	Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
		pManager.AddLineParameter("Substrate", "S", "Substrate diagram", Grasshopper.Kernel.GH_ParamAccess.list)
	End Sub
	Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)
		' These starting values are only placeholders, because each GetData below either
		' overwrites them or ends the solve.
		Dim in_b As Rhino.Geometry.Rectangle3d = Rhino.Geometry.Rectangle3d.Unset
		Dim in_N As Integer = 0
		Dim in_a As List(Of Double) = New List(Of Double)()
		Dim in_d As Double = 0
		Dim in_s As Integer = 1

		' If any input fails to resolve, the solve exits here and no output is set for this
		' iteration.
		If Not DA.GetData(0, in_b) Then
			Exit Sub
		End If

		If Not DA.GetData(1, in_N) Then
			Exit Sub
		End If

		If Not DA.GetDataList(2, in_a) Then
			Exit Sub
		End If

		If Not DA.GetData(3, in_d) Then
			Exit Sub
		End If

		If Not DA.GetData(4, in_s) Then
			Exit Sub
		End If

		' With no angles, one base angle of 0 is still used, so the branching stage has a road to
		' start from.
		If in_a.Count = 0 Then
			in_a.Add(0.0)
		End If

		Dim substrate_def As Substrate = New Substrate()
		' Create works in the rectangle's own X and Y intervals at z = 0.
		substrate_def.m_x = in_b.X
		substrate_def.m_y = in_b.Y
		substrate_def.m_a.AddRange(in_a)
		substrate_def.m_d = in_d
		substrate_def.m_s = in_s
		substrate_def.m_N = in_N

		' A count of zero or less sets no output.
		If in_N > 0 Then
			' When Create returns Nothing, the transform loop is skipped and Nothing is passed
			' straight to the output.
			Dim lines As List(Of Rhino.Geometry.Line) = substrate_def.Create()
			If lines IsNot Nothing Then
				' Places the plane-local result onto the border rectangle's plane.
				Dim xform As Rhino.Geometry.Transform = Rhino.Geometry.Transform.ChangeBasis(in_b.Plane, Rhino.Geometry.Plane.WorldXY)
				' ChangeBasis maps world XY coordinates to the same coordinates in the border
				' plane, so a local point (2, 1, 0) lands at the plane origin plus 2 times its X
				' axis plus 1 times its Y axis.
				For i As Integer = 0 To lines.Count - 1
					' Line is a structure, so each element is copied out, transformed and written
					' back; calling Transform on lines(i) directly would change only a temporary
					' copy.
					Dim ln As Rhino.Geometry.Line = lines(i)
					ln.Transform(xform)
					lines(i) = ln
				Next
			End If
			DA.SetDataList(0, lines)
		End If
	End Sub

End Class
