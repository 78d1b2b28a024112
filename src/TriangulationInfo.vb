' Describes the library to Grasshopper through GH_AssemblyInfo, reporting its name, description,
' icon, license level, version, id and author details as fixed values from read-only properties.
Option Explicit On
Option Strict On

Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Geometry

Imports System

Public Class TriangulationInfo
    Inherits GH_AssemblyInfo

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Provides components for triangulation and point-set analysis"
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.TriangulationComponentsLibrary
        End Get
    End Property

    Public Overrides ReadOnly Property License As GH_LibraryLicense
        Get
            ' Reports the library at the official license level.
            Return GH_LibraryLicense.official
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Triangulation Components"
        End Get
    End Property

    Public Overrides ReadOnly Property Version As String
        Get
            ' The version is a fixed string, not read from the assembly's own version.
            Return "1.0.0.0"
        End Get
    End Property

    Public Overrides ReadOnly Property Id As System.Guid
        Get
            ' Grasshopper identifies the library by this id, so it should stay the same from build
            ' to build.
            Return New Guid("{49C4CB5E-6C87-439f-9582-32BA2F3C367D}")
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorName As String
        Get
            Return "Altalix TelteRa & Associates"
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorContact As String
        Get
            Return "http://www.grasshopper3d.com"
        End Get
    End Property
End Class
