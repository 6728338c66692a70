Imports System.Text.RegularExpressions

''' <summary>The terrain model (TORTERIODgmRaster) built by the command TORTERIODgmRasterCreate02.</summary>
Public Class TerrainTests

    ''' <summary>Eight points on a circle from 100 to 103.5 and a hill top of 110 in the middle.</summary>
    Private Shared Function Hill() As String
        Dim sb As New Text.StringBuilder("BLOCK name=Pt origin=0,0,0" & vbLf & "  POINT position=0,0,0" & vbLf & "MODEL" & vbLf)
        For k As Integer = 0 To 7
            Dim a As Double = k * Math.PI / 4 + 0.1
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  INSERT {0:X} block=Pt position={1:0.###},{2:0.###},{3}", &HA0 + k, 20 + 20 * Math.Cos(a), 20 + 20 * Math.Sin(a), 100 + k * 0.5))
        Next
        Return sb.Append("  INSERT A8 block=Pt position=20,20,110" & vbLf).ToString()
    End Function

    Private Shared Function Numbers(text As String, pattern As String) As Double()
        Return Regex.Matches(text, pattern).Cast(Of Match)().Select(Function(m) Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    <Fact>
    Public Sub Create02_BuildsFacesBetweenThePointHeightsAndContoursAtTheMinorAndMajorLevels()
        Using d As New TestDrawing(Hill())
            Dim saved As String = Path.Combine(d.Root, "terrain.dwg")
            d.RunShell("TORTERIODgmRasterCreate02", "A0 A1 A2 A3 A4 A5 A6 A7 A8", "SAVEAS " & saved)
            Dim text As String = File.ReadAllText(saved)
            Dim block As String = text.Substring(text.IndexOf("BLOCK", text.IndexOf("name=TORTERIODgmRaster_TestDGM") - 10))
            Dim heights As Double() = Numbers(block.Substring(0, block.IndexOf("MODEL")), "(?:corners=|;)[-\d.]+,[-\d.]+,([-\d.]+)")
            Assert.True(heights.Length > 100)
            Assert.True(heights.Min() >= 100 AndAlso heights.Max() <= 110, heights.Min() & " " & heights.Max())
            ' Automatic spacing: a twentieth of the range, two digits (0.4), major every fifth (2).
            Dim minor As Double() = Numbers(text, "elevation=([\d.]+) layer=TORTERIODgm_ContourMnr")
            Dim major As Double() = Numbers(text, "elevation=([\d.]+) layer=TORTERIODgm_ContourMjr")
            Assert.Equal({104.0, 106, 108}, major.OrderBy(Function(z) z).ToArray())
            Assert.True(minor.Length > 5 AndAlso minor.All(Function(z) Math.Abs(z / 0.4 - Math.Round(z / 0.4)) < 0.000001 AndAlso z Mod 2 <> 0))
        End Using
    End Sub

    <Fact>
    Public Sub Create02_WithNothingSelected_SaysSoAndBuildsNoFaces()
        Using d As New TestDrawing(Hill())
            Dim saved As String = Path.Combine(d.Root, "terrain.dwg")
            Dim output As String = d.RunShell("TORTERIODgmRasterCreate02", "", "SAVEAS " & saved)
            Assert.Contains("No valid points selected.", output)
            Assert.DoesNotContain("3DFACE", File.ReadAllText(saved))
        End Using
    End Sub

End Class
