' Stand-in for the host's kernel enums (Grasshopper.Kernel), written from their callers.
Namespace Grasshopper.Kernel

    ''' <summary>Toolbar placement. Flags: obscure is Or-ed onto a section; hidden stands alone.</summary>
    <Flags>
    Public Enum GH_Exposure
        hidden = 1
        primary = 2
        secondary = 4
        tertiary = 8
        obscure = 16
    End Enum

    Public Enum GH_ParamAccess
        item
        list
        tree
    End Enum

    Public Enum GH_RuntimeMessageLevel
        Warning
        [Error]
    End Enum

    Public Enum GH_LibraryLicense
        unset
        official
    End Enum

    Public Enum GH_ParameterSide
        Input
        Output
    End Enum

    Public Enum GH_VarParamSide
        Input
        Output
    End Enum

End Namespace
