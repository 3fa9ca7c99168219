Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports Xunit

''' <summary>
''' The checks that stop a run before it writes: spatial references, shape types and fields.
''' </summary>
Public Class ValidationTests

  <Theory>
  <InlineData("same", True, "")>
  <InlineData("other", False, "inconsistent spatial")>
  <InlineData("missing", False, "The input sub basins shapefile 'subbasins'" & vbCrLf & "cannot be found")>
  Public Sub ValidateSpRefs_ComparesTheProjectionNamesOfTheChosenShapefiles(ByVal strCase As String, _
      ByVal blnExpected As Boolean, ByVal strMessage As String)
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim blnResult As Boolean

    WriteSubBasins(strFolder)
    WriteLandUse(strFolder, New DbfCharacterField("LuCode", 10), "a", "b")
    ' WriteShapefile gives every .prj the same projection name. Overwriting only the land use one
    ' makes the two layers disagree.
    If strCase = "other" Then File.WriteAllText(Path.Combine(strFolder, "landuse.prj"), "PROJCS[""Other_Feet""]")
    ' Only the .shp goes; the .dbf and .prj stay. The shapefile lookup checks for the .shp, so the
    ' sub basins layer is reported missing.
    If strCase = "missing" Then File.Delete(Path.Combine(strFolder, "subbasins.shp"))
    InputParams.UpdateLandUse = True
    ' No Tc shapefile is written here, so Tc is left out of the chosen layers and only sub basins
    ' and land use are compared.
    InputParams.UpdateTc = False

    Using boxes As New MessageBoxes
      blnResult = ValidateSpRefs(InputParams)
      ' An empty expected message means the check passes with no box shown.
      If strMessage = "" Then
        Assert.Empty(boxes.Texts)
      Else
        Assert.Contains(strMessage, Assert.Single(boxes.Texts))
      End If
    End Using
    Assert.Equal(blnExpected, blnResult)
  End Sub

  <Theory>
  <InlineData("missing land use field", "The land use shapefile is missing the 'NoSuch' field.", "TempLuData")>
  <InlineData("integer land use code", "should be character or decimal", "TempLuData")>
  <InlineData("numeric sub basin ID", "The type of the 'SBId' field in the sub basins shapefile" & vbCrLf & "should be character.", "TempRainData")>
  <InlineData("integer soils code", "The type of the 'HydGroup' field in the soil shapefile", "TempSoilData")>
  <InlineData("soils of lines", "The geometry type of the soils shapefile is not polygon.", "TempSoilData")>
  <InlineData("Tc of polygons", "The geometry type of the Tc shapefile is not polyline.", "")>
  Public Sub Update_StopsWithItsMessageOnAWrongShapefile(ByVal strCase As String, ByVal strMessage As String, _
                                                         ByVal strTable As String)
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)

    ' Each case sets up one wrong layer and runs only the update that reads it. Exactly one
    ' message box is expected.
    Using boxes As New MessageBoxes
      Select Case strCase
        Case "missing land use field"
          WriteSubBasins(strFolder)
          WriteLandUse(strFolder, New DbfCharacterField("LuCode", 10), "a", "b")
          InputParams.LandUseField = "NoSuch"
          UpdateLandUse(InputParams, New ProgressBar)
        Case "integer land use code"
          WriteSubBasins(strFolder)
          ' Int32 codes are refused, while the double and character codes in UpdateTests are
          ' accepted.
          WriteLandUse(strFolder, New DbfNumericInt32Field("LuCode", 9), 1, 2)
          UpdateLandUse(InputParams, New ProgressBar)
        Case "numeric sub basin ID"
          ' The rainfall update checks the sub basins ID field too. An Int32 SBId stops it even
          ' though the rainfall layer itself is fine.
          WriteShapefile(strFolder, "subbasins", ShapeType.Polygon, {New DbfCharacterField("BasinId", 2),
                         New DbfNumericInt32Field("SBId", 9)}, {Box(0, 300), "01", 1})
          WriteShapefile(strFolder, "rainfall", ShapeType.Polygon, {New DbfCharacterField("RainCode", 10)}, {Box(0, 300), "X"})
          UpdateRainfall(InputParams, New ProgressBar)
        Case "integer soils code"
          WriteSubBasins(strFolder)
          ' The soils field is renamed, so the message must name the field given in the settings.
          WriteShapefile(strFolder, "soils", ShapeType.Polygon, {New DbfNumericInt32Field("HydGroup", 4)}, {Box(0, 300), 1})
          InputParams.SoilsField = "HydGroup"
          UpdateSoils(InputParams, New ProgressBar)
        Case "soils of lines"
          WriteSubBasins(strFolder)
          WriteShapefile(strFolder, "soils", ShapeType.PolyLine, {New DbfCharacterField("SoilCode", 10)}, {Line(0, 0, 10, 10), "A"})
          UpdateSoils(InputParams, New ProgressBar)
        Case "Tc of polygons"
          WriteSubBasins(strFolder)
          ' The Tc update writes back into tc itself and makes no temp table, so no table name is
          ' checked for this case.
          WriteShapefile(strFolder, "tc", ShapeType.Polygon, {New DbfCharacterField("TcId", 10)}, {Box(0, 10), "T"})
          UpdateTc(InputParams, New ProgressBar)
      End Select
      Assert.Contains(strMessage, Assert.Single(boxes.Texts))
    End Using
    Assert.False(g_blnNoErrors)
    ' Each wrong shapefile stops the run before its temp table is created, so no partial .dbf is
    ' left behind.
    Assert.False(strTable <> "" AndAlso File.Exists(Path.Combine(strFolder, strTable & ".dbf")))
  End Sub

End Class
