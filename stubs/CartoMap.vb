' Stand-in for ArcObjects' Carto library, map part (ArcGIS Desktop, a host program no machine here has):
' the page layout, maps and their frames, layers, renderers and the legend that draws from them.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface IActiveView
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Property Extent As IEnvelope
    End Interface

    Public Interface IPageLayout
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Function FindFrame(ByVal frameObject As Object) As Object
    End Interface

    ''' <summary>A page of Width by Height page units, shown at 96 dpi.</summary>
    Public Class PageLayout
        Implements IPageLayout, IGraphicsContainer, IActiveView

        Private ReadOnly m_Elements As New List(Of IElement)
        Private ReadOnly m_pDisplay As New ScreenDisplay
        Private m_lNext As Integer

        Public Sub New(Optional ByVal dWidth As Double = 8.5, Optional ByVal dHeight As Double = 11, Optional ByVal eUnits As esriUnits = esriUnits.esriInches)
            Dim dInches As Double = New UnitConverterClass().ConvertUnits(1, eUnits, esriUnits.esriInches) * DisplayTransformation.Resolution
            Dim pPage As New Envelope
            pPage.PutCoords(0, 0, dWidth, dHeight)
            Transformation.Units = eUnits
            Transformation.VisibleBounds = pPage
            Transformation.DeviceFrame = New tagRECT With {.right = CInt(dWidth * dInches), .bottom = CInt(dHeight * dInches)}
        End Sub

        Friend ReadOnly Property Transformation As DisplayTransformation
            Get
                Return m_pDisplay.DisplayTransformation
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_pDisplay
            End Get
        End Property

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Return Transformation.VisibleBounds.Envelope
            End Get
            Set(ByVal value As IEnvelope)
                Transformation.VisibleBounds = value
            End Set
        End Property

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_lNext = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_lNext >= m_Elements.Count Then Return Nothing
            m_lNext += 1
            Return m_Elements(m_lNext - 1)
        End Function

        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_Elements.Add(Element)
            If TypeOf Element Is MapFrameClass Then CType(Element, MapFrameClass).PageLayout = Me
        End Sub

        Public Function FindFrame(ByVal frameObject As Object) As Object Implements IGraphicsContainer.FindFrame
            ' Only map frames are matched, by their map. ArcObjects' FindFrame also accepts a map
            ' surround and returns its surround frame.
            Return m_Elements.Find(Function(e) TypeOf e Is IMapFrame AndAlso CType(e, IMapFrame).Map Is frameObject)
        End Function
    End Class

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(ByVal Index As Integer) As Object
        Sub AddExtension(ByVal ext As Object)
    End Interface

    Public Interface IMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
        Sub AddLayer(ByVal Layer As ILayer)
        ReadOnly Property MapScale As Double
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IMaps
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal Index As Integer) As IMap
        Sub Add(ByVal Map As IMap)
    End Interface

    Public Class Maps
        Implements IMaps

        Private ReadOnly m_Maps As New List(Of IMap)

        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return m_Maps.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As Integer) As IMap Implements IMaps.Item
            Get
                Return m_Maps(Index)
            End Get
        End Property

        Public Sub Add(ByVal Map As IMap) Implements IMaps.Add
            m_Maps.Add(Map)
        End Sub
    End Class

    ''' <summary>
    ''' A map in MapUnits. Once a map frame on a page layout shows it, its display's device frame is the
    ''' frame's rectangle on the page, its Extent the extent set widened to the frame's proportions, and
    ''' its MapScale follows from the two.
    ''' </summary>
    Public Class Map
        Implements IMap, IActiveView

        Private ReadOnly m_Layers As New List(Of ILayer)
        Private ReadOnly m_pDisplay As New ScreenDisplay
        Private m_pExtent As IEnvelope
        Friend Frame As MapFrameClass

        Public Property Name As String = "Layers" Implements IMap.Name
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

        Public Property MapUnits As esriUnits
            Get
                Return m_pDisplay.DisplayTransformation.Units
            End Get
            Set(ByVal value As esriUnits)
                m_pDisplay.DisplayTransformation.Units = value
            End Set
        End Property

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_Layers(Index)
            End Get
        End Property

        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            m_Layers.Add(Layer)
        End Sub

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Dim pEnv As IEnvelope = m_pExtent.Envelope
                If Frame IsNot Nothing Then
                    Dim pFrame As IEnvelope = Frame.Geometry.Envelope
                    Dim dAspect As Double = pFrame.Width / pFrame.Height
                    Dim dWidth As Double = Math.Max(pEnv.Width, pEnv.Height * dAspect)
                    Dim dX As Double = (pEnv.XMin + pEnv.XMax) / 2, dY As Double = (pEnv.YMin + pEnv.YMax) / 2
                    pEnv.PutCoords(dX - dWidth / 2, dY - dWidth / dAspect / 2, dX + dWidth / 2, dY + dWidth / dAspect / 2)
                End If
                Return pEnv
            End Get
            Set(ByVal value As IEnvelope)
                m_pExtent = value.Envelope
            End Set
        End Property

        ''' <summary>Map distance over page distance, both in one unit.</summary>
        Public ReadOnly Property MapScale As Double Implements IMap.MapScale
            Get
                Dim ePageUnits As esriUnits = Frame.PageLayout.Transformation.Units
                Return Extent.Width / (Frame.Geometry.Envelope.Width * New UnitConverterClass().ConvertUnits(1, ePageUnits, MapUnits))
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                If Frame IsNot Nothing AndAlso Frame.PageLayout IsNot Nothing Then
                    Dim pTransformation As DisplayTransformation = m_pDisplay.DisplayTransformation
                    Dim pDeviceFrame As tagRECT
                    Frame.PageLayout.Transformation.TransformRect(Frame.Geometry.Envelope, pDeviceFrame, esriDisplayTransformationEnum.esriTransformToDevice)
                    pTransformation.DeviceFrame = pDeviceFrame
                    pTransformation.VisibleBounds = Extent
                End If
                Return m_pDisplay
            End Get
        End Property
    End Class

    Public Interface IMapFrame
        Inherits IFrameElement
        Property Map As IMap
    End Interface

    Public Class MapFrameClass
        Inherits FrameElementBase
        Implements IMapFrame

        Private m_pMap As IMap
        Friend PageLayout As PageLayout

        Public Property Map As IMap Implements IMapFrame.Map
            Get
                Return m_pMap
            End Get
            Set(ByVal value As IMap)
                m_pMap = value
                If TypeOf value Is Map Then CType(value, Map).Frame = Me
            End Set
        End Property
    End Class

    Public Interface IMapSurround
        Property Map As IMap
    End Interface

    Public Interface IMapSurroundFrame
        Inherits IFrameElement
        Property MapSurround As IMapSurround
        Property MapFrame As IMapFrame
    End Interface

    Public Interface IGraphicsComposite
        Function Graphics(ByVal Display As IDisplay, ByVal Data As Object) As IEnumElement
    End Interface

    Public Class MapSurroundFrameClass
        Inherits FrameElementBase
        Implements IMapSurroundFrame, IGraphicsComposite

        Public Property MapSurround As IMapSurround Implements IMapSurroundFrame.MapSurround
        Public Property MapFrame As IMapFrame Implements IMapSurroundFrame.MapFrame

        ''' <summary>
        ''' A legend's graphics laid out top-down from the frame's upper-left corner (upper-right when it reads
        ''' right to left): the title when shown,
        ''' then the graphics of each item drawn, with the format's gaps between them.
        ''' </summary>
        Public Function Graphics(ByVal Display As IDisplay, ByVal Data As Object) As IEnumElement Implements IGraphicsComposite.Graphics
            Dim pLegend As ILegend = MapSurround
            Dim dPoint As Double = New UnitConverterClass().ConvertUnits(1, esriUnits.esriPoints, Display.DisplayTransformation.Units)
            Dim pFrame As IEnvelope = Geometry.Envelope
            Dim dTop As Double = pFrame.YMax, dGap As Double = 0
            Dim pGraphics As New List(Of IElement)
            Dim Place = Sub(pElement As IElement)
                            Dim pBounds As New Envelope
                            pElement.QueryBounds(Display, pBounds)
                            Dim dX As Double = If(CType(pLegend, IReadingDirection).RightToLeft, pFrame.XMax - pBounds.XMax, pFrame.XMin - pBounds.XMin)
                            CType(pElement, ITransform2D).Move(dX, dTop - dGap - pBounds.YMax)
                            dTop = dTop - dGap - pBounds.Height
                            pGraphics.Add(pElement)
                        End Sub
            If pLegend.Format.ShowTitle AndAlso Len(pLegend.Title) > 0 Then
                Place(LegendText(pLegend.Title, 14))
                dGap = pLegend.Format.TitleGap * dPoint
            End If
            ' All items are stacked in one column because NewColumn and HorizontalItemGap are
            ' never read. An ArcObjects legend starts a new column at an item with NewColumn set.
            For i As Integer = 0 To pLegend.ItemCount - 1
                Dim pItem As HorizontalLegendItemClass = pLegend.Item(i)
                If pLegend.AutoVisibility AndAlso Not pItem.Layer.Visible Then Continue For
                Dim bFirst As Boolean = True
                For Each pElement As IElement In pItem.MakeGraphics(dPoint)
                    If Not bFirst Then dGap = pLegend.Format.VerticalPatchGap * dPoint
                    Place(pElement)
                    bFirst = False
                Next
                dGap = pLegend.Format.VerticalItemGap * dPoint
            Next
            Return New EnumElement(pGraphics)
        End Function

        Friend Shared Function LegendText(ByVal sText As String, ByVal dSize As Double) As TextElementClass
            Return New TextElementClass With {.Text = sText, .Symbol = New TextSymbolClass With {.Size = dSize}}
        End Function
    End Class

    Public Interface ILegendFormat
        Property ShowTitle As Boolean
        ''' <summary>Gaps are in points.</summary>
        Property TitleGap As Double
        Property VerticalItemGap As Double
        Property HorizontalItemGap As Double
        Property VerticalPatchGap As Double
    End Interface

    Public Class LegendFormat
        Implements ILegendFormat

        Public Property ShowTitle As Boolean = True Implements ILegendFormat.ShowTitle
        Public Property TitleGap As Double = 4 Implements ILegendFormat.TitleGap
        Public Property VerticalItemGap As Double = 5 Implements ILegendFormat.VerticalItemGap
        Public Property HorizontalItemGap As Double = 5 Implements ILegendFormat.HorizontalItemGap
        Public Property VerticalPatchGap As Double = 5 Implements ILegendFormat.VerticalPatchGap
    End Class

    Public Interface ILegend
        Inherits IMapSurround
        Property Title As String
        ReadOnly Property Format As ILegendFormat
        ReadOnly Property ItemCount As Integer
        ReadOnly Property Item(ByVal Index As Integer) As ILegendItem
        Sub AddItem(ByVal Item As ILegendItem)
        Property AutoVisibility As Boolean
    End Interface

    Public Interface ILegend2
        Inherits ILegend
    End Interface

    Public Interface IReadingDirection
        Property RightToLeft As Boolean
    End Interface

    Public Class Legend
        Implements ILegend2, IReadingDirection

        Private ReadOnly m_Items As New List(Of ILegendItem)
        Public Property Map As IMap Implements IMapSurround.Map
        Public Property Title As String = "Legend" Implements ILegend.Title
        Public ReadOnly Property Format As ILegendFormat = New LegendFormat Implements ILegend.Format
        Public Property AutoVisibility As Boolean Implements ILegend.AutoVisibility
        Public Property RightToLeft As Boolean Implements IReadingDirection.RightToLeft

        Public ReadOnly Property ItemCount As Integer Implements ILegend.ItemCount
            Get
                Return m_Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As Integer) As ILegendItem Implements ILegend.Item
            Get
                Return m_Items(Index)
            End Get
        End Property

        Public Sub AddItem(ByVal Item As ILegendItem) Implements ILegend.AddItem
            m_Items.Add(Item)
        End Sub
    End Class

    Public Interface ILegendItem
        Property Layer As ILayer
        Property ShowLayerName As Boolean
        Property ShowHeading As Boolean
        Property NewColumn As Boolean
        ReadOnly Property Graphics As IEnumElement
    End Interface

    Public Interface ILegendItem3
        Inherits ILegendItem
    End Interface

    Public Interface IHorizontalLegendItem
    End Interface

    Public Interface IVerticalLegendItem
    End Interface

    Public Interface IHorizontalBarLegendItem
    End Interface

    Public Interface INestedLegendItem
    End Interface

    ''' <summary>
    ''' One layer's part of a legend. Its graphics, made when the legend frame lays it out, are the layer
    ''' name; for unique values the default class (with UseDefaultSymbol), the heading and one class per
    ''' value; for class breaks the heading and one class per break; for a simple renderer one class. A
    ''' class is a group of a 24 by 12 point patch and its label.
    ''' </summary>
    Public Class HorizontalLegendItemClass
        Implements ILegendItem3, IHorizontalLegendItem

        Private m_Graphics As New List(Of IElement)
        Public Property Layer As ILayer Implements ILegendItem.Layer
        Public Property ShowLayerName As Boolean = True Implements ILegendItem.ShowLayerName
        Public Property ShowHeading As Boolean = True Implements ILegendItem.ShowHeading
        Public Property NewColumn As Boolean Implements ILegendItem.NewColumn

        Public ReadOnly Property Graphics As IEnumElement Implements ILegendItem.Graphics
            Get
                Return New EnumElement(m_Graphics)
            End Get
        End Property

        ''' <summary>Makes the graphics anew at the page origin; dPoint is one point in page units.</summary>
        Friend Function MakeGraphics(ByVal dPoint As Double) As List(Of IElement)
            m_Graphics = New List(Of IElement)
            If ShowLayerName AndAlso Len(Layer.Name) > 0 Then m_Graphics.Add(MapSurroundFrameClass.LegendText(Layer.Name, 10))
            Dim pRenderer As Object = Nothing
            If TypeOf Layer Is IGeoFeatureLayer Then pRenderer = CType(Layer, IGeoFeatureLayer).Renderer
            If TypeOf pRenderer Is IBivariateRenderer Then pRenderer = CType(pRenderer, IBivariateRenderer).MainRenderer
            If TypeOf pRenderer Is IUniqueValueRenderer Then
                Dim pUnique As IUniqueValueRenderer = pRenderer
                If pUnique.UseDefaultSymbol Then m_Graphics.Add(LegendClass("<all other values>", dPoint))
                If ShowHeading Then m_Graphics.Add(MapSurroundFrameClass.LegendText(pUnique.Field(0), 8))
                For i As Integer = 0 To pUnique.ValueCount - 1
                    m_Graphics.Add(LegendClass(pUnique.Value(i), dPoint))
                Next
            ElseIf TypeOf pRenderer Is IClassBreaksRenderer Then
                Dim pBreaks As IClassBreaksRenderer = pRenderer
                If ShowHeading Then m_Graphics.Add(MapSurroundFrameClass.LegendText(pBreaks.Field, 8))
                For i As Integer = 0 To pBreaks.BreakCount - 1
                    m_Graphics.Add(LegendClass(If(i = 0, "", pBreaks.Break(i - 1) & " - ") & pBreaks.Break(i), dPoint))
                Next
            ElseIf TypeOf pRenderer Is ISimpleRenderer Then
                m_Graphics.Add(LegendClass("", dPoint))
            End If
            Return m_Graphics
        End Function

        Private Shared Function LegendClass(ByVal sLabel As String, ByVal dPoint As Double) As IElement
            Dim pPatch As New RectangleElementClass
            Dim pEnv As New Envelope
            pEnv.PutCoords(0, 0, 24 * dPoint, 12 * dPoint)
            pPatch.Geometry = pEnv
            Dim pLabel As TextElementClass = MapSurroundFrameClass.LegendText(sLabel, 8)
            pLabel.Geometry = New PointClass(29 * dPoint, 0)
            Dim pClass As New GroupElementClass
            pClass.AddElement(pPatch)
            pClass.AddElement(pLabel)
            Return pClass
        End Function
    End Class

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Interface IFeatureLayerDefinition
        Property DefinitionExpression As String
        Property DefinitionSelectionSet As ISelectionSet
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
    End Interface

    Public Interface IDataLayer
        Property DataSourceName As IDatasetName
    End Interface

    Public MustInherit Class LayerBase
        Implements ILayer, ILayerExtensions

        Private ReadOnly m_Extensions As New List(Of Object)
        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public ReadOnly Property ExtensionCount As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return m_Extensions.Count
            End Get
        End Property

        Public ReadOnly Property Extension(ByVal Index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return m_Extensions(Index)
            End Get
        End Property

        Public Sub AddExtension(ByVal ext As Object) Implements ILayerExtensions.AddExtension
            m_Extensions.Add(ext)
        End Sub
    End Class

    ''' <summary>A layer of a feature class; joined, its feature class is the join (a RelQueryTable).</summary>
    Public Class FeatureLayerClass
        Inherits LayerBase
        Implements IGeoFeatureLayer, IFeatureLayerDefinition, IDisplayTable, IDataLayer

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property Renderer As IFeatureRenderer = New SimpleRendererClass Implements IGeoFeatureLayer.Renderer
        Public Property DefinitionExpression As String = "" Implements IFeatureLayerDefinition.DefinitionExpression
        Public Property DefinitionSelectionSet As ISelectionSet Implements IFeatureLayerDefinition.DefinitionSelectionSet
        ''' <summary>
        ''' Every layer gets the same fixed name object with a file geodatabase category, whatever
        ''' its feature class. In ArcObjects the data source name follows the layer's actual data.
        ''' </summary>
        Public Property DataSourceName As IDatasetName = New FeatureClassName With {.Category = "File Geodatabase Feature Class"} Implements IDataLayer.DataSourceName

        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Return FeatureClass
            End Get
        End Property
    End Class

    Public Interface IFeatureRenderer
    End Interface

    Public Interface ISimpleRenderer
    End Interface

    Public Interface IRendererClasses
        ReadOnly Property ClassCount As Integer
        ReadOnly Property WhereClause(ByVal Index As Integer, ByVal Table As ITable) As String
    End Interface

    Public Interface IUniqueValueRenderer
        Property Field(ByVal Index As Integer) As String
        ReadOnly Property ValueCount As Integer
        ReadOnly Property Value(ByVal Index As Integer) As String
        Sub AddValue(ByVal Value As String, ByVal Heading As String, ByVal Symbol As Object)
        Property UseDefaultSymbol As Boolean
    End Interface

    Public Interface IClassBreaksRenderer
        Property Field As String
        Property BreakCount As Integer
        Property Break(ByVal Index As Integer) As Double
    End Interface

    Public Interface IBivariateRenderer
        Property MainRenderer As IFeatureRenderer
    End Interface

    Public Class SimpleRendererClass
        Implements IFeatureRenderer, ISimpleRenderer
    End Class

    Public Class BivariateRendererClass
        Implements IFeatureRenderer, IBivariateRenderer

        Public Property MainRenderer As IFeatureRenderer Implements IBivariateRenderer.MainRenderer
    End Class

    ''' <summary>Classes of one field's values; with UseDefaultSymbol the last class holds all other values.</summary>
    Public Class UniqueValueRendererClass
        Implements IFeatureRenderer, IUniqueValueRenderer, IRendererClasses

        Private ReadOnly m_Fields As New Dictionary(Of Integer, String)
        Private ReadOnly m_Values As New List(Of String)
        Public Property UseDefaultSymbol As Boolean Implements IUniqueValueRenderer.UseDefaultSymbol

        Public Property Field(ByVal Index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return m_Fields(Index)
            End Get
            Set(ByVal value As String)
                m_Fields(Index) = value
            End Set
        End Property

        Public ReadOnly Property ValueCount As Integer Implements IUniqueValueRenderer.ValueCount
            Get
                Return m_Values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal Index As Integer) As String Implements IUniqueValueRenderer.Value
            Get
                Return m_Values(Index)
            End Get
        End Property

        Public Sub AddValue(ByVal Value As String, ByVal Heading As String, ByVal Symbol As Object) Implements IUniqueValueRenderer.AddValue
            ' Heading and Symbol are ignored and only the value string is kept. ArcObjects' unique
            ' value renderer stores each value's symbol and heading.
            m_Values.Add(Value)
        End Sub

        Public ReadOnly Property ClassCount As Integer Implements IRendererClasses.ClassCount
            Get
                Return m_Values.Count + If(UseDefaultSymbol, 1, 0)
            End Get
        End Property

        Public ReadOnly Property WhereClause(ByVal Index As Integer, ByVal Table As ITable) As String Implements IRendererClasses.WhereClause
            Get
                Dim bString As Boolean = Table.Fields.Field(Table.FindField(Field(0))).Type = esriFieldType.esriFieldTypeString
                Dim Clause = Function(v As String) Field(0) & " = " & If(bString, "'" & Replace(v, "'", "''") & "'", v)
                If Index < m_Values.Count Then Return Clause(m_Values(Index))
                Return "NOT (" & String.Join(" OR ", m_Values.Select(Clause)) & ")"
            End Get
        End Property
    End Class

    ''' <summary>Class i holds the values above Break(i - 1) up to Break(i).</summary>
    Public Class ClassBreaksRendererClass
        Implements IFeatureRenderer, IClassBreaksRenderer, IRendererClasses

        Private m_Breaks As Double() = {}
        Public Property Field As String Implements IClassBreaksRenderer.Field

        Public Property BreakCount As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return m_Breaks.Length
            End Get
            Set(ByVal value As Integer)
                ReDim Preserve m_Breaks(value - 1)
            End Set
        End Property

        Public Property Break(ByVal Index As Integer) As Double Implements IClassBreaksRenderer.Break
            Get
                Return m_Breaks(Index)
            End Get
            Set(ByVal value As Double)
                m_Breaks(Index) = value
            End Set
        End Property

        Public ReadOnly Property ClassCount As Integer Implements IRendererClasses.ClassCount
            Get
                Return BreakCount
            End Get
        End Property

        Public ReadOnly Property WhereClause(ByVal Index As Integer, ByVal Table As ITable) As String Implements IRendererClasses.WhereClause
            Get
                Return If(Index = 0, "", Field & " > " & m_Breaks(Index - 1) & " AND ") & Field & " <= " & m_Breaks(Index)
            End Get
        End Property
    End Class

End Namespace
