Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Public Class ManagerTests

    <Fact>
    Public Sub MakeDynamicLegendProperties_GivesTheDefaults()
        Dim pProps As IPropertySet = New ObraTorManager().MakeDynamicLegendProperties()
        Dim vNames As Object = Nothing, vValues As Object = Nothing
        pProps.GetAllProperties(vNames, vValues)
        Assert.Equal({"LegendSource", "LegendSectionKey", "LegendTemplateKey", "LegendFrameName", "DynamicLayers", "SelectionOption",
                      "AutoAddLayers", "RecalcLabelExpressions", "AllowFrameExpansion", "ShrinkElementsToFit", "ShrinkPercentage",
                      "WrapText", "WrapLength", "KeepTitleWithPatch", "CanDrawDynamicLegend", "Version"}, vNames)
        ' DynamicLayers, at index 4, is compared with itself here and checked separately below for
        ' having no entries.
        Assert.Equal(New Object() {0, "<None>", "<None>", "<None>", vValues(4), 0, False, False, True, False, 20, False, 20, True, False, 1}, vValues)
        Assert.Equal(0, CType(vValues(4), IPropertySet).Count)
    End Sub

    <Fact>
    Public Sub AddAndRemoveDynamicLegendProperties()
        Dim pManager As New ObraTorManager
        ' A CustomProperty that is not a property set does not stop AddDynamicLegendProperties.
        Dim pGroup As New GroupElementClass With {.CustomProperty = "not a property set"}
        pManager.AddDynamicLegendProperties(pGroup, pManager.MakeDynamicLegendProperties())
        Assert.True(pManager.IsDynamicLegendElement(pGroup))
        pManager.RemoveDynamicLegendProperties(pGroup)
        Assert.False(pManager.IsDynamicLegendElement(pGroup))

        Dim pSelriNex As New PropertySet
        pSelriNex.SetProperty("Other", 7)
        Dim pCustom As New PropertySet
        pCustom.SetProperty("SelriNexProperties", pSelriNex)
        pGroup = New GroupElementClass With {.CustomProperty = pCustom}
        ' A SelriNexProperties set without the Dynamic Legend entries does not count as a Dynamic
        ' Legend element.
        Assert.False(pManager.IsDynamicLegendElement(pGroup))
        pManager.AddDynamicLegendProperties(pGroup, pManager.MakeDynamicLegendProperties())
        Assert.True(pManager.IsDynamicLegendElement(pGroup))
        ' Adding into an existing SelriNexProperties set keeps its other entries.
        Assert.Equal(7, pSelriNex.GetProperty("Other"))
    End Sub

    <Fact>
    Public Sub DraftMode_KeepsOnlyTheEnvelope_AfterSetDynamicLegendElement()
        Dim h As New Host
        h.DynamicLegend.AddElement(New TextElementClass With {.Text = "old"})
        ' Until SetDynamicLegendElement is called, DraftMode throws with this message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() h.Manager.DraftMode())
        Assert.Equal("Dynamic Legend element has not been set.", ex.Message)
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        h.Manager.DraftMode()
        ' DraftMode removed the added "old" text, leaving only the envelope, and cleared the fixed
        ' aspect ratio.
        Assert.Equal(1, h.DynamicLegend.ElementCount)
        Assert.Equal("MLCFRAMEENVELOPE", CType(h.DynamicLegend.Element(0), IElementProperties).Name)
        Assert.False(h.DynamicLegend.FixedAspectRatio)
    End Sub

    <Fact>
    Public Sub Reset_RequiresSetDynamicLegendElementAgain()
        Dim h As New Host
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        ' After Reset, the element must be set again before DraftMode works.
        h.Manager.Reset()
        Assert.ThrowsAny(Of Exception)(Sub() h.Manager.DraftMode())
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        h.Manager.DraftMode()
    End Sub

    <Fact>
    Public Sub GeometryHelpers()
        Dim h As New Host
        Dim pPolygon As IPolygon = h.Manager.Env2Polygon(Host.Env(1, 2, 3, 6))
        Assert.Equal({1.0, 2, 3, 6}, {pPolygon.Envelope.XMin, pPolygon.Envelope.YMin, pPolygon.Envelope.XMax, pPolygon.Envelope.YMax})
        Assert.Equal(Math.PI / 2, h.Manager.Deg2Rad(90), 12)
        ' This is the inch-to-meter unit factor of 0.0254, not the 1000 m per inch that the frame
        ' shows.
        Assert.Equal(0.0254, h.Manager.PageUnitsToMapUnits(h.Layout, h.Map), 12)
    End Sub

    <Fact>
    Public Sub TransformRotatedPageUnitsToMapUnits_GivesTheVisibleAreaOfARotatedMap()
        Dim h As New Host
        ' A 6 by 3 inch frame showing 6000 by 3000 m, still 1000 m per inch.
        h.MapFrame.Geometry = Host.Env(1, 4, 7, 7)
        h.Map.Extent = Host.Env(0, 0, 6000, 3000)
        CType(h.Map, IActiveView).ScreenDisplay.DisplayTransformation.Rotation = 90
        Dim pShape As IPolygon = h.Manager.TransformRotatedPageUnitsToMapUnits(h.Manager.Env2Polygon(h.MapFrame.Geometry.Envelope), h.Layout, h.MapFrame)
        Dim pEnv As IEnvelope = pShape.Envelope
        ' Turned 90° about the extent's centre (3000, 1500), the 6000 m width runs north–south: x
        ' is 3000 ± 1500 and y is 1500 ± 3000, giving 1500 to 4500 and -1500 to 4500.
        Assert.Equal({1500.0, -1500, 4500, 4500}, {pEnv.XMin, pEnv.YMin, pEnv.XMax, pEnv.YMax}, New Near)

        ' The rotation goes back to 0 so that the cell case, which passes the extra arguments,
        ' does not inherit the 90° turn.
        CType(h.Map, IActiveView).ScreenDisplay.DisplayTransformation.Rotation = 0
        Dim pCell As IArea = h.Manager.TransformRotatedPageUnitsToMapUnits(h.Manager.Env2Polygon(Host.Env(0, 0, 0.1, 0.1)), h.Layout, h.MapFrame, True, 0, 1, 3, 4)
        Assert.Equal({2250.0, 2500}, {pCell.Centroid.X, pCell.Centroid.Y}, New Near)
    End Sub
End Class

''' <summary>Equal to a millionth.</summary>
Public Class Near
    Implements IEqualityComparer(Of Double)

    ''' <summary>
    ''' Two values count as equal when they differ by less than 0.000001, so rotated and converted
    ''' results match the round numbers expected.
    ''' </summary>
    Public Overloads Function Equals(ByVal x As Double, ByVal y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
        Return Math.Abs(x - y) < 0.000001
    End Function

    ''' <summary>
    ''' Every value hashes to 0, so no hash ever separates two doubles and Equals always decides.
    ''' </summary>
    Public Overloads Function GetHashCode(ByVal obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
        Return 0
    End Function
End Class
