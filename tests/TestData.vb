Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

' The module keeps its state in globals, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shapefiles of known shapes for the tests: three 100 x 100 sub basins side by side, B1 and B2 of
''' major basin 01 and B3 of basin 02, and the land use, soils, rainfall and Tc layers over them.
''' </summary>
Friend Module TestData

  Friend Const Projection As String = "PROJCS[""Test_Feet"",GEOGCS[""GCS_Test""]]"
  Private ReadOnly m_Factory As New GeometryFactory()

  ''' <summary>
  ''' A new folder with the log, a fresh module state and settings that name its shapefiles.
  ''' </summary>
  Friend Function NewRun(ByRef InputParams As CInputParams) As String
    Dim strFolder As String = Path.Combine(Path.GetTempPath(), "UpdateHydro.Tests", Guid.NewGuid().ToString("N"))

    Directory.CreateDirectory(strFolder)
    g_CLogMessage = New cvlGIS.CLogMessage("Tests", "UpdateHydro", strFolder)
    g_blnNoErrors = True
    g_blnCancelled = False
    InputParams = New CInputParams With {
      .MajorBasinId = "01", .OutputFolderPath = strFolder,
      .LandUseFolderPath = strFolder, .LandUseShapefileName = "landuse", .LandUseField = "LuCode",
      .SoilsFolderPath = strFolder, .SoilsShapefileName = "soils", .SoilsField = "SoilCode",
      .TcFolderPath = strFolder, .TcShapefileName = "tc", .TcField = "TcId",
      .SubBasinsFolderPath = strFolder, .SubBasinsShapefileName = "subbasins", .SubBasinsField = "SBId",
      .RainFolderPath = strFolder, .RainShapefileName = "rainfall", .RainField = "RainCode"}
    Return strFolder
  End Function

  Friend Function Box(ByVal x1 As Double, ByVal x2 As Double, Optional ByVal y1 As Double = 0, _
                      Optional ByVal y2 As Double = 100) As Geometry
    Return m_Factory.CreatePolygon(New Coordinate() {New Coordinate(x1, y1), New Coordinate(x1, y2), _
      New Coordinate(x2, y2), New Coordinate(x2, y1), New Coordinate(x1, y1)})
  End Function

  Friend Function Line(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Geometry
    Return m_Factory.CreateLineString(New Coordinate() {New Coordinate(x1, y1), New Coordinate(x2, y2)})
  End Function

  ''' <summary>
  ''' Writes folder/name.shp: each row is its shape and then one value a field.
  ''' </summary>
  Friend Sub WriteShapefile(ByVal strFolder As String, ByVal strName As String, ByVal pShapeType As ShapeType, _
                            ByVal pFields As DbfField(), ByVal ParamArray rows As Object()())
    Dim pOptions As New ShapefileWriterOptions(pShapeType, pFields) With {.Projection = Projection}

    Using pWriter As ShapefileWriter = Shapefile.OpenWrite(Path.Combine(strFolder, strName & ".shp"), pOptions)
      For Each row As Object() In rows
        pWriter.Geometry = DirectCast(row(0), Geometry)
        For intIdx As Integer = 0 To pFields.Length - 1
          pFields(intIdx).Value = row(intIdx + 1)
        Next
        pWriter.Write()
      Next
    End Using
  End Sub

  Friend Sub WriteSubBasins(ByVal strFolder As String)
    WriteShapefile(strFolder, "subbasins", ShapeType.Polygon, _
                   {New DbfCharacterField("BasinId", 2), New DbfCharacterField("SBId", 10), _
                    New DbfNumericDoubleField("AreaSF", 12, 2)}, _
                   {Box(0, 100), "01", "B1", 0.0}, {Box(100, 200), "01", "B2", 0.0}, {Box(200, 300), "02", "B3", 0.0})
  End Sub

  ''' <summary>
  ''' Land use over the sub basins: code a on 0-50 and 50-80, b on 80-150, a on 150-300, with
  ''' Supplement 1 to 4.
  ''' </summary>
  Friend Sub WriteLandUse(ByVal strFolder As String, ByVal pCodeField As DbfField, ByVal a As Object, ByVal b As Object)
    WriteShapefile(strFolder, "landuse", ShapeType.Polygon, {pCodeField, New DbfNumericInt32Field("Supplement", 9)}, _
                   {Box(0, 50), a, 1}, {Box(50, 80), a, 2}, {Box(80, 150), b, 3}, {Box(150, 300), a, 4})
  End Sub

  ''' <summary>
  ''' The rows of folder/name.dbf, each as field name and value.
  ''' </summary>
  Friend Function ReadTable(ByVal strFolder As String, ByVal strName As String) As List(Of Dictionary(Of String, Object))
    Dim rows As New List(Of Dictionary(Of String, Object))
    Dim blnDeleted As Boolean

    Using pReader As New DbfReader(Path.Combine(strFolder, strName & ".dbf"), Nothing)
      While pReader.Read(blnDeleted)
        rows.Add(pReader.Fields.ToDictionary(Function(f) f.Name, Function(f) f.Value))
      End While
    End Using
    Return rows
  End Function

  ''' <summary>
  ''' The rows as "SubBasinId code area" lines, sorted.
  ''' </summary>
  Friend Function Summary(ByVal rows As List(Of Dictionary(Of String, Object)), ByVal strCodeField As String) As String()
    Return rows.Select(Function(r) String.Join(" ", r("SubBasinId"), r(strCodeField), r("AreaSF"))).OrderBy(Function(s) s).ToArray()
  End Function

  ''' <summary>
  ''' Closes each message box as it opens, from a timer that ticks inside the box's modal loop,
  ''' and keeps its text (Mono's message box form holds it in msgbox_text).
  ''' </summary>
  Friend Class MessageBoxes
    Implements IDisposable

    Friend ReadOnly Texts As New List(Of String)
    Private WithEvents m_Timer As New Timer With {.Interval = 20}

    Friend Sub New()
      m_Timer.Start()
    End Sub

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
      For Each pForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
        If pForm.GetType().Name = "MessageBoxForm" Then
          Texts.Add(CStr(pForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or _
                                                   Reflection.BindingFlags.Instance).GetValue(pForm)))
          pForm.Close()
        End If
      Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      m_Timer.Dispose()
    End Sub
  End Class

End Module
