Imports Rhino.Geometry

Partial Public Class Component_Substrate

	Partial Public Class Substrate
		''' <summary>
		''' The border's four edges at z = 0, in order around the m_x by m_y rectangle from (x0, y0),
		''' so boundary(0).From to boundary(1).To is its diagonal.
		''' </summary>
		Private Function CreateBoundary() As Rhino.Geometry.Line()
			Dim a As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(m_x.T0, m_y.T0, 0)
			Dim b As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(m_x.T1, m_y.T0, 0)
			Dim c As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(m_x.T1, m_y.T1, 0)
			Dim d As Rhino.Geometry.Point3d = New Rhino.Geometry.Point3d(m_x.T0, m_y.T1, 0)
			Return New Rhino.Geometry.Line() {New Rhino.Geometry.Line(a, b), New Rhino.Geometry.Line(b, c), New Rhino.Geometry.Line(c, d), New Rhino.Geometry.Line(d, a)}
		End Function
	End Class

End Class
