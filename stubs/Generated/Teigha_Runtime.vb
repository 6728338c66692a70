' Stand-in for the CAD host's API (namespace Teigha.Runtime): compile stubs generated from the
' inventory of the members that the project calls: data members that store what is set; the
' working members live in stubs/Host.

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.GraphicsInterface
Imports Teigha.GraphicsSystem
Imports Teigha.Export_Import
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BricscadApp
Imports BricscadDb

Namespace Teigha.Runtime
    Public Enum CommandFlags
        NoBlockEditor = 0
        NoPaperSpace = 1
    End Enum
    Public Enum FileShareMode
        SharedRead = 0
    End Enum
    Public Enum LispDataType
        ObjectId = 0
        Point3d = 1
        [Text] = 2
    End Enum
End Namespace
