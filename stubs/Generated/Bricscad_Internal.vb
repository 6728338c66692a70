' Stand-in for the CAD host's API (namespace Bricscad.Internal): compile stubs generated from the
' inventory of the members that the project calls: data members that store what is set; the
' working members live in stubs/Host.

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.GraphicsInterface
Imports Teigha.GraphicsSystem
Imports Teigha.Export_Import
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BricscadApp
Imports BricscadDb

Namespace Bricscad.Internal
    Partial Public Class Utils
    End Class
End Namespace
