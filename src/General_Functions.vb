' Shared helpers for an ArcMap add-in: they report progress on the ArcMap status bar, find maps,
' data frames, feature layers and legend frames, and read and write settings kept on a group
' element. The dynamic legend settings live under the element's CustomProperty, then the
' SelriNexProperties set, then DynamicLegendProperties. HasSelriNexProperties and
' HasDynamicLegendProperties check that chain before the get, set and delete routines touch it.
' Layers get a generated ID held in a layer-extension property set, and the recursive group
' walkers give and find that ID through nested group layers. WrapText breaks text into lines of a
' given width, hyphenating where no space allows a break.
Imports System.Runtime.InteropServices
Imports stdole
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Drawing.Printing

Module General_Functions

    ''' <summary>
    ''' Win32 GDI function returning the device capability chosen by nIndex for the device context
    ''' hDC.
    ''' </summary>
    Declare Function GetDeviceCaps Lib "gdi32" Alias "GetDeviceCaps" (ByVal hDC As Integer, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Drives the status bar of the running ArcMap application. ClearStatusBar wins over
    ''' AnimationOnly, and both win over sMessage, so only one of the three actions runs per call;
    ''' HourGlass is applied after whichever one ran.
    ''' </summary>
    Public Sub UpdateStatusBar(ByVal sMessage As String, Optional ByVal AnimationOnly As Boolean = False, Optional ByVal ClearStatusBar As Boolean = False, Optional ByVal HourGlass As Boolean = False)
        ' Every failure below is ignored, so a status bar update never stops the caller with an
        ' error.
        On Error Resume Next

        Dim appRef As Object
		Dim pApplication As IApplication

	    ' AppRef gives the application object of the ArcMap process this code runs in, which is
	    ' then used through IApplication.
	    appRef = CreateObject("esriFramework.AppRef")
        pApplication = appRef

        If ClearStatusBar Then
            pApplication.StatusBar.Message(0) = ""
            pApplication.StatusBar.ProgressAnimation.Stop()
            pApplication.StatusBar.ProgressAnimation.Hide()
        ElseIf AnimationOnly Then
            pApplication.StatusBar.ProgressAnimation.Show()
            pApplication.StatusBar.ProgressAnimation.Play(0, -1, -1)
        Else
            pApplication.StatusBar.Message(0) = sMessage
        End If

        ' Pumps pending window messages so the new text or animation is painted before control
        ' returns to the caller.
        Application.DoEvents()

        If HourGlass Then
            Dim pMouseCursor As IMouseCursor = New MouseCursorClass()
            pMouseCursor.SetCursor(2)
        End If
    End Sub
	
    ''' <summary>
    ''' Raises an error when the element lacks the settings, so call HasDynamicLegendProperties
    ''' first. The settings are nested as CustomProperty, then SelriNexProperties, then
    ''' DynamicLegendProperties.
    ''' </summary>
    Public Function GetDynamicLegendProperties(ByRef GroupElement As IGroupElement) As IPropertySet
        ' The existence check comes first so each cast and GetProperty below finds the nested
        ' property sets it expects.
        If HasDynamicLegendProperties(GroupElement) Then
            Dim PropSet As IPropertySet
            Dim Element As IElement
            Dim ElementProps As IElementProperties

            ' The group element reaches IElementProperties through interface casts, and its
            ' CustomProperty holds the outer property set.
            Element = GroupElement
            ElementProps = Element
            PropSet = ElementProps.CustomProperty

            Dim MLProps As IPropertySet
            MLProps = PropSet.GetProperty("SelriNexProperties")
            GetDynamicLegendProperties = MLProps.GetProperty("DynamicLegendProperties")
        Else
            ' vbObjectError + 513 is the first error number free for application use, so callers
            ' can tell this error apart from system errors.
            Err.Raise(vbObjectError + 513, "DynamicLegendProperties.GetDynamicLegendProperties", _
             "Group Element has no Dynamic Legend properties.")
        End If
    End Function

    ''' <summary>
    ''' True only when the whole chain exists: a property-set custom property, a SelriNexProperties
    ''' property set inside it, and a DynamicLegendProperties property set inside that.
    ''' </summary>
    Public Function HasDynamicLegendProperties(ByRef GroupElement As IGroupElement) As Boolean
        HasDynamicLegendProperties = False
        Dim Element As IElement
        Dim MLProps As IPropertySet
        Dim PropValue As IPropertySet
        Dim PropSet As IPropertySet

        Element = GroupElement
        If HasSelriNexProperties(Element) Then
            Dim ElementProps As IElementProperties
            ElementProps = Element
            PropSet = ElementProps.CustomProperty
            MLProps = PropSet.GetProperty("SelriNexProperties")

            ' Any error from reading the entry is skipped, leaving PropValue as Nothing, so a
            ' missing entry yields False instead of an exception.
            On Error Resume Next
            PropValue = MLProps.GetProperty("DynamicLegendProperties")
            If TypeName(PropValue) <> "Nothing" Then
                ' The entry is read again and type-tested, so True means it is a property set and
                ' not just some non-empty value.
                If TypeOf MLProps.GetProperty("DynamicLegendProperties") Is IPropertySet Then
                    HasDynamicLegendProperties = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' False when the element has no custom property, when that property is not a property set, or
    ''' when its SelriNexProperties entry is missing or not a property set.
    ''' </summary>
    Private Function HasSelriNexProperties(ByRef pElement As IElement) As Boolean
        Dim ElementProps As IElementProperties = pElement
        HasSelriNexProperties = False
        ' No custom property at all means no settings, and the TypeOf test below is then skipped.
        If IsNothing(ElementProps.CustomProperty) Then
            Exit Function
        End If
        If TypeOf ElementProps.CustomProperty Is IPropertySet Then
            Dim Props As IPropertySet
            Props = ElementProps.CustomProperty
            Dim MLProps As IPropertySet
            ' From here any error reading SelriNexProperties is skipped, leaving MLProps as
            ' Nothing and the result False.
            On Error Resume Next
            MLProps = Props.GetProperty("SelriNexProperties")
            If TypeName(MLProps) <> "Nothing" Then
                If TypeOf Props.GetProperty("SelriNexProperties") Is IPropertySet Then
                    HasSelriNexProperties = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the page-layout frame element that shows the map named sDataFrameName. The name goes
    ''' to FindMap, and the page layout's graphics container then locates the frame for that map.
    ''' The frame is returned as an IMapFrame, or Nothing when the container finds none.
    ''' </summary>
    Public Function FindDataFrame(ByRef pMXDoc As IMxDocument, ByRef sDataFrameName As String) As IMapFrame
        Dim pGraphicsContainer As IGraphicsContainer = pMXDoc.PageLayout
        Dim pFrameElement As IFrameElement
        Dim pMap As IMap
        pMap = FindMap(pMXDoc, sDataFrameName)
        pFrameElement = pGraphicsContainer.FindFrame(pMap)
        If pFrameElement Is Nothing Then
            FindDataFrame = Nothing
        Else
            FindDataFrame = pFrameElement
        End If
    End Function

    ''' <summary>
    ''' Returns the first map in the document whose Name equals sFrameName, or Nothing when none
    ''' matches, because FindMap is then never assigned.
    ''' </summary>
    Public Function FindMap(ByRef pDoc As IMxDocument, ByRef sFrameName As String) As IMap
        Dim pMatchingMap As IMap
        Dim i As Integer
        For i = 0 To pDoc.Maps.Count - 1
            If pDoc.Maps.Item(i).Name = sFrameName Then
                pMatchingMap = pDoc.Maps.Item(i)
                Exit For
            End If
        Next
        If Not pMatchingMap Is Nothing Then
            FindMap = pMatchingMap
        End If
    End Function

	''' <summary>
	''' Searches the map's top-level layers in order and recurses depth first into composite layers.
	''' The first feature layer whose name matches sLayerName is returned, or Nothing when none
	''' does.
	''' </summary>
	Public Function FindFeatureLayer(ByRef sLayerName As String, ByRef pMap As IMap) As IFeatureLayer
		Dim i As Short
		For i = 0 To pMap.LayerCount - 1
			If TypeOf pMap.Layer(i) Is IFeatureLayer Then
				Dim pFL As IFeatureLayer
				pFL = pMap.Layer(i)
				' UCase on both sides makes the match ignore letter case, so "Roads" matches
				' "ROADS".
				If UCase(pFL.Name) <> UCase(sLayerName) Then Continue For
				FindFeatureLayer = pFL
				Exit Function
			ElseIf TypeOf pMap.Layer(i) Is ICompositeLayer Then
				Dim pCompLayer As ICompositeLayer = pMap.Layer(i)
				Dim pFL As IFeatureLayer = FindFeatureLayerInComposite(pCompLayer, sLayerName)
				If Not pFL Is Nothing Then
					FindFeatureLayer = pFL
					Exit Function
				End If
			End If
		next
		FindFeatureLayer = Nothing
	End Function
	
	''' <summary>
	''' Applies FindFeatureLayer's rules to the children of one composite layer, recursing into
	''' nested composites to any depth. It returns Nothing when the loop ends without a match,
	''' because the result is then never assigned.
	''' </summary>
	Private Function FindFeatureLayerInComposite(ByRef pCompLayer As ICompositeLayer, ByRef sLayerName As String) As IFeatureLayer
		Dim i As Integer
		For i = 0 To pCompLayer.Count - 1
			If TypeOf pCompLayer.Layer(i) Is IFeatureLayer Then
				Dim pFL As IFeatureLayer
				pFL = pCompLayer.Layer(i)
				If UCase(pFL.Name) <> UCase(sLayerName) Then Continue For
				FindFeatureLayerInComposite = pFL
				Exit Function
				
			ElseIf TypeOf pCompLayer.Layer(i) Is ICompositeLayer Then
				Dim pFL As IFeatureLayer
				Dim pInternalCompLayer As ICompositeLayer = pCompLayer.Layer(i)
				pFL = FindFeatureLayerInComposite(pInternalCompLayer, sLayerName)
				If Not pFL Is Nothing Then
					FindFeatureLayerInComposite = pFL
					Exit function
				End If			
			End If
		next
	End Function
	
    ''' <summary>
    ''' Builds a fresh property set holding the default dynamic legend settings, ready to pass to
    ''' SetDynamicLegendProperties. Each call creates new objects, including the nested
    ''' DynamicLayers set, so two returned sets never share state.
    ''' </summary>
    Public Function NewDynamicLegendProperties() As IPropertySet

        '+++ Create a new empty property set:
		Dim pNewProps As IPropertySet
		pNewProps = New PropertySet

        '+++ Set the default values for our properties:
		Dim LegendSource As Integer
		Dim LegendSectionKey, LegendTemplateKey, LegendFrameName As String
		
		'Starting properties:
		LegendSource = 0
		' The keys and the frame name start as the text "<None>" rather than an empty string.
		LegendSectionKey = "<None>"
		LegendTemplateKey = "<None>"
		LegendFrameName = "<None>"	
		
		
		'New Properties created 6/3/2014
		Dim DynamicLayers As IPropertySet
		' An empty nested property set, so DynamicLayers is always present as a property set from
		' the start.
		DynamicLayers = New PropertySet
		
		Dim SelectionOption As Integer
		SelectionOption = 0
		
		Dim AutoAddLayers As Boolean
		AutoAddLayers = False
		
		Dim RecalcLabelExpressions As Boolean
		RecalcLabelExpressions = False
		
		Dim AllowFrameExpansion As Boolean
		AllowFrameExpansion = True
		
		Dim ShrinkElementsToFit As Boolean
		ShrinkElementsToFit = False
		
		Dim ShrinkPercentage As Integer
		ShrinkPercentage = 20
		
		Dim WrapText As Boolean
		WrapText = False
		
		Dim WrapLength As Integer
		WrapLength = 20
		
		Dim KeepTitleWithPatch As Boolean
		KeepTitleWithPatch = True
		
		Dim CanDrawDynamicLegend As Boolean
		CanDrawDynamicLegend = False
		
		'And add to the property set
		pNewProps.SetProperty("LegendSource", LegendSource)
		pNewProps.SetProperty("LegendSectionKey", LegendSectionKey)
		pNewProps.SetProperty("LegendTemplateKey", LegendTemplateKey)
		pNewProps.SetProperty("LegendFrameName", LegendFrameName)
		pNewProps.SetProperty("DynamicLayers", DynamicLayers)
		pNewProps.SetProperty("SelectionOption", SelectionOption)
		pNewProps.SetProperty("AutoAddLayers", AutoAddLayers)
		pNewProps.SetProperty("RecalcLabelExpressions", RecalcLabelExpressions)
		pNewProps.SetProperty("AllowFrameExpansion", AllowFrameExpansion)
		pNewProps.SetProperty("ShrinkElementsToFit", ShrinkElementsToFit)
		pNewProps.SetProperty("ShrinkPercentage", ShrinkPercentage)
		pNewProps.SetProperty("WrapText", WrapText)
		pNewProps.SetProperty("WrapLength", WrapLength)
		pNewProps.SetProperty("KeepTitleWithPatch", KeepTitleWithPatch)
		pNewProps.SetProperty("CanDrawDynamicLegend", CanDrawDynamicLegend)
		pNewProps.SetProperty("Version", 1)
		
        '+++ Return the PropertySet:
        NewDynamicLegendProperties = pNewProps
    End Function

    ''' <summary>
    ''' Stores pProperties as the element's DynamicLegendProperties entry, building any missing
    ''' outer sets first. There is no error handler here, so the function either returns True or
    ''' raises; it never returns False.
    ''' </summary>
    Public Function SetDynamicLegendProperties(ByRef pGroupElement As IGroupElement, ByRef pProperties As IPropertySet) As Boolean
        SetDynamicLegendProperties = False

        Dim BaseProps As IPropertySet, MLProps As IPropertySet
        Dim Element As IElement
        Dim ElementProps As IElementProperties

        Element = pGroupElement
        ElementProps = Element

        If Not HasSelriNexProperties(Element) Then
            ' An element with no custom property gets a new outer property set.
            If IsNothing(ElementProps.CustomProperty) Then
                BaseProps = New PropertySet
                ElementProps.CustomProperty = BaseProps
            Else
                ' A custom property that is not a property set is replaced, so whatever it held is
                ' dropped from the element.
                If Not TypeOf ElementProps.CustomProperty Is IPropertySet Then
                    BaseProps = New PropertySet
                    ElementProps.CustomProperty = BaseProps
                Else
                    BaseProps = ElementProps.CustomProperty
                End If
            End If
            ' Reached when SelriNexProperties is missing or is not a property set; a new inner set
            ' is written under that key.
            MLProps = New PropertySet
            BaseProps.SetProperty("SelriNexProperties", MLProps)
        Else
            ' An existing SelriNexProperties set is reused, so other keys stored in it are kept.
            ' Only DynamicLegendProperties is overwritten.
            BaseProps = ElementProps.CustomProperty
            MLProps = BaseProps.GetProperty("SelriNexProperties")
        End If

        MLProps.SetProperty("DynamicLegendProperties", pProperties)
        SetDynamicLegendProperties = True
    End Function

    ''' <summary>
    ''' Removes only the DynamicLegendProperties entry, and leaves an element without that entry
    ''' untouched.
    ''' </summary>
    Public Sub DeleteDynamicLegendProperties(ByRef pGroupElement As IGroupElement)

        Dim Element As IElement
        Dim ElementProps As IElementProperties

        Element = pGroupElement
        ElementProps = Element

        '*** Only remove the key if it exists:
        If HasDynamicLegendProperties(pGroupElement) Then
            Dim BaseProps As IPropertySet = ElementProps.CustomProperty
            Dim MLProps As IPropertySet = BaseProps.GetProperty("SelriNexProperties")
            ' Only the inner key is removed. The SelriNexProperties set stays on the element, so
            ' HasSelriNexProperties still returns True afterwards.
            MLProps.RemoveProperty("DynamicLegendProperties")
        End If

    End Sub

    ''' <summary>
    ''' Walks every top-level page element once, using Reset and Next. A legend frame is a map
    ''' surround frame whose surround is an ILegend. Children are read one level down through either
    ''' IEnumElement or IGroupElement, and deeper nesting is not searched. Returns Nothing rather
    ''' than an empty collection when no legend frame is found.
    ''' </summary>
    Public Function GetLegendFrames(ByRef PageLayout As IPageLayout) As Collection
        ' Return all legend frames on the page, also those one level inside group elements.
        GetLegendFrames = Nothing
        Dim i
        Dim pElements As IGraphicsContainer
        pElements = PageLayout
        Dim pElement, pChildElement As IElement
        ' Reset makes Next start from the first element even if the container was enumerated
        ' before.
        pElements.Reset()
        pElement = pElements.Next
        Dim pThisFrameLegend As IMapSurroundFrame
        Dim pThisElement As IElement
        Dim pGroupElement As IGroupElement
        Dim pEnumFrame As IEnumElement
        Dim pFramesCollection As New Collection
        Do Until pElement Is Nothing
            If TypeOf pElement Is IMapSurroundFrame Then
                pThisFrameLegend = pElement
                If TypeOf pThisFrameLegend.MapSurround Is ILegend Then
                    pFramesCollection.Add(pThisFrameLegend)
                End If
            ElseIf TypeOf pElement Is IEnumElement Then
                pEnumFrame = pElement
                pEnumFrame.Reset()
                pChildElement = pEnumFrame.Next
                Do Until pChildElement Is Nothing
                    If TypeOf pChildElement Is IMapSurroundFrame Then
                        pThisFrameLegend = pChildElement
                        If TypeOf pThisFrameLegend.MapSurround Is ILegend Then
                            pFramesCollection.Add(pThisFrameLegend)
                        End If
                    End If
                    pChildElement = pEnumFrame.Next
                Loop
            ElseIf TypeOf pElement Is IGroupElement Then
                pGroupElement = pElement
                ' Children are read by index from 0 to ElementCount - 1, so a group with no
                ' children skips the loop.
                For i = 0 To pGroupElement.ElementCount - 1
                    pThisElement = pGroupElement.Element(i)
                    If TypeOf pThisElement Is IMapSurroundFrame Then
                        pThisFrameLegend = pThisElement
                        If TypeOf pThisFrameLegend.MapSurround Is ILegend Then
                            pFramesCollection.Add(pThisFrameLegend)
                        End If
                    End If
                Next
            End If
            pElement = pElements.Next
        Loop

        ' The Collection is 1-based and keeps page order. With a count of 0, the Nothing set at
        ' the start is returned.
        If pFramesCollection.Count > 0 Then
            '++ If legend frames were found, return them
            GetLegendFrames = pFramesCollection
        End If
    End Function

    ''' <summary>
    ''' The ID is a generated UID string kept in a property set added as a layer extension, so it
    ''' does not depend on the layer name. A non-empty SelriNexUniqueID in any extension is left
    ''' alone. A layer without ILayerExtensions is left unchanged.
    ''' </summary>
    Public Sub SetUniqueLayerID(ByRef pLayer As ILayer)
        Dim UniqueIDFound As Boolean
        UniqueIDFound = False
        '+++ Find if the layer has a unique identifier, if not return nothing
        On Error Resume Next
        Dim i
        Dim pLayerExtensions As ILayerExtensions
        pLayerExtensions = pLayer
        If Not pLayerExtensions Is Nothing Then
            Dim ExtensionObj As IUnknown
            Dim CustomProperties As IPropertySet
            ' The first property-set extension with a non-empty SelriNexUniqueID ends the search,
            ' and extensions of other types are passed over.
            For i = 0 To pLayerExtensions.ExtensionCount - 1
                ExtensionObj = pLayerExtensions.Extension(i)
                If TypeOf ExtensionObj Is IPropertySet Then
                    CustomProperties = ExtensionObj
                    Dim UniqueID As String

                    On Error Resume Next
                    UniqueID = CustomProperties.GetProperty("SelriNexUniqueID")
                    If Len(UniqueID) > 0 Then
                        UniqueIDFound = True
                        Exit For
                    End If
                End If
            Next
            If Not UniqueIDFound Then
                ' Generate fills the UID with a newly created GUID, and its Value string becomes
                ' the ID, so two layers get different IDs.
                Dim pUID As New UID
                pUID.Generate()

                Dim pProperties As IPropertySet
                pProperties = New PropertySet
                pProperties.SetProperty("SelriNexUniqueID", pUID.Value)
                Dim pUnknown As IUnknown
                pUnknown = pProperties
                ' The ID set is added to the layer as an extension, so the ID travels with the
                ' layer.
                pLayerExtensions.AddExtension(pUnknown)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns "" when no extension holds a non-empty SelriNexUniqueID. UniqueLayerIdentifiers
    ''' treats that as no ID.
    ''' </summary>
    Public Function GetUniqueLayerID(ByRef pLayer As ILayer) As String
        GetUniqueLayerID = ""
        Dim UniqueIDFound As Boolean
        UniqueIDFound = False
        '+++ Find if the layer has a unique identifier, if not return nothing
        On Error Resume Next
        Dim i
        Dim pLayerExtensions As ILayerExtensions
        pLayerExtensions = pLayer
        Dim UniqueID As String
        If Not pLayerExtensions Is Nothing Then
            Dim ExtensionObj As IUnknown
            Dim CustomProperties As IPropertySet
            ' Same search as SetUniqueLayerID: the first property-set extension with a non-empty
            ' SelriNexUniqueID supplies the result.
            For i = 0 To pLayerExtensions.ExtensionCount - 1
                ExtensionObj = pLayerExtensions.Extension(i)
                If TypeOf ExtensionObj Is IPropertySet Then
                    CustomProperties = ExtensionObj

                    On Error Resume Next
                    UniqueID = CustomProperties.GetProperty("SelriNexUniqueID")
                    If Len(UniqueID) > 0 Then
                        UniqueIDFound = True
                        Exit For
                    End If
                End If
            Next
        End If
        If UniqueIDFound Then
            GetUniqueLayerID = UniqueID
        End If
    End Function

    ''' <summary>
    ''' Depth-first search of the map for the layer whose stored ID equals sUniqueID. Top-level
    ''' layers are checked in order, and each group layer is searched right after its own ID fails
    ''' to match. Returns Nothing when no layer matches. An empty sUniqueID matches the first layer
    ''' without an ID, since GetUniqueLayerID returns "" for that layer.
    ''' </summary>
    Public Function GetUniqueLayer(ByRef pMap As IMap, ByRef sUniqueID As String) As ILayer
        Dim i
        Dim pLayer As ILayer
        GetUniqueLayer = Nothing
        For i = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(i)
            If GetUniqueLayerID(pLayer) = sUniqueID Then
                GetUniqueLayer = pLayer
                Exit Function
            ElseIf TypeOf pLayer Is IGroupLayer Then
                Dim pSearchLayer As ILayer
                pSearchLayer = GetUniqueLayerInGroup(pLayer, sUniqueID)
                If Not pSearchLayer Is Nothing Then
                    GetUniqueLayer = pSearchLayer
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Searches the children of one group layer the same way, recursing into nested groups to any
    ''' depth.
    ''' </summary>
    Private Function GetUniqueLayerInGroup(ByRef pLayer As ILayer, ByRef sUniqueID As String) As ILayer
        Dim i
        Dim pChildLayer As ILayer
        Dim pCompLayer As ICompositeLayer
        pCompLayer = pLayer

        GetUniqueLayerInGroup = Nothing
        For i = 0 To pCompLayer.Count - 1
            pChildLayer = pCompLayer.Layer(i)
            If GetUniqueLayerID(pChildLayer) = sUniqueID Then
                GetUniqueLayerInGroup = pChildLayer
                Exit Function
            ElseIf TypeOf pChildLayer Is IGroupLayer Then
                Dim pSearchLayer As ILayer
                pSearchLayer = GetUniqueLayerInGroup(pChildLayer, sUniqueID)
                If Not pSearchLayer Is Nothing Then
                    GetUniqueLayerInGroup = pSearchLayer
                    Exit For
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Gives the layer an ID when it has none and, for a group layer, walks every descendant so
    ''' each nested layer gets one too. Existing IDs are kept, so a second call on the same layer
    ''' changes nothing.
    ''' </summary>
    Public Sub UniqueLayerIdentifiers(ByRef player As ILayer)
        If Len(GetUniqueLayerID(player)) <= 0 Then
            SetUniqueLayerID(player)
        End If

        If TypeOf player Is IGroupLayer Then
            UniqueGroupLayerIdentifiers(player)
        End If
    End Sub

    ''' <summary>
    ''' Each child is given an ID before its own children are visited, so a parent always has its ID
    ''' before its descendants do.
    ''' </summary>
    Private Sub UniqueGroupLayerIdentifiers(ByRef pLayer As ILayer)
        Dim i
        Dim pChildLayer As ILayer
        Dim pCompLayer As ICompositeLayer
        pCompLayer = pLayer

        For i = 0 To pCompLayer.Count - 1
            pChildLayer = pCompLayer.Layer(i)
            If Len(GetUniqueLayerID(pChildLayer)) <= 0 Then
                SetUniqueLayerID(pChildLayer)
            End If
            If TypeOf pChildLayer Is IGroupLayer Then
                UniqueGroupLayerIdentifiers(pChildLayer)
            End If
        Next
    End Sub


	''' <summary>
	''' Flattens a TreeView node tree into a VB Collection in depth-first order, each parent before
	''' its children. Only six levels are walked, so nodes below the sixth level are not added.
	''' Example: root A with child B and grandchild C gives A, B, C.
	''' </summary>
	Public Function MakeNodeCollection(ByVal Nodes As TreeNodeCollection) As Collection
		MakeNodeCollection = Nothing		
		Dim pNodes As New Collection
		Dim pNode As TreeNode, pNode2 As TreeNode, pNode3 As TreeNode, _
			pNode4 As TreeNode, pNode5 As TreeNode, pNode6 As TreeNode
		
		For Each pNode In Nodes
			pNodes.Add(pNode)
			For Each pNode2 In pNode.Nodes
				pNodes.Add(pNode2)
				For Each pNode3 In pNode2.Nodes
					pNodes.Add(pNode3)
					For Each pNode4 In pNode3.Nodes
						pNodes.Add(pNode4)
						For Each pNode5 In pNode4.Nodes
							pNodes.Add(pNode5)
							For Each pNode6 In pNode5.Nodes
								pNodes.Add(pNode6)
							Next pNode6
						Next pNode5
					Next pNode4
				Next pNode3
			Next pNode2
		Next pNode
		
		MakeNodeCollection = pNodes

	End Function
	
	''' <summary>
	''' True when the legend item's layer is a feature layer drawn with a simple, unique value or
	''' class breaks renderer, and the visibility flags below also allow it.
	''' </summary>
	Public Function IsSupportedLegendItem(ByRef pLegendItem As ILegendItem3) As Boolean

		Dim bSupported As Boolean = False
		Dim bSupportedRenderer As Boolean = False
		Dim pLayer As ILayer = pLegendItem.Layer

		Dim pGeoFeatureLayer As IGeoFeatureLayer

		' bSupportedRenderer is set only by renderer type. Simple, unique value and class breaks
		' renderers on a feature layer qualify. Other renderers and non-feature layers never do.
		If TypeOf pLayer Is IFeatureLayer Then
			pGeoFeatureLayer = pLayer
			Dim pFeatureRenderer As IFeatureRenderer = pGeoFeatureLayer.Renderer

			If TypeOf pFeatureRenderer Is ISimpleRenderer Then
				bSupportedRenderer = True

			ElseIf TypeOf pFeatureRenderer Is IUniqueValueRenderer Then
				bSupportedRenderer = True

			ElseIf TypeOf pFeatureRenderer Is IClassBreaksRenderer Then
				bSupportedRenderer = True

			Else
				' Do nothing...
			End If
		End If

		Dim bMustBeVisible As Boolean = True
		Dim bIsHorzBarLegendItem As Boolean = False
		Dim bIsHorzGroupLegendItem As Boolean = False
		Dim bIsHorzSingleLegendItem As Boolean = False
		Dim bIsVertLegendItem As Boolean = False

		' A legend item is vertical when IVerticalLegendItem is supported.
		' HorizontalBar is when IHorizontalBarLegendItem is supported.
		' Both vertical and horizontal bar legend items should always be visible.
		' So, only Horizontal legend items with IHorizontalLegendItem interface
		' need their visibility checked. However, input Horizontal legend items
		' can be either a single or group item.

		If TypeOf pLegendItem Is IVerticalLegendItem Then
			If TypeOf pLegendItem Is IHorizontalBarLegendItem Then
				bIsHorzBarLegendItem = True
				bMustBeVisible = False
			Else
				bIsVertLegendItem = True
				bMustBeVisible = False
			End If
		End If

		If TypeOf pLegendItem Is IHorizontalLegendItem Then
			If TypeOf pLegendItem Is INestedLegendItem Then
				bMustBeVisible = True
				bIsHorzSingleLegendItem = False
			Else
				bIsHorzGroupLegendItem = True
				bMustBeVisible = True
			End If
		End If

		' And acts here on two Booleans, so both must be True.
		If bSupportedRenderer And bMustBeVisible Then
			bSupported = True
		End If

		Return bSupported

	End Function

    ''' <summary>
    ''' Returns how many page units one typographic point equals, in the units of the page layout's
    ''' screen display. Example: with the page in inches the result is 1/72, about 0.0139, and
    ''' multiplying a size in points by it gives page units.
    ''' </summary>
    Public Function PointsToPageUnits(ByRef pPageLayout As IPageLayout) As Double
        Dim pPageLayoutView As IActiveView = pPageLayout
        Dim pUnitConverter As IUnitConverter = New UnitConverterClass()
        PointsToPageUnits = pUnitConverter.ConvertUnits(1, esriUnits.esriPoints, pPageLayoutView.ScreenDisplay.DisplayTransformation.Units)
    End Function

    ''' <summary>
    ''' Inserts line breaks so that no line, counted from the last break, runs past iWrapWidth
    ''' characters. A space that overflows becomes the break, and a word that overflows after a
    ''' space moves whole to the next line. A word with no earlier space on its line is split with a
    ''' hyphen. The text "$$NEWLINE" becomes a real line break first.
    ''' </summary>
    Public Function WrapText(ByVal sText As String, ByVal iWrapWidth As Short) As String
        Dim i, iLast, iLastChar, iLastLine As Object
        Dim sIn, sOut As String
        Dim bAfterSpace As Boolean
        Dim bWordStart As Boolean
        Dim bFirstWrap As Boolean
        Dim iStringLength As Short

        WrapText = sText

        If iWrapWidth <= 0 Then
            '++ If the user entered a wrap width that is negative or Zero, do no wrapping
            Exit Function
        End If

        ' $$NEWLINE is replaced before measuring, so a short text still gets its explicit breaks.
        sText = Replace(sText, "$$NEWLINE", vbCrLf)

        WrapText = sText

        iStringLength = Len(WrapText)

        ' Texts that fit are returned with only the $$NEWLINE replacement applied.
        If iStringLength <= iWrapWidth Then
            '++ The input string is less than the user defined wrap length
            sOut = sText
        Else
            iLast = Len(sText)

            sOut = ""
            bFirstWrap = True
            bWordStart = True
            bAfterSpace = False

            '++ Set the start values so the initial check returns true.
            iLastLine = 0
            i = 1
            ' State carried between characters: iLastLine is the length of sOut where the current
            ' line begins, and iLastChar counts the current word's characters after the last
            ' space. bAfterSpace records that a space has been seen on this line, and bWordStart
            ' makes leading spaces get dropped.
            Do While i <= iLast
                sIn = Mid(sText, i, 1)
                ' A line break is written as it is and starts a new line; its second character
                ' is stepped over.
                If Mid(sText, i, 2) = vbCrLf Then
                    sOut = sOut & vbCrLf
                    iLastLine = Len(sOut)
                    iLastChar = 0
                    bAfterSpace = False
                    bWordStart = True
                    sIn = " "
                    i = i + 1
                End If

                If bWordStart And StrComp(sIn, " ", CompareMethod.Text) = 0 Then
                    '++ If this is the beginning of a word, and the beginning letter
                    'is a space, then skip the space.
                Else
                    If StrComp(sIn, " ", CompareMethod.Text) = 0 Then
                        iLastChar = 0
                        bAfterSpace = True

                    ElseIf bAfterSpace Then
                        ' The current character is counted here, before the overflow test, so
                        ' iLastChar includes it.
                        iLastChar = iLastChar + 1
                    End If

                    iStringLength = Len(sOut & sIn)

                    ' The current line's width is the length of sOut plus the new character, minus
                    ' iLastLine.
                    If iStringLength - iLastLine > iWrapWidth Then
                        ' An overflow on the very first character returns the text with only the
                        ' $$NEWLINE replacement.
                        If bFirstWrap Then
                            Exit Function
                        End If

                        ' An overflowing space becomes the break, and bWordStart then drops any
                        ' spaces that follow it.
                        If StrComp(sIn, " ", CompareMethod.Text) = 0 Then
                            sOut = sOut & vbCrLf
                            bWordStart = True
                            bAfterSpace = False
                            iLastChar = 0
                            iLastLine = Len(sOut)
                        ElseIf bAfterSpace Then
                            ' Left drops the word's earlier characters and the space before them,
                            ' the break goes in, and the word is put back with the current
                            ' character. Example, width 5 and "ab cdef": at 'e', sOut is "ab cd"
                            ' and iLastChar is 3, giving "ab", a break, then "cd" & "e". Then 'f'
                            ' fits, so the result is "ab" and "cdef" on two lines.
                            sOut = Left(sOut, Len(sOut) - iLastChar) & vbCrLf & Right(sOut, iLastChar - 1) & sIn
                            bWordStart = False
                            bAfterSpace = False
                            ' The new line starts right after the inserted break, which sits
                            ' iLastChar characters before the end.
                            iLastLine = Len(sOut) - iLastChar
                            iLastChar = 0
                        Else
                            ' With no space on the line, the last character moves down behind a
                            ' hyphen. Example, width 3 and "abcde": at 'd', sOut is "abc", giving
                            ' "ab-", a break, then "cd". Then 'e' fits, so the result is "ab-" and
                            ' "cde".
                            sOut = Left(sOut, Len(sOut) - 1) & "-" & vbCrLf & Right(sOut, 1) & sIn
                            bWordStart = False
                            bAfterSpace = False
                            iLastChar = 0
                            ' Subtracting 2 puts the line start after the break, before the moved
                            ' character and the current one.
                            iLastLine = Len(sOut) - 2
                        End If
                    Else
                        sOut = sOut & sIn
                        bWordStart = False
                    End If
                End If
                i = i + 1
                bFirstWrap = False
                If i <= 0 Then
                    Exit Function
                End If
            Loop

        End If

        WrapText = sOut

    End Function

End Module
