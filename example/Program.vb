Imports System.IO
Imports System.Reflection
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

''' <summary>
''' Does the host's part and no more: loads the library, lists what it holds, and runs Delaunay Mesh.
''' </summary>
Module Program

    ''' <summary>
    ''' Loads TriangulationComponents.dll from the program's folder and prints each concrete
    ''' assembly-info type it holds. It then prints each concrete component type, sorted by type
    ''' name, and keeps the last one named "Delaunay Mesh". Five points are fed into that component,
    ''' and its errors and each output mesh's vertices and faces are printed.
    ''' </summary>
    Sub Main()
        Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TriangulationComponents.dll")
        Dim library As Assembly = Assembly.LoadFrom(path)
        Dim types As Type() = library.GetTypes()

        For Each t As Type In types.Where(Function(x) GetType(GH_AssemblyInfo).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Dim info As GH_AssemblyInfo = DirectCast(Activator.CreateInstance(t), GH_AssemblyInfo)
            Console.WriteLine("{0} {1} by {2}", info.Name, info.Version, info.AuthorName)
        Next

        Dim delaunay As GH_Component = Nothing
        ' Each component is created only to read its labels; sorting by type name keeps the
        ' listing order the same between runs.
        For Each t As Type In types.Where(Function(x) GetType(GH_Component).IsAssignableFrom(x) AndAlso Not x.IsAbstract).OrderBy(Function(x) x.Name)
            Dim component As GH_Component = DirectCast(Activator.CreateInstance(t), GH_Component)
            Console.WriteLine("  {0} ({1}) in {2} > {3}, {4}", component.Name, component.NickName, component.Category, component.SubCategory, component.Exposure)
            If component.Name = "Delaunay Mesh" Then delaunay = component
        Next

        ' These are the four corners of a 4 by 3 rectangle in plan plus one point inside it, at
        ' mixed heights.
        Dim points As New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(4, 0, 0), New Point3d(4, 3, 1), New Point3d(0, 3, 0), New Point3d(2, 1, 2)}
        ' The points go into input 0 under path {0}, and ExpireSolution(True) asks for a new
        ' solution before output 0 is read.
        delaunay.Params.Input(0).AddVolatileDataList(New GH_Path(0), points)
        delaunay.ExpireSolution(True)

        Console.WriteLine("Delaunay Mesh of {0} points:", points.Count)
        For Each message As String In delaunay.RuntimeMessages(GH_RuntimeMessageLevel.Error)
            Console.WriteLine("  error: " & message)
        Next
        ' AllData(True) skips null items; each item is cast straight to Mesh, so any other output
        ' type would throw here.
        For Each goo As Types.IGH_Goo In delaunay.Params.Output(0).VolatileData.AllData(True)
            Dim mesh As Mesh = DirectCast(goo.ScriptVariable(), Mesh)
            For i As Integer = 0 To mesh.Vertices.Count - 1
                Console.WriteLine("  vertex {0}: {1}, {2}, {3}", i, mesh.Vertices(i).X, mesh.Vertices(i).Y, mesh.Vertices(i).Z)
            Next
            For i As Integer = 0 To mesh.Faces.Count - 1
                Console.WriteLine("  face {0}: {1} {2} {3}", i, mesh.Faces(i).A, mesh.Faces(i).B, mesh.Faces(i).C)
            Next
        Next
    End Sub

End Module
