' Stand-ins for the maker's own libraries that the files import and that are served nowhere:
' FENDEVEXMapSeries, FENDEVEXBookLayouts, MLCTOCLayouts, FENDEVEXExpressions, FENDEVEXExceptionHandler.
' What the host's tools would keep (books, the table-of-contents layouts window) is kept in memory here.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace FENDEVEXMapSeries

    ''' <summary>
    ''' A map frame is a series frame when its element's custom property holds SelriNexProperties, then
    ''' MapSeriesProperties with IndexLayerName (a feature layer of the frame's map) and DefaultPage.
    ''' Page N is the N-th feature of that layer.
    ''' </summary>
    Public Class FENDEVEXMapSeriesManager
        Private m_pMapFrame As IMapFrame

        Private Shared Function SeriesProperties(ByVal pMapFrame As IMapFrame) As IPropertySet
            Try
                Dim pCustom As IPropertySet = CType(pMapFrame, IElementProperties).CustomProperty
                Return CType(pCustom.GetProperty("SelriNexProperties"), IPropertySet).GetProperty("MapSeriesProperties")
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function IndexLayer(ByVal pMapFrame As IMapFrame) As IFeatureLayer
            Dim sName As String = SeriesProperties(pMapFrame).GetProperty("IndexLayerName")
            For i As Integer = 0 To pMapFrame.Map.LayerCount - 1
                If TypeOf pMapFrame.Map.Layer(i) Is IFeatureLayer AndAlso String.Equals(pMapFrame.Map.Layer(i).Name, sName, StringComparison.OrdinalIgnoreCase) Then
                    Return pMapFrame.Map.Layer(i)
                End If
            Next
            Return Nothing
        End Function

        Public Function IsMapSeriesFrame(ByVal pMapFrame As IMapFrame) As Boolean
            Return SeriesProperties(pMapFrame) IsNot Nothing
        End Function

        Public Function CanDrawPages(ByVal pMapFrame As IMapFrame) As Boolean
            Dim pLayer As IFeatureLayer = IndexLayer(pMapFrame)
            Return pLayer IsNot Nothing AndAlso pLayer.FeatureClass.Search(Nothing, False).NextFeature() IsNot Nothing
        End Function

        Public Sub Reset()
            m_pMapFrame = Nothing
        End Sub

        Public Sub SetMapFrame(ByVal pMapFrame As IMapFrame)
            m_pMapFrame = pMapFrame
        End Sub

        Public ReadOnly Property DefaultPage As Object
            Get
                Return SeriesProperties(m_pMapFrame).GetProperty("DefaultPage")
            End Get
        End Property

        Public Function GetPageFeature(ByVal PageNumber As Integer) As IFeature
            Dim pCursor As IFeatureCursor = IndexLayer(m_pMapFrame).FeatureClass.Search(Nothing, False)
            Dim pFeature As IFeature = pCursor.NextFeature()
            For i As Integer = 2 To PageNumber
                pFeature = pCursor.NextFeature()
            Next
            Return pFeature
        End Function
    End Class

End Namespace

Namespace FENDEVEXBookLayouts

    ''' <summary>Books of sections of page-layout templates, shared by every instance.</summary>
    Public Class FENDEVEXBookLayoutManager
        Private Shared ReadOnly s_SectionBooks As New Dictionary(Of String, String)
        Private Shared ReadOnly s_TemplateSections As New Dictionary(Of String, String)
        Private Shared ReadOnly s_Templates As New Dictionary(Of String, IPageLayout)

        Public Sub AddSection(ByVal sBookKey As String, ByVal sSectionKey As String)
            s_SectionBooks(sSectionKey) = sBookKey
        End Sub

        Public Sub AddTemplate(ByVal sSectionKey As String, ByVal sTemplateKey As String, ByVal pTemplate As IPageLayout)
            s_TemplateSections(sTemplateKey) = sSectionKey
            s_Templates(sTemplateKey) = pTemplate
        End Sub

        Public Function ParentSectionKey(ByVal sTemplateKey As String) As String
            Return If(s_TemplateSections.ContainsKey(sTemplateKey), s_TemplateSections(sTemplateKey), "")
        End Function

        Public Function ParentBookKey(ByVal sSectionKey As String) As String
            Return If(s_SectionBooks.ContainsKey(sSectionKey), s_SectionBooks(sSectionKey), "")
        End Function

        Public Function SectionKeys(ByVal sBookKey As String) As Collection
            Return KeysOf(s_SectionBooks, sBookKey)
        End Function

        Public Function TemplateKeys(ByVal sSectionKey As String) As Collection
            Return KeysOf(s_TemplateSections, sSectionKey)
        End Function

        Public Function Template(ByVal sTemplateKey As String) As IPageLayout
            Return If(s_Templates.ContainsKey(sTemplateKey), s_Templates(sTemplateKey), Nothing)
        End Function

        Private Shared Function KeysOf(ByVal pParents As Dictionary(Of String, String), ByVal sParentKey As String) As Collection
            Dim pKeys As New Collection
            For Each pEntry In pParents
                If pEntry.Value = sParentKey Then pKeys.Add(pEntry.Key)
            Next
            Return pKeys
        End Function
    End Class

End Namespace

Namespace MLCTOCLayouts

    ''' <summary>The active entry of the table-of-contents layouts window, shared by every instance.</summary>
    Public Class MLCTOCLayoutsManager
        Private Shared s_ActiveType As String = ""
        Private Shared s_ActiveKey As String = ""

        Public Property ActiveType As String
            Get
                Return s_ActiveType
            End Get
            Set(ByVal value As String)
                s_ActiveType = value
            End Set
        End Property

        Public Property ActiveKey As String
            Get
                Return s_ActiveKey
            End Get
            Set(ByVal value As String)
                s_ActiveKey = value
            End Set
        End Property
    End Class

End Namespace

Namespace FENDEVEXExpressions

    Public Class FENDEVEXExpressionEvaluator
    End Class

End Namespace

Namespace FENDEVEXExceptionHandler

    ''' <summary>Writes what happened to standard error instead of a modal dialog, and answers OK.</summary>
    Public Class HandledExceptionManager
        Public Shared Function ShowDialog(ByVal strWhatHappened As String, _
                                          Optional ByVal strHowUserAffected As String = "", _
                                          Optional ByVal strWhatUserCanDo As String = "", _
                                          Optional ByVal objException As Exception = Nothing, _
                                          Optional ByVal Buttons As MessageBoxButtons = MessageBoxButtons.OK, _
                                          Optional ByVal Icon As MessageBoxIcon = MessageBoxIcon.Warning) As DialogResult
            Console.Error.WriteLine(strWhatHappened.TrimEnd() & If(objException Is Nothing, "", " " & objException.Message))
            Return DialogResult.OK
        End Function
    End Class

End Namespace
