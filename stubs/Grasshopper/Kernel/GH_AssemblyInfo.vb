' Stand-in for the host's Grasshopper.Kernel.GH_AssemblyInfo, written from its callers.
Namespace Grasshopper.Kernel

    ''' <summary>Details of a plug-in library, read by the host when it loads the assembly.</summary>
    Public MustInherit Class GH_AssemblyInfo

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Assembly.GetName().Name
            End Get
        End Property

        Public Overridable ReadOnly Property Version As String
            Get
                Return Me.GetType().Assembly.GetName().Version.ToString()
            End Get
        End Property

        Public Overridable ReadOnly Property Description As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property License As GH_LibraryLicense
            Get
                Return GH_LibraryLicense.unset
            End Get
        End Property

        Public Overridable ReadOnly Property Id As Guid
            Get
                Return Guid.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property AuthorName As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property AuthorContact As String
            Get
                Return ""
            End Get
        End Property
    End Class

End Namespace
