Imports ESRI.ArcGIS.Carto
Imports FENDEVEXBookLayouts
Imports MLCTOCLayouts

Public Class BookTests

    ''' <summary>Book B1 with section S1 (templates T1, T2) and book B2 with section S2 (template T3); T2 and T3 hold a legend frame.</summary>
    Private Shared Function OnATemplate(ByVal sActiveType As String, ByVal sSection As String, ByVal sTemplate As String) As Host
        Dim h As New Host
        h.LegendFrame.Name = "Layout legend"
        Dim pTemplate As New PageLayout
        Dim pLegend As New Legend With {.Title = "Template legend", .Map = h.Map}
        pTemplate.AddElement(New MapSurroundFrameClass With {.Name = "Legend", .MapSurround = pLegend, .MapFrame = h.MapFrame, .Geometry = Host.Env(1, 1, 3, 3)}, 0)
        ' The book manager keeps its books in shared dictionaries, so this discarded instance
        ' fills the state that the manager under test reads; the keys outlive the test, and each
        ' call overwrites the same keys rather than adding new ones.
        Dim pBooks As New FENDEVEXBookLayoutManager
        pBooks.AddSection("B1", "S1")
        pBooks.AddSection("B2", "S2")
        pBooks.AddTemplate("S1", "T1", New PageLayout)
        pBooks.AddTemplate("S1", "T2", pTemplate)
        pBooks.AddTemplate("S2", "T3", pTemplate)
        ' Active type and key are shared fields, so setting them on this instance, which is never
        ' kept, makes T1 the active entry for every reader.
        Dim pTOC As New MLCTOCLayoutsManager With {.ActiveType = sActiveType, .ActiveKey = "T1"}
        h.Properties.SetProperty("LegendSource", 1)
        h.Properties.SetProperty("LegendSectionKey", sSection)
        h.Properties.SetProperty("LegendTemplateKey", sTemplate)
        Return h
    End Function

    <Fact>
    Public Sub TheLegendIsDrawnFromTheStoredTemplate()
        ' T2 sits in S1, the section of the active T1, so the stored template is found and its
        ' legend, not the layout's, gives the only text.
        Dim h As Host = OnATemplate("SectionTemplate", "S1", "T2")
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        Assert.True(h.Manager.CanDrawDynamicLegend(h.DynamicLegend))
        h.Manager.RefreshLegend(0)
        Assert.Equal({"Template legend"}, h.Texts())
    End Sub

    ''' <summary>
    ''' Each case breaks one match: T2 belongs to S1 rather than the stored S2; T3 belongs to S2 in
    ''' book B2 while the active T1 is in S1 of B1; or the active type is Section rather than
    ''' SectionTemplate.
    ''' </summary>
    <Theory>
    <InlineData("SectionTemplate", "S2", "T2")>
    <InlineData("SectionTemplate", "S1", "T3")>
    <InlineData("Section", "S1", "T2")>
    Public Sub NoFrameIsFoundOutsideTheActiveBookAndSection(ByVal sActiveType As String, ByVal sSection As String, ByVal sTemplate As String)
        Dim h As Host = OnATemplate(sActiveType, sSection, sTemplate)
        Assert.False(h.Manager.CanDrawDynamicLegend(h.DynamicLegend))
    End Sub
End Class
