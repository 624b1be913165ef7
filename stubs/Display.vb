' Stand-in for ArcObjects' Display library (ArcGIS Desktop, a host program no machine here has).
' There is no screen: a display is a transformation between world units and device pixels at 96 dpi,
' and text is measured by one rule: a character is 0.6 of the font size wide, a line 1.2 of it high.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Enum esriDisplayTransformationEnum
        esriTransformPosition = 1
        esriTransformToMap = 4
        esriTransformToDevice = 8
    End Enum

    Public Enum esriScreenCache
        esriNoScreenCache = -1
    End Enum

    Public Interface IDisplayTransformation
        Property Units As esriUnits
        ''' <summary>Degrees, counter-clockwise.</summary>
        Property Rotation As Double
        Sub TransformRect(ByVal rect As IEnvelope, ByRef deviceRect As tagRECT, ByVal transformFlags As esriDisplayTransformationEnum)
    End Interface

    ''' <summary>Maps VisibleBounds (world) onto DeviceFrame (pixels, y downward); rotation is not applied here.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation

        Public Const Resolution As Double = 96
        Public Property Units As esriUnits Implements IDisplayTransformation.Units
        Public Property Rotation As Double Implements IDisplayTransformation.Rotation
        Public Property VisibleBounds As IEnvelope
        Public Property DeviceFrame As tagRECT

        Public Sub TransformRect(ByVal rect As IEnvelope, ByRef deviceRect As tagRECT, ByVal transformFlags As esriDisplayTransformationEnum) Implements IDisplayTransformation.TransformRect
            Dim sx As Double = (DeviceFrame.right - DeviceFrame.left) / VisibleBounds.Width
            Dim sy As Double = (DeviceFrame.bottom - DeviceFrame.top) / VisibleBounds.Height
            If (transformFlags And esriDisplayTransformationEnum.esriTransformToDevice) <> 0 Then
                deviceRect.left = DeviceFrame.left + CInt(Math.Round((rect.XMin - VisibleBounds.XMin) * sx))
                deviceRect.right = DeviceFrame.left + CInt(Math.Round((rect.XMax - VisibleBounds.XMin) * sx))
                deviceRect.top = DeviceFrame.top + CInt(Math.Round((VisibleBounds.YMax - rect.YMax) * sy))
                deviceRect.bottom = DeviceFrame.top + CInt(Math.Round((VisibleBounds.YMax - rect.YMin) * sy))
            Else
                rect.PutCoords(VisibleBounds.XMin + (deviceRect.left - DeviceFrame.left) / sx, _
                               VisibleBounds.YMax - (deviceRect.bottom - DeviceFrame.top) / sy, _
                               VisibleBounds.XMin + (deviceRect.right - DeviceFrame.left) / sx, _
                               VisibleBounds.YMax - (deviceRect.top - DeviceFrame.top) / sy)
            End If
        End Sub
    End Class

    Public Interface IDisplay
        ReadOnly Property hDC As Integer
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short)
        Sub FinishDrawing()
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
    End Interface

    Public Class ScreenDisplay
        Implements IScreenDisplay

        Private ReadOnly m_pTransformation As New DisplayTransformation
        Private m_hDC As Integer

        Public ReadOnly Property hDC As Integer Implements IDisplay.hDC
            Get
                Return m_hDC
            End Get
        End Property

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return m_pTransformation
            End Get
        End Property

        ''' <summary>
        ''' The cache ID is ignored and nothing is prepared for drawing, whereas the real display
        ''' starts drawing into the given device context and the chosen screen cache.
        ''' </summary>
        Public Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short) Implements IDisplay.StartDrawing
            m_hDC = hDC
        End Sub

        ''' <summary>
        ''' The body is empty here, whereas the real display ends the drawing session that
        ''' StartDrawing began.
        ''' </summary>
        Public Sub FinishDrawing() Implements IDisplay.FinishDrawing
        End Sub
    End Class

    Public Interface ITextSymbol
        ''' <summary>Points.</summary>
        Property Size As Double
        ''' <summary>Measures Text in points.</summary>
        Sub GetTextSize(ByVal hDC As Integer, ByVal Transformation As IDisplayTransformation, ByVal Text As String, ByRef xSize As Double, ByRef ySize As Double)
    End Interface

    Public Class TextSymbolClass
        Implements ITextSymbol

        Public Property Size As Double = 8 Implements ITextSymbol.Size

        ''' <summary>
        ''' The device context and transformation are ignored here, unlike the real symbol, which
        ''' measures the text with its font on that device.
        ''' </summary>
        Public Sub GetTextSize(ByVal hDC As Integer, ByVal Transformation As IDisplayTransformation, ByVal Text As String, ByRef xSize As Double, ByRef ySize As Double) Implements ITextSymbol.GetTextSize
            Dim sLines As String() = If(Text, "").Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            xSize = sLines.Max(Function(l) l.Length) * 0.6 * Size
            ySize = sLines.Length * 1.2 * Size
        End Sub
    End Class

End Namespace
