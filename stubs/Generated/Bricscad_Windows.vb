' Stand-in for the CAD host's API (namespace Bricscad.Windows): compile stubs generated from the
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

Namespace Bricscad.Windows
    Public Enum DockSides
        None = 0
    End Enum
    Partial Public Class PaletteSet
        Inherits Window
        Public Property AutoRollUp As Boolean
        Public Property Dock As DockSides
        Public Property RolledUp As Boolean
    End Class
    Partial Public Class Window
        Public Property Location As System.Drawing.Point
        Public Property Visible As Boolean
    End Class
End Namespace
