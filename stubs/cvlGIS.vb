' Stand-in for the cvlGIS helper library, which can't be had here: only the classes and members
' that modUpdateHydro.vb and its dialog call, working on shapefiles through the ArcObjects
' stand-in beside this file.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace cvlGIS

  ''' <summary>
  ''' Appends messages to the log file LogCategory.log in the folder LogPath.
  ''' </summary>
  Public Class CLogMessage

    Public Property CallingFunction() As String
    Public Property LogCategory() As String
    Public Property LogPath() As String

    Public Sub New(ByVal strCallingFunction As String, ByVal strLogCategory As String, _
                   ByVal strLogPath As String)
      CallingFunction = strCallingFunction
      LogCategory = strLogCategory
      LogPath = strLogPath
    End Sub

    ''' <summary>
    ''' Appends one line: the time, the category, the calling function and the message.
    ''' </summary>
    Public Sub LogMessageNew(ByVal strMessage As String)
      System.IO.File.AppendAllText(System.IO.Path.Combine(LogPath, LogCategory & ".log"), _
                                   Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & LogCategory & vbTab & _
                                   CallingFunction & vbTab & strMessage & vbCrLf)
    End Sub
  End Class

  ''' <summary>
  ''' String and file name helpers.
  ''' </summary>
  Public Class CSystem

    ' The log settings are taken as the module passes them; these helpers log nothing.
    Public Sub New(ByVal strCallingFunction As String, ByVal strLogCategory As String, _
                   ByVal strLogPath As String)
    End Sub

    Public Sub StripTab(ByRef strText As String)
      strText = Replace(strText, vbTab, "")
    End Sub

    ''' <summary>
    ''' Drops one trailing \ or /.
    ''' </summary>
    Public Sub StripSlash(ByRef strText As String)
      If strText.EndsWith("\") Or strText.EndsWith("/") Then
        strText = Left(strText, Len(strText) - 1)
      End If
    End Sub

    ''' <summary>
    ''' Splits a full file name at its last \ or / into the folder and the file name.
    ''' </summary>
    Public Sub ParseFullName(ByVal strFullName As String, ByRef strPath As String, _
                             ByRef strFileName As String)
      Dim intIdx As Integer = strFullName.LastIndexOfAny(New Char() {"\"c, "/"c})

      strPath = If(intIdx < 0, "", strFullName.Substring(0, intIdx))
      strFileName = strFullName.Substring(intIdx + 1)
    End Sub

    ''' <summary>
    ''' Returns each string once, in the order met, and adds to vecDuplicates, once each, the
    ''' strings met more than once. Strings compare exactly; the module always passes False for
    ''' blnRemoveOption, and this stand-in has no other way.
    ''' </summary>
    Public Function RemoveStringDuplicates(ByVal vecStrings As Collection, _
                                           ByVal blnRemoveOption As Boolean, _
                                           ByRef vecDuplicates As Collection) As Collection
      Dim vecUnique As New Collection
      Dim seen As New HashSet(Of String)
      Dim repeated As New HashSet(Of String)

      For Each item As Object In vecStrings
        If seen.Add(CStr(item)) Then
          vecUnique.Add(CStr(item))
        ElseIf repeated.Add(CStr(item)) Then
          vecDuplicates.Add(CStr(item))
        End If
      Next
      Return vecUnique
    End Function
  End Class

  ''' <summary>
  ''' Opens shapefiles and creates .dbf tables.
  ''' </summary>
  Public Class CGDB

    Private ReadOnly m_CLogMessage As CLogMessage

    Public Sub New(ByVal strCallingFunction As String, ByVal strLogCategory As String, _
                   ByVal strLogPath As String)
      m_CLogMessage = New CLogMessage(strCallingFunction, strLogCategory, strLogPath)
    End Sub

    ''' <summary>
    ''' Opens strFolder/strName.shp, or returns Nothing where there is none.
    ''' </summary>
    Public Function OpenFClassFromShapefile(ByVal strFolder As String, ByVal strName As String) As IFeatureClass
      If Not System.IO.File.Exists(System.IO.Path.Combine(strFolder, strName & ".shp")) Then
        m_CLogMessage.LogMessageNew("No shapefile " & strName & ".shp in " & strFolder)
        Return Nothing
      End If
      Return ShapefileTable.Open(strFolder, strName)
    End Function

    ''' <summary>
    ''' Makes strFolder/strName.dbf with the given fields, replacing one that is there. The module
    ''' passes Nothing for the workspace, and the table goes to strFolder.
    ''' </summary>
    Public Function CreateDBFTable(ByVal pWorkspace As IWorkspace, ByVal strFolder As String, _
                                   ByVal strName As String, ByVal pFields As IFields) As ITable
      m_CLogMessage.LogMessageNew("Creating " & strName & ".dbf in " & strFolder)
      Return ShapefileTable.Create(strFolder, strName, pFields)
    End Function
  End Class

  ''' <summary>
  ''' Geometry helpers over the shapes that features give.
  ''' </summary>
  Public Class CGeometry

    ' The log settings are taken as the module passes them; these helpers log nothing.
    Public Sub New(ByVal strCallingFunction As String, ByVal strLogCategory As String, _
                   ByVal strLogPath As String)
    End Sub

    ''' <summary>
    ''' Makes the shape valid. The module always passes False, False, False, True, and this
    ''' stand-in has one way only.
    ''' </summary>
    Public Sub SimplifyCvl(ByRef pGeometry As IGeometry, ByVal blnFlag1 As Boolean, ByVal blnFlag2 As Boolean, _
                           ByVal blnFlag3 As Boolean, ByVal blnFlag4 As Boolean)
      pGeometry = New GeometryClass(NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix( _
                                      DirectCast(pGeometry, GeometryClass).Shape))
    End Sub

    ''' <summary>
    ''' The areal parts of the intersection of two shapes: the module asks for
    ''' esriGeometry2Dimension only.
    ''' </summary>
    Public Function IntersectCvl(ByVal pGeometry1 As IGeometry, ByVal pGeometry2 As IGeometry, _
                                 ByVal Dimension As esriGeometryDimension, ByVal blnFlag As Boolean) As IGeometry
      Dim pShape As NetTopologySuite.Geometries.Geometry = DirectCast(pGeometry1, GeometryClass).Shape
      Dim pParts As New List(Of NetTopologySuite.Geometries.Geometry)

      pShape = pShape.Intersection(DirectCast(pGeometry2, GeometryClass).Shape)
      For intIdx As Integer = 0 To pShape.NumGeometries - 1
        If pShape.GetGeometryN(intIdx).Dimension = NetTopologySuite.Geometries.Dimension.Surface Then
          pParts.Add(pShape.GetGeometryN(intIdx))
        End If
      Next
      Return New GeometryClass(pShape.Factory.BuildGeometry(pParts))
    End Function
  End Class

End Namespace
