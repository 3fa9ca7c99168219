' Stand-in for the ArcObjects geometry API (ESRI.ArcGIS.Geometry), which can't be had here: only
' what modUpdateHydro.vb calls, with the shapes held as NetTopologySuite geometries. Enum members
' keep ArcObjects' numbers.
Option Explicit On

Namespace ESRI.ArcGIS.Geometry

  Public Enum esriGeometryType
    esriGeometryNull = 0
    esriGeometryPoint = 1
    esriGeometryMultipoint = 2
    esriGeometryPolyline = 3
    esriGeometryPolygon = 4
  End Enum

  Public Enum esriGeometryDimension
    esriGeometry2Dimension = 4
  End Enum

  Public Interface IGeometry
  End Interface

  Public Interface IArea
    ReadOnly Property Area() As Double
  End Interface

  Public Interface IPolyline
    Inherits IGeometry
    ReadOnly Property Length() As Double
  End Interface

  Public Interface ISpatialReference
    ReadOnly Property Name() As String
  End Interface

  ''' <summary>
  ''' A shape as a feature's ShapeCopy gives it: an IGeometry that also answers IArea and IPolyline.
  ''' </summary>
  Friend Class GeometryClass
    Implements IGeometry, IArea, IPolyline

    Friend ReadOnly Shape As NetTopologySuite.Geometries.Geometry

    Friend Sub New(ByVal pShape As NetTopologySuite.Geometries.Geometry)
      Shape = pShape
    End Sub

    Public ReadOnly Property Area() As Double Implements IArea.Area
      Get
        Return Shape.Area
      End Get
    End Property

    Public ReadOnly Property Length() As Double Implements IPolyline.Length
      Get
        Return Shape.Length
      End Get
    End Property
  End Class

  ''' <summary>
  ''' A shapefile's spatial reference: the first quoted name in its .prj, "Unknown" without one.
  ''' </summary>
  Friend Class SpatialReferenceClass
    Implements ISpatialReference

    Private ReadOnly m_strName As String

    Friend Sub New(ByVal strProjection As String)
      Dim pMatch As System.Text.RegularExpressions.Match
      pMatch = System.Text.RegularExpressions.Regex.Match(If(strProjection, ""), """([^""]*)""")
      m_strName = If(pMatch.Success, pMatch.Groups(1).Value, "Unknown")
    End Sub

    Public ReadOnly Property Name() As String Implements ISpatialReference.Name
      Get
        Return m_strName
      End Get
    End Property
  End Class

End Namespace
