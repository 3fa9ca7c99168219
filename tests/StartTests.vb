Option Explicit On

Imports System.IO
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports Xunit

''' <summary>
''' The start: MapsPath.txt beside the program, Sub Main and the dialog's OK and Cancel.
''' </summary>
Public Class StartTests

  ' LoadData reads MapsPath.txt from the folder of the UpdateHydro assembly as loaded.
  Private Shared ReadOnly m_strProgramFolder As String = Path.GetDirectoryName(GetType(CInputParams).Assembly.Location)

  ''' <summary>
  ''' Each line goes to one setting in the order LoadData reads them. Lines fourteen to eighteen are
  ''' the five layer flags: land use, soils, Tc, sub basins and rainfall. The last two lines are the
  ''' dialog position. strFlag fills the land use flag. Commas inside the land use and rainfall
  ''' folders show that a path is read whole, not split at the comma.
  ''' </summary>
  Private Shared Sub WriteMapsPath(ByVal strFlag As String)
    File.WriteAllLines(Path.Combine(m_strProgramFolder, "MapsPath.txt"), New String() {
      "01", "/hydro/out/", "/hydro/proj/basin.prj", "/hydro/land,use/landuse.shp", "/hydro/soils/soils.shp",
      "/hydro/tc/tc.shp", "/hydro/sb/subbasins.shp", "/hydro/rain,fall/rainfall.shp",
      "LuCode", "SoilCode", "TcId", "SBId", "RainCode", strFlag, "False", "1", "0", "True", "120", "80"})
  End Sub

  <Fact>
  Public Sub LoadData_GivesEachLineToItsSettingAndTheDialogShowsThem()
    Dim InputParams As CInputParams = Nothing

    ' NewRun resets the log and the error and cancel globals. Its settings are then replaced by an
    ' empty CInputParams, so every value checked below must have come from the file.
    NewRun(InputParams)
    InputParams = New CInputParams
    WriteMapsPath("True")

    LoadData(InputParams)

    Assert.True(g_blnNoErrors)
    With InputParams
      ' Trailing slashes are dropped from folders. Shapefile names lose ".shp", but the projection
      ' file keeps its ".prj".
      Assert.Equal({"01", "/hydro/out", "/hydro/proj", "basin.prj", "/hydro/land,use", "landuse", "/hydro/soils", "soils",
                    "/hydro/tc", "tc", "/hydro/sb", "subbasins", "/hydro/rain,fall", "rainfall",
                    "LuCode", "SoilCode", "TcId", "SBId", "RainCode"},
                   {.MajorBasinId, .OutputFolderPath, .ProjectionFolderPath, .ProjectionFileName, .LandUseFolderPath,
                    .LandUseShapefileName, .SoilsFolderPath, .SoilsShapefileName, .TcFolderPath, .TcShapefileName,
                    .SubBasinsFolderPath, .SubBasinsShapefileName, .RainFolderPath, .RainShapefileName,
                    .LandUseField, .SoilsField, .TcField, .SubBasinsField, .RainField})
    End With
    Using dialog As New frmUpdateHydro(InputParams)
      dialog.Show()
      ' The five flags "True", "False", "1", "0", "True" show as checked, unchecked, checked,
      ' unchecked, checked, so "1" and "0" read as Booleans.
      Assert.Equal(New Drawing.Point(120, 80), dialog.Location)
      Assert.Equal({True, False, True, False, True}, {dialog.chkLandUse.Checked, dialog.chkSoils.Checked,
                   dialog.chkTc.Checked, dialog.chkSubBasins.Checked, dialog.chkRainfall.Checked})
    End Using
  End Sub

  <Fact>
  Public Sub Main_ReportsAndLogsABrokenMapsPath()
    Dim strLog As String = Path.Combine(m_strProgramFolder, "UpdateHydro.log")

    ' Deleting the log first means the log check below sees only this run.
    File.Delete(strLog)
    ' "Yes" is no Boolean, so reading the land use flag fails and Main reports it instead of
    ' opening the dialog.
    WriteMapsPath("Yes")

    Using boxes As New MessageBoxes
      frmUpdateHydro.Main()
      Assert.Contains("could not be read from MapsPath.txt", Assert.Single(boxes.Texts))
      ' The message names the full log path so the user can find the details.
      Assert.Contains(strLog, boxes.Texts(0))
    End Using
    Assert.False(g_blnNoErrors)
    Assert.Contains("intErrTracker = 19", File.ReadAllText(strLog))
  End Sub

  <Fact>
  Public Sub OK_RunsTheCheckedUpdate()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)

    ' Three 100 x 100 sub basins, so each area should come out as 10000.
    WriteSubBasins(strFolder)
    InputParams.UpdateSubBasins = True

    Using dialog As New frmUpdateHydro(InputParams), boxes As New MessageBoxes
      dialog.Show()
      dialog.btnOK.PerformClick()
      Assert.Equal("The update completed.", Assert.Single(boxes.Texts))
    End Using
    Assert.All(ReadTable(strFolder, "subbasins"), Sub(r) Assert.Equal(10000.0, CDbl(r("AreaSF"))))
  End Sub

  <Fact>
  Public Sub Cancel_StopsASubBasinsUpdateAfterTheCurrentSubBasin()
    Dim InputParams As CInputParams = Nothing
    Dim strFolder As String = NewRun(InputParams)
    Dim areas As Double()

    ' Twenty boxes, each 10 wide and 100 tall, so each area is 1000; AreaSF starts at 0.
    WriteShapefile(strFolder, "subbasins", ShapeType.Polygon, {New DbfNumericDoubleField("AreaSF", 12, 2)},
                   Enumerable.Range(0, 20).Select(Function(i) New Object() {Box(i * 10, i * 10 + 10), 0.0}).ToArray())
    InputParams.UpdateSubBasins = True

    ' PerformClick on OK runs the update before returning. The one-shot timer can only tick while
    ' that run lets messages through, so its Cancel click lands partway through the twenty sub
    ' basins.
    Using dialog As New frmUpdateHydro(InputParams), boxes As New MessageBoxes,
          cancel As New System.Windows.Forms.Timer With {.Interval = 1}
      AddHandler cancel.Tick, Sub()
                                cancel.Stop()
                                dialog.btnCancel.PerformClick()
                              End Sub
      dialog.Show()
      cancel.Start()
      dialog.btnOK.PerformClick()
      Assert.Contains("The update did not complete.", Assert.Single(boxes.Texts))
      ' A cancelled run leaves the dialog open rather than closing it.
      Assert.True(dialog.Visible)
    End Using
    areas = ReadTable(strFolder, "subbasins").Select(Function(r) CDbl(r("AreaSF"))).ToArray()
    ' The first sub basin was finished before the cancel was seen; the last was never reached.
    Assert.Equal(1000.0, areas(0))
    Assert.Equal(0.0, areas(19))
  End Sub

End Class
