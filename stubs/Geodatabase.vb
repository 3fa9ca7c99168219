' Stand-in for the ArcObjects geodatabase API (ESRI.ArcGIS.Geodatabase), which can't be had here:
' only what modUpdateHydro.vb calls, over shapefiles and .dbf tables read and written with
' NetTopologySuite.IO.Esri.Shapefile. Where clauses are evaluated by System.Data. Enum members keep
' ArcObjects' numbers.
Option Explicit On

Imports System.Data
Imports NetTopologySuite.IO.Esri
Imports EsriShapeType = NetTopologySuite.IO.Esri.ShapeType
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

  Public Enum esriFieldType
    esriFieldTypeSmallInteger = 0
    esriFieldTypeInteger = 1
    esriFieldTypeSingle = 2
    esriFieldTypeDouble = 3
    esriFieldTypeString = 4
    ' Date, and every other .dbf type this stand-in reads.
    esriFieldTypeDate = 5
  End Enum

  Public Enum esriSpatialRelEnum
    esriSpatialRelIntersects = 1
    esriSpatialRelWithin = 7
  End Enum

  Public Interface IField
    ReadOnly Property Name() As String
    ReadOnly Property Type() As esriFieldType
    ReadOnly Property Length() As Integer
    ReadOnly Property Scale() As Integer
  End Interface

  Public Interface IFieldEdit
    WriteOnly Property Name_2() As String
    WriteOnly Property Type_2() As esriFieldType
    WriteOnly Property Length_2() As Integer
    WriteOnly Property Scale_2() As Integer
  End Interface

  Public Interface IFields
    ReadOnly Property FieldCount() As Integer
    ReadOnly Property Field(ByVal Index As Integer) As IField
  End Interface

  Public Interface IFieldsEdit
    WriteOnly Property FieldCount_2() As Integer
    WriteOnly Property Field_2(ByVal Index As Integer) As IField
  End Interface

  Public Interface IQueryFilter
    Property WhereClause() As String
  End Interface

  Public Interface ISpatialFilter
    Inherits IQueryFilter
    Property Geometry() As IGeometry
    Property GeometryField() As String
    Property SpatialRel() As esriSpatialRelEnum
  End Interface

  Public Interface IRowBuffer
    Property Value(ByVal Index As Integer) As Object
  End Interface

  Public Interface IRow
    Inherits IRowBuffer
  End Interface

  Public Interface IFeature
    Inherits IRow
    ReadOnly Property ShapeCopy() As IGeometry
  End Interface

  Public Interface ICursor
    Function NextRow() As IRow
    Function InsertRow(ByVal Buffer As IRowBuffer) As Object
    Sub Flush()
    Sub UpdateRow(ByVal Row As IRow)
    Sub DeleteRow()
  End Interface

  Public Interface IFeatureCursor
    Function NextFeature() As IFeature
    Sub UpdateFeature(ByVal Feature As IFeature)
  End Interface

  Public Interface ITable
    Function FindField(ByVal Name As String) As Integer
    Function CreateRowBuffer() As IRowBuffer
    Function Insert(ByVal useBuffering As Boolean) As ICursor
    Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
    Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
    Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
  End Interface

  Public Interface IFeatureClass
    ReadOnly Property ShapeType() As esriGeometryType
    ReadOnly Property AliasName() As String
    ReadOnly Property Fields() As IFields
    Function FindField(ByVal Name As String) As Integer
    Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
    Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
  End Interface

  Public Interface IWorkspace
    ReadOnly Property PathName() As String
  End Interface

  Public Interface IDataset
    ReadOnly Property Workspace() As IWorkspace
  End Interface

  Public Interface IGeoDataset
    ReadOnly Property SpatialReference() As ISpatialReference
  End Interface

  Public Class Field
    Implements IField, IFieldEdit

    Private m_strName As String
    Private m_Type As esriFieldType
    Private m_intLength As Integer
    Private m_intScale As Integer

    Public ReadOnly Property Name() As String Implements IField.Name
      Get
        Return m_strName
      End Get
    End Property

    Public ReadOnly Property Type() As esriFieldType Implements IField.Type
      Get
        Return m_Type
      End Get
    End Property

    Public ReadOnly Property Length() As Integer Implements IField.Length
      Get
        Return m_intLength
      End Get
    End Property

    Public ReadOnly Property Scale() As Integer Implements IField.Scale
      Get
        Return m_intScale
      End Get
    End Property

    Public WriteOnly Property Name_2() As String Implements IFieldEdit.Name_2
      Set(ByVal value As String)
        m_strName = value
      End Set
    End Property

    Public WriteOnly Property Type_2() As esriFieldType Implements IFieldEdit.Type_2
      Set(ByVal value As esriFieldType)
        m_Type = value
      End Set
    End Property

    Public WriteOnly Property Length_2() As Integer Implements IFieldEdit.Length_2
      Set(ByVal value As Integer)
        m_intLength = value
      End Set
    End Property

    Public WriteOnly Property Scale_2() As Integer Implements IFieldEdit.Scale_2
      Set(ByVal value As Integer)
        m_intScale = value
      End Set
    End Property
  End Class

  Public Class Fields
    Implements IFields, IFieldsEdit

    Private m_Fields() As IField = New IField() {}

    Public ReadOnly Property FieldCount() As Integer Implements IFields.FieldCount
      Get
        Return m_Fields.Length
      End Get
    End Property

    Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
      Get
        Return m_Fields(Index)
      End Get
    End Property

    Public WriteOnly Property FieldCount_2() As Integer Implements IFieldsEdit.FieldCount_2
      Set(ByVal value As Integer)
        ReDim Preserve m_Fields(value - 1)
      End Set
    End Property

    Public WriteOnly Property Field_2(ByVal Index As Integer) As IField Implements IFieldsEdit.Field_2
      Set(ByVal value As IField)
        m_Fields(Index) = value
      End Set
    End Property
  End Class

  Public Class QueryFilterClass
    Implements IQueryFilter

    Public Property WhereClause() As String Implements IQueryFilter.WhereClause
  End Class

  Public Class SpatialFilterClass
    Implements ISpatialFilter

    Public Property WhereClause() As String Implements IQueryFilter.WhereClause
    Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
    ' Shapefiles have one shape each, so the field name is kept but not consulted.
    Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
    Public Property SpatialRel() As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
  End Class

  Friend Class WorkspaceClass
    Implements IWorkspace

    Private ReadOnly m_strPathName As String

    Friend Sub New(ByVal strPathName As String)
      m_strPathName = strPathName
    End Sub

    Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
      Get
        Return m_strPathName
      End Get
    End Property
  End Class

  ''' <summary>
  ''' A shapefile, or a lone .dbf table, held in a DataTable. Each change is written to the .dbf
  ''' as it is made; the .shp is only read.
  ''' </summary>
  Friend Class ShapefileTable
    Implements IFeatureClass, ITable, IGeoDataset, IDataset

    Private ReadOnly m_strFolder As String
    Private ReadOnly m_strName As String
    Private ReadOnly m_DbfFields As New List(Of DbfField)
    Private ReadOnly m_Fields As IFields
    Private ReadOnly m_Data As New DataTable With {.CaseSensitive = True}
    Private m_ShapeType As esriGeometryType
    Private m_SpatialReference As ISpatialReference
    Private m_Encoding As System.Text.Encoding

    ' The shape of each row is kept in one more column, after the .dbf fields.
    Private Const m_strShapeColumn As String = ":shape"

    Private Sub New(ByVal strFolder As String, ByVal strName As String, ByVal pFields As IFields)
      m_strFolder = strFolder
      m_strName = strName
      m_Fields = pFields
      For intIdx As Integer = 0 To pFields.FieldCount - 1
        m_Data.Columns.Add(pFields.Field(intIdx).Name, ColumnType(pFields.Field(intIdx).Type))
      Next
      m_Data.Columns.Add(m_strShapeColumn, GetType(Object))
    End Sub

    ''' <summary>
    ''' Reads strFolder/strName.shp with its .dbf and .prj.
    ''' </summary>
    Friend Shared Function Open(ByVal strFolder As String, ByVal strName As String) As ShapefileTable
      Dim pTable As ShapefileTable
      Dim pFields As New Fields
      Dim pField As Field
      Dim blnDeleted As Boolean
      Dim intIdx As Integer
      Dim values() As Object

      Using pReader As Shapefiles.Readers.ShapefileReader = _
          Shapefile.OpenRead(IO.Path.Combine(strFolder, strName & ".shp"))
        ' Fields here holds only the .dbf attribute columns, so index 0 is the first attribute.
        ' ArcObjects also lists a shapefile's FID and Shape fields in its Fields, which shifts the
        ' indexes that FindField returns.
        pFields.FieldCount_2 = pReader.Fields.Count
        For intIdx = 0 To pReader.Fields.Count - 1
          pField = New Field
          pField.Name_2 = pReader.Fields(intIdx).Name
          pField.Type_2 = FieldType(pReader.Fields(intIdx))
          pField.Length_2 = pReader.Fields(intIdx).Length
          pField.Scale_2 = pReader.Fields(intIdx).NumericScale
          pFields.Field_2(intIdx) = pField
        Next
        pTable = New ShapefileTable(strFolder, strName, pFields)
        pTable.m_DbfFields.AddRange(pReader.Fields)
        pTable.m_Encoding = pReader.Encoding
        pTable.m_SpatialReference = New SpatialReferenceClass(pReader.Projection)
        Select Case pReader.ShapeType
          Case EsriShapeType.Polygon, EsriShapeType.PolygonM, EsriShapeType.PolygonZM
            pTable.m_ShapeType = esriGeometryType.esriGeometryPolygon
          Case EsriShapeType.PolyLine, EsriShapeType.PolyLineM, EsriShapeType.PolyLineZM
            pTable.m_ShapeType = esriGeometryType.esriGeometryPolyline
          Case EsriShapeType.MultiPoint, EsriShapeType.MultiPointM, EsriShapeType.MultiPointZM
            pTable.m_ShapeType = esriGeometryType.esriGeometryMultipoint
          Case EsriShapeType.Point, EsriShapeType.PointM, EsriShapeType.PointZM
            pTable.m_ShapeType = esriGeometryType.esriGeometryPoint
          Case Else
            pTable.m_ShapeType = esriGeometryType.esriGeometryNull
        End Select
        While pReader.Read(blnDeleted)
          ReDim values(pReader.Fields.Count)
          For intIdx = 0 To pReader.Fields.Count - 1
            values(intIdx) = If(pReader.Fields(intIdx).Value, DBNull.Value)
          Next
          values(pReader.Fields.Count) = pReader.Geometry
          pTable.m_Data.Rows.Add(values)
        End While
      End Using
      Return pTable
    End Function

    ''' <summary>
    ''' Makes an empty strFolder/strName.dbf with the given fields, replacing one that is there.
    ''' </summary>
    Friend Shared Function Create(ByVal strFolder As String, ByVal strName As String, _
                                  ByVal pFields As IFields) As ShapefileTable
      Dim pTable As New ShapefileTable(strFolder, strName, pFields)
      Dim pField As IField

      For intIdx As Integer = 0 To pFields.FieldCount - 1
        pField = pFields.Field(intIdx)
        Select Case pField.Type
          Case esriFieldType.esriFieldTypeString
            pTable.m_DbfFields.Add(New DbfCharacterField(pField.Name, pField.Length))
          Case esriFieldType.esriFieldTypeDouble
            pTable.m_DbfFields.Add(New DbfNumericDoubleField(pField.Name, pField.Length, pField.Scale))
          Case esriFieldType.esriFieldTypeSingle
            pTable.m_DbfFields.Add(New DbfFloatField(pField.Name, pField.Length, pField.Scale))
          Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger
            pTable.m_DbfFields.Add(New DbfNumericInt32Field(pField.Name, pField.Length))
          Case Else
            Throw New NotSupportedException("Field " & pField.Name & " of type " & pField.Type.ToString)
        End Select
      Next
      pTable.Save()
      Return pTable
    End Function

    ' C is text; N or F with decimals is Double, without them SmallInteger up to 4 digits,
    ' Integer up to 9 and Double beyond.
    Private Shared Function FieldType(ByVal pDbfField As DbfField) As esriFieldType
      Select Case pDbfField.FieldType
        Case DbfType.Character
          Return esriFieldType.esriFieldTypeString
        Case DbfType.Numeric, DbfType.Float
          If pDbfField.NumericScale > 0 OrElse pDbfField.Length > 9 Then
            Return esriFieldType.esriFieldTypeDouble
          ElseIf pDbfField.Length > 4 Then
            Return esriFieldType.esriFieldTypeInteger
          End If
          Return esriFieldType.esriFieldTypeSmallInteger
        Case Else
          Return esriFieldType.esriFieldTypeDate
      End Select
    End Function

    Private Shared Function ColumnType(ByVal FieldType As esriFieldType) As System.Type
      Select Case FieldType
        Case esriFieldType.esriFieldTypeString
          Return GetType(String)
        Case esriFieldType.esriFieldTypeSmallInteger
          Return GetType(Short)
        Case esriFieldType.esriFieldTypeInteger
          Return GetType(Integer)
        Case esriFieldType.esriFieldTypeSingle
          Return GetType(Single)
        Case esriFieldType.esriFieldTypeDouble
          Return GetType(Double)
        Case Else
          Return GetType(Object)
      End Select
    End Function

    ''' <summary>
    ''' Writes every row to the .dbf.
    ''' </summary>
    Private Sub Save()
      Using pWriter As New DbfWriter(IO.Path.Combine(m_strFolder, m_strName & ".dbf"), m_DbfFields, m_Encoding)
        For Each pDataRow As DataRow In m_Data.Rows
          For intIdx As Integer = 0 To m_DbfFields.Count - 1
            m_DbfFields(intIdx).Value = If(IsDBNull(pDataRow(intIdx)), Nothing, pDataRow(intIdx))
          Next
          pWriter.Write()
        Next
      End Using
    End Sub

    ''' <summary>
    ''' The rows that the where clause and, for a spatial filter, the relation to its geometry
    ''' select, in file order.
    ''' </summary>
    Private Function Selected(ByVal QueryFilter As IQueryFilter) As List(Of DataRow)
      Dim pRows As New List(Of DataRow)
      Dim pSpatialFilter As ISpatialFilter = TryCast(QueryFilter, ISpatialFilter)
      Dim pFilterShape As NetTopologySuite.Geometries.Geometry

      If QueryFilter Is Nothing OrElse String.IsNullOrEmpty(QueryFilter.WhereClause) Then
        pRows.AddRange(m_Data.Select())
      Else
        pRows.AddRange(m_Data.Select(QueryFilter.WhereClause))
      End If
      If pSpatialFilter Is Nothing OrElse pSpatialFilter.Geometry Is Nothing Then Return pRows
      pFilterShape = DirectCast(pSpatialFilter.Geometry, GeometryClass).Shape
      Return pRows.FindAll(Function(pRow As DataRow)
                             Dim pShape As NetTopologySuite.Geometries.Geometry = _
                                 DirectCast(pRow(m_strShapeColumn), NetTopologySuite.Geometries.Geometry)
                             If pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin Then
                               Return pFilterShape.Within(pShape)
                             End If
                             Return pFilterShape.Intersects(pShape)
                           End Function)
    End Function

    Private Sub CopyValues(ByVal pRow As RowClass, ByVal pDataRow As DataRow)
      For intIdx As Integer = 0 To m_DbfFields.Count - 1
        pDataRow(intIdx) = If(pRow.Value(intIdx), DBNull.Value)
      Next
    End Sub

    Friend Sub Store(ByVal pRow As RowClass)
      CopyValues(pRow, pRow.DataRow)
      Save()
    End Sub

    ''' <summary>
    ''' Only the .dbf record is removed; the .shp is left as it was. In ArcObjects, deleting a
    ''' feature removes its shape as well.
    ''' </summary>
    Friend Sub Delete(ByVal pDataRow As DataRow)
      m_Data.Rows.Remove(pDataRow)
      Save()
    End Sub

    Friend Sub Append(ByVal pRows As List(Of RowClass))
      Dim pDataRow As DataRow

      For Each pRow As RowClass In pRows
        pDataRow = m_Data.NewRow()
        CopyValues(pRow, pDataRow)
        m_Data.Rows.Add(pDataRow)
      Next
      Save()
    End Sub

    Friend Function NewRow(ByVal pDataRow As DataRow) As RowClass
      Dim values(m_DbfFields.Count - 1) As Object
      Dim pShape As NetTopologySuite.Geometries.Geometry = Nothing

      If Not pDataRow Is Nothing Then
        Array.Copy(pDataRow.ItemArray, values, values.Length)
        pShape = TryCast(pDataRow(m_strShapeColumn), NetTopologySuite.Geometries.Geometry)
      End If
      Return New RowClass(pDataRow, values, pShape)
    End Function

    Public ReadOnly Property ShapeType() As esriGeometryType Implements IFeatureClass.ShapeType
      Get
        Return m_ShapeType
      End Get
    End Property

    Public ReadOnly Property AliasName() As String Implements IFeatureClass.AliasName
      Get
        Return m_strName
      End Get
    End Property

    Public ReadOnly Property Fields() As IFields Implements IFeatureClass.Fields
      Get
        Return m_Fields
      End Get
    End Property

    Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
      Get
        Return m_SpatialReference
      End Get
    End Property

    Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
      Get
        Return New WorkspaceClass(m_strFolder)
      End Get
    End Property

    Public Function FindField(ByVal Name As String) As Integer Implements IFeatureClass.FindField, ITable.FindField
      For intIdx As Integer = 0 To m_Fields.FieldCount - 1
        If String.Equals(m_Fields.Field(intIdx).Name, Name, StringComparison.OrdinalIgnoreCase) Then Return intIdx
      Next
      Return -1
    End Function

    Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount, ITable.RowCount
      Return Selected(QueryFilter).Count
    End Function

    ''' <summary>
    ''' Recycling is ignored and Update gives the same cursor as Search. Every NextFeature builds a
    ''' new row object over its own copy of the values, and UpdateFeature works on either cursor. In
    ''' ArcObjects a recycling cursor hands back the same object each time, and updating through a
    ''' search cursor raises an error.
    ''' </summary>
    Public Function SearchFeatures(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor _
        Implements IFeatureClass.Search, IFeatureClass.Update
      Return New CursorClass(Me, Selected(QueryFilter))
    End Function

    ''' <summary>
    ''' As with features, Recycling is ignored here and ITable.Update gives the same cursor as
    ''' Search.
    ''' </summary>
    Public Function SearchRows(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor _
        Implements ITable.Search, ITable.Update
      Return New CursorClass(Me, Selected(QueryFilter))
    End Function

    ''' <summary>
    ''' useBuffering is ignored here: inserted rows always wait in the cursor until Flush writes
    ''' them. In ArcObjects an insert cursor opened without buffering writes each row as InsertRow
    ''' is called.
    ''' </summary>
    Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
      Return New CursorClass(Me, New List(Of DataRow))
    End Function

    Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
      Return NewRow(Nothing)
    End Function
  End Class

  ''' <summary>
  ''' A row, feature or row buffer: its values are a copy until the cursor stores them.
  ''' </summary>
  Friend Class RowClass
    Implements IFeature

    Friend ReadOnly DataRow As DataRow
    Private ReadOnly m_Values() As Object
    Private ReadOnly m_Shape As NetTopologySuite.Geometries.Geometry

    Friend Sub New(ByVal pDataRow As DataRow, ByVal values() As Object, _
                   ByVal pShape As NetTopologySuite.Geometries.Geometry)
      DataRow = pDataRow
      m_Values = values
      m_Shape = pShape
    End Sub

    Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
      Get
        Return m_Values(Index)
      End Get
      Set(ByVal value As Object)
        m_Values(Index) = value
      End Set
    End Property

    Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
      Get
        Return New GeometryClass(m_Shape.Copy())
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Walks the rows a search or update selected; as an insert cursor it keeps the inserted rows
  ''' until Flush.
  ''' </summary>
  Friend Class CursorClass
    Implements ICursor, IFeatureCursor

    Private ReadOnly m_Table As ShapefileTable
    Private ReadOnly m_Rows As List(Of DataRow)
    Private ReadOnly m_Inserted As New List(Of RowClass)
    Private m_intNext As Integer

    Friend Sub New(ByVal pTable As ShapefileTable, ByVal pRows As List(Of DataRow))
      m_Table = pTable
      m_Rows = pRows
    End Sub

    Public Function NextRow() As IRow Implements ICursor.NextRow
      Return NextFeature()
    End Function

    Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
      If m_intNext >= m_Rows.Count Then Return Nothing
      m_intNext = m_intNext + 1
      Return m_Table.NewRow(m_Rows(m_intNext - 1))
    End Function

    Public Sub UpdateRow(ByVal Row As IRow) Implements ICursor.UpdateRow
      m_Table.Store(DirectCast(Row, RowClass))
    End Sub

    Public Sub UpdateFeature(ByVal Feature As IFeature) Implements IFeatureCursor.UpdateFeature
      m_Table.Store(DirectCast(Feature, RowClass))
    End Sub

    ' Deletes the row that NextRow returned last.
    Public Sub DeleteRow() Implements ICursor.DeleteRow
      m_Table.Delete(m_Rows(m_intNext - 1))
    End Sub

    Public Function InsertRow(ByVal Buffer As IRowBuffer) As Object Implements ICursor.InsertRow
      Dim pBuffer As RowClass = DirectCast(Buffer, RowClass)
      Dim values(m_Table.Fields.FieldCount - 1) As Object

      For intIdx As Integer = 0 To values.Length - 1
        values(intIdx) = pBuffer.Value(intIdx)
      Next
      m_Inserted.Add(New RowClass(Nothing, values, Nothing))
      ' Always returns Nothing here, whereas ArcObjects returns the object ID of the inserted row.
      Return Nothing
    End Function

    Public Sub Flush() Implements ICursor.Flush
      m_Table.Append(m_Inserted)
      m_Inserted.Clear()
    End Sub
  End Class

End Namespace
