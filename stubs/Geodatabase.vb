' Stand-in for ArcObjects' Geodatabase library (ArcGIS Desktop, a host program no machine here has):
' in-memory feature classes whose Search applies the where clause through System.Data's
' DataTable.Select and the spatial relation through NetTopologySuite.
Imports System.Data
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
        esriSpatialRelContains = 8
    End Enum

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
    End Interface

    Public Class Field
        Implements IField

        Public Sub New(ByVal sName As String, ByVal eType As esriFieldType)
            Name = sName
            Type = eType
        End Sub

        Public ReadOnly Property Name As String Implements IField.Name
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
    End Class

    Public Interface IFields
        ReadOnly Property Field(ByVal Index As Integer) As IField
    End Interface

    Public Class Fields
        Implements IFields

        Friend ReadOnly Items As New List(Of IField)

        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return Items(Index)
            End Get
        End Property
    End Class

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IFeature
        ReadOnly Property OID As Integer
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        Property Value(ByVal Index As Integer) As Object
    End Interface

    Public Class Feature
        Implements IFeature

        Private ReadOnly m_Values As New Dictionary(Of Integer, Object)

        Friend Sub New(ByVal lOID As Integer)
            OID = lOID
        End Sub

        Public ReadOnly Property OID As Integer Implements IFeature.OID
        Public Property Shape As IGeometry Implements IFeature.Shape

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return CType(Shape, ESRI.ArcGIS.esriSystem.IClone).Clone()
            End Get
        End Property

        Public Property Value(ByVal Index As Integer) As Object Implements IFeature.Value
            Get
                Return If(m_Values.ContainsKey(Index), m_Values(Index), Nothing)
            End Get
            Set(ByVal v As Object)
                m_Values(Index) = v
            End Set
        End Property
    End Class

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Class FeatureCursor
        Implements IFeatureCursor

        Private ReadOnly m_Features As IEnumerator(Of IFeature)

        Friend Sub New(ByVal pFeatures As IEnumerable(Of IFeature))
            m_Features = pFeatures.GetEnumerator()
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return If(m_Features.MoveNext(), m_Features.Current, Nothing)
        End Function
    End Class

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Class SpatialFilter
        Implements ISpatialFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
    End Class

    Public Interface IFeatureClass
        Inherits ITable
        ReadOnly Property ShapeFieldName As String
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface

    Public Class FeatureClass
        Implements IFeatureClass

        Friend ReadOnly m_Fields As New Fields
        Friend ReadOnly m_Features As New List(Of IFeature)

        Protected Sub New()
        End Sub

        ''' <summary>A new class has the fields OBJECTID and Shape.</summary>
        Public Sub New(ByVal sName As String)
            Name = sName
            AddField(New Field("OBJECTID", esriFieldType.esriFieldTypeOID))
            AddField(New Field("Shape", esriFieldType.esriFieldTypeGeometry))
        End Sub

        Public Property Name As String

        Public Sub AddField(ByVal pField As IField)
            m_Fields.Items.Add(pField)
        End Sub

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return m_Fields
            End Get
        End Property

        Public Function FindField(ByVal sName As String) As Integer Implements ITable.FindField
            Return m_Fields.Items.FindIndex(Function(f) String.Equals(f.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return m_Fields.Items.First(Function(f) f.Type = esriFieldType.esriFieldTypeGeometry).Name
            End Get
        End Property

        ''' <summary>A new feature with the next object ID; its OBJECTID value is set.</summary>
        Public Function CreateFeature() As IFeature
            ' The feature joins the class at once and takes Count + 1 as its ID, whereas a real
            ' class gets its object IDs from its data source.
            Dim pFeature As New Feature(m_Features.Count + 1)
            Dim lOIDField As Integer = m_Fields.Items.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeOID)
            If lOIDField >= 0 Then pFeature.Value(lOIDField) = pFeature.OID
            m_Features.Add(pFeature)
            Return pFeature
        End Function

        ''' <summary>
        ''' Recycling is ignored: each returned feature is its own object, unlike a real recycling
        ''' cursor, which reuses one feature object for every row.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New FeatureCursor(Query(filter, m_Features))
        End Function

        ''' <summary>The candidates that meet the filter's where clause and spatial relation.</summary>
        Friend Function Query(ByVal filter As IQueryFilter, ByVal pCandidates As IEnumerable(Of IFeature)) As List(Of IFeature)
            Dim pResult As New List(Of IFeature)(pCandidates)
            If filter Is Nothing Then Return pResult
            If Len(filter.WhereClause) > 0 Then
                Dim pTable As New DataTable
                For Each pField As IField In m_Fields.Items
                    pTable.Columns.Add(pField.Name, ColumnType(pField.Type))
                Next
                For Each pFeature As IFeature In pResult
                    Dim pRow As DataRow = pTable.NewRow()
                    For i As Integer = 0 To m_Fields.Items.Count - 1
                        If m_Fields.Items(i).Type <> esriFieldType.esriFieldTypeGeometry AndAlso pFeature.Value(i) IsNot Nothing Then
                            pRow(i) = pFeature.Value(i)
                        End If
                    Next
                    pTable.Rows.Add(pRow)
                Next
                ' The where clause is evaluated as a DataTable expression rather than in the data
                ' source's SQL, so functions of that SQL dialect are not available here.
                Dim pRows As DataRow() = pTable.Select(DataTableExpression(filter.WhereClause))
                pResult = pRows.Select(Function(r) pResult(pTable.Rows.IndexOf(r))).ToList()
            End If
            If TypeOf filter Is ISpatialFilter AndAlso CType(filter, ISpatialFilter).Geometry IsNot Nothing Then
                Dim pSpatialFilter As ISpatialFilter = filter
                Dim pQueryShape = CType(pSpatialFilter.Geometry, GeometryBase).ToNts()
                pResult = pResult.FindAll(Function(f)
                                              ' The filter's GeometryField is not read; each
                                              ' feature's Shape is always the one compared.
                                              Dim pShape = CType(f.Shape, GeometryBase).ToNts()
                                              ' Any relation other than contains is tested as
                                              ' intersects here, whereas the real filter applies
                                              ' each esriSpatialRelEnum value by its own rule.
                                              If pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains Then
                                                  Return pQueryShape.Contains(pShape)
                                              End If
                                              Return pQueryShape.Intersects(pShape)
                                          End Function)
            End If
            Return pResult
        End Function

        Private Shared Function ColumnType(ByVal eType As esriFieldType) As Type
            Select Case eType
                Case esriFieldType.esriFieldTypeString : Return GetType(String)
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : Return GetType(Double)
                Case esriFieldType.esriFieldTypeGeometry : Return GetType(Object)
            End Select
            Return GetType(Integer)
        End Function

        ''' <summary>
        ''' Field names written "Field" or Table.Field become [Field] and [Table.Field], as DataTable.Select
        ''' reads them; text inside single-quoted strings is left alone.
        ''' </summary>
        Friend Shared Function DataTableExpression(ByVal sWhereClause As String) As String
            Return Regex.Replace(sWhereClause, "('(?:[^']|'')*')|(\[[^\]]*\])|""([^""]*)""|([A-Za-z_]\w*(?:\.[A-Za-z_]\w*)+)", _
                Function(m As Match)
                    If m.Groups(3).Success Then Return "[" & m.Groups(3).Value & "]"
                    If m.Groups(4).Success Then Return "[" & m.Groups(4).Value & "]"
                    Return m.Value
                End Function)
        End Function
    End Class

    Public Interface ISelectionSet
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As IFeatureCursor)
    End Interface

    ''' <summary>A set of object IDs of one feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly m_pTarget As FeatureClass
        Private ReadOnly m_OIDs As New HashSet(Of Integer)
        Private ReadOnly m_Features As New List(Of IFeature)

        Public Sub New(ByVal pTarget As FeatureClass)
            m_pTarget = pTarget
        End Sub

        Public Sub Add(ByVal OID As Integer)
            m_OIDs.Add(OID)
        End Sub

        ''' <summary>
        ''' Recycling is ignored here, as in FeatureClass.Search.
        ''' </summary>
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As IFeatureCursor) Implements ISelectionSet.Search
            Dim pAll As New List(Of IFeature)
            Dim pFeature As IFeature = Nothing
            Dim pCursor As IFeatureCursor = m_pTarget.Search(Nothing, False)
            pFeature = pCursor.NextFeature()
            Do While pFeature IsNot Nothing
                If m_OIDs.Contains(pFeature.OID) Then pAll.Add(pFeature)
                pFeature = pCursor.NextFeature()
            Loop
            Cursor = New FeatureCursor(m_pTarget.Query(QueryFilter, pAll))
        End Sub
    End Class

    Public Interface IRelQueryTable
    End Interface

    ''' <summary>
    ''' A join of a feature class to a table on key fields, every source row kept. Its fields are named
    ''' Table.Field after the two classes' names.
    ''' </summary>
    Public Class RelQueryTable
        Inherits FeatureClass
        Implements IRelQueryTable

        Public Sub New(ByVal pSource As FeatureClass, ByVal sSourceKey As String, ByVal pDestination As FeatureClass, ByVal sDestinationKey As String)
            Name = pSource.Name
            For Each pClass As FeatureClass In {pSource, pDestination}
                For Each pField As IField In pClass.m_Fields.Items
                    AddField(New Field(pClass.Name & "." & pField.Name, pField.Type))
                Next
            Next
            Dim lSourceKey As Integer = pSource.FindField(sSourceKey), lDestinationKey As Integer = pDestination.FindField(sDestinationKey)
            Dim lSourceCount As Integer = pSource.m_Fields.Items.Count
            For Each pSourceFeature As IFeature In pSource.m_Features
                Dim pJoined As New Feature(pSourceFeature.OID) With {.Shape = pSourceFeature.Shape}
                For i As Integer = 0 To lSourceCount - 1
                    pJoined.Value(i) = pSourceFeature.Value(i)
                Next
                Dim pMatch As IFeature = pDestination.m_Features.Find(Function(d) Equals(d.Value(lDestinationKey), pSourceFeature.Value(lSourceKey)))
                If pMatch IsNot Nothing Then
                    For i As Integer = 0 To pDestination.m_Fields.Items.Count - 1
                        pJoined.Value(lSourceCount + i) = pMatch.Value(i)
                    Next
                End If
                m_Features.Add(pJoined)
            Next
        End Sub
    End Class

    Public Interface IDatasetName
        ''' <summary>The kind of data source, such as "Shapefile Feature Class".</summary>
        Property Category As String
    End Interface

    Public Class FeatureClassName
        Implements IDatasetName

        Public Property Category As String Implements IDatasetName.Category
    End Class

End Namespace
