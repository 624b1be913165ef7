Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework

Public Class DrawTests
    ''' <summary>
    ''' One point as a page distance (1/72 inch), used to turn gaps given in points into the
    ''' coordinates the placed envelopes report.
    ''' </summary>
    Const Pt As Double = 1 / 72

    ''' <summary>A legend of two layers: Zones (values A, B) and Depth (breaks 10, 20), title gap 2, item gap 10, patch gap 4.</summary>
    Private Shared Function TwoLayers() As Host
        Dim h As New Host
        h.AddLayer("Zones", "ZONE", esriFieldType.esriFieldTypeString, Host.Unique("ZONE", "A", "B"), "A", Host.Env(0, 0, 100, 100))
        h.AddLayer("Depth", "DEPTH", esriFieldType.esriFieldTypeDouble, Host.Breaks("DEPTH", 10, 20), 5.0, Host.Env(0, 0, 100, 100))
        h.Legend.Format.TitleGap = 2
        h.Legend.Format.VerticalItemGap = 10
        h.Legend.Format.VerticalPatchGap = 4
        Return h
    End Function

    ''' <summary>
    ''' Any message routed to the dialog makes Host.Dialog return non-empty text and fails the test
    ''' before the placements are read.
    ''' </summary>
    Private Shared Function Refresh(ByVal h As Host) As List(Of KeyValuePair(Of String, IEnvelope))
        Assert.Equal("", Host.Dialog(Sub()
                                         h.Manager.SetDynamicLegendElement(h.DynamicLegend)
                                         h.Manager.RefreshLegend(0)
                                     End Sub))
        Return h.Placed()
    End Function

    ''' <summary>
    ''' First throws when no graphic carries that text, so a missing label fails here rather than at
    ''' a later assert.
    ''' </summary>
    Private Shared Function Bounds(ByVal h As Host, ByVal sText As String) As IEnvelope
        Return h.Placed().First(Function(p) p.Key = sText).Value
    End Function

    <Fact>
    Public Sub SetDynamicLegendElement_FindsTheLegendFrameByName()
        Dim h As Host = TwoLayers()
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        Assert.True(h.Manager.CanDrawDynamicLegend(h.DynamicLegend))

        ' Renaming the frame alone makes the legend undrawable; the frame named Legend nested in a
        ' group then makes it drawable again, so the search goes into group elements.
        h.LegendFrame.Name = "Elsewhere"
        Assert.False(h.Manager.CanDrawDynamicLegend(h.DynamicLegend))
        Dim pGroup As New GroupElementClass
        pGroup.AddElement(New MapSurroundFrameClass With {.Name = "Legend", .MapSurround = h.Legend})
        h.Layout.AddElement(pGroup, 0)
        Assert.True(h.Manager.CanDrawDynamicLegend(h.DynamicLegend))
    End Sub

    <Fact>
    Public Sub RefreshLegend_CopiesTheGraphicsDownFromTheTopLeftOfTheEnvelope()
        Dim h As Host = TwoLayers()
        ' Set beforehand so the assert at the end shows the refresh leaves draft mode off.
        h.DynamicLegend.DraftMode = True
        Dim p = Refresh(h)
        Assert.Equal({"Legend", "Zones", "ZONE", "A", "B", "Depth", "DEPTH", "10", "10 - 20"}, p.Select(Function(g) g.Key))
        Assert.Equal("LEGEND TITLE", CType(h.DynamicLegend.Element(1), IElementProperties).Name)
        ' Graphics start at the top-left corner of the dynamic element's envelope, x 4 and y 3.5;
        ' the right-to-left test uses its right side, x 8.
        Assert.Equal({4.0, 3.5}, {p(0).Value.XMin, p(0).Value.YMax}, New Near)
        Assert.All(p, Sub(g) Assert.Equal(4.0, g.Value.XMin, 9))
        ' Gaps traced: title to Zones is TitleGap (2 pt), Zones to its heading ZONE is
        ' VerticalPatchGap (4 pt), and B to the next layer Depth is VerticalItemGap (10 pt).
        Assert.Equal(p(0).Value.YMin - 2 * Pt, p(1).Value.YMax, 9)
        Assert.Equal(p(1).Value.YMin - 4 * Pt, p(2).Value.YMax, 9)
        Assert.Equal(p(4).Value.YMin - 10 * Pt, p(5).Value.YMax, 9)
        ' The legend frame's own graphics must stay in its own area, x 0.5 to 3, clear of the
        ' copies placed from x 4.
        Dim pFrameGraphics As IEnumElement = h.Legend.Item(0).Graphics
        Dim pGraphic As IElement = pFrameGraphics.Next
        Do While pGraphic IsNot Nothing
            Dim pEnv As New Envelope
            pGraphic.QueryBounds(h.Layout.ScreenDisplay, pEnv)
            Assert.InRange(pEnv.XMin, 0.5, 3)
            pGraphic = pFrameGraphics.Next
        Loop
        Assert.False(h.DynamicLegend.DraftMode)
        Assert.Equal("", AppRef.RunningStatusBar.Message(0))
    End Sub

    <Fact>
    Public Sub RefreshLegend_RightToLeft_StartsAtTheTopRight()
        Dim h As Host = TwoLayers()
        h.Legend.RightToLeft = True
        Dim p = Refresh(h)
        Assert.Equal({8.0, 3.5}, {p(0).Value.XMax, p(0).Value.YMax}, New Near)
        Assert.All(p, Sub(g) Assert.Equal(8.0, g.Value.XMax, 9))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AGraphicBelowTheEnvelope_StartsANewColumn(ByVal bRightToLeft As Boolean)
        Dim h As Host = TwoLayers()
        h.Legend.RightToLeft = bRightToLeft
        ' One inch tall, so the first column ends after A and B tops the next column at y 3.5.
        h.DynamicLegend.Element(0).Geometry = Host.Env(4, 2.5, 8, 3.5)
        Dim p = Refresh(h)
        ' Column width is the widest of Zones, ZONE and A; the next column starts 5 pt beyond it,
        ' to the right or, right-to-left, to the left.
        Dim dColumn As Double = p.Skip(1).Take(3).Max(Function(g) g.Value.Width)
        Dim pB As IEnvelope = Bounds(h, "B")
        Assert.Equal(3.5, pB.YMax, 9)
        If bRightToLeft Then
            Assert.Equal(8 - dColumn - 5 * Pt, pB.XMax, 9)
        Else
            Assert.Equal(4 + dColumn + 5 * Pt, pB.XMin, 9)
        End If
    End Sub

    <Fact>
    Public Sub AnItemWithNewColumn_StartsANewColumn()
        Dim h As Host = TwoLayers()
        h.Legend.Item(1).NewColumn = True
        Dim p = Refresh(h)
        ' With NewColumn on Depth, the first column holds Zones, ZONE, A and B, and Depth starts
        ' the second at the top.
        Dim dColumn As Double = p.Skip(1).Take(4).Max(Function(g) g.Value.Width)
        Assert.Equal({4 + dColumn + 5 * Pt, 3.5}, {Bounds(h, "Depth").XMin, Bounds(h, "Depth").YMax}, New Near)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub KeepTitleWithPatch_MovesALayerNameThatWouldEndAColumn(ByVal bKeep As Boolean)
        Dim h As New Host
        h.Legend.Format.ShowTitle = False
        h.AddLayer("Zones", "ZONE", esriFieldType.esriFieldTypeString, Host.Unique("ZONE", "A", "B"))
        h.AddLayer("Roads", "TYPE", esriFieldType.esriFieldTypeString, Host.Unique("TYPE", "X"))
        h.Legend.Item(0).ShowHeading = False
        h.Legend.Item(1).ShowHeading = False
        ' 66 pt tall; the expected values fit 12 pt text with 5 pt gaps: Zones, A and B with three
        ' gaps put Roads at 51 pt down, ending at 63, so X would top at 68, past 66.
        h.DynamicLegend.Element(0).Geometry = Host.Env(4, 3.5 - 66 * Pt, 8, 3.5)
        h.Properties.SetProperty("KeepTitleWithPatch", bKeep)
        Refresh(h)
        ' Without keep, X alone starts the next column at 3.5; with keep, Roads moves there too
        ' and X sits 17 pt (12 + 5) below it.
        Assert.Equal(If(bKeep, 3.5, 3.5 - 51 * Pt), Bounds(h, "Roads").YMax, 9)
        Assert.Equal(If(bKeep, 3.5 - 17 * Pt, 3.5), Bounds(h, "X").YMax, 9)
    End Sub

    <Fact>
    Public Sub WrapText_WrapsLayerNamesAndClassLabelsBeforePlacing()
        Dim h As New Host
        h.AddLayer("Residential low density", "ZONE", esriFieldType.esriFieldTypeString, Host.Unique("ZONE", "North Eastern Industrial"))
        h.Properties.SetProperty("WrapText", True)
        ' With length 10, "Residential" splits as "Residenti-" plus "al", and the three-line name
        ' is 36 pt tall, 12 pt per line.
        h.Properties.SetProperty("WrapLength", 10)
        Dim p = Refresh(h)
        Assert.Equal({"Legend", "Residenti-" & vbCrLf & "al low" & vbCrLf & "density", "ZONE", "North" & vbCrLf & "Eastern" & vbCrLf & "Industrial"}, p.Select(Function(g) g.Key))
        Assert.Equal(3 * 12 * Pt, p(1).Value.Height, 9)
        Assert.Equal(p(1).Value.YMin - 5 * Pt, p(2).Value.YMax, 9)
    End Sub

    <Fact>
    Public Sub ShrinkElementsToFit_ShrinksInAtMostSixPasses()
        Dim h As Host = TwoLayers()
        ' Half an inch square; six shrink passes at 4% take the 14 pt title to 14 × 0.96^6 ≈ 10.96
        ' pt, and all nine graphics are still placed.
        h.DynamicLegend.Element(0).Geometry = Host.Env(4, 3, 4.5, 3.5)
        h.Properties.SetProperty("ShrinkElementsToFit", True)
        Refresh(h)
        Dim pTitle As ITextElement = h.DynamicLegend.Element(1)
        Assert.Equal(14 * 0.96 ^ 6, pTitle.Symbol.Size, 9)
        Assert.Equal(9, h.Placed().Count)
    End Sub

    <Fact>
    Public Sub WithoutFrameExpansion_GraphicsFromTheFirstOneAcrossTheSideAreLeftOut()
        Dim h As Host = TwoLayers()
        ' One inch wide and tall, so B would start a new column past the right side; with
        ' expansion off, B and every graphic after it are left out.
        h.DynamicLegend.Element(0).Geometry = Host.Env(4, 2.5, 5, 3.5)
        h.Properties.SetProperty("AllowFrameExpansion", False)
        Assert.Equal({"Legend", "Zones", "ZONE", "A"}, Refresh(h).Select(Function(g) g.Key))
    End Sub

    <Fact>
    Public Sub ErrorsAreShownInTheDialog()
        Dim h As Host = TwoLayers()
        ' RefreshLegend before SetDynamicLegendElement reports that no legend is set.
        Dim sShown As String = Host.Dialog(Sub() h.Manager.RefreshLegend(0))
        Assert.Contains("An error has occured while attempting to upate Dynamic Legend.", sShown)
        Assert.Contains("Dynamic Legend has not been set.", sShown)

        ' A frame name that matches nothing leaves the properties unset, which the next refresh
        ' reports.
        h.Properties.SetProperty("LegendFrameName", "Missing")
        h.Manager.SetDynamicLegendElement(h.DynamicLegend)
        Assert.Contains("Dynamic Legend properties have not been set.", Host.Dialog(Sub() h.Manager.RefreshLegend(0)))

        ' A bare group element has no series properties, so setting it reports that at once.
        sShown = Host.Dialog(Sub() h.Manager.SetDynamicLegendElement(New GroupElementClass))
        Assert.Contains("Dynamic Legend element no longer has series properties.", sShown)
    End Sub

    <Fact>
    Public Sub WrapTextRules()
        ' Length 0 returns the text unchanged, markers included; otherwise each $$NEWLINE becomes
        ' a line break, a line longer than the length breaks at a space, and a longer word is cut
        ' with a hyphen counted in the length ("ab-" for 3).
        Assert.Equal("a$$NEWLINEb c", WrapText("a$$NEWLINEb c", 0))
        Assert.Equal("Hello" & vbCrLf & "World", WrapText("Hello$$NEWLINEWorld", 20))
        Assert.Equal("Hello" & vbCrLf & "World" & vbCrLf & "wide", WrapText("Hello$$NEWLINEWorld wide", 8))
        Assert.Equal("abc" & vbCrLf & "defg", WrapText("abc defg", 5))
        Assert.Equal("ab-" & vbCrLf & "cd", WrapText("abcd", 3))
        Assert.Equal("Residenti-" & vbCrLf & "al low" & vbCrLf & "density" & vbCrLf & "housing", WrapText("Residential low density housing", 10))
    End Sub
End Class
