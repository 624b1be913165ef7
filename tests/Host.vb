' The host's part for the tests: the map document, page layout, legend frame and Dynamic Legend
' element that ArcMap and the maker's tools would set up around the library.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The constructor sets the shared AppRef.RunningDocument and Dialog swaps the process-wide
''' Console.Error, so tests must not overlap; the assembly disables parallel test runs for that.
''' </summary>
Public Class Host
    Public ReadOnly Document As New MxDocument
    Public ReadOnly Map As New Map With {.MapUnits = esriUnits.esriMeters}
    Public ReadOnly MapFrame As New MapFrameClass
    Public ReadOnly Legend As New Legend With {.Title = "Legend", .AutoVisibility = True}
    Public ReadOnly LegendFrame As New MapSurroundFrameClass With {.Name = "Legend"}
    Public ReadOnly DynamicLegend As New GroupElementClass
    Public ReadOnly Manager As New ObraTorManager
    ''' <summary>
    ''' Dynamic Legend settings attached to the legend element; tests change entries such as
    ''' SelectionOption and DynamicLayers here after the constructor has attached them.
    ''' </summary>
    Public ReadOnly Properties As IPropertySet

    ''' <summary>A 6 by 6 inch data frame showing 6000 by 6000 meters, a legend frame and a 4 by 3 inch Dynamic Legend.</summary>
    Public Sub New()
        ' Registers this document as the running one before any frame or element is built.
        AppRef.RunningDocument = Document
        Document.Maps.Add(Map)
        Map.Extent = Env(0, 0, 6000, 6000)
        MapFrame.Map = Map
        ' Six by six inches showing 6000 m gives 1000 meters per page inch, a scale that the
        ' feature envelopes in the tests rely on.
        MapFrame.Geometry = Env(1, 4, 7, 10)
        Layout.AddElement(MapFrame, 0)
        ' The name of this frame, "Legend", is what the LegendFrameName setting below points to.
        LegendFrame.Geometry = Env(0.5, 0.5, 3, 3.5)
        LegendFrame.MapSurround = Legend
        LegendFrame.MapFrame = MapFrame
        Legend.Map = Map
        Layout.AddElement(LegendFrame, 0)
        ' The named rectangle outlines the 4 by 3 inch Dynamic Legend area; Placed skips it and
        ' DraftMode keeps it as the only graphic.
        DynamicLegend.AddElement(New RectangleElementClass With {.Name = "MLCFRAMEENVELOPE", .Geometry = Env(4, 0.5, 8, 3.5)})
        Layout.AddElement(DynamicLegend, 0)
        Properties = Manager.MakeDynamicLegendProperties()
        Properties.SetProperty("LegendFrameName", "Legend")
        Manager.AddDynamicLegendProperties(DynamicLegend, Properties)
    End Sub

    Public ReadOnly Property Layout As PageLayout
        Get
            Return Document.PageLayout
        End Get
    End Property

    Public Shared Function Env(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Envelope
        Env = New Envelope
        Env.PutCoords(x1, y1, x2, y2)
    End Function

    ''' <summary>A layer of rectangles given as value, envelope pairs, with its legend item.</summary>
    Public Function AddLayer(ByVal sName As String, ByVal sField As String, ByVal eType As esriFieldType, ByVal pRenderer As IFeatureRenderer, ByVal ParamArray Features() As Object) As FeatureLayerClass
        Dim pClass As New FeatureClass(sName)
        pClass.AddField(New Field(sField, eType))
        ' Features alternate value and envelope, so i steps by 2 and Features(i + 1) is the shape;
        ' a call without features gives an empty layer.
        For i As Integer = 0 To Features.Length - 1 Step 2
            Dim pShape As New Polygon
            pShape.SetRectangle(Features(i + 1))
            Dim pFeature As IFeature = pClass.CreateFeature()
            pFeature.Shape = pShape
            ' Index 2 is the field added above.
            pFeature.Value(2) = Features(i)
        Next
        Dim pLayer As New FeatureLayerClass With {.Name = sName, .FeatureClass = pClass, .Renderer = pRenderer}
        Map.AddLayer(pLayer)
        ' Every layer gets a horizontal legend item, whether it is dynamic or not.
        Legend.AddItem(New HorizontalLegendItemClass With {.Layer = pLayer})
        Return pLayer
    End Function

    Public Shared Function Unique(ByVal sField As String, ByVal ParamArray Values() As String) As UniqueValueRendererClass
        Unique = New UniqueValueRendererClass
        Unique.Field(0) = sField
        For Each sValue As String In Values
            ' Each value becomes its own class, with sField as heading and no symbol.
            Unique.AddValue(sValue, sField, Nothing)
        Next
    End Function

    Public Shared Function Breaks(ByVal sField As String, ByVal ParamArray Values() As Double) As ClassBreaksRendererClass
        ' BreakCount is set first so that every Break(i) index exists.
        Breaks = New ClassBreaksRendererClass With {.Field = sField, .BreakCount = Values.Length}
        For i As Integer = 0 To Values.Length - 1
            Breaks.Break(i) = Values(i)
        Next
    End Function

    ''' <summary>Lists the layer as dynamic, as the configuration dialog does.</summary>
    Public Sub MakeDynamic(ByVal pLayer As FeatureLayerClass)
        Dim pID As New PropertySet
        ' The ID is the layer name plus "-ID", and the same key is set to True in DynamicLayers
        ' below; two layers with one name share an ID.
        pID.SetProperty("SelriNexUniqueID", pLayer.Name & "-ID")
        pLayer.AddExtension(pID)
        CType(Properties.GetProperty("DynamicLayers"), IPropertySet).SetProperty(pLayer.Name & "-ID", True)
    End Sub

    ''' <summary>Each graphic of the Dynamic Legend but its envelope: its text (a class's label) and bounds.</summary>
    Public Function Placed() As List(Of KeyValuePair(Of String, IEnvelope))
        Placed = New List(Of KeyValuePair(Of String, IEnvelope))
        For i As Integer = 0 To DynamicLegend.ElementCount - 1
            Dim pElement As IElement = DynamicLegend.Element(i)
            ' The envelope rectangle is skipped by name, so a legend with no classes yields an
            ' empty list.
            If CType(pElement, IElementProperties).Name = "MLCFRAMEENVELOPE" Then Continue For
            Dim pBounds As New Envelope
            pElement.QueryBounds(Layout.ScreenDisplay, pBounds)
            Placed.Add(New KeyValuePair(Of String, IEnvelope)(TextOf(pElement), pBounds))
        Next
    End Function

    Public Function Texts() As String()
        Return Placed().Select(Function(p) p.Key).ToArray()
    End Function

    ''' <summary>
    ''' A text element gives its own text. Any other element is read as a group whose first text
    ''' child is used, or an empty string if it has none.
    ''' </summary>
    Private Shared Function TextOf(ByVal pElement As IElement) As String
        If TypeOf pElement Is ITextElement Then Return CType(pElement, ITextElement).Text
        Dim pGroup As IGroupElement = pElement
        For i As Integer = 0 To pGroup.ElementCount - 1
            If TypeOf pGroup.Element(i) Is ITextElement Then Return CType(pGroup.Element(i), ITextElement).Text
        Next
        Return ""
    End Function

    ''' <summary>What the error dialog would have shown while the action ran.</summary>
    Public Shared Function Dialog(ByVal Action As Action) As String
        Dim pOld As IO.TextWriter = Console.Error
        Dim pCapture As New IO.StringWriter
        Console.SetError(pCapture)
        Try
            Action()
        Finally
            ' Restored in Finally, so a throwing action still leaves the process writer as it was,
            ' and its exception passes on to the test.
            Console.SetError(pOld)
        End Try
        ' An empty string means the action reported nothing.
        Return pCapture.ToString()
    End Function
End Class
