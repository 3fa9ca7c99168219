Option Explicit On

Imports System.Windows.Forms
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports Xunit

''' <summary>
''' Each update job through modUpdateHydro.vb, on shapefiles of known areas and lengths.
''' </summary>
Public Class UpdateTests

  <Theory>
  <InlineData(False)>
  <InlineData(True)>
  Public Sub UpdateLandUse_SumsEachCodePerSubBasinOfTheMajorBasin(ByVal blnNumeric As Boolean)
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim rows As List(Of Dictionary(Of String, Object))

    WriteSubBasins(strFolder)
    If blnNumeric Then
      ' Double codes 11.0 and 22.0 print as "11" and "22" in the summary, so both runs expect the
      ' same areas.
      WriteLandUse(strFolder, New DbfNumericDoubleField("LuCode", 19, 11), 11.0, 22.0)
    Else
      WriteLandUse(strFolder, New DbfCharacterField("LuCode", 10), "a", "b")
    End If

    ' The progress bar is on no form; the update runs to its end before returning.
    UpdateLandUse(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    rows = ReadTable(strFolder, "TempLuData")
    ' B3 belongs to basin 02; the two code a pieces in B1 (5000 and 3000) make one row.
    If blnNumeric Then
      ' In B2 (x 100 to 200), code b covers 100 to 150 and code a covers 150 to 200, giving 50 x
      ' 100 = 5000 each.
      Assert.Equal({"B1 11 8000", "B1 22 2000", "B2 11 5000", "B2 22 5000"}, Summary(rows, "LuCode"))
    Else
      Assert.Equal({"B1 a 8000", "B1 b 2000", "B2 a 5000", "B2 b 5000"}, Summary(rows, "LuCode"))
    End If
    Assert.All(rows, Sub(r) Assert.Equal("01", r("BasinId")))
    ' The kept B1 row of code a has the Supplement of the first piece, as an integer column.
    Assert.Equal({1, 3, 3, 4}, rows.Select(Function(r) CInt(r("Supplement"))).ToArray())
    Using pReader As New Dbf.DbfReader(IO.Path.Combine(strFolder, "TempLuData.dbf"), Nothing)
      ' The Supplement column keeps the Int32 type of the land use field rather than becoming a
      ' double.
      Assert.IsType(Of DbfNumericInt32Field)(pReader.Fields("Supplement"))
    End Using
  End Sub

  ''' <summary>
  ''' One sub basin of 100000 x 100000 gives 10000000000 square feet, above the Int32 limit of
  ''' 2147483647. The area must therefore be carried as a double. A Supplement of 0.125 in an 8,3
  ''' field checks that decimals are kept.
  ''' </summary>
  <Fact>
  Public Sub UpdateLandUse_KeepsAreasPastTwoBillionAndTheSupplementsDecimals()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim row As Dictionary(Of String, Object)

    WriteShapefile(strFolder, "subbasins", ShapeType.Polygon, {New DbfCharacterField("BasinId", 2), New DbfCharacterField("SBId", 10)}, _
                   {Box(0, 100000, 0, 100000), "01", "B1"})
    WriteShapefile(strFolder, "landuse", ShapeType.Polygon, _
                   {New DbfCharacterField("LuCode", 10), New DbfNumericDoubleField("Supplement", 8, 3)}, _
                   {Box(0, 100000, 0, 100000), "a", 0.125})

    UpdateLandUse(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    row = Assert.Single(ReadTable(strFolder, "TempLuData"))
    Assert.Equal(10000000000.0, CDbl(row("AreaSF")))
    Assert.Equal(0.125, CDbl(row("Supplement")))
  End Sub

  <Fact>
  Public Sub UpdateSoils_WritesTempSoilData()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)

    WriteSubBasins(strFolder)
    ' The soils split at y = 40. Each sub basin gets A = 100 x 40 = 4000 and B = 100 x 60 = 6000;
    ' B3 is left out as basin 02.
    WriteShapefile(strFolder, "soils", ShapeType.Polygon, {New DbfCharacterField("SoilCode", 10)}, _
                   {Box(0, 300, 0, 40), "A"}, {Box(0, 300, 40, 100), "B"})

    UpdateSoils(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    Assert.Equal({"B1 A 4000", "B1 B 6000", "B2 A 4000", "B2 B 6000"}, Summary(ReadTable(strFolder, "TempSoilData"), "SoilCode"))
  End Sub

  <Fact>
  Public Sub UpdateSoils_StopsAfterTheCurrentSubBasinWhenCancelled()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)

    WriteSubBasins(strFolder)
    WriteShapefile(strFolder, "soils", ShapeType.Polygon, {New DbfCharacterField("SoilCode", 10)}, {Box(0, 300), "A"})
    ' The cancel flag is set before the run starts. No row is written, g_blnNoErrors ends False,
    ' and the log has no exception text.
    g_blnCancelled = True

    UpdateSoils(InputParams, New ProgressBar)

    Assert.False(g_blnNoErrors)
    Assert.Empty(ReadTable(strFolder, "TempSoilData"))
    Assert.DoesNotContain("exception", IO.File.ReadAllText(IO.Path.Combine(strFolder, "UpdateHydro.log")))
  End Sub

  <Fact>
  Public Sub UpdateRainfall_CoversEverySubBasinWithItsOwnBasinId()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim rows As List(Of Dictionary(Of String, Object))

    WriteSubBasins(strFolder)
    WriteShapefile(strFolder, "rainfall", ShapeType.Polygon, _
                   {New DbfCharacterField("RainCode", 10), New DbfNumericDoubleField("Supplement", 12, 2)}, _
                   {Box(0, 150), "X", 1.5}, {Box(150, 300), "Y", 2.25})

    UpdateRainfall(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    rows = ReadTable(strFolder, "TempRainData")
    ' Unlike land use and soils, rainfall rows cover B3 of basin 02 too. X on 0 to 150 gives B1
    ' 10000 and B2 5000; Y on 150 to 300 gives B2 5000 and B3 10000.
    Assert.Equal({"B1 X 10000", "B2 X 5000", "B2 Y 5000", "B3 Y 10000"}, Summary(rows, "RainCode"))
    Assert.Equal({"01", "01", "01", "02"}, rows.Select(Function(r) CStr(r("BasinId"))).ToArray())
    ' Each row carries the Supplement of its rainfall polygon: 1.5 for X and 2.25 for Y.
    Assert.Equal({1.5, 1.5, 2.25, 2.25}, rows.Select(Function(r) CDbl(r("Supplement"))).ToArray())
  End Sub

  <Fact>
  Public Sub UpdateTc_WritesLengthsAndTheIdsOfTheSubBasinHoldingEachLine()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim rows As List(Of Dictionary(Of String, Object))

    WriteSubBasins(strFolder)
    ' The first line goes from (10,10) to (40,50): dx 30, dy 40, length 50. The second runs along
    ' y = 50 from B2 into B3, length 100.
    WriteShapefile(strFolder, "tc", ShapeType.PolyLine, _
                   {New DbfCharacterField("TcId", 10), New DbfCharacterField("BasinId", 2), New DbfNumericDoubleField("Length", 12, 2)}, _
                   {Line(10, 10, 40, 50), "", "", 0.0}, {Line(150, 50, 250, 50), "OLD", "99", 0.0})

    UpdateTc(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    rows = ReadTable(strFolder, "tc")
    Assert.Equal({50.0, 100.0}, rows.Select(Function(r) CDbl(r("Length"))).ToArray())
    ' The first line, inside B1 with blank ids, takes B1 and 01. The second keeps its OLD and 99,
    ' while both lengths are rewritten in the tc table itself.
    Assert.Equal({"B1 01", "OLD 99"}, rows.Select(Function(r) r("TcId") & " " & r("BasinId")).ToArray())
  End Sub

  <Fact>
  Public Sub UpdateSubBasins_WritesEachPolygonsArea()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)

    ' This sub basins file has no BasinId or SBId field, and the update still writes areas: 10000
    ' and 30 x 50 = 1500.
    WriteShapefile(strFolder, "subbasins", ShapeType.Polygon, {New DbfNumericDoubleField("AreaSF", 12, 2)}, _
                   {Box(0, 100), 0.0}, {Box(0, 30, 200, 250), 0.0})

    UpdateSubBasins(InputParams, New ProgressBar)

    Assert.True(g_blnNoErrors)
    Assert.Equal({10000.0, 1500.0}, ReadTable(strFolder, "subbasins").Select(Function(r) CDbl(r("AreaSF"))).ToArray())
  End Sub

End Class
