' Loads the built library from its file with Assembly.LoadFrom and checks it through reflection.
' It must have one GH_AssemblyInfo with the given name, version, an author and a 24-pixel icon,
' and 22 concrete components with distinct GUIDs, each with inputs, outputs and a 24 by 24 icon.
Imports System.Reflection
Imports Grasshopper.Kernel

Public Class LibraryTests

    <Fact>
    Public Sub LibraryLoadsAsTheHostLoadsIt()
        Dim library As Assembly = Assembly.LoadFrom(GetType(TriangulationInfo).Assembly.Location)
        Dim types As Type() = library.GetTypes()

        ' Single throws unless exactly one type in the library derives from GH_AssemblyInfo, so
        ' this line also checks that count.
        Dim info As GH_AssemblyInfo = DirectCast(Activator.CreateInstance(types.Single(Function(t) GetType(GH_AssemblyInfo).IsAssignableFrom(t))), GH_AssemblyInfo)
        Assert.Equal("Triangulation Components", info.Name)
        Assert.Equal("1.0.0.0", info.Version)
        Assert.False(String.IsNullOrEmpty(info.AuthorName))
        Assert.Equal(24, info.Icon.Width)

        Dim components As List(Of GH_Component) = types.Where(Function(t) GetType(GH_Component).IsAssignableFrom(t) AndAlso Not t.IsAbstract).Select(Function(t) DirectCast(Activator.CreateInstance(t), GH_Component)).ToList()
        Assert.Equal(22, components.Count)
        Assert.Equal(22, components.Select(Function(c) c.ComponentGuid).Distinct().Count())
        For Each component As GH_Component In components
            Assert.NotEmpty(component.Params.Input)
            Assert.NotEmpty(component.Params.Output)
            Assert.Equal(24, component.Icon_24x24.Width)
            Assert.Equal(24, component.Icon_24x24.Height)
        Next
    End Sub

End Class
