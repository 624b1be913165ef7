Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports FENDEVEXBookLayouts
Imports MLCTOCLayouts
Imports FENDEVEXMapSeries
Imports FENDEVEXExpressions
Imports System.Windows.Forms
Imports FENDEVEXExceptionHandler
Imports ESRI.ArcGIS.ADF


<ComClass(ObraTorManager.ClassId, ObraTorManager.InterfaceId, ObraTorManager.EventsId), _
 System.Runtime.InteropServices.ProgId("ObraTor.ObraTorManager")> _
Public Class ObraTorManager

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class and its interfaces to COM. Changing them breaks existing
    ''' registrations and any client that binds to these IDs.
    ''' </summary>
    Public Const ClassId As String = "54B72FFE-60BE-433E-B0C8-C4B2694E3105"
    Public Const InterfaceId As String = "9263B0CF-240C-44C3-8B60-7120D405FB8E"
    Public Const EventsId As String = "FFDF4E99-52BD-41A4-9E67-3C94FFC04191"
#End Region

#Region "Class variable declarations and member properties."

#Region "Class variable declarations."
    Private m_bDynamicLegendElementSet As Boolean
    Private m_pDynamicLegendElement As IGroupElement
    Private DynamicLegendProperties As IPropertySet
    Private m_pMapSeriesManager As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
    Private m_pTOCLayoutsManager As MLCTOCLayoutsManager
    Private m_pBookLayoutManager As FENDEVEXBookLayoutManager
    Private m_pExpressionBuilder As FENDEVEXExpressionEvaluator
    Private m_pLegendFrames As Collection
    Private m_pSectionKeys As Collection
    Private m_pTemplateKeys As Collection
    Private m_pLegendFrame As IMapSurroundFrame
    Private m_pLegendPageLayout As IPageLayout
    Private m_lLegendSource As Integer
    Private m_sLegendSectionKey As String
    Private m_sLegendTemplateKey As String
    Private m_sLegendFrameName As String
    Private m_pDynamicLayers As IPropertySet
    Private m_lSelectionOption As Integer
    Private m_bAutoAddLayers As Boolean
    Private m_bRecalcLabelExpressions As Boolean
    Private m_bAllowFrameExpansion As Boolean
    Private m_bShrinkElementsToFit As Boolean
    Private m_lShrinkPercentage As Integer
    Private m_bWrapText As Boolean
    Private m_lWrapLength As Integer
    Private m_bKeepTitleWithPatch As Boolean
    Private m_bValidLegendFrame As Boolean = False
    Private m_bValidSection As Boolean = False
    Private m_bValidTemplate As Boolean = False
    Private m_bCanDrawDynamicLegend As Boolean
    Private m_pPageUnits As esriUnits
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' These hooks run during COM registration and unregistration and add nothing of their own.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    End Sub
#End Region

#Region "Class instance."
    Public Sub New()
        'Initialize member variables.
        m_bDynamicLegendElementSet = False
        ' Reset releases these managers.
        m_pBookLayoutManager = New FENDEVEXBookLayouts.FENDEVEXBookLayoutManager
        m_pTOCLayoutsManager = New MLCTOCLayoutsManager
        m_pMapSeriesManager = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        m_pExpressionBuilder = New FENDEVEXExpressions.FENDEVEXExpressionEvaluator
    End Sub
#End Region
#End Region

#Region "Public methods"
    'Public methods of the class exposed through COM.
    '-----------------------------------------------------------------------------------------------------
    'Function:  Reset
    '
    'Purpose:   Resets class variables, collections and objects to ensure
    '           each instance of this class is independent.
    '-----------------------------------------------------------------------------------------------------
    Sub Reset()
        ' Reset also releases the managers created in New. CheckElementProperties and
        ' GetDynamicLegendItemGraphics create their own managers, so they still work after
        ' this.
        m_pLegendFrames = Nothing
        m_pSectionKeys = Nothing
        m_pTemplateKeys = Nothing
        m_pTOCLayoutsManager = Nothing
        m_pBookLayoutManager = Nothing
        m_pMapSeriesManager = Nothing
        m_pExpressionBuilder = Nothing
        m_pLegendFrame = Nothing
        m_pLegendPageLayout = Nothing
        m_pDynamicLayers = Nothing
        DynamicLegendProperties = Nothing
        m_pDynamicLegendElement = Nothing
        m_bDynamicLegendElementSet = False
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  SetDynamicLegendElement
    '
    'Purpose:   Sets class variables from property set.
    'Inputs:    DynamicLegendElement As IGroupElement
    '-----------------------------------------------------------------------------------------------------
    Sub SetDynamicLegendElement(ByRef DynamicLegendElement As IGroupElement)
        ' Errors, including the one raised below, are shown in a dialog and not passed to the
        ' caller.
        Try
            ' The element must carry Dynamic Legend properties before any state changes.
            ' m_bValidLegendFrame is cleared because CheckElementProperties sets it only when
            ' it finds a frame. RefreshLegend refuses to draw while m_bCanDrawDynamicLegend is
            ' False.
            If HasDynamicLegendProperties(DynamicLegendElement) = False Then
                Err.Raise(vbObjectError + 513, "ObraTorManager.SetDynamicLegendElement", "Dynamic Legend element no longer has series properties.")
            End If

            'Set system object.
            m_pDynamicLegendElement = DynamicLegendElement
            'Reset the valid legend frame flag.
            m_bValidLegendFrame = False

            'Do we have enough information to process a dynamic legend?
            m_bCanDrawDynamicLegend = CheckElementProperties(DynamicLegendElement, True)

            'Set flag indicating dynamic legend has been set.
            m_bDynamicLegendElementSet = True


        Catch eError As Exception
            HandledExceptionManager.ShowDialog("An error has occured while attempting to initialize Dynamic Legend properties." & vbNewLine, _
              , , eError, , MessageBoxIcon.Warning)
        End Try
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  IsDynamicLegendElement
    '
    'Purpose:   Checks if a group element has Dynamic Legend properties.
    'Inputs:    GroupElement as IGroupElement
    'Returns:   Boolean
    '-----------------------------------------------------------------------------------------------------
    Function IsDynamicLegendElement(ByRef GroupElement As IGroupElement) As Boolean
        IsDynamicLegendElement = False
        If HasDynamicLegendProperties(GroupElement) Then
            IsDynamicLegendElement = True
        End If
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  CanDrawDynamicLegend
    '
    'Purpose:   Checks if the Dynamic Legend element has a valid legend frame.
    'Inputs:    DynamicLegendElement as IGroupElement
    'Returns:   Boolean
    '-----------------------------------------------------------------------------------------------------
    Function CanDrawDynamicLegend(ByRef DynamicLegendElement As IGroupElement) As Boolean

        ' This validates without persisting any option, frame or layout.
        CanDrawDynamicLegend = CheckElementProperties(DynamicLegendElement, False)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Purpose:   Updates Dynamic Legend.
    '-----------------------------------------------------------------------------------------------------
    Sub RefreshLegend(Optional ByVal MapSeriesPageNumber As Integer = 0)
        Try
            ' Both flags come from SetDynamicLegendElement. Reset clears the first one, so
            ' SetDynamicLegendElement has to run again after a Reset.
            If m_bDynamicLegendElementSet = False Then
                Err.Raise(vbObjectError + 513, "ObraTorManager.Refresh", "Dynamic Legend has not been set.")
            End If

            If m_bCanDrawDynamicLegend = False Then
                Err.Raise(vbObjectError + 513, "ObraTorManager.Refresh", "Dynamic Legend properties have not been set.")
            End If

            'Draw the legend.

            Draw(MapSeriesPageNumber)

        Catch eError As Exception
            HandledExceptionManager.ShowDialog("An error has occured while attempting to upate Dynamic Legend." & vbNewLine, _
              , , eError, , MessageBoxIcon.Warning)
        End Try
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Purpose:   Deletes all elements in the Dynamic Legend with the exception of the frame envelope
    '           element and turns off the fixed aspect ratio of the Dynamic Legend.
    '-----------------------------------------------------------------------------------------------------
    Sub DraftMode()

        ' Unlike RefreshLegend, this raises to the caller instead of showing a dialog.
        If m_bDynamicLegendElementSet = False Then
            Err.Raise(vbObjectError + 513, "ObraTorManager.DraftMode", "Dynamic Legend element has not been set.")
        End If

        Dim I As Object
        Dim Bounds As IBoundsProperties
        Dim pElementsToDelete As New Collection
        Dim pCurrentElement As IElement
        Dim Properties As IElementProperties
        Dim sElementName As String


        'Delete all elements in the dynamic frame except for the
        '"FENDEVEX Frame Envelope" element.
        For I = 0 To m_pDynamicLegendElement.ElementCount - 1
            pCurrentElement = m_pDynamicLegendElement.Element(I)
            Properties = pCurrentElement
            sElementName = Properties.Name
            If sElementName <> "MLCFRAMEENVELOPE" Then
                pElementsToDelete.Add(pCurrentElement)
            End If
        Next

        For I = 1 To pElementsToDelete.Count
            m_pDynamicLegendElement.DeleteElement(pElementsToDelete(I))
        Next
        pElementsToDelete = Nothing

        Bounds = m_pDynamicLegendElement
        ' With the fixed aspect ratio off, the emptied frame can be resized in either
        ' direction.
        Bounds.FixedAspectRatio = False
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  MakeDynamicLegendProperties
    '
    'Purpose:   Generates a new property set and adds default Series properties.
    'Returns:   IPropertySet
    '-----------------------------------------------------------------------------------------------------
    Function MakeDynamicLegendProperties() As IPropertySet
        MakeDynamicLegendProperties = NewDynamicLegendProperties()
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  AddDynamicLegendProperties
    '
    'Purpose:   Adds series properties to a ESRI feature group element.
    'Inputs:    GroupElement as IGroupElement, SeriesProperties as IPropertySet
    '-----------------------------------------------------------------------------------------------------
    Sub AddDynamicLegendProperties(ByRef GroupElement As IGroupElement, ByRef SeriesProperties As IPropertySet)
        ' The failure is raised to the caller, not shown in a dialog.
        If Not SetDynamicLegendProperties(GroupElement, SeriesProperties) Then
            Err.Raise(vbObjectError + 513, "ObraTorManager.AddDynamicLegendProperties", "Error attempting to set Dynamic Legend properties.")
        End If

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  RemoveDynamicLegendProperties
    '
    'Purpose:   Removes series properties from an ESRI feature group element.
    'Inputs:    GroupElement as IGroupElement
    '-----------------------------------------------------------------------------------------------------
    Sub RemoveDynamicLegendProperties(ByRef GroupElement As IGroupElement)
        DeleteDynamicLegendProperties(GroupElement)
    End Sub
#End Region

#Region "   Draw"
    ''' <summary>
    ''' Draw relies on SetDynamicLegendElement having found a legend frame. It reads
    ''' m_pLegendFrame, m_pDynamicLegendElement and the persisted options.
    ''' </summary>
    Private Sub Draw(ByVal PageNumber As Integer)
        'The procedure:
        '  1.  Deletes existing legend elements from dynamic legend element.
        '  2.  Queries the legend frame map to find elements which intersect the current page.
        '          a.  Copy symbols not containing layer references onto the dynamic legend.
        '          b.  For layers which can be identified by a spatial query, draw items which intersect the page.
        '  3.  Arranges the legend graphics in columns and shrinks or removes graphics which do not fit.

        UpdateStatusBar("Updating Dynamic Legend...", False, False, True)

        Dim I As Object
        Dim lIndex As Object
        Dim dShiftX As Double, dShiftY As Double, dVerticalGap As Object
        Dim dMoveX As Double, dMoveY As Double
        Dim dColumnWidth As Object
        Dim iLegendItemIndex As Integer
        Dim iCurrentLegendGraphic As Integer
        Dim iGraphicCount As Integer
        Dim vApp As Object
        Dim pApp As IApplication
        Dim pdoc As IMxDocument
        Dim pLayout As IPageLayout
        Dim pActiveView As IActiveView
        Dim pDisplay As IDisplay
        Dim pLegendFrameMap As IMap
        Dim pLegendFrameAV As IActiveView
        Dim pLegendFrameDisplay As IDisplay
        Dim pLegend As ILegend2
        Dim pLegendFormat As ILegendFormat
        Dim pReadingDirection As IReadingDirection

        'Get a reference to the application object.
        vApp = CreateObject("esriFramework.AppRef")
        pApp = vApp
        pdoc = pApp.Document
        pLayout = pdoc.PageLayout

        'Get a reference to the active view of the document.
        pActiveView = pdoc.ActiveView
        pDisplay = pActiveView.ScreenDisplay

        'Get a reference to the legend frame's active view and display.
        pLegendFrameMap = m_pLegendFrame.MapSurround.Map
        pLegendFrameAV = pLegendFrameMap
        pLegendFrameDisplay = pLegendFrameAV.ScreenDisplay

        'Get a pointer to the legend of the legend frame.
        pLegend = m_pLegendFrame.MapSurround
        ' The legend format supplies the gaps and title settings used to space the graphics.
        pLegendFormat = pLegend.Format

        'Get a pointer to the reading direction of the legend frame.
        pReadingDirection = pLegend

        'Delete items from the legend system element except for the frame envelope element.
        Dim DeleteCollection As New Collection
        Dim pCurrentElement As IElement
        Dim Properties As IElementProperties
        Dim sElementName As String
        Dim pFrameEnvelopeElement As IElement
        Dim pLegendFrameElement As IElement
        Dim pGraphicsComposite As IGraphicsComposite
        Dim vGraphicsData As Object
        Dim pPageUpperLeft As IPoint
        Dim pPageUpperRight As IPoint
        Dim dPageShapeWidth As Object
        Dim dPageShapeHeight As Object
        Dim pLegendUpperLeft As IPoint
        Dim pLegendUpperRight As IPoint
        Dim pTL As IPoint
        Dim pTR As IPoint
        Dim bTitle As Boolean
        Dim pDynamicLegendEnv As IEnvelope
        Dim pLegendEnv As IEnvelope
        Dim bPageAcrossBorder As Boolean
        Dim pLegendItem As ILegendItem3
        Dim bDynamicLegend As Boolean
        Dim bCurrentLegendItemIsDynamicItem As Boolean
        Dim bItemComplete As Boolean
        Dim bTitleMovedToNewColumn As Boolean
        Dim pCurrentLegendItemLayer As ILayer
        Dim I2 As Object
        Dim I3 As Object
        Dim I4 As Object
        Dim K As Object
        Dim pPreviousGraphic As IElement
        Dim pPreviousGraphicArea As IEnvelope
        Dim dShrinkRatio As Double
        Dim iShrinkAttemptCount As Integer
        Dim bFirstClass As Boolean
        Dim pNewLegendItemGraphics As Collection
        Dim pCurrentGraphicElement As IElement
        Dim pCurrentLegendGraphic As IElement
        Dim pNewShape As IEnvelope
        Dim pCloneableElement As IClone
        Dim pTransform2D As ITransform2D
        Dim pLegendItemGraphic As IElement
        Dim pGraphics As IEnumElement
        Dim pFrameElement As IFrameElement

        ' Elements are collected first and deleted afterwards, because deleting while indexing
        ' up to ElementCount would shift the remaining indices. The element named
        ' MLCFRAMEENVELOPE is kept, and its envelope bounds the layout.
        For I = 0 To m_pDynamicLegendElement.ElementCount - 1
            pCurrentElement = m_pDynamicLegendElement.Element(I)
            Properties = pCurrentElement
            sElementName = Properties.Name
            If sElementName <> "MLCFRAMEENVELOPE" Then
                DeleteCollection.Add(pCurrentElement)
            Else
                pFrameEnvelopeElement = pCurrentElement
            End If
        Next

        For I = 1 To DeleteCollection.Count
            m_pDynamicLegendElement.DeleteElement(DeleteCollection(I))
        Next
        DeleteCollection = Nothing

        'Get the graphics of the legend frame.
        pLegendFrameElement = m_pLegendFrame
        pGraphicsComposite = pLegendFrameElement

        'Get the extent of the frame envelope element.
        pDynamicLegendEnv = pFrameEnvelopeElement.Geometry.Envelope
        pPageUpperLeft = pDynamicLegendEnv.UpperLeft
        pPageUpperRight = pDynamicLegendEnv.UpperRight
        ' pTL and pTR are separate points used as the layout cursor. pPageUpperLeft and
        ' pPageUpperRight keep the top of the envelope, where each new column starts.
        pTL = New PointClass
        pTL.X = pPageUpperLeft.X
        pTL.Y = pPageUpperLeft.Y
        pTR = New PointClass
        pTR.X = pPageUpperRight.X
        pTR.Y = pPageUpperRight.Y
        dPageShapeWidth = pDynamicLegendEnv.Width
        dPageShapeHeight = pDynamicLegendEnv.Height

        'Get the extent of the legend frame.
        pLegendEnv = pLegendFrameElement.Geometry.Envelope
        pLegendUpperLeft = pLegendEnv.UpperLeft
        ' The shift moves the top corner of the legend frame onto the top corner of the
        ' envelope. That is the upper-right corner for right-to-left legends and the
        ' upper-left corner otherwise. Example: a frame upper-left of (2, 8) and an envelope
        ' upper-left of (5, 9) give a shift of (3, 1).
        pLegendUpperRight = pLegendEnv.UpperRight

        'Get the legend reading direction.
        If pReadingDirection.RightToLeft Then
            'Right-to-left reading direction.
            dShiftX = pPageUpperRight.X - pLegendUpperRight.X
            dShiftY = pPageUpperRight.Y - pLegendUpperRight.Y
        Else
            'Left-to-right reading direction.
            dShiftX = pPageUpperLeft.X - pLegendUpperLeft.X
            dShiftY = pPageUpperLeft.Y - pLegendUpperLeft.Y
        End If

        'Copy the legend frame graphics to the position of the dynamic legend.
        Dim pEnumGraphics As IEnumElement
        Dim CurrentElement As IElement
        Dim pGraphicArea As IEnvelope
        ' The pairing of items with graphics below depends on the order of this enumeration.
        pEnumGraphics = pGraphicsComposite.Graphics(pDisplay, vGraphicsData)

        pCloneableElement = pEnumGraphics.Next
        Dim pShiftedGraphics As IGroupElement
        pShiftedGraphics = New GroupElementClass

        Do While Not pCloneableElement Is Nothing
            lIndex = lIndex + 1
            ' Each legend graphic is cloned so that the legend frame's own graphics stay where
            ' they are. Only the clones are moved and placed.
            CurrentElement = pCloneableElement.Clone
            pGraphicArea = New Envelope
            CurrentElement.QueryBounds(pDisplay, pGraphicArea)
            MoveElementXY(CurrentElement, dShiftX, dShiftY)
            pShiftedGraphics.AddElement(CurrentElement)
            pCloneableElement = pEnumGraphics.Next
        Loop

        'Pick out the legend items and the title.
        pEnumGraphics = pShiftedGraphics.Elements
        Dim CurrentGraphicsElement As IElement
        CurrentGraphicsElement = pEnumGraphics.Next
        Dim pPlacedLegendGraphics As Collection
        pPlacedLegendGraphics = New Collection
        'Check if the legend title is shown.
        bTitle = pLegendFormat.ShowTitle And Len(pLegend.Title) > 0
        If bTitle And Not CurrentGraphicsElement Is Nothing Then
            'Process the legend title.
            pGraphicArea = New Envelope
            CurrentGraphicsElement.QueryBounds(pDisplay, pGraphicArea)
            If Not pGraphicArea.IsEmpty Then
                ' The cursor moves to the lower corner of the title so that the first item is
                ' placed below it.
                If pReadingDirection.RightToLeft Then
                    pTR.Y = pGraphicArea.LowerRight.Y
                    pTR.X = pGraphicArea.LowerRight.X
                Else
                    pTL.Y = pGraphicArea.LowerLeft.Y
                    pTL.X = pGraphicArea.LowerLeft.X
                End If
            End If
            'Set the legend gragphic name so it can be identified as the legend title.
            Properties = CurrentGraphicsElement
            ' This name marks the element as the legend title among the placed graphics.
            Properties.Name = "LEGEND TITLE"
            'Add the title to the dynamic legend item collection.
            pPlacedLegendGraphics.Add(CurrentGraphicsElement)
            CurrentGraphicsElement = pEnumGraphics.Next
        End If

        'Setup for the dynamic legend iteration.
        bDynamicLegend = False
        'Collection to hold the legend items of the legend frame.
        Dim LegendItemCollection As New Collection
        'Add legend items to the legend item collection.
        For lIndex = 0 To pLegend.ItemCount - 1
            pLegendItem = pLegend.Item(lIndex)
            ' Items are matched to graphics by position below, so this filter must keep
            ' exactly the items whose graphics the legend frame drew. With AutoVisibility,
            ' only items of visible layers are kept.
            If pLegend.AutoVisibility Then
                'Add legend items that are turned on to the collection.
                If pLegendItem.Layer.Visible Then
                    LegendItemCollection.Add(pLegendItem)
                End If
            Else
                'Add all legend items to the collection.
                LegendItemCollection.Add(pLegendItem)
            End If
        Next lIndex

        'Set look-up values for current legend items.
        iLegendItemIndex = 1 'Legend items index starts at one.
        ' bItemComplete starts True so the first graphic after the title is treated as the start of
        ' the first legend item.
        bItemComplete = True
        pNewLegendItemGraphics = New Collection
        dColumnWidth = 0
        bCurrentLegendItemIsDynamicItem = True
        dVerticalGap = 0
        bFirstClass = True
        bPageAcrossBorder = False
        bTitleMovedToNewColumn = False

        lIndex = 0
        Do While Not CurrentGraphicsElement Is Nothing
            lIndex = lIndex + 1
            Properties = CurrentGraphicsElement
            'Add the graphic to the graphics of the current legend item.
            pNewLegendItemGraphics.Add(CurrentGraphicsElement)

            'At the first graphic of a legend item, determine how many graphics are
            'associated with the legend item and whether it is a dynamic legend item.
            If bItemComplete = True Then
                'Remember the graphic index (lIndex) as the first legend graphic index for the legend item.
                iCurrentLegendGraphic = lIndex
                If iLegendItemIndex <= LegendItemCollection.Count Then
                    'Get the layer of the legend item.
                    pLegendItem = LegendItemCollection(iLegendItemIndex)
                    pCurrentLegendItemLayer = pLegendItem.Layer
                    'Check if layer is a dynamic legend.
                    bDynamicLegend = IsDynamicLegend(pLegendItem)
                End If

                'Get the number of graphics in the legend item.
                pGraphics = pLegendItem.Graphics
                pLegendItemGraphic = pGraphics.Next
                iGraphicCount = 0
                Do While Not pLegendItemGraphic Is Nothing
                    iGraphicCount = iGraphicCount + 1
                    pLegendItemGraphic = pGraphics.Next
                Loop

                'A legend item with a single graphic is complete.
                If iGraphicCount <= 1 Then
                    iLegendItemIndex = iLegendItemIndex + 1
                    bItemComplete = True
                Else
                    bItemComplete = False
                End If
            Else
                'Check if the current position is the last position for the current legend item.
                If lIndex >= iCurrentLegendGraphic + iGraphicCount - 1 Then
                    iLegendItemIndex = iLegendItemIndex + 1
                    bItemComplete = True
                End If
            End If

            If bItemComplete = True Then

                ' Only items of layers listed as dynamic are filtered against the page, and
                ' other items keep all their graphics. The filter can return an empty
                ' collection, and then nothing of the item is placed.
                If bDynamicLegend Then
                    pNewLegendItemGraphics = _
                      GetDynamicLegendItemGraphics(pLegendItem, pNewLegendItemGraphics, PageNumber)
                End If

                If pNewLegendItemGraphics.Count > 0 Then
                    For I2 = 1 To pNewLegendItemGraphics.Count
                        pCurrentGraphicElement = pNewLegendItemGraphics(I2)
                        ' Text is wrapped before the element is measured, so the bounds used
                        ' for placement and column width reflect the wrapped text.
                        If m_bWrapText = True Then
                            WrapTextElements(pCurrentGraphicElement)
                        End If

                        Properties = pCurrentGraphicElement

                        'Shift the selected legend frame elements to the top of the dynamic legend frame.
                        'Set the horizontal and vertical item and patch gaps.
                        'Vertical shift.
                        pGraphicArea = New Envelope
                        pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)
                        ' Graphics with empty bounds are skipped entirely, so they are neither
                        ' placed nor added to the output collection.
                        If Not pGraphicArea.IsEmpty Then

                            ' The gap above a graphic depends on its place. The first graphic
                            ' of the first placed item uses the legend TitleGap, which is zero
                            ' when no title is shown. The first graphic of each later item
                            ' uses VerticalItemGap, and every other graphic uses
                            ' VerticalPatchGap. All gaps are in points and are converted with
                            ' PointsToPageUnits.
                            If I2 = 1 Then
                                If bFirstClass Then
                                    bFirstClass = False
                                    If bTitle = True Then
                                        dVerticalGap = pLegendFormat.TitleGap * PointsToPageUnits(pLayout)
                                    Else
                                        dVerticalGap = 0
                                    End If
                                ElseIf pLegendItem.NewColumn Then
                                    ' The " NEWCOLUMN" suffix marks the element so that the
                                    ' shrink pass can restart a column at the same place. That
                                    ' pass finds the suffix with a case-insensitive search of
                                    ' the name.
                                    Properties.Name = Properties.Name & " NEWCOLUMN"
                                    'Set the horizontal and vertical shift for the new column.
                                    If pReadingDirection.RightToLeft Then
                                        pTR.Y = pPageUpperRight.Y
                                        ' For right-to-left legends, columns advance leftward
                                        ' from the right edge by the same amount.
                                        pTR.X = pTR.X - dColumnWidth - (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout))
                                    Else
                                        pTL.Y = pPageUpperLeft.Y
                                        ' The next column starts at the top of the envelope,
                                        ' one column width plus the horizontal item gap to the
                                        ' right. Example: a cursor X of 1.0, a widest element
                                        ' of 2.5 and a gap of 0.2 page units give a new column
                                        ' X of 3.7.
                                        pTL.X = pTL.X + dColumnWidth + (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout))
                                    End If
                                    dColumnWidth = 0
                                    dVerticalGap = 0
                                Else
                                    dVerticalGap = pLegendFormat.VerticalItemGap * PointsToPageUnits(pLayout)
                                End If
                            Else
                                dVerticalGap = pLegendFormat.VerticalPatchGap * PointsToPageUnits(pLayout)
                            End If

                            ' The move puts the element's upper corner on the cursor and then
                            ' lowers it by the gap. The corner is the upper-left one, or the
                            ' upper-right one for right-to-left legends, and the cursor holds
                            ' the lower corner of the previous graphic.
                            If pReadingDirection.RightToLeft Then
                                'Right-to-left reading direction.
                                dMoveX = pTR.X - pGraphicArea.UpperRight.X
                                dMoveY = pTR.Y - pGraphicArea.UpperRight.Y - dVerticalGap
                            Else
                                'Left-to-right reading direction.
                                dMoveX = pTL.X - pGraphicArea.UpperLeft.X
                                dMoveY = pTL.Y - pGraphicArea.UpperLeft.Y - dVerticalGap
                            End If

                            MoveElementXY(pCurrentGraphicElement, dMoveX, dMoveY)
                            'Measure elment dimensions.
                            pGraphicArea = New Envelope
                            pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)

                            'Update the largest width for new column calculation.
                            If pGraphicArea.Width > dColumnWidth Then
                                dColumnWidth = pGraphicArea.Width
                            End If

                            'Update the current position.
                            If pReadingDirection.RightToLeft Then
                                'Right-to-left reading direction.
                                pTR.X = pGraphicArea.LowerRight.X
                                pTR.Y = pGraphicArea.LowerRight.Y
                                'Deal with a patch that extends beyond the bottom of the frame.
                                If m_bKeepTitleWithPatch Then
                                    If TypeOf pCurrentGraphicElement Is ITextElement Then
                                        ' In the first layout the look-ahead sees only the
                                        ' graphics of the current item. In the shrink pass it
                                        ' sees the whole legend.
                                        bTitleMovedToNewColumn = TitleSeparatedFromPatch(pTR, dVerticalGap, pNewLegendItemGraphics, I2, _
                                                                                         pDynamicLegendEnv, pDisplay)
                                    Else
                                        bTitleMovedToNewColumn = False
                                    End If
                                Else
                                    bTitleMovedToNewColumn = False
                                End If

                                ' When the graphic reaches below the envelope, or the title
                                ' would be left alone at the bottom of the column, the graphic
                                ' moves to the top of a new column. dVerticalGap is zeroed first,
                                ' so the first graphic of a column sits flush with the top of
                                ' the envelope.
                                If pGraphicArea.LowerRight.Y < pDynamicLegendEnv.LowerRight.Y Or bTitleMovedToNewColumn Then
                                    pTR.Y = pPageUpperRight.Y
                                    pTR.X = pTR.X - dColumnWidth - (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout))
                                    dColumnWidth = 0
                                    dVerticalGap = 0
                                    'Translate the new graphic to the new element start position.
                                    pGraphicArea = New Envelope
                                    pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)
                                    dMoveX = pTR.X - pGraphicArea.UpperRight.X
                                    dMoveY = pTR.Y - pGraphicArea.UpperRight.Y - dVerticalGap
                                    MoveElementXY(pCurrentGraphicElement, dMoveX, dMoveY)
                                    pGraphicArea = New Envelope
                                    pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)
                                    'Update elment width which might have chenged.
                                    If pGraphicArea.Width > dColumnWidth Then
                                        dColumnWidth = pGraphicArea.Width
                                    End If
                                    'Update the current position.
                                    pTR.X = pGraphicArea.LowerRight.X
                                    pTR.Y = pGraphicArea.LowerRight.Y
                                End If

                                'Check if row is across the left page border.
                                If pGraphicArea.LowerLeft.X < pDynamicLegendEnv.LowerLeft.X Then
                                    bPageAcrossBorder = True
                                End If
                            Else
                                'Left-to-right reading direction.
                                pTL.X = pGraphicArea.LowerLeft.X
                                pTL.Y = pGraphicArea.LowerLeft.Y
                                'Deal with a patch that extends beyond the bottom of the frame.
                                If m_bKeepTitleWithPatch Then
                                    If TypeOf pCurrentGraphicElement Is ITextElement Then
                                        bTitleMovedToNewColumn = TitleSeparatedFromPatch(pTL, dVerticalGap, pNewLegendItemGraphics, I2, _
                                                                                         pDynamicLegendEnv, pDisplay)
                                    Else
                                        bTitleMovedToNewColumn = False
                                    End If
                                Else
                                    bTitleMovedToNewColumn = False
                                End If

                                ' This is the same column break as in the right-to-left
                                ' branch, but advancing to the right.
                                If pGraphicArea.LowerLeft.Y < pDynamicLegendEnv.LowerLeft.Y Or bTitleMovedToNewColumn Then
                                    pTL.Y = pPageUpperLeft.Y
                                    pTL.X = pTL.X + dColumnWidth + (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout))
                                    dColumnWidth = 0
                                    dVerticalGap = 0
                                    'Translate the new graphic to the new element start position.
                                    pGraphicArea = New Envelope
                                    pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)
                                    dMoveX = pTL.X - pGraphicArea.UpperLeft.X
                                    dMoveY = pTL.Y - pGraphicArea.UpperLeft.Y - dVerticalGap
                                    MoveElementXY(pCurrentGraphicElement, dMoveX, dMoveY)
                                    pGraphicArea = New Envelope
                                    pCurrentGraphicElement.QueryBounds(pDisplay, pGraphicArea)
                                    'Update elment width which might have chenged.
                                    If pGraphicArea.Width > dColumnWidth Then
                                        dColumnWidth = pGraphicArea.Width
                                    End If
                                    'Update the current position.
                                    pTL.X = pGraphicArea.LowerLeft.X
                                    pTL.Y = pGraphicArea.LowerLeft.Y
                                End If

                                'Check if row is across the right page border.
                                If pGraphicArea.LowerRight.X > pDynamicLegendEnv.LowerRight.X Then
                                    bPageAcrossBorder = True
                                End If
                            End If

                            'Add the legend graphic element to the collection used to shrink rows that are too big for the legend frame.
                            pPlacedLegendGraphics.Add(pCurrentGraphicElement)
                        End If
                    Next

                End If
                ' Each item starts with a fresh collection, and the filtered collection
                ' returned for the previous item is not reused.
                pNewLegendItemGraphics = New Collection
            End If
            CurrentGraphicsElement = pEnumGraphics.Next

        Loop

        'See if we need to make room for rows which might be over the page limit.
        If bPageAcrossBorder Then
            'Shrink elements if requested, otherwise just
            'remove rows from the page which do not fit.
            If m_bShrinkElementsToFit Then
                'Initialize variables before iteration.
                pPreviousGraphic = Nothing
                'The element shrink ratio.
                dShrinkRatio = m_lShrinkPercentage / 100
                iShrinkAttemptCount = 0
                dVerticalGap = 0
                dColumnWidth = 0
                ' Scaling is cumulative because graphics are scaled in place. The count is
                ' tested before it is incremented, so at most six passes run. At a factor of
                ' 0.95, six passes leave about 0.735 of the original size. Every pass lays out
                ' all graphics again from the top of the frame.
                Do While iShrinkAttemptCount <= 5 And bPageAcrossBorder
                    pTL = New PointClass
                    pTL.X = pPageUpperLeft.X
                    pTL.Y = pPageUpperLeft.Y

                    pTR = New PointClass
                    pTR.X = pPageUpperRight.X
                    pTR.Y = pPageUpperRight.Y

                    'Increment iteration index.
                    iShrinkAttemptCount = iShrinkAttemptCount + 1
                    bPageAcrossBorder = False
                    pPreviousGraphic = Nothing
                    dVerticalGap = 0
                    dColumnWidth = 0
                    For I4 = 1 To pPlacedLegendGraphics.Count
                        pCurrentLegendGraphic = pPlacedLegendGraphics(I4)
                        pNewShape = New Envelope
                        pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                        If Not pPreviousGraphic Is Nothing Then
                            pPreviousGraphicArea = New Envelope
                            pPreviousGraphic.QueryBounds(pDisplay, pPreviousGraphicArea)
                            If pPreviousGraphicArea.LowerLeft.X = pNewShape.LowerLeft.X Then
                                dVerticalGap = pPreviousGraphicArea.LowerLeft.Y - pNewShape.UpperLeft.Y
                                ' When the previous graphic, measured from its copy taken
                                ' before scaling, has the same left X as this graphic, the gap
                                ' between them is kept and scaled by the same factor. Example:
                                ' a previous bottom of 5.0 and a current top of 4.8 give a gap
                                ' of 0.2, which becomes 0.19 at a factor of 0.95.
                                dVerticalGap = dVerticalGap * (1 - dShrinkRatio / 5)
                            End If
                        End If
                        'Keep a copy of the element before it is scaled.
                        pCloneableElement = pCurrentLegendGraphic
                        ' The copy is taken before Scale so that the next graphic measures its
                        ' gap against the unscaled position.
                        pPreviousGraphic = pCloneableElement.Clone
                        Properties = pCurrentLegendGraphic
                        sElementName = Properties.Name
                        pTransform2D = pCurrentLegendGraphic
                        pTransform2D.Scale(pNewShape.LowerLeft, 1 - dShrinkRatio / 5, 1 - dShrinkRatio / 5)
                        pNewShape = New Envelope
                        pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                        Properties = pCurrentLegendGraphic

                        If InStr(Properties.Name, "NEWCOLUMN", vbTextCompare) > 0 Then
                            If pReadingDirection.RightToLeft Then
                                pTR.Y = pPageUpperRight.Y
                                ' In the shrink pass the horizontal gap shrinks linearly with
                                ' the pass count. Example: at a ratio of 0.25, the second pass
                                ' uses 1 - 0.05 * 2 = 0.9 of the gap.
                                pTR.X = pTR.X - dColumnWidth - (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout) * (1 - dShrinkRatio / 5 * iShrinkAttemptCount))
                            Else
                                pTL.Y = pPageUpperLeft.Y
                                pTL.X = pTL.X + dColumnWidth + (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout) * (1 - dShrinkRatio / 5 * iShrinkAttemptCount))
                            End If

                            dColumnWidth = 0
                        End If

                        'Translate the new graphic to the new element start position.
                        If pReadingDirection.RightToLeft Then
                            'Right-to-left reading direction.
                            dMoveX = pTR.X - pNewShape.UpperRight.X
                            dMoveY = pTR.Y - pNewShape.UpperRight.Y - dVerticalGap
                        Else
                            'Left-to-right reading direction.
                            dMoveX = pTL.X - pNewShape.UpperLeft.X
                            dMoveY = pTL.Y - pNewShape.UpperLeft.Y - dVerticalGap
                        End If

                        MoveElementXY(pCurrentLegendGraphic, dMoveX, dMoveY)
                        pNewShape = New Envelope
                        pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                        If pNewShape.Width > dColumnWidth Then
                            dColumnWidth = pNewShape.Width
                        End If

                        If pReadingDirection.RightToLeft Then
                            'Right-to-left reading direction.
                            pTR.X = pNewShape.LowerRight.X
                            pTR.Y = pNewShape.LowerRight.Y
                            'Deal with a patch that extends beyond the bottom of the frame.
                            If m_bKeepTitleWithPatch Then
                                If TypeOf pCurrentLegendGraphic Is ITextElement Then
                                    bTitleMovedToNewColumn = TitleSeparatedFromPatch(pTR, dVerticalGap, pPlacedLegendGraphics, I4, _
                                                                                     pDynamicLegendEnv, pDisplay)
                                Else
                                    bTitleMovedToNewColumn = False
                                End If
                            Else
                                bTitleMovedToNewColumn = False
                            End If

                            If pNewShape.LowerRight.Y < pDynamicLegendEnv.LowerRight.Y Or bTitleMovedToNewColumn Then
                                pTR.Y = pPageUpperRight.Y
                                pTR.X = pTR.X - dColumnWidth - (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout) * (1 - dShrinkRatio / 5 * iShrinkAttemptCount))
                                dColumnWidth = 0
                                'Translate the new graphic to the new element start position.
                                pNewShape = New Envelope
                                pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                                dMoveX = pTR.X - pNewShape.UpperRight.X
                                dMoveY = pTR.Y - pNewShape.UpperRight.Y
                                MoveElementXY(pCurrentLegendGraphic, dMoveX, dMoveY)
                                pNewShape = New Envelope
                                pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                                If pNewShape.Width > dColumnWidth Then
                                    dColumnWidth = pNewShape.Width
                                End If

                                'Update the current position.
                                pTR.X = pNewShape.LowerRight.X
                                pTR.Y = pNewShape.LowerRight.Y
                            End If

                            'Check if row is across the left page border.
                            If pNewShape.LowerLeft.X < pDynamicLegendEnv.LowerLeft.X Then
                                bPageAcrossBorder = True
                            End If
                        Else
                            'Left-to-right reading direction.
                            pTL.X = pNewShape.LowerLeft.X
                            pTL.Y = pNewShape.LowerLeft.Y
                            'Deal with a patch that extends beyond the bottom of the frame.
                            If m_bKeepTitleWithPatch Then
                                If TypeOf pCurrentLegendGraphic Is ITextElement Then
                                    bTitleMovedToNewColumn = TitleSeparatedFromPatch(pTL, dVerticalGap, pPlacedLegendGraphics, I4, _
                                                                                     pDynamicLegendEnv, pDisplay)
                                Else
                                    bTitleMovedToNewColumn = False
                                End If
                            Else
                                bTitleMovedToNewColumn = False
                            End If

                            If pNewShape.LowerLeft.Y < pDynamicLegendEnv.LowerLeft.Y Or bTitleMovedToNewColumn Then
                                pTL.Y = pPageUpperLeft.Y
                                pTL.X = pTL.X + dColumnWidth + (pLegendFormat.HorizontalItemGap * PointsToPageUnits(pLayout) * (1 - dShrinkRatio / 5 * iShrinkAttemptCount))
                                dColumnWidth = 0
                                'Translate the new graphic to the new element start position.
                                pNewShape = New Envelope
                                pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                                dMoveX = pTL.X - pNewShape.UpperLeft.X
                                dMoveY = pTL.Y - pNewShape.UpperLeft.Y
                                MoveElementXY(pCurrentLegendGraphic, dMoveX, dMoveY)
                                pNewShape = New Envelope
                                pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                                If pNewShape.Width > dColumnWidth Then
                                    dColumnWidth = pNewShape.Width
                                End If

                                'Update the current position.
                                pTL.X = pNewShape.LowerLeft.X
                                pTL.Y = pNewShape.LowerLeft.Y
                            End If

                            'Check if row is across the right page border.
                            If pNewShape.LowerRight.X > pDynamicLegendEnv.LowerRight.X Then
                                bPageAcrossBorder = True
                            End If
                        End If

                    Next

                Loop
                'Remove the remaining over-size elements if the
                'legend frame may not be expanded.
                If Not m_bAllowFrameExpansion Then
                    ' Without frame expansion, graphics are added in layout order until the
                    ' first one that crosses the side edge of the envelope. bPageAcrossBorder
                    ' is not cleared again, so that graphic and every later one are left out
                    ' of the legend.
                    bPageAcrossBorder = False
                    For I3 = 1 To pPlacedLegendGraphics.Count
                        pCurrentLegendGraphic = pPlacedLegendGraphics(I3)
                        pNewShape = New Envelope
                        pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                        If pReadingDirection.RightToLeft Then
                            If pNewShape.LowerLeft.X < pDynamicLegendEnv.LowerLeft.X Then
                                bPageAcrossBorder = True
                            End If
                        Else
                            If pNewShape.LowerRight.X > pDynamicLegendEnv.LowerRight.X Then
                                bPageAcrossBorder = True
                            End If
                        End If
                        If Not bPageAcrossBorder Then
                            m_pDynamicLegendElement.AddElement(pCurrentLegendGraphic)
                        End If
                    Next
                Else
                    ' With frame expansion allowed, all graphics are kept even if they still
                    ' cross the edge after the last pass.
                    For I3 = 1 To pPlacedLegendGraphics.Count
                        m_pDynamicLegendElement.AddElement(pPlacedLegendGraphics(I3))
                    Next
                End If
            Else
                ' Without shrinking, the same trimming is applied to the first layout.
                If Not m_bAllowFrameExpansion Then
                    bPageAcrossBorder = False
                    For K = 1 To pPlacedLegendGraphics.Count
                        pCurrentLegendGraphic = pPlacedLegendGraphics(K)
                        pNewShape = New Envelope
                        pCurrentLegendGraphic.QueryBounds(pDisplay, pNewShape)
                        If pReadingDirection.RightToLeft Then
                            If pNewShape.LowerLeft.X < pDynamicLegendEnv.LowerLeft.X Then
                                bPageAcrossBorder = True
                            End If
                        Else
                            If pNewShape.LowerRight.X > pDynamicLegendEnv.LowerRight.X Then
                                bPageAcrossBorder = True
                            End If
                        End If
                        If Not bPageAcrossBorder Then
                            m_pDynamicLegendElement.AddElement(pCurrentLegendGraphic)
                        End If
                    Next
                Else
                    For K = 1 To pPlacedLegendGraphics.Count
                        m_pDynamicLegendElement.AddElement(pPlacedLegendGraphics(K))
                    Next
                End If
            End If
        Else
            ' No graphic crossed the edge, so every placed graphic is added as it is.
            For K = 1 To pPlacedLegendGraphics.Count
                m_pDynamicLegendElement.AddElement(pPlacedLegendGraphics(K))
            Next
        End If

        'Turn off the draft mode.
        pFrameElement = m_pDynamicLegendElement
        ' Draw always leaves the legend group out of draft mode, whatever state it was in
        ' before.
        pFrameElement.DraftMode = False

        UpdateStatusBar("", False, True, False)

        'Collect garbage.
        GC.Collect()
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  TitleSeparatedFromPatch
    '
    'Purpose:   Checks if a title would be separated from its patch at the bottom of a column and
    '           returns True if conditions are met and the title needs to be moved to a new column.
    '           Condistions are:
    '               1.  Element separation between the last element of the previous class and the title
    '                   is at least equal to the height of the title.
    '               2.  The title is the last element in the column.
    '-----------------------------------------------------------------------------------------------------
    Private Function TitleSeparatedFromPatch(ByVal pCurrentPosition As IPoint, _
    ByVal dVerticalGap As Double, _
    ByRef pLegendGraphics As Collection, _
    ByVal iCurrentPosition As Integer, _
    ByVal pDynamicLegendEnvelope As IEnvelope, _
    ByRef pDisplay As IDisplay) As Boolean

        'This function does the following:
        '  1. Test if there are more elements to process after the title.  If so:
        '      a. Gets the height of the element below the title.
        '      b. If element below the title is text, get the height of the element below the text.
        '  2. Sums the heights and vertical gaps of the elements below the title.
        '  3. If the projected bottom is lower than the bottom of the dynamic legend frame
        '     set the flag indicating the title should be moved to the new column.
        '-----------------------------------------------------------------------------------------------------

        Dim dHeight As Double
        Dim pGraphicElement As IElement
        Dim pGraphicEnvelope As IEnvelope
        TitleSeparatedFromPatch = False
        ' This looks ahead at most two graphics: the one after the current text and, when that
        ' one is also text, the one after it. The projected drop is their heights plus one gap
        ' each. Example: a cursor Y of 2.0, heights of 0.3 and 0.2 and a gap of 0.1 give 0.7,
        ' and 2.0 - 0.7 = 1.3 lies below a frame bottom of 1.5, so the result is True. With no
        ' graphic after the current one, the result is False.
        If pLegendGraphics.Count > iCurrentPosition Then
            'Get the height of the element below the title.
            pGraphicElement = pLegendGraphics(iCurrentPosition + 1)
            pGraphicEnvelope = New Envelope
            pGraphicElement.QueryBounds(pDisplay, pGraphicEnvelope)
            dHeight = pGraphicEnvelope.Height + dVerticalGap
            If TypeOf pGraphicElement Is ITextElement AndAlso pLegendGraphics.Count > iCurrentPosition + 1 Then
                'Get the height of the legend element below the text.
                pGraphicElement = pLegendGraphics(iCurrentPosition + 2)
                pGraphicEnvelope = New Envelope
                pGraphicElement.QueryBounds(pDisplay, pGraphicEnvelope)
                dHeight = dHeight + pGraphicEnvelope.Height + dVerticalGap
            End If

            If pCurrentPosition.Y - dHeight < pDynamicLegendEnvelope.LowerLeft.Y Then
                TitleSeparatedFromPatch = True
            End If
        End If
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetDynamicLegendItemGraphics
    '
    'Purpose:   Selects the Dynamic Legend graphics of a legend item whose features intersect the page.
    'Inputs:    pLegendItem as ILegendItem3, pLegendItemGraphics as Collection, iPageNumber as Integer.
    'Returns:   Collection
    '-----------------------------------------------------------------------------------------------------
    Private Function GetDynamicLegendItemGraphics(ByRef pLegendItem As ILegendItem3, _
    ByRef pLegendItemGraphics As Collection, _
    ByVal iPageNumber As Integer) As Collection


        'Declare local variables.
        GetDynamicLegendItemGraphics = New Collection
        Dim pPageShape As IGeometry
        Dim pPagePolygon As IGeometry
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        Dim pDisplay As IDisplay
        Dim pLayer As ILayer

        pLayer = pLegendItem.Layer

        'Get the display of the legend frame map.
        Dim pLegendFrame As IMapFrame
        pLegendFrame = m_pLegendFrame.MapFrame
        pMap = pLegendFrame.Map
        pActiveView = pMap
        pDisplay = pActiveView.ScreenDisplay

        'Check if the legend frame is a series frame.
        Dim pPageFeature As IFeature
        Dim pPageElement As IElement
        Dim pPageEnvelope As IEnvelope
        Dim pMapSeriesManager As FENDEVEXMapSeries.FENDEVEXMapSeriesManager

        ' A new series manager is created for each call, so the Reset and SetMapFrame calls
        ' below do not touch the manager held by the instance.
        pMapSeriesManager = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager()

        Dim bSeriesFrame As Boolean
        bSeriesFrame = False
        If pMapSeriesManager.IsMapSeriesFrame(pLegendFrame) Then

            'The legend frame is a series frame.  Make sure the
            'series pages can be drawn.
            If pMapSeriesManager.CanDrawPages(pLegendFrame) Then
                bSeriesFrame = True
            End If
        End If

        Dim pFromSR As ISpatialReference
        Dim pToSR As ISpatialReference
        Dim pFeatureRenderer As IFeatureRenderer

        ' Options above 1 use the series page shape when the legend map frame is a series
        ' frame whose pages can be drawn, and otherwise the extent of the legend frame.
        ' Options 0 and 2 select by intersection, and all others select by containment. So 0
        ' means extent and intersects, 1 extent and contains, 2 page and intersects, and 3
        ' page and contains.
        If m_lSelectionOption > 1 And bSeriesFrame Then
            'Use the shape of the series page to select
            'legend items.
            pMapSeriesManager.Reset()
            pMapSeriesManager.SetMapFrame(pLegendFrame)
            ' Page number 0 means no page was given, so the default page of the series is
            ' used.
            If iPageNumber > 0 Then
                pPageFeature = pMapSeriesManager.GetPageFeature(iPageNumber)
            Else
                pPageFeature = pMapSeriesManager.GetPageFeature(CInt(pMapSeriesManager.DefaultPage))
            End If

            'Spatial filters must be in map coordinates.
            pPageShape = pPageFeature.ShapeCopy
            pFromSR = pPageShape.SpatialReference
            pToSR = pLegendFrame.Map.SpatialReference
            pPageShape.SpatialReference = pFromSR
            ' Spatial filters need the search shape in the map's coordinate system, so the
            ' page shape is projected from its own spatial reference into the map's.
            pPageShape.Project(pToSR)

        Else
            'Use the current extent of the legend frame to select
            'legend items.
            pPageElement = pLegendFrame
            Dim pClone As IClone
            pClone = pPageElement.Geometry.Envelope
            ' TransformRectFromPageToMapUnits changes its envelope in place, so a clone keeps
            ' the geometry of the frame element unchanged.
            pPageEnvelope = pClone.Clone
            ' A rotated map cannot be converted as an axis-aligned rectangle, so the frame
            ' outline is converted as a polygon. Otherwise the envelope is converted through
            ' device coordinates.
            If pDisplay.DisplayTransformation.Rotation <> 0 Then
                pPagePolygon = Env2Polygon(pPageEnvelope)
                pPageShape = TransformRotatedPageUnitsToMapUnits(pPagePolygon, m_pLegendPageLayout, pLegendFrame)
                pPageShape.SpatialReference = pLegendFrame.Map.SpatialReference
            Else
                TransformRectFromPageToMapUnits(pPageEnvelope)
                pPagePolygon = Env2Polygon(pPageEnvelope)
                pPageShape = pPagePolygon
            End If

        End If

        ' Only feature layers are filtered. For any other layer, the empty collection created
        ' above is returned and the item draws nothing.
        If TypeOf pLayer Is IFeatureLayer Then
            'Get reference to the renderer of the layer.
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            pGeoFeatureLayer = pLayer
            pFeatureRenderer = pGeoFeatureLayer.Renderer

            If TypeOf pFeatureRenderer Is ISimpleRenderer Then
                'Get the graphics of the simple renderer.
                GetDynamicLegendItemGraphics = GetSimpleRendererGraphics(pLegendItem, _
                                                           pLegendItemGraphics, _
                                                           pPageShape)

            ElseIf TypeOf pFeatureRenderer Is IUniqueValueRenderer Then
                'Get the graphics of the unique value renderer.
                GetDynamicLegendItemGraphics = GetUniqueValueRendererGraphics(pLegendItem, _
                                                                              pLegendItemGraphics, _
                                                                              pPageShape)

            ElseIf TypeOf pFeatureRenderer Is IClassBreaksRenderer Then
                'Get the graphics of the class break renderer.
                GetDynamicLegendItemGraphics = GetClassBreaksRendererGraphics(pLegendItem, _
                                                                           pLegendItemGraphics, _
                                                                           pPageShape)

            ElseIf TypeOf pFeatureRenderer Is IBivariateRenderer Then
                'Skip bivariant renderer.
            Else
                ' Renderers other than simple, unique value, class breaks and bivariate keep
                ' all their graphics. A bivariate renderer at this level gets the empty
                ' collection.
                GetDynamicLegendItemGraphics = pLegendItemGraphics
            End If

        End If
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetSimpleRendererGraphics
    '
    'Purpose:   Returns the Dynamic Legend simple symbol graphics if features of the layer
    '           intersect the page.
    '
    'Inputs:    pLegendItem as ILegendItem3, pLegendItemGraphics as Collection, pPageGeometry as IGeometry.
    '-----------------------------------------------------------------------------------------------------

    Private Function GetSimpleRendererGraphics(ByRef plegenditem As ILegendItem3, _
                                               ByRef pLegendItemGraphics As Collection, _
                                               ByVal pPageShape As IGeometry) _
                                               As Collection

        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor

        ' The result is all or nothing: the item's graphics as passed in when at least one
        ' feature matches, and otherwise an empty collection.
        GetSimpleRendererGraphics = New Collection

        Dim pFeatureLayer As IFeatureLayer
        pFeatureLayer = plegenditem.Layer
        If pFeatureLayer Is Nothing Then
            GoTo EndGetSimpleItems
        End If

        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        pFeatureLayerDefinition = pFeatureLayer

        'If the layer has a def query set, include it in the spatial query...

        Dim sDefinitionQuery As String
        sDefinitionQuery = ""
        sDefinitionQuery = pFeatureLayerDefinition.DefinitionExpression

        '****************************************************************************
        'Perform spatial query and add legend item if there are intersecting elements.

        'Get the feature cursor.
        If m_lSelectionOption = 0 Or m_lSelectionOption = 2 Then
            ' Options 0 and 2 accept features that touch the page shape. All other options
            ' accept only features that the page shape contains.
            pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelIntersects, sDefinitionQuery)
        Else
            pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelContains, sDefinitionQuery)
        End If

        'See if a valid cursor has been returned.
        If pFeatureCursor Is Nothing Then
            GoTo EndGetSimpleItems
        End If

        ' Only the existence of one matching feature is checked, and the cursor is not read
        ' further.
        pFeature = pFeatureCursor.NextFeature
        If pFeature Is Nothing Then
            GoTo EndGetSimpleItems
        End If

        ' The input collection itself is returned, not a copy.
        GetSimpleRendererGraphics = pLegendItemGraphics

EndGetSimpleItems:

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetUniqueValueRendererGraphics
    '
    'Purpose:   Returns the Dynamic Legend unique value symbol graphics of the classes whose features
    '           intersect the page.
    '
    'Inputs:    pLegendItem as ILegendItem3, pLegendItemGraphics as Collection, pPageGeometry as IGeometry.
    '-----------------------------------------------------------------------------------------------------

    Private Function GetUniqueValueRendererGraphics(ByRef plegenditem As ILegendItem3, _
                                                    ByRef pLegendItemGraphics As Collection, _
                                                    ByVal pPageShape As IGeometry) _
                                                    As Collection

        Dim bIntersects As Boolean
        Dim pFeatureCursor As IFeatureCursor

        GetUniqueValueRendererGraphics = New Collection
        Dim pFeatureLayer As IFeatureLayer
        pFeatureLayer = plegenditem.Layer
        If pFeatureLayer Is Nothing Then
            GoTo EndGetUniqueItems
        End If

        'Get a reference to the class object of the layer.
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pUniqueRenderer As IUniqueValueRenderer
        Dim pBivariateRenderer As IBivariateRenderer
        Dim pFeatureRenderer As IFeatureRenderer
        Dim pRendererClasses As IRendererClasses
        Dim pTable As ITable
        Dim pDisplayTable As IDisplayTable
        Dim pFeatureClass As IFeatureClass
        Dim pDataLayer As IDataLayer
        Dim pDatasetName As IDatasetName
        Dim bUsesRelationship As Boolean
        Dim pPageFeature As IFeature
        Dim pTextElement As ITextElement
        Dim pElement As IElement
        Dim sDefinitionQuery As Object

        pGeoFeatureLayer = plegenditem.Layer
        pFeatureLayer = plegenditem.Layer
        pFeatureLayerDefinition = pFeatureLayer
        pFeatureClass = pFeatureLayer.FeatureClass

        'If the layer has a def query set, include it in the spatial query...
        sDefinitionQuery = pFeatureLayerDefinition.DefinitionExpression

        'Get the dynamics legend renderer.
        pFeatureRenderer = pGeoFeatureLayer.Renderer

        ' For a bivariate renderer the classes are taken from its main renderer. Both casts
        ' below require that renderer to be a unique value renderer.
        If TypeOf pFeatureRenderer Is IBivariateRenderer Then
            'Get the class based renderer.
            pBivariateRenderer = pFeatureRenderer
            pFeatureRenderer = pBivariateRenderer.MainRenderer
        Else
            pFeatureRenderer = pGeoFeatureLayer.Renderer
        End If

        'Get the class renderer.
        pRendererClasses = pFeatureRenderer
        pUniqueRenderer = pFeatureRenderer

        'Get a reference to the table/feature class containing the layer's primary data.
        pDisplayTable = pFeatureLayer
        ' When the layer is joined through a relationship class, field names must be resolved
        ' against the joined display table, so the class clauses are built here rather than by
        ' the renderer.
        If TypeOf pDisplayTable.DisplayTable Is IRelQueryTable Then
            'For relationship classes.  The display table will be an IRelQueryTable.
            pTable = pDisplayTable.DisplayTable
            bUsesRelationship = True
        Else
            pTable = pFeatureClass
            bUsesRelationship = False
        End If

        'Determine the delimeters of the workspace.  Usually, this is quotes in MDBs.
        Dim sStartDelimiter As String
        Dim sEndDelimiter As String
        Dim sStringDelimiter As String
        Dim sEndstringDelimiter As String

        pDataLayer = pFeatureLayer
        pDatasetName = pDataLayer.DataSourceName
        Dim sWorkspace As String
        ' The workspace kind is found by a case-insensitive substring of the dataset category,
        ' and the first matching case wins. Personal geodatabases bracket field names,
        ' shapefiles double-quote them, and all others use no delimiters.
        sWorkspace = pDatasetName.Category
        'These workspace constants are not accesible to VBA; therefore use the string.
        'You also might be able to use an automation reference to the ESRI Shapefile library.
        Select Case True
            Case InStr(1, sWorkspace, "Personal Geodatabase", vbTextCompare) > 0
                'Personal Geodatabase field name delimiters
                sStartDelimiter = "["
                sEndDelimiter = "]"
                sStringDelimiter = Chr(34)
                sEndstringDelimiter = Chr(34)

            Case InStr(1, sWorkspace, "Shapefile", vbTextCompare) > 0
                'ShapeFile field delimiters
                'Should probably actually be only double quotes for double, single quoted for single quotes in string.
                sStartDelimiter = Chr(34)
                sEndDelimiter = Chr(34)
                sStringDelimiter = Chr(34)
                sEndstringDelimiter = Chr(34)

            Case InStr(1, sWorkspace, "ArcSDE", vbTextCompare) > 0
                'ArcSDE delimiters
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
            Case InStr(1, sWorkspace, "ArcIMS", vbTextCompare) > 0
                'SQL92 Query Graphics delimiters??
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
            Case Else
                'OLE DB (SQL99) Delimiters
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
        End Select

        '****************************************************************************
        'Walk through each class and get the features of the class on the page.

        Dim sClassQuery As String
        Dim lIndex As Integer
        Dim lLastClassIndex As Integer
        Dim AllOthersWhereClause As String
        Dim pPageGraphics As Collection
        Dim lTextElementIndex As Integer
        Dim lDefaultSymbolIndex As Integer

        ' The loop covers every renderer class. When UseDefaultSymbol is set, the code treats
        ' the last class as the all-other-values class.
        lLastClassIndex = pRendererClasses.ClassCount - 1
        AllOthersWhereClause = ""
        pPageGraphics = New Collection
        lTextElementIndex = 0
        lDefaultSymbolIndex = 1

        ' lTextElementIndex counts the text graphics that come before the first class symbol.
        ' lDefaultSymbolIndex points at the default symbol, which follows the layer name.
        ' Example with a layer name, a heading and a default symbol: the name is graphic 1,
        ' the default symbol 2 and the heading 3, so lTextElementIndex is 3 and class 0 is
        ' graphic 4.
        If plegenditem.ShowLayerName And Len(plegenditem.Layer.Name) > 0 Then
            'Increment the legend graphics index by one.
            lTextElementIndex = lTextElementIndex + 1
            pElement = pLegendItemGraphics(lTextElementIndex)

            pTextElement = pElement
            If TypeOf pElement Is ITextElement Then
                pPageGraphics.Add(pElement)
            Else
                ' A non-text graphic in the layer name slot means no name was drawn, so the
                ' slot is given back to the symbols.
                lTextElementIndex = lTextElementIndex - 1
            End If

            lDefaultSymbolIndex = lDefaultSymbolIndex + lTextElementIndex
        End If

        If plegenditem.ShowHeading Then
            If pUniqueRenderer.UseDefaultSymbol Then
                ' With a default symbol the heading comes after it, so the index also skips
                ' the default symbol slot.
                lTextElementIndex = lTextElementIndex + 2
            Else
                lTextElementIndex = lTextElementIndex + 1
            End If
            pElement = pLegendItemGraphics(lTextElementIndex)
            If TypeOf pElement Is ITextElement Then
                pPageGraphics.Add(pElement)
            Else
                lTextElementIndex = lTextElementIndex - 1
            End If
        ElseIf pUniqueRenderer.UseDefaultSymbol Then
            ' Without a heading, the default symbol slot still comes before the class symbols
            ' and is skipped.
            lTextElementIndex = lTextElementIndex + 1
        End If

        bIntersects = False
        For lIndex = 0 To lLastClassIndex

            pPageFeature = Nothing
            pFeatureCursor = Nothing

            'Get values of the class being interrogated.
            Dim vFieldValue As Object
            If pUniqueRenderer.UseDefaultSymbol Then
                'The default symbol is the last class of the renderer.
                If lIndex < pRendererClasses.ClassCount - 1 Then
                    vFieldValue = pUniqueRenderer.Value(lIndex)
                Else
                    ' The marker stands for the default class, and its query is built from the
                    ' clauses of the other classes.
                    vFieldValue = "$$ALLOTHERVALUES"
                End If
            Else
                vFieldValue = pUniqueRenderer.Value(lIndex)
            End If
            '----------------------------------------------------------------------------------------
            'Check if the unique value renderer class uses a relationship.  If it uses a relationship
            'you have to modify the field name to include the table name.
            Dim ClassWhereClause As String
            If bUsesRelationship Then
                If vFieldValue = "$$ALLOTHERVALUES" Then

                    'Trim off the leading "OR" from the where clause of the other values.
                    AllOthersWhereClause = Right(AllOthersWhereClause, Len(AllOthersWhereClause) - 2)
                    AllOthersWhereClause = "NOT (" & AllOthersWhereClause & ")"
                    ClassWhereClause = AllOthersWhereClause
                Else
                    Dim sFieldName As String, lFieldIndex As Object
                    Dim pField As IField
                    sFieldName = pUniqueRenderer.Field(0)
                    lFieldIndex = pTable.FindField(sFieldName)
                    pField = pTable.Fields.Field(lFieldIndex)

                    'Use display table.
                    If pField.Type = esriFieldType.esriFieldTypeString Then
                        ' Single quotes inside a string value are doubled. Example: St. John's
                        ' becomes 'St. John''s'.
                        ClassWhereClause = sStringDelimiter & pUniqueRenderer.Field(0) & _
                        sEndstringDelimiter & " = '" & Replace(pUniqueRenderer.Value(lIndex), "'", "''") & "'"
                    Else
                        ' Non-string values are inserted as written, without quotes.
                        ClassWhereClause = sStringDelimiter & pUniqueRenderer.Field(0) & _
                        sEndstringDelimiter & " = " & pUniqueRenderer.Value(lIndex)
                    End If

                    'Maintain a where clause for all other values.
                    AllOthersWhereClause = AllOthersWhereClause & "OR (" & ClassWhereClause & ") "
                End If
            Else
                ' Without a relationship, the renderer builds the clause for the class against
                ' the table.
                ClassWhereClause = pRendererClasses.WhereClause(lIndex, pTable)
            End If
            '----------------------------------------------------------------------------------------
            'Combine the where clause with the definition query if it exists.
            If sDefinitionQuery = "" Then
                sClassQuery = ClassWhereClause
            Else
                sClassQuery = "( " & sDefinitionQuery & ") AND " & ClassWhereClause
            End If

            If m_lSelectionOption = 0 Or m_lSelectionOption = 2 Then
                pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelIntersects, sClassQuery)
            Else
                pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelContains, sClassQuery)
            End If

            'See if a valid cursor has been returned.
            If pFeatureCursor Is Nothing Then
                GoTo EndClassItems
            End If

            'See if a features were returned.
            pPageFeature = pFeatureCursor.NextFeature
            If pPageFeature Is Nothing Then
                GoTo EndClassItems
            End If

            '****************************************************************************
            'Add the graphic of the class to the legend item graphics.
            '-------------------------------------------------------------------------------
            If pUniqueRenderer.UseDefaultSymbol Then
                'Check to see if the all others symbol is the current graphic.
                If vFieldValue = "$$ALLOTHERVALUES" Then
                    'Select the default symbol which follows the layer name.
                    pElement = pLegendItemGraphics(lDefaultSymbolIndex)
                Else
                    ' Class symbols follow the leading text graphics in renderer order, so
                    ' class lIndex is graphic lIndex + 1 + lTextElementIndex.
                    pElement = pLegendItemGraphics(lIndex + 1 + lTextElementIndex)
                End If
            Else
                'Symbol count is independent of the text element count.
                pElement = pLegendItemGraphics(lIndex + 1 + lTextElementIndex)
            End If
            '-------------------------------------------------------------------------------
            pPageGraphics.Add(pElement)
            bIntersects = True
EndClassItems:
        Next

        ' If no class has a feature on the page, the empty collection is returned, so the
        ' layer name and heading are dropped along with the classes.
        If bIntersects Then
            GetUniqueValueRendererGraphics = pPageGraphics
        End If
EndGetUniqueItems:
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetClassBreaksRendererGraphics
    '
    'Purpose:   Returns the Dynamic Legend class break symbol graphics of the classes whose features
    '           intersect the page.
    '
    'Inputs:    pLegendItem as ILegendItem3, pLegendItemGraphics as Collection, pPageGeometry as IGeometry.
    '-----------------------------------------------------------------------------------------------------

    Private Function GetClassBreaksRendererGraphics(ByRef plegenditem As ILegendItem3, _
                                               ByRef pLegendItemGraphics As Collection, _
                                               ByVal pPageShape As IGeometry) _
                                               As Collection

        Dim bIntersects As Boolean
        Dim pElement As IElement
        Dim pFeatureCursor As IFeatureCursor
        Dim pPageFeature As IFeature
        Dim bUsesRelationship As Boolean


        GetClassBreaksRendererGraphics = New Collection

        Dim pFeatureLayer As IFeatureLayer
        pFeatureLayer = plegenditem.Layer
        If pFeatureLayer Is Nothing Then
            GoTo EndGetClassBreakItems
        End If

        'Get a reference to the class object of the layer.
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pClassBreaksRenderer As IClassBreaksRenderer
        Dim pBivariateRenderer As IBivariateRenderer
        Dim pFeatureRenderer As IFeatureRenderer
        Dim pRendererClasses As IRendererClasses
        Dim pTable As ITable
        Dim pDisplayTable As IDisplayTable
        Dim pFeatureClass As IFeatureClass
        Dim pDataLayer As IDataLayer
        Dim pDatasetName As IDatasetName
        Dim pTextElement As ITextElement
        Dim sDefinitionQuery As Object

        pGeoFeatureLayer = plegenditem.Layer
        pFeatureLayer = plegenditem.Layer
        pFeatureLayerDefinition = pFeatureLayer

        pFeatureClass = pFeatureLayer.FeatureClass

        'If the layer has a def query set, include it in the spatial query...
        sDefinitionQuery = pFeatureLayerDefinition.DefinitionExpression

        'Get the dynamics legend renderer.
        pFeatureRenderer = pGeoFeatureLayer.Renderer

        If TypeOf pFeatureRenderer Is IBivariateRenderer Then
            'Get the class based renderer.
            pBivariateRenderer = pFeatureRenderer
            pFeatureRenderer = pBivariateRenderer.MainRenderer
        Else
            pFeatureRenderer = pGeoFeatureLayer.Renderer
        End If

        'Get the class renderer.
        pRendererClasses = pFeatureRenderer
        pClassBreaksRenderer = pFeatureRenderer
        'Get a reference to the table/feature class containing the layer's primary data.
        pDisplayTable = pFeatureLayer
        If TypeOf pDisplayTable.DisplayTable Is IRelQueryTable Then
            'For relationship classes.  The display table will be an IRelQueryTable.
            pTable = pDisplayTable.DisplayTable
            bUsesRelationship = True
        Else
            pTable = pFeatureClass
            bUsesRelationship = False
        End If

        'Determine the delimeters of the workspace.  Usually, this is quotes in MDBs.
        Dim sStartDelimiter As String
        Dim sEndDelimiter As String
        Dim sStringDelimiter As String
        Dim sEndstringDelimiter As String

        pDataLayer = pFeatureLayer
        pDatasetName = pDataLayer.DataSourceName
        Dim sWorkspace As String
        sWorkspace = pDatasetName.Category
        'These workspace constants are not accesible to VBA; therefore use the string.
        'You also might be able to use an automation reference to the ESRI Shapefile library.
        Select Case True
            Case InStr(1, sWorkspace, "Personal Geodatabase", vbTextCompare) > 0
                'Personal Geodatabase field name delimiters
                sStartDelimiter = "["
                sEndDelimiter = "]"
                sStringDelimiter = Chr(34)
                sEndstringDelimiter = Chr(34)

            Case InStr(1, sWorkspace, "Shapefile", vbTextCompare) > 0
                'ShapeFile field delimiters
                'Should probably actually be only double quotes for double, single quoted for single quotes in string.
                sStartDelimiter = Chr(34)
                sEndDelimiter = Chr(34)
                sStringDelimiter = Chr(34)
                sEndstringDelimiter = Chr(34)

            Case InStr(1, sWorkspace, "ArcSDE", vbTextCompare) > 0
                'ArcSDE delimiters
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
            Case InStr(1, sWorkspace, "ArcIMS", vbTextCompare) > 0
                'SQL92 Query Graphics delimiters??
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
            Case Else
                'OLE DB (SQL99) Delimiters
                sStartDelimiter = ""
                sEndDelimiter = ""
                sStringDelimiter = ""
                sEndstringDelimiter = ""
        End Select

        '****************************************************************************
        'Walk through each class break and get the features of the class on the page.

        Dim sClassQuery As String
        Dim sBreakClause As String
        Dim lIndex As Integer
        Dim pPageGraphics As Collection
        Dim lTextElementIndex As Integer

        pPageGraphics = New Collection
        lTextElementIndex = 0

        If plegenditem.ShowLayerName And Len(plegenditem.Layer.Name) > 0 Then
            'Increment the legend graphics index by one.
            lTextElementIndex = lTextElementIndex + 1
            pElement = pLegendItemGraphics(lTextElementIndex)

            pTextElement = pElement
            If TypeOf pElement Is ITextElement Then
                pPageGraphics.Add(pElement)
            Else
                lTextElementIndex = lTextElementIndex - 1
            End If
        End If

        ' Here the heading takes a single slot, and no default symbol slot is skipped.
        If plegenditem.ShowHeading Then
            lTextElementIndex = lTextElementIndex + 1
            pElement = pLegendItemGraphics(lTextElementIndex)
            If TypeOf pElement Is ITextElement Then
                pPageGraphics.Add(pElement)
            Else
                lTextElementIndex = lTextElementIndex - 1
            End If
        End If

        bIntersects = False
        ' Break i covers values above Break(i - 1) up to and including Break(i), and the first
        ' class is everything up to Break(0). Example: breaks of 10, 20 and 30 give "<= 10",
        ' "> 10 AND <= 20" and "> 20 AND <= 30".
        For lIndex = 0 To pClassBreaksRenderer.BreakCount - 1
            pPageFeature = Nothing
            pFeatureCursor = Nothing

            'Build the where clause of the class break.
            If bUsesRelationship Then
                If lIndex = 0 Then
                    sBreakClause = "( " & sStringDelimiter & pClassBreaksRenderer.Field & _
                    sEndstringDelimiter & " <= " & pClassBreaksRenderer.Break(lIndex) & " )"

                Else
                    sBreakClause = "( " & sStringDelimiter & pClassBreaksRenderer.Field & _
                       sEndstringDelimiter & " > " & pClassBreaksRenderer.Break(lIndex - 1) & " AND " & _
                       sStringDelimiter & pClassBreaksRenderer.Field & _
                       sEndstringDelimiter & " <= " & pClassBreaksRenderer.Break(lIndex) & " )"
                End If
            Else
                If lIndex = 0 Then
                    sBreakClause = "( " & sStartDelimiter & pClassBreaksRenderer.Field & _
                       sEndDelimiter & " <= " & pClassBreaksRenderer.Break(lIndex) & " )"

                Else
                    sBreakClause = "( " & sStartDelimiter & pClassBreaksRenderer.Field & _
                       sEndDelimiter & " > " & pClassBreaksRenderer.Break(lIndex - 1) & " AND " & _
                       sStartDelimiter & pClassBreaksRenderer.Field & _
                       sEndDelimiter & " <= " & pClassBreaksRenderer.Break(lIndex) & " )"
                End If
            End If

            'Combine the where clause with the definition query if it exists.
            If sDefinitionQuery = "" Then
                sClassQuery = sBreakClause
            Else
                sClassQuery = "( " & sDefinitionQuery & ") AND " & sBreakClause
            End If

            'Constrain the geometry to the spatial definition of the layer.
            If m_lSelectionOption = 0 Or m_lSelectionOption = 2 Then
                pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelIntersects, sClassQuery)
            Else
                pFeatureCursor = SpatialQuery(pFeatureLayer, pPageShape, esriSpatialRelEnum.esriSpatialRelContains, sClassQuery)
            End If

            'See if a valid cursor has been returned.
            If pFeatureCursor Is Nothing Then
                GoTo EndClassBreakItems
            End If

            'See if a features were returned.
            pPageFeature = pFeatureCursor.NextFeature
            If pPageFeature Is Nothing Then
                GoTo EndClassBreakItems
            End If

            '****************************************************************************
            'Add the graphic of the class to the legend item graphics.
            pElement = pLegendItemGraphics(lIndex + 1 + lTextElementIndex)
            ' The class symbol is graphic lIndex + 1 + lTextElementIndex. Example: with the
            ' layer name and heading shown, class 0 is graphic 3.
            pPageGraphics.Add(pElement)
            bIntersects = True
EndClassBreakItems:
        Next

        If bIntersects Then
            GetClassBreaksRendererGraphics = pPageGraphics
        End If

EndGetClassBreakItems:
    End Function

#End Region

#Region "Helper functions"
    '-----------------------------------------------------------------------------------------------------
    'Function:  CheckElementProperties
    '
    'Purpose:   Validates the Dynamic Legend series frame name and sets class variables.
    'Inputs:    DynamicLegendElement As IGroupElement, PersistValues As Boolean
    '-----------------------------------------------------------------------------------------------------

    Private Function CheckElementProperties(ByRef DynamicLegendElement As IGroupElement, ByRef PersistValues As Boolean) As Boolean

        'The function checks to see if:
        '   1. Dynamic legend properties are set on a group element.  If properties are set:
        '   2. Looks up the series properties configurations and builds the page frame collection.
        '   3. Sets the reference to a legend frame if the folowing conditions are met:
        '          a.   For layout option, the legend frame is set on the ArcMap layout if the frame exists.
        '          b.   For book option, the legend frame is set on a template if the frame exists on a
        '               template selected in the configuration dialog.
        '   4.  Sets the class variables from the dynamic legend properties if requested.
        Const LEGEND_SOURCE_LAYOUT = 0
        Dim I As Object
        Dim bValidPageFrame As Boolean
        Dim bValidSection As Boolean
        Dim bValidTemplate As Boolean
        Dim pSelriNexProperties As IPropertySet
        Dim pCustomProperty As IPropertySet
        Dim pDynamicLegendProperties As IPropertySet
        Dim pElement As IElement
        Dim pElementProperty As IElementProperties
        Dim pLegendFrame As IMapSurroundFrame
        Dim pLegendFrames As Collection
        Dim pDynamicLayers As IPropertySet
        Dim pMapSeriesManager As FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        Dim pBookLayoutManager As FENDEVEXBookLayoutManager
        Dim pFrame As IMapSurroundFrame
        Dim pLayout As IPageLayout
        Dim pSectionKeys As Collection
        Dim pTemplateKeys As Collection
        Dim pTOCLayoutsManager As MLCTOCLayoutsManager
        Dim sFrameName As String
        Dim sParentBookKey As String
        Dim sParentSectionKey As String
        Dim sActiveTemplateKey As String
        Dim vApp As Object
        Dim pApp As IApplication
        Dim pdoc As IMxDocument
        Dim sSectionKey As String
        Dim sTemplateKey As String
        Dim lLegendSource As Integer
        Dim sSeriesFrameName As String
        Dim lSelectionOption As Integer
        Dim dynamicLayersProp As IPropertySet
        Dim bAutoAddLayers As Boolean
        Dim lVersion As Integer
        Dim objCopy As IObjectCopy
        Dim bRecalcLabelExpressions As Boolean
        Dim bAllowFrameExpansion As Boolean
        Dim bShrinkElementsToFit As Boolean
        Dim lShrinkPercentage As Integer
        Dim bWrapText As Boolean
        Dim lWrapLength As Integer
        Dim bKeepTitleWithPatch As Boolean

        Dim bHasDynamicLegendProperties As Boolean
        'Initalize return value to false.
        bHasDynamicLegendProperties = False

        'Check that the group element has Dynamic Legend properties.
        If HasDynamicLegendProperties(DynamicLegendElement) = False Then
            ' Leaving here returns False, and no class variable is changed.
            Exit Function
        End If

        '1.  Get the Series Properties from the group element.
        pElement = DynamicLegendElement
        pElementProperty = pElement

        '--------------------------------------------------------------------------------
        ' Get Dynamic Legend Properties
        '--------------------------------------------------------------------------------
        'Get the library and interface properties.
        pCustomProperty = pElementProperty.CustomProperty
        ' The options are read from nested property sets: CustomProperty, then
        ' SelriNexProperties, then DynamicLegendProperties.
        pSelriNexProperties = pCustomProperty.GetProperty("SelriNexProperties")

        'Get dynamic legend properties from the library property.
        pDynamicLegendProperties = pSelriNexProperties.GetProperty("DynamicLegendProperties")

        'Get the legend frame properties from the Dynamic Legend property set.
        lLegendSource = pDynamicLegendProperties.GetProperty("LegendSource")
        sSectionKey = pDynamicLegendProperties.GetProperty("LegendSectionKey")
        sTemplateKey = pDynamicLegendProperties.GetProperty("LegendTemplateKey")
        sSeriesFrameName = pDynamicLegendProperties.GetProperty("LegendFrameName")
        lSelectionOption = pDynamicLegendProperties.GetProperty("SelectionOption")
        dynamicLayersProp = pDynamicLegendProperties.GetProperty("DynamicLayers")

        'Create a copy of the dynamic layers property set.
        objCopy = New ObjectCopy
        ' ObjectCopy makes an independent copy, so later edits to the layer list stored on the
        ' element do not change m_pDynamicLayers.
        pDynamicLayers = objCopy.Copy(dynamicLayersProp)
        bAutoAddLayers = pDynamicLegendProperties.GetProperty("AutoAddLayers")
        bRecalcLabelExpressions = pDynamicLegendProperties.GetProperty("RecalcLabelExpressions")
        bAllowFrameExpansion = pDynamicLegendProperties.GetProperty("AllowFrameExpansion")
        bShrinkElementsToFit = pDynamicLegendProperties.GetProperty("ShrinkElementsToFit")
        lShrinkPercentage = pDynamicLegendProperties.GetProperty("ShrinkPercentage")
        bWrapText = pDynamicLegendProperties.GetProperty("WrapText")
        lWrapLength = pDynamicLegendProperties.GetProperty("WrapLength")
        bKeepTitleWithPatch = pDynamicLegendProperties.GetProperty("KeepTitleWithPatch")
        'The version of the legend dynamic properties.
        lVersion = pDynamicLegendProperties.GetProperty("Version")

        '2.  Get a reference to the template legend frame collection for the dynamic
        '    frame template.
        pMapSeriesManager = New FENDEVEXMapSeries.FENDEVEXMapSeriesManager
        pBookLayoutManager = New FENDEVEXBookLayoutManager
        pTOCLayoutsManager = New MLCTOCLayoutsManager
        pSectionKeys = New Collection
        pTemplateKeys = New Collection
        pLegendFrames = New Collection

        'Set valifation flags.
        bValidSection = False
        bValidTemplate = False
        bValidPageFrame = False

        ' Legend source 0 looks for the frame on the current ArcMap page layout. Any other
        ' value is served only when the active TOC layout is a section template. Otherwise no
        ' frame is found and the function returns False.
        If lLegendSource = LEGEND_SOURCE_LAYOUT Then
            'The Dynamic Legend is based on the current ArcMap layout.
            'Get the frame proeperties for the layout legend frame.

            'Get a reference to the application object.
            vApp = CreateObject("esriFramework.AppRef")
            pApp = vApp
            pdoc = pApp.Document
            pLayout = pdoc.PageLayout

            'Get legend frame from the layout.
            If Not pLayout Is Nothing Then
                pLegendFrames = GetLegendFrames(pLayout)
            End If

            If Not pLegendFrames Is Nothing Then

                'Loop through the legend frames to find the frame defined in the Dynamic Legend configuration dialog.
                For I = 1 To pLegendFrames.Count
                    pFrame = pLegendFrames(I)
                    pElement = pFrame
                    pElementProperty = pElement
                    sFrameName = pElementProperty.Name
                    ' Frames are matched by element name, and the first frame with that name
                    ' wins.
                    If sFrameName = sSeriesFrameName Then
                        pLegendFrame = pFrame
                        bValidPageFrame = True
                        Exit For
                    End If
                Next
            End If

        ElseIf pTOCLayoutsManager.ActiveType = "SectionTemplate" Then
            'Get the active template and find the section
            'associated with the dynamic legend properties.
            sActiveTemplateKey = pTOCLayoutsManager.ActiveKey

            'Get a list of section keys in the book layout.
            sParentSectionKey = pBookLayoutManager.ParentSectionKey(sActiveTemplateKey)
            sParentBookKey = pBookLayoutManager.ParentBookKey(sParentSectionKey)
            pSectionKeys = pBookLayoutManager.SectionKeys(sParentBookKey)

            'Loop through the section keys to find a match.
            bValidSection = False
            For I = 1 To pSectionKeys.Count
                ' The stored section must belong to the same book as the active template, and
                ' the stored template must belong to that section. Otherwise no frame is
                ' searched.
                If sSectionKey = pSectionKeys(I) Then
                    bValidSection = True
                    Exit For
                End If
            Next

            If bValidSection Then
                'Get list of template keys.
                pTemplateKeys = pBookLayoutManager.TemplateKeys(sSectionKey)

                'Loop through the templates to see if template key is valid.
                For I = 1 To pTemplateKeys.Count
                    If sTemplateKey = pTemplateKeys(I) Then
                        bValidTemplate = True
                        Exit For
                    End If
                Next
            End If

            If bValidTemplate Then
                'Get the template from the book layout.
                pLayout = pBookLayoutManager.Template(sTemplateKey)
                'Get the legend frame for the template selected in the Dynamic Legend
                'configuration dialog.
                If Not pLayout Is Nothing Then
                    pLegendFrames = GetLegendFrames(pLayout)
                End If

                If Not pLegendFrames Is Nothing Then
                    For I = 1 To pLegendFrames.Count
                        pFrame = pLegendFrames(I)
                        pElement = pFrame
                        pElementProperty = pElement
                        sFrameName = pElementProperty.Name
                        If sFrameName = sSeriesFrameName Then
                            pLegendFrame = pFrame
                            bValidPageFrame = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        'Return whether a valid legend frame was found.
        bHasDynamicLegendProperties = bValidPageFrame

        '1.  Set class variables from property set.
        '------------------------------------------
        If PersistValues Then
            'Set class variables.
            m_lLegendSource = lLegendSource
            ' This runs only with PersistValues True. The options are copied whether or not a
            ' frame was found.
            m_sLegendSectionKey = sSectionKey
            m_sLegendTemplateKey = sTemplateKey
            m_sLegendFrameName = sSeriesFrameName
            m_lSelectionOption = lSelectionOption
            m_pDynamicLayers = pDynamicLayers
            m_bAutoAddLayers = bAutoAddLayers
            m_bRecalcLabelExpressions = bRecalcLabelExpressions
            m_bAllowFrameExpansion = bAllowFrameExpansion
            m_bShrinkElementsToFit = bShrinkElementsToFit
            m_lShrinkPercentage = lShrinkPercentage
            m_bWrapText = bWrapText
            m_lWrapLength = lWrapLength
            m_bKeepTitleWithPatch = bKeepTitleWithPatch

            ' The frame and its layout are replaced only when a frame was found, so an earlier
            ' frame otherwise stays in place.
            If bValidPageFrame Then
                m_pLegendFrame = pLegendFrame
                m_pLegendPageLayout = pLayout
                m_bValidLegendFrame = bValidPageFrame
            End If
        End If

        ' The result is True only when the named legend frame was found, and stored properties
        ' alone are not enough.
        CheckElementProperties = bHasDynamicLegendProperties

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetTextSize
    '
    'Purpose:   Measures the width and height of the text of a text element.
    '-----------------------------------------------------------------------------------------------------
    Private Sub GetTextSize(ByVal pTextElement As ITextElement, ByRef dWidth As Double, ByRef dHeight As Double, ByRef Display As IDisplay)
        ' The measure uses the display's device context, so it is bracketed by StartDrawing
        ' and FinishDrawing.
        Display.StartDrawing(Display.hDC, CShort(esriScreenCache.esriNoScreenCache))

        Dim dh As Double, dW As Double
        pTextElement.Symbol.GetTextSize(Display.hDC, Display.DisplayTransformation, pTextElement.Text, dW, dh)
        Display.FinishDrawing()

        ' The measure is in points. There are 72 points in an inch and 2.54 centimeters in an
        ' inch. Example: 36 points are 0.5 inches or 1.27 centimeters. Any unit other than
        ' points or centimeters is treated as inches.
        If m_pPageUnits = esriUnits.esriPoints Then
            'Points.
            dWidth = dW
            dHeight = dh
        ElseIf m_pPageUnits = esriUnits.esriCentimeters Then
            'Centimeters.
            dWidth = dW / 72 * 2.54
            dHeight = dh / 72 * 2.54
        Else
            'Assume page units are inches.
            dWidth = dW / 72
            dHeight = dh / 72
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetElementHeight
    '
    'Purpose:   Measures the height of an element.
    '-----------------------------------------------------------------------------------------------------
    Private Function GetElementHeight(ByRef pElement As IElement, ByRef Display As IDisplay) As Object
        Dim pEnv As IEnvelope

        pEnv = New Envelope
        pElement.QueryBounds(Display, pEnv)
        GetElementHeight = pEnv.Height
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  GetElementWidth()
    '
    'Purpose:   Measures the width of an element.
    '-----------------------------------------------------------------------------------------------------
    Private Function GetElementWidth(ByRef pElement As IElement, ByRef Display As IDisplay) As Object
        Dim pEnv As IEnvelope

        pEnv = New Envelope
        pElement.QueryBounds(Display, pEnv)
        GetElementWidth = pEnv.Width
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  SpatialQuery
    '
    'Purpose:   Executes a spatial query of a polygon and optional where clause and returns a feature cursor to
    '           features which meet the spatial and attribute constraints.
    'Inputs:    pFeatureLayer as IFeatureLayer, pSearchGeometry as IGeometry, SpatialRelation as esriSpatialRelEnum,
    '           [WhereClause as String]
    'Returns:   IFeatureCursor
    '-----------------------------------------------------------------------------------------------------
    Private Function SpatialQuery(ByRef pFeatureLayer As IFeatureLayer, _
                                  ByRef searchGeometry As IGeometry, _
                                  ByRef spatialRelation As esriSpatialRelEnum, _
                                  Optional ByRef whereClause As String = "") As IFeatureCursor

        Dim pFeatureClass As IFeatureClass
        pFeatureClass = pFeatureLayer.FeatureClass

        Dim pSpatialFilter As ISpatialFilter
        pSpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = searchGeometry
        pSpatialFilter.GeometryField = pFeatureClass.ShapeFieldName
        pSpatialFilter.SpatialRel = spatialRelation
        pSpatialFilter.WhereClause = whereClause
        Dim pQueryFilter As IQueryFilter
        pQueryFilter = pSpatialFilter

        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition

        pFeatureLayerDefinition = pFeatureLayer
        ' When the layer has a definition selection set, only the features in that set are
        ' searched.
        If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then
            Dim selectedFeaturesSet As ISelectionSet
            selectedFeaturesSet = pFeatureLayerDefinition.DefinitionSelectionSet
            ' With recycling off, each returned feature is a separate object.
            selectedFeaturesSet.Search(pQueryFilter, False, pFeatureCursor)
        Else
            pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
        End If

        Return pFeatureCursor

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  Env2Polygon
    '
    'Purpose:   Creates a polygon from the envelope.
    'Inputs:    pEnv as IEnvelope
    'Returns:   IPolygon
    '-----------------------------------------------------------------------------------------------------
    Function Env2Polygon(ByRef pEnv As IEnvelope) As IPolygon
        Dim pSegColl As ISegmentCollection
        pSegColl = New Polygon
        ' SetRectangle builds a closed four-sided ring from the corners of the envelope.
        pSegColl.SetRectangle(pEnv)
        Env2Polygon = pSegColl
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  TransformRotatedPageUnitsToMapUnits
    '
    'Purpose:   Converts a page shape into the page geometry in map coordinates.  This function only works
    '           for polygons which are not rectangular or for rotated polygons.
    'Inputs:    pPolygon as IPolygon, pPageLayout as IPageLayout, pMapFrame as IMapFrame
    'Returns:   IPolygon.
    '-----------------------------------------------------------------------------------------------------
    Function TransformRotatedPageUnitsToMapUnits(ByRef pPolygon As IPolygon, _
                                                 ByRef pPageLayout As IPageLayout, _
                                                 ByRef pMapFrame As IMapFrame, _
                                                 Optional ByRef IsIndexGrid As Boolean = False, _
                                                 Optional ByRef Row As Object = Nothing, _
                                                 Optional ByRef Col As Object = Nothing, _
                                                 Optional ByRef RowCount As Short = 0, _
                                                 Optional ByRef ColCount As Short = 0) As IPolygon

        Dim dRotationAngle As Double
        Dim dMapScale As Double
        Dim pActiveView As IActiveView
        Dim pArea As IArea
        Dim pCentroid As IPoint
        Dim pEnvelope As IEnvelope
        Dim pMap As IMap
        Dim pMapCenter As IPoint
        Dim pPageCenter As IPoint
        Dim pTransform2D As ITransform2D

        'set the return value function to an empty polygon.
        TransformRotatedPageUnitsToMapUnits = Nothing

        ' pTransform2D is the same object as pPolygon, so the input polygon is transformed in
        ' place and then returned. Callers should pass a polygon they no longer need.
        pTransform2D = pPolygon
        pArea = pTransform2D

        pCentroid = pArea.Centroid()
        pMap = pMapFrame.Map
        pActiveView = pMap
        pEnvelope = pActiveView.Extent

        'Get index grid center instead of page center if using index grid.
        pMapCenter = New PointClass
        pPageCenter = New PointClass
        If IsIndexGrid Then
            pMapCenter.X = (pEnvelope.LowerLeft.X + (pEnvelope.UpperRight.X)) / 2
            pMapCenter.Y = (pEnvelope.LowerLeft.Y + (pEnvelope.UpperRight.Y)) / 2
            ' For an index grid, the target is the centre of cell (Row, Col), with rows
            ' counted from the top. Example: Col 1 of 4 gives 1.5 / 4 = 0.375 of the width,
            ' and Row 0 of 3 gives (3 - 0 - 0.5) / 3 = 0.833 of the height from the bottom.
            pPageCenter.X = pEnvelope.LowerLeft.X + (pEnvelope.UpperRight.X - pEnvelope.LowerLeft.X) * ((Col + 0.5) / ColCount)
            pPageCenter.Y = pEnvelope.LowerLeft.Y + (pEnvelope.UpperRight.Y - pEnvelope.LowerLeft.Y) * ((RowCount - Row - 0.5) / RowCount)
        Else
            pPageCenter.X = (pEnvelope.LowerLeft.X + (pEnvelope.UpperRight.X)) / 2
            pPageCenter.Y = (pEnvelope.LowerLeft.Y + (pEnvelope.UpperRight.Y)) / 2
            pMapCenter.X = (pEnvelope.LowerLeft.X + (pEnvelope.UpperRight.X)) / 2
            pMapCenter.Y = (pEnvelope.LowerLeft.Y + (pEnvelope.UpperRight.Y)) / 2
        End If

        'Reverse the map rotation first to get the geometry in page units
        'and align with map coordinates.
        dRotationAngle = Deg2Rad(pActiveView.ScreenDisplay.DisplayTransformation.Rotation)

        'Get the map scale to scale the geometry.
        dMapScale = PageUnitsToMapUnits(pPageLayout, pMap)

        'Translate the polygon to the center of the frame, scale the polygon
        'to map units using the map scale and reverse the map rotation.
        With pTransform2D
            'move to page
            .Move(-pCentroid.X, -pCentroid.Y)
            'move to map
            .Move(pPageCenter.X, pPageCenter.Y)
            ' The factor is the map scale times map units per page unit. Example: a scale of
            ' 24000 with inch pages and a meter map gives 24000 * 0.0254 = 609.6 map units per
            ' page inch.
            .Scale(pPageCenter, pMapFrame.Map.MapScale * dMapScale, pMapFrame.Map.MapScale * dMapScale)
            ' The rotation is reversed about the map centre so that the shape lines up with
            ' unrotated map coordinates.
            .Rotate(pMapCenter, -dRotationAngle)
        End With

        'Return the page shape in map coordinates.
        TransformRotatedPageUnitsToMapUnits = pTransform2D
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  PageUnitsToMapUnits
    '
    'Purpose:   Calculates the conversion factor between page and map coordinates.
    'Inputs:    pPageLayout as IPageLayout, pMap as IMap
    'Returns:   Double
    '-----------------------------------------------------------------------------------------------------
    Function PageUnitsToMapUnits(ByRef pPageLayout As IPageLayout, ByRef pMap As IMap) As Double
        Dim pMapView As IActiveView
        Dim pPageView As IActiveView
        Dim pUnitConverter As IUnitConverter
        pPageView = pPageLayout
        pMapView = pMap
        pUnitConverter = New UnitConverter
        ' This converts one page unit to map units. Example: inches to meters gives 0.0254.
        PageUnitsToMapUnits = pUnitConverter.ConvertUnits(1, pPageView.ScreenDisplay.DisplayTransformation.Units, pMapView.ScreenDisplay.DisplayTransformation.Units)
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  Deg2Rad
    '
    'Purpose:   Converts a degree value to radians.
    'Inputs:    dDeg as Double
    'Returns:   Double
    '-----------------------------------------------------------------------------------------------------
    Function Deg2Rad(ByRef dDeg As Double) As Double
        ' Example: 90 degrees gives pi / 2, about 1.5708.
        Deg2Rad = dDeg / 180 * Math.PI
    End Function



    '-----------------------------------------------------------------------------------------------------
    'Function:  MoveElementY
    '
    'Purpose:   Moves an element by a vertical shift.
    'Inputs:    ByRef pElement As IElement, Yshift As Object
    '-----------------------------------------------------------------------------------------------------
    '
    Private Sub MoveElementY(ByRef pElement As IElement, ByRef Yshift As Object)
        Dim pTransform2D As ITransform2D

        pTransform2D = pElement
        ' A positive shift moves the element down.
        pTransform2D.Move(0, 0 - Yshift)
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  MoveElementX
    '
    'Purpose:   Moves an element by a horizontal shift.
    'Inputs:    ByRef pElement As IElement, Xshift As Object
    '-----------------------------------------------------------------------------------------------------
    Private Sub MoveElementX(ByRef pElement As IElement, ByRef Xshift As Object)
        Dim pTransform2D As ITransform2D
        pTransform2D = pElement
        pTransform2D.Move(Xshift, 0)
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  MoveElementXY
    '
    'Purpose:   Moves an Element by a horizontal and vertical shift.
    'Inputs:    pElement As IElement, Xshift As Object, Yshift As Object
    '-----------------------------------------------------------------------------------------------------
    Private Sub MoveElementXY(ByRef pElement As IElement, ByVal Xshift As Object, ByVal Yshift As Object)
        Dim pTransform2D As ITransform2D
        pTransform2D = pElement
        pTransform2D.Move(Xshift, Yshift)
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Function:  IsInArray
    '
    'Purpose:   Tests wether or not the passed value is in the passed array of values.  Converts all numbers
    '           to integers for testing.
    'Inputs:    vArray as Object, ByRef vSearchItem as Object
    'Returns:   Boolean
    '-----------------------------------------------------------------------------------------------------
    Private Function IsInArray(ByVal vArray As Object, ByRef vSearchItem As Object) As Boolean
        Dim I As Object
        Dim vRounded As Object

        IsInArray = False
        For I = 0 To UBound(vArray)
            ' Values are rounded to whole numbers before comparison. Example: 2.6 matches 3.
            vRounded = FormatNumber(vArray(I), 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            If CInt(vRounded) = vSearchItem Then
                IsInArray = True
                Exit For
            End If
        Next
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  HasTags
    '
    'Purpose:   Looks for formatting tags in a label expression.
    'Inputs:    ByRef sExpression as String
    'Returns:   Boolean
    'Subroutines Used:  None.
    '-----------------------------------------------------------------------------------------------------
    Private Function HasTags(ByRef sExpression As String) As Boolean
        HasTags = False
        ' Only the opening tag prefixes are checked, without regard to case.
        If ((InStr(1, sExpression, "<FNT", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<CLR", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<BOL", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<ITA", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<UND", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<ACP", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<SCP", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<SUP", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<SUB", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<CHR", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<WRD", vbTextCompare) >= 1) Or _
        (InStr(1, sExpression, "<LIN", vbTextCompare) >= 1)) Then

            HasTags = True

        End If
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  StripTags
    '
    'Purpose:   Removes formatting tags from label expressions.
    'Inputs:    ByRef sExpression as String
    'Returns:   String
    'Subroutines Used:  None.
    '-----------------------------------------------------------------------------------------------------
    Private Function StripTags(ByRef sExpression As String) As String
        Dim lPassCount As Object
        Dim firstTag As Object, lastTag As Object
        Dim lLength As Object
        Dim inputString As String
        Dim fixedString As String

        inputString = sExpression
        fixedString = sExpression
        lPassCount = 0

        Do While (InStr(1, fixedString, "<", vbTextCompare) >= 1 And InStr(1, fixedString, ">", vbTextCompare) >= 1)
            lPassCount = lPassCount + 1
            lLength = Len(fixedString)
            ' Each pass removes the text from the last < through the last >. Example:
            ' a<BOL>b</BOL> becomes a<BOL>b and then ab.
            lastTag = InStrRev(fixedString, ">", -1, vbTextCompare)
            firstTag = InStrRev(fixedString, "<", -1, vbTextCompare)
            If ((lastTag >= 1) And (firstTag >= 1)) AndAlso (lastTag > firstTag) Then
                fixedString = Left(fixedString, (firstTag - 1)) & Right(fixedString, (lLength - lastTag))
            End If
            ' When the last > comes before the last <, nothing is removed and the loop would
            ' not end. So it stops after 1000 passes and returns the text as stripped so far.
            If lPassCount > 1000 Then
                StripTags = fixedString
                Exit Function
            End If
        Loop
        StripTags = fixedString
    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  IsDynamicLegend
    '
    'Purpose:   Checks if the layer of a legend item is a Dynamic Legend layer.
    'Inputs:    ByRef pLegendItem as ILegendItem3
    'Returns:   Boolean
    '-----------------------------------------------------------------------------------------------------
    Private Function IsDynamicLegend(ByRef pLegendItem As ILegendItem3) As Boolean
        Dim pCurrentLayer As ILayer
        Dim I As Object
        Dim vUniqueLayerIDs
        Dim vValues
        Dim sUniqueLayerID As String
        Dim sValue As String
        Dim bVisibility As Boolean

        IsDynamicLegend = False

        'Check to see if the legend item layer is defined as a
        'Dynamic Legend layer in the Dynamic Legend Layers property set.
        If IsSupportedLegendItem(pLegendItem) Then
            pCurrentLayer = pLegendItem.Layer
            'Check if it series layer (layer id is not empty).
            If Len(GetUniqueLayerID(pCurrentLayer)) > 0 Then
                'Loop throught the all of the dynamic layers in the properties set
                'to see if the current layer is a dynamic legend.
                m_pDynamicLayers.GetAllProperties(vUniqueLayerIDs, vValues)
                sUniqueLayerID = GetUniqueLayerID(pCurrentLayer)
                'Loop through the uniquie layer ids and check if there is a match with
                'the current layer.
                For I = 0 To m_pDynamicLayers.Count - 1

                    sValue = CStr(vUniqueLayerIDs(I))
                    bVisibility = CBool(vValues(I))
                    If sUniqueLayerID = sValue Then
                        IsDynamicLegend = True
                        Exit For
                    End If
                Next
            End If

        End If

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Function:  TransformRectFromPageToMapUnits
    '
    'Purpose:   Transforms an envelope from page units to map units through device coordinates.
    'Inputs:    ByRef pEnv as IEnvelope
    'Returns:   Nothing.
    '-----------------------------------------------------------------------------------------------------
    Private Sub TransformRectFromPageToMapUnits(ByRef pEnv As IEnvelope)
        'Transform current page geometry to map geometry.
        Dim pMap As IMap
        Dim pPageView As IActiveView
        Dim pMapView As IActiveView
        Dim pScreenDisplayMap As IDisplayTransformation
        Dim pScreenDisplayPage As IDisplayTransformation
        Dim pDeviceRect As tagRECT

        ' This needs m_pLegendFrame and m_pLegendPageLayout, which are set when
        ' CheckElementProperties persists a found frame.
        pMap = m_pLegendFrame.MapFrame.Map
        pPageView = m_pLegendPageLayout
        pMapView = pMap
        pScreenDisplayPage = pPageView.ScreenDisplay.DisplayTransformation
        pScreenDisplayMap = pMapView.ScreenDisplay.DisplayTransformation
        ' pEnv is changed in place. It goes from page to device coordinates through the page
        ' layout display, and then from device to map coordinates through the legend map
        ' display.
        pScreenDisplayPage.TransformRect(pEnv, pDeviceRect, esriDisplayTransformationEnum.esriTransformPosition + esriDisplayTransformationEnum.esriTransformToDevice)
        pScreenDisplayMap.TransformRect(pEnv, pDeviceRect, esriDisplayTransformationEnum.esriTransformPosition + esriDisplayTransformationEnum.esriTransformToMap)
    End Sub


    '-----------------------------------------------------------------------------------------------------
    'Function:  WrapTextElements
    '
    'Purpose:   Wraps text elements.
    'Inputs:    ByRef pElement as IElement
    'Returns:   Nothing.
    'Subroutines Used:  None.
    '-----------------------------------------------------------------------------------------------------
    Private Sub WrapTextElements(ByRef pElement As IElement)
        Dim I As Object
        Dim J As Object
        Dim pGroupElement1 As IGroupElement
        Dim pGroupElement2 As IGroupElement
        Dim sExpression As String
        Dim pTextElement As ITextElement

        ' Text is wrapped only in the element itself, in the children of a group, and in their
        ' children. Deeper nesting is left unchanged.
        If TypeOf pElement Is ITextElement Then
            'Get a reference to the text element.
            pTextElement = pElement
            'Get the label expression.
            sExpression = pTextElement.Text()
            'Only do the calculation if it is necessary.
            If Len(sExpression) > m_lWrapLength Then
                'Wrap the expression.
                sExpression = WrapText(sExpression, m_lWrapLength)
                'Set the new wrapped expression.
                pTextElement.Text = sExpression
            End If
        ElseIf TypeOf pElement Is IGroupElement Then
            pGroupElement1 = pElement
            For I = 0 To pGroupElement1.ElementCount - 1
                If TypeOf pGroupElement1.Element(I) Is ITextElement Then
                    'Get a reference to the text element.
                    pTextElement = pGroupElement1.Element(I)
                    'Get the label expression.
                    sExpression = pTextElement.Text()
                    'Only do the calculation if it is necessary.
                    If Len(sExpression) > m_lWrapLength Then
                        'Wrap the expression.
                        sExpression = WrapText(sExpression, m_lWrapLength)
                        'Set the new wrapped expression.
                        pTextElement.Text = sExpression
                    End If
                ElseIf TypeOf pGroupElement1.Element(I) Is IGroupElement Then
                    pGroupElement2 = pGroupElement1.Element(I)
                    For J = 0 To pGroupElement2.ElementCount - 1
                        If TypeOf pGroupElement2.Element(J) Is ITextElement Then
                            'Get a reference to the text element.
                            pTextElement = pGroupElement2.Element(J)
                            'Get the label expression.
                            sExpression = pTextElement.Text()
                            'Only do the calculation if it is necessary.
                            If Len(sExpression) > m_lWrapLength Then
                                'Wrap the expression.
                                sExpression = WrapText(sExpression, m_lWrapLength)
                                'Set the new wrapped expression.
                                pTextElement.Text = sExpression
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

#End Region


End Class
