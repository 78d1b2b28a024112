' Generates straight 2D roads inside a rectangular extent. Base roads pass through random points
' at given angles, and branch roads sprout roughly at right angles from existing ones; each road
' is cut where it first meets an earlier road or the extent's edge. Substrate.Create drives
' generation. Grid is a uniform spatial index in its own cell units: it records placed roads and
' traces new ones. Every accepted road must reach Grid.AddRoad before the next FitRoad call, or
' later roads will cross it. RoadLUT keeps the same roads in insertion order for weighted random
' picks.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Grasshopper.Kernel.Geometry
Partial Public Class Component_Substrate
	Inherits Grasshopper.Kernel.GH_Component

	Partial Public Class Substrate
		''' <summary>
		''' World x extent of the road area; the grid is built over it and base-road seed points are
		''' drawn from its middle half.
		''' </summary>
		Public m_x As Rhino.Geometry.Interval
		Public m_y As Rhino.Geometry.Interval
		''' <summary>
		''' Base-road angles in radians, fed to Cos and Sin; each entry gets its own batch of
		''' placement attempts.
		''' </summary>
		Public m_a As List(Of Double) = New List(Of Double)()
		''' <summary>
		''' Largest deviation, in radians, of a branch from a right angle to its parent road.
		''' </summary>
		Public m_d As Double
		''' <summary>
		''' Seed for Random, so equal inputs reproduce the same roads.
		''' </summary>
		Public m_s As Integer
		''' <summary>
		''' Target road count: the base pass stops adding once it is reached, and the branch pass
		''' runs until it is.
		''' </summary>
		Public m_N As Integer

		''' <summary>
		''' Places base roads first, then branches from already placed roads until m_N roads exist;
		''' the returned list is in placement order.
		''' </summary>
		Public Function Create() As List(Of Rhino.Geometry.Line)
			Dim boundary() As Rhino.Geometry.Line = CreateBoundary()
			' Probe length for FitRoad directions; the grid clips each probe to its boundary and
			' to earlier roads, so a probe only needs to be long enough.
			Dim len2beat As Double = boundary(0).From.DistanceTo(boundary(1).To)

			' create grid
			Dim road_grid As Grid = New Grid(50, 50, m_x, m_y)

			' create road lut
			Dim road_lut As RoadLUT = New RoadLUT()

			' create random number generator
			Dim rnd As Random = New Random(m_s)

			' create random road interval
			Dim road_int As Rhino.Geometry.Interval = New Rhino.Geometry.Interval(0.2, 0.8)

			' Normalized 0.25..0.75 picks the middle half of the extent, e.g. m_x = 0..100 gives
			' 25..75.
			Dim pt_x As Rhino.Geometry.Interval = m_x.ParameterIntervalAt(New Rhino.Geometry.Interval(0.25, 0.75))
			Dim pt_y As Rhino.Geometry.Interval = m_y.ParameterIntervalAt(New Rhino.Geometry.Interval(0.25, 0.75))

			' create roads
			Dim roads As List(Of Rhino.Geometry.Line) = New List(Of Rhino.Geometry.Line)()
			For Each angle As Double In m_a
				' Counts placement attempts for this angle; after eleven failed tries the angle is
				' skipped.
				Dim cnt As Integer = 0
				While True
					cnt += 1
					Dim pt As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(pt_x.ParameterAt(rnd.NextDouble()), pt_y.ParameterAt(rnd.NextDouble()), 0)
					Dim tangent As Rhino.Geometry.Vector3d = New Rhino.Geometry.Vector3d(Math.Cos(angle), Math.Sin(angle), 0)
					tangent *= len2beat
					' Both halves start at pt and run in opposite directions, each stopping at the
					' nearest earlier road or the boundary.
					Dim line_pos As Rhino.Geometry.Line = road_grid.FitRoad(pt, tangent)
					Dim line_neg As Rhino.Geometry.Line = road_grid.FitRoad(pt, -tangent)

					' A zero-length half comes back as Line.Unset, which is invalid, so a point
					' sitting on an earlier road or edge is retried.
					If line_pos.IsValid AndAlso line_neg.IsValid Then
						' Joining the two far ends gives one road through pt.
						Dim road_line As Rhino.Geometry.Line = New Rhino.Geometry.Line(line_neg.To, line_pos.To)
						roads.Add(road_line)
						road_lut.AddLine(road_line)
						' Registered in the grid now so the next FitRoad call stops against it.
						road_grid.AddRoad(road_line)
						' Exit For ends the whole base pass, not just this angle.
						If roads.Count >= m_N Then Exit For
						Exit While
					End If

					If cnt > 10 Then Exit While
				End While
			Next


			' With no base road there is nothing to branch from, and no roads are returned.
			While roads.Count > 0 AndAlso roads.Count < m_N
				' Squaring the draw favours early roads: with 4 roads, 0.5 gives 4*0.25 = 1 and
				' 0.9 gives 3.24, rounded to 3, while 0.95 gives 3.61, which rounds to 4 and is
				' clamped to 3.
				Dim idx As Integer = Convert.ToInt32(roads.Count * rnd.NextDouble() ^ 2.0)
				If idx < 0 Then
					idx = 0
				End If
				If idx >= roads.Count Then
					idx = roads.Count - 1
				End If
				Dim seg As Rhino.Geometry.Line = roads(idx)
				' The branch starts in the middle 60% of its parent, since road_int is 0.2..0.8.
				Dim pt1 As Rhino.Geometry.Point3d = seg.PointAt(road_int.ParameterAt(rnd.NextDouble()))
				Dim tangent1 As Rhino.Geometry.Vector3d = seg.UnitTangent
				' Turn angle is π/2 plus an offset in [-m_d, m_d]; e.g. m_d = 0.2 gives 1.37..1.77
				' rad, and the sign flip picks the side of the parent.
				Dim angle1 As Double = Math.PI / 2 + 2 * m_d * (rnd.NextDouble() - 0.5)
				If rnd.NextDouble() < 0.5 Then
					angle1 *= -1
				End If
				tangent1.Rotate(angle1, Rhino.Geometry.Vector3d.ZAxis)
				tangent1 *= len2beat
				' pt1 lies on seg, and FitRoad ignores hits at its very start, so the parent does
				' not trim the branch to nothing.
				Dim line1 As Rhino.Geometry.Line = road_grid.FitRoad(pt1, tangent1)
				' A rejected branch is simply redrawn on the next pass of the loop.
				If line1.IsValid Then
					roads.Add(line1)
					road_lut.AddLine(line1)
					road_grid.AddRoad(line1)
				End If
			End While

			Return roads
		End Function
	End Class

	'LUT
	Public Class RoadLUT
		''' <summary>
		''' Lines in insertion order; m_keys holds each one's insertion index as a Double.
		''' </summary>
		Private m_lines As List(Of Rhino.Geometry.Line) = New List(Of Rhino.Geometry.Line)()
		Private m_keys As List(Of Double) = New List(Of Double)()

		''' <summary>
		''' Raising the draw to weight &gt; 1 skews the pick toward early lines, e.g. weight 2 and
		''' draw 0.5 over 10 lines gives index round(2.5) = 2. The out-of-range result is clamped to
		''' the last line, and at least one line must have been added first.
		''' </summary>
		Public Function RandomLine(rnd As Random, weight As Double) As Rhino.Geometry.Line
			Dim param As Double = rnd.NextDouble() ^ weight
			Dim idx As Integer = Convert.ToInt32(param * m_lines.Count)
			If idx < 0 Then
				Return m_lines(0)
			End If
			If idx >= m_lines.Count Then
				Return m_lines(m_lines.Count - 1)
			End If
			Return m_lines(idx)
		End Function

		Public Sub AddLine(ln As Rhino.Geometry.Line)
			m_lines.Add(ln)
			m_keys.Add(m_keys.Count)
		End Sub
	End Class

	'GRID
	Public Class Grid
		''' <summary>
		''' Per-cell lists of roads whose segment overlaps that cell; one road can appear in many
		''' cells.
		''' </summary>
		Private m_roads As List(Of Road)(,)
		''' <summary>
		''' Every road added, in order, kept so ClearMarks can reset them all without scanning
		''' cells.
		''' </summary>
		Private m_roads_cache As List(Of Road) = New List(Of Road)()
		''' <summary>
		''' Cell (i, j) spans [i, i+1] by [j, j+1] in grid units.
		''' </summary>
		Private m_cells As Grasshopper.Kernel.Geometry.Rectangle2(,)

		''' <summary>
		''' Union of all cells, i.e. [0, dx] by [0, dy], used to clip probes.
		''' </summary>
		Private m_boundary As Grasshopper.Kernel.Geometry.Rectangle2

		Private m_x As Rhino.Geometry.Interval
		Private m_y As Rhino.Geometry.Interval

		''' <summary>
		''' World-to-grid factor applied after normalizing to 0..1; the g2w fields are its inverse.
		''' </summary>
		Private m_w2g_scale_x As Double
		Private m_w2g_scale_y As Double
		Private m_g2w_scale_x As Double
		Private m_g2w_scale_y As Double

		''' <summary>
		''' Sets up dx by dy cells in grid units over the given world intervals, rejecting empty
		''' grids and zero-width extents; reversed intervals are flipped to increasing first.
		''' </summary>
		Public Sub New(dx As Integer, dy As Integer, x_size As Rhino.Geometry.Interval, y_size As Rhino.Geometry.Interval)
			If dx <= 0 Then
				Throw New Exception("Grid must have at least one column")
			End If
			If dy <= 0 Then
				Throw New Exception("Grid must have at least one row")
			End If
			x_size.MakeIncreasing()
			y_size.MakeIncreasing()
			If x_size.IsSingleton Then
				Throw New Exception("Grid must have a non-zero width")
			End If
			If y_size.IsSingleton Then
				Throw New Exception("Grid must have a non-zero height")
			End If
			m_roads = New List(Of Road)(dx - 1, dy - 1) {}
			m_cells = New Grasshopper.Kernel.Geometry.Rectangle2(dx - 1, dy - 1) {}
			m_x = x_size
			m_y = y_size
			m_w2g_scale_x = dx
			m_w2g_scale_y = dy
			m_g2w_scale_x = 1 / dx
			m_g2w_scale_y = 1 / dy
			m_boundary = New Grasshopper.Kernel.Geometry.Rectangle2()
			For i As Integer = 0 To m_roads.GetUpperBound(0)
				For j As Integer = 0 To m_roads.GetUpperBound(1)
					Dim cell As Grasshopper.Kernel.Geometry.Rectangle2 = New Grasshopper.Kernel.Geometry.Rectangle2()
					cell.x_min = i
					cell.x_max = i + 1
					cell.y_min = j
					cell.y_max = j + 1
					m_boundary.Grow(cell)
					m_roads(i, j) = New List(Of Road)()
					m_cells(i, j) = cell
				Next
			Next
		End Sub

		'CONVERSIONS
		Private Function World2Grid(ln As Grasshopper.Kernel.Geometry.Line2) As Grasshopper.Kernel.Geometry.Line2
			Dim out_ax As Double
			Dim out_ay As Double
			World2Grid(ln.Ax, ln.Ay, out_ax, out_ay)

			Dim out_bx As Double
			Dim out_by As Double
			World2Grid(ln.Bx, ln.By, out_bx, out_by)

			Return New Grasshopper.Kernel.Geometry.Line2(out_ax, out_ay, out_bx, out_by)
		End Function
		Private Function World2Grid(pt As Grasshopper.Kernel.Geometry.Node2) As Grasshopper.Kernel.Geometry.Node2
			Dim out_x As Double
			Dim out_y As Double
			World2Grid(pt.x, pt.y, out_x, out_y)
			Return New Grasshopper.Kernel.Geometry.Node2(out_x, out_y)
		End Function
		''' <summary>
		''' Maps a world point into grid units, e.g. m_x = 10..110 with 50 columns sends x = 60 to
		''' 0.5*50 = 25.
		''' </summary>
		Private Sub World2Grid(x As Double, y As Double, ByRef x_out As Double, ByRef y_out As Double)
			x_out = m_x.NormalizedParameterAt(x)
			y_out = m_y.NormalizedParameterAt(y)
			x_out *= m_w2g_scale_x
			y_out *= m_w2g_scale_y
		End Sub
		Private Function Grid2World(ln As Grasshopper.Kernel.Geometry.Line2) As Grasshopper.Kernel.Geometry.Line2
			Dim out_ax As Double
			Dim out_ay As Double
			Grid2World(ln.Ax, ln.Ay, out_ax, out_ay)

			Dim out_bx As Double
			Dim out_by As Double
			Grid2World(ln.Bx, ln.By, out_bx, out_by)

			Return New Grasshopper.Kernel.Geometry.Line2(out_ax, out_ay, out_bx, out_by)
		End Function
		Private Function Grid2World(pt As Grasshopper.Kernel.Geometry.Node2) As Grasshopper.Kernel.Geometry.Node2
			Dim out_x As Double
			Dim out_y As Double
			Grid2World(pt.x, pt.y, out_x, out_y)
			Return New Grasshopper.Kernel.Geometry.Node2(out_x, out_y)
		End Function
		''' <summary>
		''' Inverse of World2Grid: grid x = 25 with 50 columns gives parameter 0.5, which maps back
		''' to 60 on 10..110.
		''' </summary>
		Private Sub Grid2World(x As Double, y As Double, ByRef x_out As Double, ByRef y_out As Double)
			x_out = m_x.ParameterAt(x * m_g2w_scale_x)
			y_out = m_y.ParameterAt(y * m_g2w_scale_y)
		End Sub
		Private Sub CellIndex(pt As Grasshopper.Kernel.Geometry.Node2, ByRef idx_x As Integer, ByRef idx_y As Integer)
			CellIndex(pt.x, pt.y, idx_x, idx_y)
		End Sub
		''' <summary>
		''' Floors to a cell index and clamps into range, so x = 50 on a 50-column grid, the right
		''' edge, lands in column 49 and negatives land in column 0.
		''' </summary>
		Private Sub CellIndex(x As Double, y As Double, ByRef idx_x As Integer, ByRef idx_y As Integer)
			idx_x = Convert.ToInt32(Math.Floor(x))
			idx_y = Convert.ToInt32(Math.Floor(y))
			If idx_x <= 0 Then
				idx_x = 0
			Else
				idx_x = Math.Min(idx_x, m_cells.GetUpperBound(0))
			End If
			If idx_y <= 0 Then
				idx_y = 0
			Else
				idx_y = Math.Min(idx_y, m_cells.GetUpperBound(1))
			End If
		End Sub
		''' <summary>
		''' Steps from cell (x, y) to the neighbour that the line enters next, returning -1, -1 when
		''' endpoint B lies inside the current cell or the step leaves the grid. Only one axis
		''' changes per step.
		''' </summary>
		Private Sub NextCellIndex(ln As Grasshopper.Kernel.Geometry.Line2, x As Integer, y As Integer, ByRef idx_x As Integer, ByRef idx_y As Integer)
			idx_x = -1
			idx_y = -1

			Dim dx As Double = ln.Bx - ln.Ax
			Dim dy As Double = ln.By - ln.Ay
			Dim ix As Integer = 0
			Dim iy As Integer = 0

			Dim cell As Grasshopper.Kernel.Geometry.Rectangle2 = m_cells(x, y)
			' The heading's quadrant picks the cell corner ahead of the line; which side of the
			' line that corner lies on decides whether the exit is through a vertical or a
			' horizontal edge. Zero components follow the positive branches.
			If dx < 0 Then
				If dy < 0 Then
					Dim side As Grasshopper.Kernel.Geometry.Side2 = Grasshopper.Kernel.Geometry.Line2.Side(ln.Ax, ln.Ay, ln.Bx, ln.By, cell.x_min, cell.y_min)
					If side = Grasshopper.Kernel.Geometry.Side2.Left Then
						If ln.Bx > cell.x_min Then
							Exit Sub
						End If
						ix = -1
					Else
						If ln.By > cell.y_min Then
							Exit Sub
						End If
						iy = -1
					End If
				Else
					Dim side As Grasshopper.Kernel.Geometry.Side2 = Grasshopper.Kernel.Geometry.Line2.Side(ln.Ax, ln.Ay, ln.Bx, ln.By, cell.x_min, cell.y_max)
					If side = Grasshopper.Kernel.Geometry.Side2.Left Then
						If ln.By < cell.y_max Then
							Exit Sub
						Else
							iy = 1
						End If
					Else
						If ln.Bx > cell.x_min Then
							Exit Sub
						End If
						ix = -1
					End If
				End If
			Else
				If dy < 0 Then
					Dim side As Grasshopper.Kernel.Geometry.Side2 = Grasshopper.Kernel.Geometry.Line2.Side(ln.Ax, ln.Ay, ln.Bx, ln.By, cell.x_max, cell.y_min)
					If side = Grasshopper.Kernel.Geometry.Side2.Left Then
						If ln.By > cell.y_min Then
							Exit Sub
						End If
						iy = -1
					Else
						If ln.Bx < cell.x_max Then
							Exit Sub
						End If
						ix = 1
					End If
				Else
					Dim side As Grasshopper.Kernel.Geometry.Side2 = Grasshopper.Kernel.Geometry.Line2.Side(ln.Ax, ln.Ay, ln.Bx, ln.By, cell.x_max, cell.y_max)
					If side = Grasshopper.Kernel.Geometry.Side2.Left Then
						If ln.Bx < cell.x_max Then
							Exit Sub
						End If
						ix = 1
					Else
						If ln.By < cell.y_max Then
							Exit Sub
						End If
						iy = 1
					End If
				End If
			End If

			' The outgoing idx values may alias x and y, as FitRoad passes them, which is why they
			' are only written after x and y are read.
			x += ix
			y += iy
			If x < 0 OrElse y < 0 OrElse x > m_cells.GetUpperBound(0) OrElse y > m_cells.GetUpperBound(1) Then
				Exit Sub
			End If

			idx_x = x
			idx_y = y
		End Sub

		'CONSTRUCTION
		Public Sub DebugDump(doc As Rhino.RhinoDoc)
			' Draws each non-empty cell and its roads into the document in grid units, not world
			' units, so the output sits near the origin at cell scale.
			For i As Integer = 0 To m_cells.GetUpperBound(0)
				For j As Integer = 0 To m_cells.GetUpperBound(1)
					If m_roads(i, j).Count = 0 Then
						Continue For
					End If

					Dim group As Integer = doc.Groups.Add()

					Dim color_bound As Color = Color.FromArgb(120, 0, 0)
					Dim attributes_bound As Rhino.DocObjects.ObjectAttributes = New Rhino.DocObjects.ObjectAttributes()
					attributes_bound.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject
					attributes_bound.ObjectColor = color_bound
					attributes_bound.AddToGroup(group)

					Dim pl As Rhino.Geometry.Polyline = New Rhino.Geometry.Polyline(5)
					' Inset outline drawn inside the exact cell outline below, so neighbouring
					' cells stay visually distinct.
					pl.Add(m_cells(i, j).x_min + 0.02, m_cells(i, j).y_min + 0.02, 0)
					pl.Add(m_cells(i, j).x_max - 0.02, m_cells(i, j).y_min + 0.02, 0)
					pl.Add(m_cells(i, j).x_max - 0.02, m_cells(i, j).y_max - 0.02, 0)
					pl.Add(m_cells(i, j).x_min + 0.02, m_cells(i, j).y_max - 0.02, 0)
					pl.Add(m_cells(i, j).x_min + 0.02, m_cells(i, j).y_min + 0.02, 0)
					doc.Objects.AddPolyline(pl, attributes_bound)

					pl.Clear()
					pl.Add(m_cells(i, j).x_min + 0.0, m_cells(i, j).y_min + 0.0, 0)
					pl.Add(m_cells(i, j).x_max - 0.0, m_cells(i, j).y_min + 0.0, 0)
					pl.Add(m_cells(i, j).x_max - 0.0, m_cells(i, j).y_max - 0.0, 0)
					pl.Add(m_cells(i, j).x_min + 0.0, m_cells(i, j).y_max - 0.0, 0)
					pl.Add(m_cells(i, j).x_min + 0.0, m_cells(i, j).y_min + 0.0, 0)
					doc.Objects.AddPolyline(pl, attributes_bound)

					For Each rd As Road In m_roads(i, j)
						Dim a As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(rd.m_line.Ax, rd.m_line.Ay, 0.0)
						Dim b As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(rd.m_line.Bx, rd.m_line.By, 0.0)
						Dim ln As Rhino.Geometry.Line = New Rhino.Geometry.Line(a, b)
						doc.Objects.AddLine(ln, attributes_bound)
					Next
				Next
			Next
		End Sub
		''' <summary>
		''' Resets the per-call visit flags so that FitRoad tests each road at most once even though
		''' the road is listed in several cells.
		''' </summary>
		Private Sub ClearMarks()
			For Each rd As Road In m_roads_cache
				rd.m_mark = False
			Next
		End Sub
		''' <summary>
		''' Converts a world line to grid units and lists it in every cell it overlaps.
		''' </summary>
		Public Sub AddRoad(line As Rhino.Geometry.Line)
			Dim ln As Grasshopper.Kernel.Geometry.Line2 = New Grasshopper.Kernel.Geometry.Line2(line.FromX, line.FromY, line.ToX, line.ToY)
			ln = World2Grid(ln)

			Dim rd As Road = New Road(ln)
			If Double.IsInfinity(rd.m_a) Then
				AddVerticalRoad(rd)
			Else
				AddDiagonalRoad(rd)
			End If
			m_roads_cache.Add(rd)
		End Sub
		''' <summary>
		''' Near-vertical roads cannot use slope intercept form, so every cell in the index box
		''' between their end cells is filled, normally a single column.
		''' </summary>
		Private Sub AddVerticalRoad(rd As Road)
			Dim x0 As Integer
			Dim x1 As Integer
			Dim y0 As Integer
			CellIndex(rd.m_line.Ax, rd.m_line.Ay, x0, y0)
			Dim y1 As Integer
			CellIndex(rd.m_line.Bx, rd.m_line.By, x1, y1)

			For i As Integer = Math.Min(x0, x1) To Math.Max(x0, x1)
				For j As Integer = Math.Min(y0, y1) To Math.Max(y0, y1)
					m_roads(i, j).Add(rd)
				Next
			Next
		End Sub
		''' <summary>
		''' Lists the road in each column it spans, over the rows its y range covers. E.g. (0.5,
		''' 0.5)-(2.5, 1.5) has slope 0.5 and intercept 0.25; column 1 gives y 0.75..1.25, so rows 0
		''' and 1.
		''' </summary>
		Private Sub AddDiagonalRoad(rd As Road)
			Dim thresh As Double = 0.000000001

			For i As Integer = 0 To m_cells.GetUpperBound(0)
				Dim x_min As Double = m_cells(i, 0).x_min
				Dim x_max As Double = m_cells(i, 0).x_max
				' A road that only touches a column's edge within thresh is left out of that
				' column.
				If rd.m_line.Bx < x_min + thresh Then
					Continue For
				End If
				If rd.m_line.Ax > x_max - thresh Then
					Continue For
				End If

				' The road is clipped to the column's x span before evaluating y; Road's
				' constructor guarantees Ax <= Bx.
				Dim y0 As Double = rd.m_a * Math.Max(x_min, rd.m_line.Ax) + rd.m_b
				Dim y1 As Double = rd.m_a * Math.Min(x_max, rd.m_line.Bx) + rd.m_b
				If y0 > y1 Then
					Dim swap As Double = y0
					y0 = y1
					y1 = swap
				End If
				For j As Integer = 0 To m_cells.GetUpperBound(1)
					Dim y_min As Double = m_cells(i, j).y_min
					Dim y_max As Double = m_cells(i, j).y_max
					If y0 > y_max + thresh Then
						Continue For
					End If
					' Rows run upward, so once a row starts above y1 no later row can overlap.
					If y1 < y_min - thresh Then
						Exit For
					End If
					m_roads(i, j).Add(rd)
				Next
			Next
		End Sub
		''' <summary>
		''' Traces from pt along dir in grid units and returns the world segment up to the nearest
		''' crossing with a registered road, or up to the grid boundary. Line.Unset is returned when
		''' nothing is left.
		''' </summary>
		Public Function FitRoad(pt As Rhino.Geometry.Point3d, dir As Rhino.Geometry.Vector3d) As Rhino.Geometry.Line
			ClearMarks()

			Dim node_from As Grasshopper.Kernel.Geometry.Node2 = New Grasshopper.Kernel.Geometry.Node2(pt.X, pt.Y)
			Dim node_to As Grasshopper.Kernel.Geometry.Node2 = New Grasshopper.Kernel.Geometry.Node2(pt.X + dir.X, pt.Y + dir.Y)

			node_from = World2Grid(node_from)
			node_to = World2Grid(node_to)

			' When the boundary yields a crossing point, the probe is cut back to it so the cell
			' walk stays inside the grid.
			Dim node_clip As Grasshopper.Kernel.Geometry.Node2 = m_boundary.Intersect(New Grasshopper.Kernel.Geometry.Line2(node_from, node_to))

			If node_clip IsNot Nothing Then
				node_to = node_clip
			End If

			Dim v As Grasshopper.Kernel.Geometry.Vec2 = node_to - node_from
			' The probe has zero length, e.g. pt on the grid edge heading outward.
			If v.LengthSquared() < 1.0E-32 Then
				Return Rhino.Geometry.Line.Unset
			End If
			v.Unitize()

			Dim ln As Grasshopper.Kernel.Geometry.Line2 = New Grasshopper.Kernel.Geometry.Line2(node_from, node_to)
			Dim x As Integer
			Dim y As Integer
			' The walk starts in the cell holding the start point and visits cells in order along
			' the line.
			CellIndex(node_from, x, y)
			While True
				For Each rd As Road In m_roads(x, y)
					If rd.m_mark Then
						Continue For
					End If
					rd.m_mark = True

					Dim t0 As Double
					Dim t1 As Double
					' t0 is the parameter along the probe and t1 the parameter along the existing
					' road.
					Dim rc As Grasshopper.Kernel.Geometry.LineX = Grasshopper.Kernel.Geometry.Line2.Intersect(ln, rd.m_line, t0, t1)
					' The hit must be a single point lying on the existing road's segment, t1 in
					' [0, 1].
					If rc <> Grasshopper.Kernel.Geometry.LineX.Point OrElse t1 < 0 Then
						Continue For
					End If
					If t1 > 1 Then
						Continue For
					End If
					' Hits at the start are ignored, so a road begun on another road is not cut to
					' zero length.
					If t0 < 0.000001 Then
						Continue For
					End If
					If t0 >= 1 Then
						Continue For
					End If
					' Shortening ln means later hits only count if they are nearer (t0 < 1 of the
					' new ln), and the walk ends in the cell holding the nearest hit.
					ln = New Grasshopper.Kernel.Geometry.Line2(node_from, ln.PointAt(t0))
				Next
				' NextCellIndex uses the shortened ln, so cells past the current end are never
				' visited.
				NextCellIndex(ln, x, y, x, y)
				If x < 0 OrElse y < 0 Then
					Exit While
				End If
			End While

			ln = Grid2World(ln)

			Return New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(ln.Ax, ln.Ay, 0.0), New Rhino.Geometry.Point3d(ln.Bx, ln.By, 0.0))
		End Function

		'ROAD
		Private Class Road
			''' <summary>
			''' Road segment in grid units, stored with Ax &lt;= Bx.
			''' </summary>
			Friend m_line As Grasshopper.Kernel.Geometry.Line2

			''' <summary>
			''' Visited flag for the current FitRoad call; ClearMarks resets it.
			''' </summary>
			Friend m_mark As Boolean

			''' <summary>
			''' Slope and intercept of y = m_a*x + m_b, both +Infinity for near-vertical roads.
			''' </summary>
			Friend m_a As Double
			Friend m_b As Double

			Friend Sub New(ln As Grasshopper.Kernel.Geometry.Line2)
				' Endpoints are swapped so x increases from A to B, which AddDiagonalRoad's column
				' tests rely on.
				If ln.Ax > ln.Bx Then
					ln.Set(New Grasshopper.Kernel.Geometry.Node2(ln.Bx, ln.By), New Grasshopper.Kernel.Geometry.Node2(ln.Ax, ln.Ay))
				End If
				m_line = ln
				m_mark = False

				' An x span under 1e-9 grid units is treated as vertical, so it never divides by a
				' near-zero span.
				If m_line.Bx - m_line.Ax < 0.000000001 Then
					m_a = Double.PositiveInfinity
					m_b = Double.PositiveInfinity
				Else
					m_a = (m_line.By - m_line.Ay) / (m_line.Bx - m_line.Ax)
					m_b = -(m_a * m_line.Ax - m_line.Ay)
				End If
			End Sub
		End Class
	End Class

End Class
