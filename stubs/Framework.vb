' Stand-in for ArcObjects' Framework and ArcMapUI libraries (ArcGIS Desktop, a host program no machine
' here has): the one running application, its map document and status bar, and the mouse cursor.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
    End Interface

    Public Interface IAnimationProgressor
        Sub Show()
        Sub Hide()
        Sub Play(ByVal startFrame As Integer, ByVal endFrame As Integer, ByVal Repeat As Integer)
        Sub [Stop]()
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressAnimation As IAnimationProgressor
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
    End Interface

    Public Class StatusBar
        Implements IStatusBar, IAnimationProgressor

        Private ReadOnly m_Messages As New Dictionary(Of Integer, String)
        Public Property AnimationVisible As Boolean
        Public Property AnimationPlaying As Boolean

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Return If(m_Messages.ContainsKey(pane), m_Messages(pane), "")
            End Get
            Set(ByVal value As String)
                m_Messages(pane) = value
            End Set
        End Property

        Public ReadOnly Property ProgressAnimation As IAnimationProgressor Implements IStatusBar.ProgressAnimation
            Get
                Return Me
            End Get
        End Property

        Public Sub Show() Implements IAnimationProgressor.Show
            AnimationVisible = True
        End Sub

        Public Sub Hide() Implements IAnimationProgressor.Hide
            AnimationVisible = False
        End Sub

        ''' <summary>
        ''' The frame range and repeat count are ignored and nothing animates; only the playing flag
        ''' is set, unlike the real progressor.
        ''' </summary>
        Public Sub Play(ByVal startFrame As Integer, ByVal endFrame As Integer, ByVal Repeat As Integer) Implements IAnimationProgressor.Play
            AnimationPlaying = True
        End Sub

        Public Sub [Stop]() Implements IAnimationProgressor.Stop
            AnimationPlaying = False
        End Sub
    End Class

    ''' <summary>Each instance hands back the one running application; the host sets its document.</summary>
    <ProgId("esriFramework.AppRef")>
    Public Class AppRef
        Implements IApplication

        Public Shared Property RunningDocument As IDocument
        Public Shared ReadOnly RunningStatusBar As New StatusBar

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return RunningDocument
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return RunningStatusBar
            End Get
        End Property
    End Class

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursorID As Object)
    End Interface

    ''' <summary>Cursor 2 is the wait cursor; any other shows the default one.</summary>
    Public Class MouseCursorClass
        Implements IMouseCursor

        Public Sub SetCursor(ByVal cursorID As Object) Implements IMouseCursor.SetCursor
            System.Windows.Forms.Cursor.Current = If(CInt(cursorID) = 2, System.Windows.Forms.Cursors.WaitCursor, System.Windows.Forms.Cursors.Default)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        Inherits ESRI.ArcGIS.Framework.IDocument
        ReadOnly Property PageLayout As IPageLayout
        ReadOnly Property ActiveView As IActiveView
        ReadOnly Property Maps As IMaps
    End Interface

    ''' <summary>A map document shown in layout view: its active view is its page layout.</summary>
    Public Class MxDocument
        Implements IMxDocument

        Public ReadOnly Property PageLayout As IPageLayout = New PageLayout Implements IMxDocument.PageLayout
        Public ReadOnly Property Maps As IMaps = New Maps Implements IMxDocument.Maps

        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return PageLayout
            End Get
        End Property
    End Class

End Namespace
