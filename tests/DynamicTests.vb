Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Each test builds a new Host, adds layers with features inside, across or outside the 6000 by
''' 6000 meter frame extent, and refreshes the Dynamic Legend. The expected arrays list the title,
''' then for each kept layer its name, field heading and the labels of the classes that survive.
''' </summary>
Public Class DynamicTests

    ''' <summary>Adds a dynamic layer of string values; features are value, envelope pairs.</summary>
    Private Shared Function Dynamic(ByVal h As Host, ByVal sName As String, ByVal pRenderer As IFeatureRenderer, ByVal ParamArray Features() As Object) As FeatureLayerClass
        ' The layer goes into the map and gets a legend item before MakeDynamic lists it in the
        ' DynamicLayers settings.
        Dynamic = h.AddLayer(sName, "ZONE", esriFieldType.esriFieldTypeString, pRenderer, Features)
        h.MakeDynamic(Dynamic)
    End Function

    ''' <summary>
    ''' Sets the selection option for this refresh, binds the Host's legend element and refreshes
    ''' the given page. It then requires that nothing was written to the error output and returns
    ''' the texts left in the legend.
    ''' </summary>
    Private Shared Function Refresh(ByVal h As Host, Optional ByVal lOption As Integer = 0, Optional ByVal lPage As Integer = 0) As String()
        h.Properties.SetProperty("SelectionOption", lOption)
        ' Both calls run inside Host.Dialog, so anything either of them reports ends up in the
        ' captured text, which must be empty.
        Assert.Equal("", Host.Dialog(Sub()
                                         h.Manager.SetDynamicLegendElement(h.DynamicLegend)
                                         h.Manager.RefreshLegend(lPage)
                                     End Sub))
        Return h.Texts()
    End Function

    <Theory>
    <InlineData(0, "A B")>
    <InlineData(1, "A")>
    Public Sub OnlyClassesWithFeaturesInTheFrameExtentAreKept(ByVal lOption As Integer, ByVal sKept As String)
        Dim h As New Host
        ' A lies well inside the 0–6000 extent, B straddles the right edge at x = 6000 (5900–6100)
        ' and C lies wholly outside. Option 0 is expected to keep A and B but option 1 only A, so
        ' the partly outside feature counts under the first option and not the second.
        Dynamic(h, "Zones", Host.Unique("ZONE", "A", "B", "C"), "A", Host.Env(100, 100, 200, 200), "B", Host.Env(5900, 100, 6100, 200), "C", Host.Env(7000, 0, 7100, 100))
        Assert.Equal(("Legend Zones ZONE " & sKept).Split(" "c), Refresh(h, lOption))
    End Sub

    <Theory>
    <InlineData(0, "A")>
    <InlineData(45, "D")>
    Public Sub ARotatedFrameSelectsWhatItShows(ByVal dRotation As Double, ByVal sKept As String)
        Dim h As New Host
        ' D (y 6400–6500) lies above the unrotated extent. Turning the 6000 m square 45° about its
        ' centre (3000, 3000) lifts its top corner to about 3000 + 3000·√2 ≈ 7243 and cuts off the
        ' bottom-left corner where A sits, so the rotated frame is expected to keep D and drop A.
        Dynamic(h, "Zones", Host.Unique("ZONE", "A", "D"), "A", Host.Env(100, 100, 200, 200), "D", Host.Env(2950, 6400, 3050, 6500))
        CType(h.Map, IActiveView).ScreenDisplay.DisplayTransformation.Rotation = dRotation
        Assert.Equal(("Legend Zones ZONE " & sKept).Split(" "c), Refresh(h))
    End Sub

    <Theory>
    <InlineData(2, 1, True, "A S")>
    <InlineData(2, 2, True, "B S")>
    <InlineData(2, 0, True, "B S")>
    <InlineData(3, 1, True, "A")>
    <InlineData(2, 1, False, "A B S")>
    Public Sub SeriesOptionsUseTheShapeOfThePage(ByVal lOption As Integer, ByVal lPage As Integer, ByVal bSeries As Boolean, ByVal sKept As String)
        Dim h As New Host
        ' The two index pages built below split the extent at x = 3000: A lies on page 1, B on
        ' page 2 and S straddles the boundary (2950–3050).
        Dynamic(h, "Zones", Host.Unique("ZONE", "A", "B", "S"), "A", Host.Env(100, 100, 200, 200), "B", Host.Env(4000, 100, 4100, 200), "S", Host.Env(2950, 3000, 3050, 3100))
        Dim pPages As New FeatureClass("Pages")
        For Each pPage As Object In {Host.Env(0, 0, 3000, 6000), Host.Env(3000, 0, 6000, 6000)}
            pPages.CreateFeature().Shape = h.Manager.Env2Polygon(pPage)
        Next
        h.Map.AddLayer(New FeatureLayerClass With {.Name = "Pages", .FeatureClass = pPages})
        ' Without these series properties, option 2 is expected to fall back to the frame extent
        ' and keep all three classes.
        If bSeries Then
            Dim pSeries As New PropertySet, pSelriNex As New PropertySet, pCustom As New PropertySet
            pSeries.SetProperty("IndexLayerName", "Pages")
            ' Page 0 in the inline data is expected to behave like this default page 2, giving B
            ' and S.
            pSeries.SetProperty("DefaultPage", 2)
            pSelriNex.SetProperty("MapSeriesProperties", pSeries)
            pCustom.SetProperty("SelriNexProperties", pSelriNex)
            h.MapFrame.CustomProperty = pCustom
        End If
        ' Option 2 keeps the classes touching the chosen page, including S across its edge, while
        ' option 3 on page 1 drops S and keeps only A.
        Assert.Equal(("Legend Zones ZONE " & sKept).Split(" "c), Refresh(h, lOption, lPage))
    End Sub

    <Fact>
    Public Sub UniqueValueClasses_DefaultSymbolQuotesAndEmptyItems()
        Dim h As New Host
        Dim pZones As UniqueValueRendererClass = Host.Unique("ZONE", "A", "B")
        pZones.UseDefaultSymbol = True
        ' Z matches no listed value, so with UseDefaultSymbol it appears under "<all other
        ' values>"; B lies outside the frame and is dropped.
        Dynamic(h, "Zones", pZones, "A", Host.Env(100, 100, 200, 200), "Z", Host.Env(300, 300, 400, 400), "B", Host.Env(7000, 0, 7100, 100))
        ' The apostrophe in St. John's must survive whatever clause selects this class; Other has
        ' no features and is dropped.
        Dynamic(h, "Towns", Host.Unique("ZONE", "St. John's", "Other"), "St. John's", Host.Env(100, 100, 200, 200))
        ' Far has no feature in the frame, so the whole layer, name and heading included, is
        ' expected to be gone from the legend.
        Dynamic(h, "Far", Host.Unique("ZONE", "X"), "X", Host.Env(7000, 0, 7100, 100))
        Assert.Equal({"Legend", "Zones", "ZONE", "A", "<all other values>", "Towns", "ZONE", "St. John's"}, Refresh(h))
    End Sub

    <Fact>
    Public Sub ClassBreaksAndSimpleRenderers()
        Dim h As New Host
        ' The values 5 (up to 10) and 25 (20 to 30) keep the first and third classes, labelled 10
        ' and 20 - 30, while the empty middle class is dropped.
        h.MakeDynamic(h.AddLayer("Depth", "DEPTH", esriFieldType.esriFieldTypeDouble, Host.Breaks("DEPTH", 10, 20, 30), 5.0, Host.Env(100, 100, 200, 200), 25.0, Host.Env(300, 300, 400, 400)))
        Dynamic(h, "Wells", New SimpleRendererClass, "W", Host.Env(100, 100, 200, 200))
        Dynamic(h, "Far", New SimpleRendererClass, "W", Host.Env(7000, 0, 7100, 100))
        ' A simple renderer's single class has an empty label, so the kept Wells layer adds an
        ' empty text; Far, whose only feature is outside, adds nothing.
        Assert.Equal({"Legend", "Depth", "DEPTH", "10", "20 - 30", "Wells", ""}, Refresh(h))
    End Sub

    <Theory>
    <InlineData(True, "B")>
    <InlineData(False, "A")>
    Public Sub TheDefinitionQueryAndSelectionSetLimitTheSearch(ByVal bQuery As Boolean, ByVal sKept As String)
        Dim h As New Host
        ' Both features lie in the frame, so only the definition query or the definition selection
        ' set decides which class remains.
        Dim pZones As FeatureLayerClass = Dynamic(h, "Zones", Host.Unique("ZONE", "A", "B"), "A", Host.Env(100, 100, 200, 200), "B", Host.Env(300, 300, 400, 400))
        If bQuery Then
            pZones.DefinitionExpression = "ZONE <> 'A'"
        Else
            Dim pSelection As New SelectionSet(pZones.FeatureClass)
            ' The expected result A means ID 1 belongs to the first feature created.
            pSelection.Add(1)
            pZones.DefinitionSelectionSet = pSelection
        End If
        Assert.Equal({"Legend", "Zones", "ZONE", sKept}, Refresh(h))
    End Sub

    <Fact>
    Public Sub RenderersOnAJoinedFieldBuildTheirClausesOnTheJoin()
        Dim h As New Host
        Dim pOwners As New FeatureClass("Owners")
        pOwners.AddField(New Field("ZONE", esriFieldType.esriFieldTypeString))
        pOwners.AddField(New Field("KIND", esriFieldType.esriFieldTypeString))
        pOwners.AddField(New Field("RATE", esriFieldType.esriFieldTypeDouble))
        For Each vRow As Object() In {New Object() {"A", "Public", 0.5}, New Object() {"B", "Trust", 1.5}, New Object() {"C", "Private", 1.5}}
            Dim pRow As IFeature = pOwners.CreateFeature()
            ' Field indexes start at 2 for the first added field, as in Host.AddLayer.
            pRow.Value(2) = vRow(0) : pRow.Value(3) = vRow(1) : pRow.Value(4) = vRow(2)
        Next
        Dim pKinds As UniqueValueRendererClass = Host.Unique("Owners.KIND", "Public", "Private")
        pKinds.UseDefaultSymbol = True
        Dim pRates As ClassBreaksRendererClass = Host.Breaks("Owners.RATE", 1, 2)
        For Each pRenderer As IFeatureRenderer In {pKinds, pRates}
            Dim pLayer As FeatureLayerClass = Dynamic(h, "Zones", pRenderer, "A", Host.Env(100, 100, 200, 200), "B", Host.Env(300, 300, 400, 400), "C", Host.Env(7000, 0, 7100, 100))
            ' The join on ZONE is applied after the layer is made dynamic; Owners.KIND and
            ' Owners.RATE exist only through it.
            pLayer.FeatureClass = New RelQueryTable(pLayer.FeatureClass, "ZONE", pOwners, "ZONE")
        Next
        ' Kinds: A is Public and inside, B is Trust and falls under all other values, C (Private)
        ' is outside. Rates: A's 0.5 lands in the class up to 1, B's 1.5 in 1 - 2, and C is
        ' outside.
        Assert.Equal({"Legend", "Zones", "Owners.KIND", "Public", "<all other values>", "Zones", "Owners.RATE", "1", "1 - 2"}, Refresh(h))
    End Sub

    <Theory>
    <InlineData("Personal Geodatabase Feature Class", True)>
    <InlineData("Shapefile Feature Class", True)>
    <InlineData("SDE Feature Class", False)>
    Public Sub FieldNamesAreDelimitedByTheDataSourceCategory(ByVal sCategory As String, ByVal bDelimited As Boolean)
        Dim h As New Host
        Dim pDepth As FeatureLayerClass = h.AddLayer("Depth", "MAX DEPTH", esriFieldType.esriFieldTypeDouble, Host.Breaks("MAX DEPTH", 10, 20), 15.0, Host.Env(100, 100, 200, 200))
        h.MakeDynamic(pDepth)
        ' Only the data source category changes between cases, and the field name MAX DEPTH
        ' contains a space.
        pDepth.DataSourceName = New FeatureClassName With {.Category = sCategory}
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        ' Called directly rather than through Refresh, because for SDE error text is expected and
        ' Refresh asserts that there is none.
        Dim sShown As String = Host.Dialog(Sub() h.Manager.RefreshLegend(0))
        If bDelimited Then
            Assert.Equal("", sShown)
            Assert.Equal({"Legend", "Depth", "MAX DEPTH", "10 - 20"}, h.Texts())
        Else
            Assert.Contains("An error has occured while attempting to upate Dynamic Legend.", sShown)
        End If
    End Sub

    <Fact>
    Public Sub ItemsNotListedOrNotSupportedKeepTheirGraphics()
        Dim h As New Host
        ' With AutoVisibility on, the invisible Hidden layer is expected to leave no text at all.
        h.Legend.AutoVisibility = True
        h.AddLayer("Hidden", "ZONE", esriFieldType.esriFieldTypeString, Host.Unique("ZONE", "H")).Visible = False
        ' Plain is never made dynamic, so its item keeps P although its feature lies outside the
        ' frame.
        h.AddLayer("Plain", "ZONE", esriFieldType.esriFieldTypeString, Host.Unique("ZONE", "P"), "P", Host.Env(7000, 0, 7100, 100))
        ' The bivariate renderer is left as it is: Q stays although its only feature is outside
        ' the frame.
        Dynamic(h, "Both", New BivariateRendererClass With {.MainRenderer = Host.Unique("ZONE", "Q")}, "Q", Host.Env(7000, 0, 7100, 100))
        Dynamic(h, "Zones", Host.Unique("ZONE", "A", "B"), "B", Host.Env(100, 100, 200, 200))
        ' In Zones only B has a feature in the frame, so A is dropped.
        Assert.Equal({"Legend", "Plain", "ZONE", "P", "Both", "ZONE", "Q", "Zones", "ZONE", "B"}, Refresh(h))
    End Sub
End Class
