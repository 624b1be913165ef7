' Does ArcMap's part around the library: builds a document with a data frame of map-series pages, a
' legend frame and a Dynamic Legend element, then draws the Dynamic Legend for two pages.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Module Program

    ''' <summary>
    ''' Page geometries in inches and map shapes in meters are both built here: the envelope's
    ''' corners become a closed rectangular polygon.
    ''' </summary>
    Function Rectangle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Polygon
        Dim pEnv As New Envelope
        pEnv.PutCoords(x1, y1, x2, y2)
        Rectangle = New Polygon
        Rectangle.SetRectangle(pEnv)
    End Function

    ''' <summary>A layer of rectangles, one per value, and its legend item.</summary>
    Function AddLayer(ByVal pMap As IMap, ByVal pLegend As ILegend, ByVal sName As String, ByVal sField As String, ByVal eType As esriFieldType,
                      ByVal pRenderer As IFeatureRenderer, ByVal Values() As Object, ByVal Shapes() As Polygon) As FeatureLayerClass
        Dim pClass As New FeatureClass(sName)
        pClass.AddField(New Field(sField, eType))
        ' Values and Shapes pair up by index, so Shapes needs at least as many entries as Values,
        ' and each pair becomes one feature.
        For i As Integer = 0 To Values.Length - 1
            Dim pFeature As IFeature = pClass.CreateFeature()
            pFeature.Shape = Shapes(i)
            pFeature.Value(2) = Values(i)
        Next
        AddLayer = New FeatureLayerClass With {.Name = sName, .FeatureClass = pClass, .Renderer = pRenderer}
        ' The layer and its legend item are added in the same call, so legend items follow call
        ' order: Zones first, then Wells. The Pages layer gets no item.
        pMap.AddLayer(AddLayer)
        pLegend.AddItem(New HorizontalLegendItemClass With {.Layer = AddLayer})
    End Function

    Sub Main()
        Dim pDocument As New MxDocument
        AppRef.RunningDocument = pDocument
        Dim pLayout As IGraphicsContainer = pDocument.PageLayout

        ' A data frame of 6 by 6 inches showing 6 by 6 kilometers, in two map-series pages.
        Dim pMap As New Map With {.Name = "Town", .MapUnits = esriUnits.esriMeters}
        ' The frame below is 6 by 6 inches, so this square extent is not widened. With page units
        ' of inches, Map.MapScale works out to 6000 / (6 × 0.0254) ≈ 39370.
        pMap.Extent = Rectangle(0, 0, 6000, 6000).Envelope
        pDocument.Maps.Add(pMap)
        Dim pMapFrame As New MapFrameClass With {.Map = pMap, .Geometry = Rectangle(1, 4, 7, 10)}
        ' The map-series settings nest three property sets deep: the custom property, then
        ' SelriNexProperties, then MapSeriesProperties. IndexLayerName must equal the Name of the
        ' Pages layer added further down.
        Dim pSeries As New PropertySet, pSelriNex As New PropertySet, pCustom As New PropertySet
        pSeries.SetProperty("IndexLayerName", "Pages")
        pSeries.SetProperty("DefaultPage", 1)
        pSelriNex.SetProperty("MapSeriesProperties", pSeries)
        pCustom.SetProperty("SelriNexProperties", pSelriNex)
        pMapFrame.CustomProperty = pCustom
        pLayout.AddElement(pMapFrame, 0)

        Dim pLegend As New Legend With {.Title = "Town legend", .Map = pMap}
        Dim pZones As New UniqueValueRendererClass
        pZones.Field(0) = "ZONE"
        For Each sZone As String In {"Residential", "Commercial", "Industrial"}
            pZones.AddValue(sZone, "ZONE", Nothing)
        Next
        ' Residential and Commercial lie in the left half of the map (x below 3000) and Industrial
        ' in the right half, so each page rectangle holds a different set of zones.
        Dim pZonesLayer As FeatureLayerClass = AddLayer(pMap, pLegend, "Zones", "ZONE", esriFieldType.esriFieldTypeString, pZones,
            {"Residential", "Commercial", "Industrial"}, {Rectangle(500, 500, 1500, 1500), Rectangle(2000, 4000, 2500, 4500), Rectangle(4000, 1000, 5000, 2000)})
        ' BreakCount must be set before any Break, because its setter sizes the array and Break(0)
        ' on the empty array would throw. Depth 8 falls in the class up to 10, and depth 40 in the
        ' class above 10 up to 50.
        Dim pDepth As New ClassBreaksRendererClass With {.Field = "DEPTH", .BreakCount = 2}
        pDepth.Break(0) = 10
        pDepth.Break(1) = 50
        AddLayer(pMap, pLegend, "Wells", "DEPTH", esriFieldType.esriFieldTypeDouble, pDepth, {8.0, 40.0}, {Rectangle(800, 800, 900, 900), Rectangle(4500, 4500, 4600, 4600)})
        Dim pPages As New FeatureClass("Pages")
        ' Two index features split the 6000 m square into left and right halves of 3000 by 6000 m
        ' each.
        pPages.CreateFeature().Shape = Rectangle(0, 0, 3000, 6000)
        pPages.CreateFeature().Shape = Rectangle(3000, 0, 6000, 6000)
        pMap.AddLayer(New FeatureLayerClass With {.Name = "Pages", .FeatureClass = pPages})

        ' This frame's Name is the LegendFrameName given to the manager below, and its MapFrame
        ' ties it to the Town data frame.
        Dim pLegendFrame As New MapSurroundFrameClass With {.Name = "Town legend", .MapSurround = pLegend, .MapFrame = pMapFrame, .Geometry = Rectangle(0.5, 0.5, 3, 3.5)}
        pLayout.AddElement(pLegendFrame, 0)
        Dim pDynamicLegend As New GroupElementClass
        ' The print loop below skips the element with this name, so only the other graphics in the
        ' group are listed.
        pDynamicLegend.AddElement(New RectangleElementClass With {.Name = "MLCFRAMEENVELOPE", .Geometry = Rectangle(4, 0.5, 8, 3.5)})
        pLayout.AddElement(pDynamicLegend, 0)

        ' The configuration dialog marks the Zones layer dynamic and picks the legend frame.
        Dim pLayerID As New PropertySet
        ' This unique ID is the key later set to True in DynamicLayers, so the two strings must
        ' match.
        pLayerID.SetProperty("SelriNexUniqueID", "{ZONES}")
        pZonesLayer.AddExtension(pLayerID)
        ' pManager is typed Object, so every call on it binds late, at run time.
        Dim pManager As Object = CreateObject("ObraTor.ObraTorManager")
        Dim pProperties As IPropertySet = pManager.MakeDynamicLegendProperties()
        pProperties.SetProperty("LegendFrameName", "Town legend")
        pProperties.SetProperty("SelectionOption", 2)
        CType(pProperties.GetProperty("DynamicLayers"), IPropertySet).SetProperty("{ZONES}", True)
        pManager.AddDynamicLegendProperties(pDynamicLegend, pProperties)
        pManager.SetDynamicLegendElement(pDynamicLegend)

        For lPage As Integer = 1 To 2
            pManager.RefreshLegend(lPage)
            Console.WriteLine("Page " & lPage & ":")
            For i As Integer = 0 To pDynamicLegend.ElementCount - 1
                Dim pElement As IElement = pDynamicLegend.Element(i)
                Dim sName As String = CType(pElement, IElementProperties).Name
                If sName = "MLCFRAMEENVELOPE" Then Continue For
                If TypeOf pElement Is ITextElement Then sName = CType(pElement, ITextElement).Text
                ' A group is taken as a patch followed by its label, the order in which
                ' LegendClass adds them, so Element(1) gives the label text.
                If TypeOf pElement Is IGroupElement Then sName = "patch " & CType(CType(pElement, IGroupElement).Element(1), ITextElement).Text
                Dim pBounds As New Envelope
                ' Bounds come out in page units through the layout's display, and text elements
                ' size themselves from their font size in points.
                pElement.QueryBounds(pDocument.ActiveView.ScreenDisplay, pBounds)
                Console.WriteLine(String.Format("  {0,-20} at ({1:0.00}, {2:0.00}) to ({3:0.00}, {4:0.00})", sName, pBounds.XMin, pBounds.YMin, pBounds.XMax, pBounds.YMax))
            Next
        Next
    End Sub

End Module
