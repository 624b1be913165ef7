' Stand-in for ArcObjects' Geometry library (ArcGIS Desktop, a host program no machine here has):
' points, envelopes and polygons in a plane; spatial predicates go to NetTopologySuite.
Imports ESRI.ArcGIS.esriSystem
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>Only a name: geometries are never reprojected by this stand-in.</summary>
    Public Interface ISpatialReference
    End Interface

    ''' <summary>
    ''' Unlike ArcObjects, where a new point stays empty until its coordinates are set, these
    ''' geometries never read SpatialReference and only Polygon can report empty.
    ''' </summary>
    Public Interface IGeometry
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property LowerLeft As IPoint
        ReadOnly Property LowerRight As IPoint
        ReadOnly Property UpperLeft As IPoint
        ReadOnly Property UpperRight As IPoint
        Sub PutCoords(ByVal dXMin As Double, ByVal dYMin As Double, ByVal dXMax As Double, ByVal dYMax As Double)
        Sub Union(ByVal inEnvelope As IEnvelope)
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
    End Interface

    Public Interface ISegmentCollection
        Sub SetRectangle(ByVal inEnvelope As IEnvelope)
    End Interface

    Public Interface IArea
        ReadOnly Property Centroid As IPoint
    End Interface

    Public Interface ITransform2D
        Sub Move(ByVal dx As Double, ByVal dy As Double)
        Sub Scale(ByVal Origin As IPoint, ByVal sx As Double, ByVal sy As Double)
        ''' <summary>Counter-clockwise about Origin; the angle is in radians.</summary>
        Sub Rotate(ByVal Origin As IPoint, ByVal rotationAngle As Double)
    End Interface

    Public MustInherit Class GeometryBase
        Implements IGeometry

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public MustOverride ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Friend MustOverride Function ToNts() As Nts.Geometry

        Protected Shared ReadOnly Factory As New Nts.GeometryFactory()
    End Class

    Public Class PointClass
        Inherits GeometryBase
        Implements IPoint, IClone

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub New()
        End Sub

        Public Sub New(ByVal dX As Double, ByVal dY As Double)
            X = dX
            Y = dY
        End Sub

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim pEnv As New Envelope
                pEnv.PutCoords(X, Y, X, Y)
                Return pEnv
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                ' A point is never empty here, even one made by the parameterless constructor with
                ' X and Y left at zero; in ArcObjects a newly created point is empty, with NaN
                ' coordinates, until they are set.
                Return False
            End Get
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Return New PointClass(X, Y) With {.SpatialReference = SpatialReference}
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreatePoint(New Nts.Coordinate(X, Y))
        End Function
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope, IClone

        Private m_bEmpty As Boolean = True
        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax

        Public Sub PutCoords(ByVal dXMin As Double, ByVal dYMin As Double, ByVal dXMax As Double, ByVal dYMax As Double) Implements IEnvelope.PutCoords
            XMin = Math.Min(dXMin, dXMax)
            XMax = Math.Max(dXMin, dXMax)
            YMin = Math.Min(dYMin, dYMax)
            YMax = Math.Max(dYMin, dYMax)
            m_bEmpty = False
        End Sub

        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If m_bEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(XMin, inEnvelope.XMin), Math.Min(YMin, inEnvelope.YMin), _
                          Math.Max(XMax, inEnvelope.XMax), Math.Max(YMax, inEnvelope.YMax))
            End If
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_bEmpty
            End Get
        End Property

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property

        Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return New PointClass(XMin, YMin)
            End Get
        End Property

        Public ReadOnly Property LowerRight As IPoint Implements IEnvelope.LowerRight
            Get
                Return New PointClass(XMax, YMin)
            End Get
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return New PointClass(XMin, YMax)
            End Get
        End Property

        Public ReadOnly Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return New PointClass(XMax, YMax)
            End Get
        End Property

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Return Clone()
            End Get
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Dim pCopy As New Envelope With {.SpatialReference = SpatialReference}
            If Not m_bEmpty Then pCopy.PutCoords(XMin, YMin, XMax, YMax)
            Return pCopy
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Dim pPolygon As New Polygon
            pPolygon.SetRectangle(Me)
            Return pPolygon.ToNts()
        End Function
    End Class

    ''' <summary>A single ring of vertices.</summary>
    Public Class Polygon
        Inherits GeometryBase
        Implements IPolygon, ISegmentCollection, IArea, ITransform2D, IClone

        Private m_Points As New List(Of Double())

        Public Sub SetRectangle(ByVal inEnvelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            m_Points = New List(Of Double()) From {
                New Double() {inEnvelope.XMin, inEnvelope.YMin}, New Double() {inEnvelope.XMin, inEnvelope.YMax},
                New Double() {inEnvelope.XMax, inEnvelope.YMax}, New Double() {inEnvelope.XMax, inEnvelope.YMin}}
            SpatialReference = inEnvelope.SpatialReference
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Points.Count = 0
            End Get
        End Property

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim pEnv As New Envelope With {.SpatialReference = SpatialReference}
                For Each p As Double() In m_Points
                    pEnv.Union(New PointClass(p(0), p(1)).Envelope)
                Next
                Return pEnv
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Dim c As Nts.Point = ToNts().Centroid
                Return New PointClass(c.X, c.Y)
            End Get
        End Property

        Public Sub Move(ByVal dx As Double, ByVal dy As Double) Implements ITransform2D.Move
            For Each p As Double() In m_Points
                p(0) += dx
                p(1) += dy
            Next
        End Sub

        Public Sub Scale(ByVal Origin As IPoint, ByVal sx As Double, ByVal sy As Double) Implements ITransform2D.Scale
            For Each p As Double() In m_Points
                p(0) = Origin.X + (p(0) - Origin.X) * sx
                p(1) = Origin.Y + (p(1) - Origin.Y) * sy
            Next
        End Sub

        Public Sub Rotate(ByVal Origin As IPoint, ByVal rotationAngle As Double) Implements ITransform2D.Rotate
            Dim c As Double = Math.Cos(rotationAngle), s As Double = Math.Sin(rotationAngle)
            For Each p As Double() In m_Points
                Dim dx As Double = p(0) - Origin.X, dy As Double = p(1) - Origin.Y
                p(0) = Origin.X + dx * c - dy * s
                p(1) = Origin.Y + dx * s + dy * c
            Next
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim pCopy As New Polygon With {.SpatialReference = SpatialReference}
            For Each p As Double() In m_Points
                pCopy.m_Points.Add(CType(p.Clone(), Double()))
            Next
            Return pCopy
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Dim pRing As New List(Of Nts.Coordinate)
            For Each p As Double() In m_Points
                pRing.Add(New Nts.Coordinate(p(0), p(1)))
            Next
            pRing.Add(pRing(0))
            Return Factory.CreatePolygon(pRing.ToArray())
        End Function
    End Class

End Namespace
