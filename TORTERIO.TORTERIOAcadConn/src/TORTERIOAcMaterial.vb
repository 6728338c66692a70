' Static wrappers that pass each call, with its arguments unchanged, to AcadVersionSpecific and
' return its result. A material is built inside the caller's transaction and database. The
' ObjectId that createMaterial returns has the type setMaterial takes as MatID.
Imports System.Drawing
Imports Teigha.DatabaseServices

Public Class TORTERIOAcMaterial

  Public Shared Function createMaterial(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                        ByVal MatName As String, ByVal MatColor As System.Drawing.Color, ByVal Specular As Double) As ObjectId
    Return AcadVersionSpecific.createMaterial(TrAct, AcadDocDB, MatName, MatColor, Specular)
  End Function

  ''' <summary>
  ''' Same as the overload above, but also forwards a texture file name and a flag for using that
  ''' texture as a bump map; neither is checked here.
  ''' </summary>
  Public Shared Function createMaterial(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                        ByVal MatName As String, ByVal MatColor As System.Drawing.Color, ByVal Specular As Double, _
                                        ByVal TextureFileName As String, ByVal UseTextureAsBump As Boolean) As ObjectId
    Return AcadVersionSpecific.createMaterial(TrAct, AcadDocDB, MatName, MatColor, Specular, TextureFileName, UseTextureAsBump)
  End Function

  ''' <summary>
  ''' The Boolean result comes straight from AcadVersionSpecific.setMaterial.
  ''' </summary>
  Public Shared Function setMaterial(ByRef Ent As Teigha.DatabaseServices.Entity, ByRef MatID As ObjectId) As Boolean
    Return AcadVersionSpecific.setMaterial(Ent, MatID)
  End Function
End Class
