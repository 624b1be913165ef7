' Stand-in for ArcObjects' Carto library, elements part (ArcGIS Desktop, a host program no machine here
' has): page-layout elements in page units, with names, custom properties, bounds, move, scale and clone.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Interface IElement
        Property Geometry As IGeometry
        Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope)
    End Interface

    Public Interface IElementProperties
        Property Name As String
        Property CustomProperty As Object
    End Interface

    Public Interface IBoundsProperties
        Property FixedAspectRatio As Boolean
    End Interface

    Public Interface IFrameElement
        Property DraftMode As Boolean
    End Interface

    Public Interface IEnumElement
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    Public Interface IGroupElement
        ReadOnly Property ElementCount As Integer
        ReadOnly Property Element(ByVal Index As Integer) As IElement
        ReadOnly Property Elements As IEnumElement
        Sub AddElement(ByVal Element As IElement)
        Sub DeleteElement(ByVal Element As IElement)
    End Interface

    Public Interface ITextElement
        Property Text As String
        Property Symbol As ITextSymbol
    End Interface

    Public Class EnumElement
        Implements IEnumElement

        Private ReadOnly m_Elements As List(Of IElement)
        Private m_lNext As Integer

        Public Sub New(ByVal pElements As IEnumerable(Of IElement))
            m_Elements = New List(Of IElement)(pElements)
        End Sub

        Public Function [Next]() As IElement Implements IEnumElement.Next
            If m_lNext >= m_Elements.Count Then Return Nothing
            m_lNext += 1
            Return m_Elements(m_lNext - 1)
        End Function

        Public Sub Reset() Implements IEnumElement.Reset
            m_lNext = 0
        End Sub
    End Class

    ''' <summary>An element whose geometry is a polygon; Move, Scale and Clone act on it.</summary>
    Public MustInherit Class ElementBase
        Implements IElement, IElementProperties, ITransform2D, IClone

        Protected m_pGeometry As IGeometry
        Public Property Name As String = "" Implements IElementProperties.Name
        Public Property CustomProperty As Object Implements IElementProperties.CustomProperty

        Public Overridable Property Geometry As IGeometry Implements IElement.Geometry
            Get
                Return m_pGeometry
            End Get
            Set(ByVal value As IGeometry)
                If TypeOf value Is IEnvelope Then
                    Dim pPolygon As New Polygon
                    pPolygon.SetRectangle(value)
                    value = pPolygon
                End If
                m_pGeometry = value
            End Set
        End Property

        Public Overridable Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope) Implements IElement.QueryBounds
            Dim pEnv As IEnvelope = m_pGeometry.Envelope
            Bounds.PutCoords(pEnv.XMin, pEnv.YMin, pEnv.XMax, pEnv.YMax)
        End Sub

        Public Overridable Sub Move(ByVal dx As Double, ByVal dy As Double) Implements ITransform2D.Move
            CType(m_pGeometry, ITransform2D).Move(dx, dy)
        End Sub

        Public Overridable Sub Scale(ByVal Origin As IPoint, ByVal sx As Double, ByVal sy As Double) Implements ITransform2D.Scale
            CType(m_pGeometry, ITransform2D).Scale(Origin, sx, sy)
        End Sub

        Public Overridable Sub Rotate(ByVal Origin As IPoint, ByVal rotationAngle As Double) Implements ITransform2D.Rotate
            CType(m_pGeometry, ITransform2D).Rotate(Origin, rotationAngle)
        End Sub

        ''' <summary>An independent copy: geometry and custom property are copied, not shared.</summary>
        Public Overridable Function Clone() As IClone Implements IClone.Clone
            Dim pCopy As ElementBase = MemberwiseClone()
            If m_pGeometry IsNot Nothing Then pCopy.m_pGeometry = CType(m_pGeometry, IClone).Clone()
            If TypeOf CustomProperty Is IClone Then pCopy.CustomProperty = CType(CustomProperty, IClone).Clone()
            Return pCopy
        End Function
    End Class

    Public Class RectangleElementClass
        Inherits ElementBase
    End Class

    Public MustInherit Class FrameElementBase
        Inherits ElementBase
        Implements IFrameElement

        Public Property DraftMode As Boolean Implements IFrameElement.DraftMode
    End Class

    ''' <summary>Text whose geometry is its lower-left point; its size follows the text and the symbol size.</summary>
    Public Class TextElementClass
        Inherits ElementBase
        Implements ITextElement

        Public Property Text As String = "" Implements ITextElement.Text
        Public Property Symbol As ITextSymbol = New TextSymbolClass Implements ITextElement.Symbol

        Public Sub New()
            m_pGeometry = New PointClass(0, 0)
        End Sub

        Public Overrides Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope)
            Dim dWidth As Double, dHeight As Double
            Symbol.GetTextSize(Display.hDC, Display.DisplayTransformation, Text, dWidth, dHeight)
            Dim dPoint As Double = New UnitConverterClass().ConvertUnits(1, esriUnits.esriPoints, Display.DisplayTransformation.Units)
            Dim pAnchor As IPoint = m_pGeometry
            Bounds.PutCoords(pAnchor.X, pAnchor.Y, pAnchor.X + dWidth * dPoint, pAnchor.Y + dHeight * dPoint)
        End Sub

        Public Overrides Sub Move(ByVal dx As Double, ByVal dy As Double)
            Dim pAnchor As IPoint = m_pGeometry
            pAnchor.X += dx
            pAnchor.Y += dy
        End Sub

        ''' <summary>The anchor moves away from Origin by the factors, and the font size scales by sy.</summary>
        Public Overrides Sub Scale(ByVal Origin As IPoint, ByVal sx As Double, ByVal sy As Double)
            Dim pAnchor As IPoint = m_pGeometry
            pAnchor.X = Origin.X + (pAnchor.X - Origin.X) * sx
            pAnchor.Y = Origin.Y + (pAnchor.Y - Origin.Y) * sy
            Symbol.Size *= sy
        End Sub

        Public Overrides Function Clone() As IClone
            Dim pCopy As TextElementClass = MyBase.Clone()
            ' Only the font size is carried into a fresh TextSymbolClass, so any other symbol
            ' settings are lost in the copy. ArcObjects' element clone copies the whole text
            ' symbol.
            pCopy.Symbol = New TextSymbolClass With {.Size = Symbol.Size}
            Return pCopy
        End Function
    End Class

    ''' <summary>Elements kept together; its bounds are the union of theirs.</summary>
    Public Class GroupElementClass
        Inherits FrameElementBase
        Implements IGroupElement, IBoundsProperties

        Private m_Elements As New List(Of IElement)
        Public Property FixedAspectRatio As Boolean = True Implements IBoundsProperties.FixedAspectRatio

        Public ReadOnly Property ElementCount As Integer Implements IGroupElement.ElementCount
            Get
                Return m_Elements.Count
            End Get
        End Property

        Public ReadOnly Property Element(ByVal Index As Integer) As IElement Implements IGroupElement.Element
            Get
                Return m_Elements(Index)
            End Get
        End Property

        Public ReadOnly Property Elements As IEnumElement Implements IGroupElement.Elements
            Get
                Return New EnumElement(m_Elements)
            End Get
        End Property

        Public Sub AddElement(ByVal Element As IElement) Implements IGroupElement.AddElement
            m_Elements.Add(Element)
        End Sub

        Public Sub DeleteElement(ByVal Element As IElement) Implements IGroupElement.DeleteElement
            m_Elements.Remove(Element)
        End Sub

        Public Overrides Property Geometry As IGeometry
            Get
                Dim pEnv As New Envelope
                For Each pElement As IElement In m_Elements
                    pEnv.Union(pElement.Geometry.Envelope)
                Next
                Return pEnv
            End Get
            Set(ByVal value As IGeometry)
                Throw New NotSupportedException("A group element's geometry follows its elements.")
            End Set
        End Property

        Public Overrides Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope)
            Dim pUnion As New Envelope
            For Each pElement As IElement In m_Elements
                Dim pEnv As New Envelope
                pElement.QueryBounds(Display, pEnv)
                pUnion.Union(pEnv)
            Next
            Bounds.PutCoords(pUnion.XMin, pUnion.YMin, pUnion.XMax, pUnion.YMax)
        End Sub

        Public Overrides Sub Move(ByVal dx As Double, ByVal dy As Double)
            For Each pElement As ITransform2D In m_Elements
                pElement.Move(dx, dy)
            Next
        End Sub

        Public Overrides Sub Scale(ByVal Origin As IPoint, ByVal sx As Double, ByVal sy As Double)
            For Each pElement As ITransform2D In m_Elements
                pElement.Scale(Origin, sx, sy)
            Next
        End Sub

        Public Overrides Function Clone() As IClone
            Dim pCopy As GroupElementClass = MyBase.Clone()
            pCopy.m_Elements = m_Elements.Select(Function(e) CType(CType(e, IClone).Clone(), IElement)).ToList()
            Return pCopy
        End Function
    End Class

End Namespace
