' Gives DockPanel1 a complete theme built from the library's base classes and system colours. The
' constructor points every extender slot at one Factories object. That object builds the tab
' strip, caption, auto-hide strip, dock window, outline and indicators defined below whenever the
' library needs one. Tab positions are computed on demand from tab text widths and never stored,
' so bounds, hit tests and painting share one calculation.
Imports System.Drawing.Drawing2D
Imports WeifenLuo.WinFormsUI.Docking

Namespace Global.XPressEntryForms
    ''' <summary>
    ''' The client's own DockPanel theme (the DockPanelSuite package holds none that can be used):
    ''' system colours, text tabs, a caption line per tool pane, and plain drag outlines and indicators.
    ''' </summary>
    Public Class PlainDockTheme
        Inherits ThemeBase

        Public Sub New()
            Skin = New DockPanelSkin()
            ' The palette gets its own Factories as its IPaletteFactory; that object's Initialize
            ' sets the one colour changed here.
            ColorPalette = New DockPanelColorPalette(New Factories())
            Dim f As New Factories()
            ' One instance fills all eleven slots. Every Create method returns a new object on
            ' each call, so no two panes share a control.
            Extender.AutoHideStripFactory = f
            Extender.AutoHideWindowFactory = f
            Extender.WindowSplitterControlFactory = f
            Extender.DockWindowFactory = f
            Extender.DockPaneSplitterControlFactory = f
            Extender.DockPaneCaptionFactory = f
            Extender.DockPaneStripFactory = f
            Extender.DockIndicatorFactory = f
            Extender.DockOutlineFactory = f
            Extender.PaneIndicatorFactory = f
            Extender.PanelIndicatorFactory = f
        End Sub

        ''' <summary>
        ''' Holds no state. It implements the palette hook and all eleven factory interfaces, using
        ''' the library classes unchanged where no custom look is needed: the auto-hide window, both
        ''' splitters and the dock indicator.
        ''' </summary>
        Private Class Factories
            Implements IPaletteFactory, DockPanelExtender.IAutoHideStripFactory, DockPanelExtender.IAutoHideWindowFactory,
                DockPanelExtender.IWindowSplitterControlFactory, DockPanelExtender.IDockWindowFactory, DockPanelExtender.IDockPaneSplitterControlFactory,
                DockPanelExtender.IDockPaneCaptionFactory, DockPanelExtender.IDockPaneStripFactory, DockPanelExtender.IDockIndicatorFactory,
                DockPanelExtender.IDockOutlineFactory, DockPanelExtender.IPaneIndicatorFactory, DockPanelExtender.IPanelIndicatorFactory

            Public Sub Initialize(palette As DockPanelColorPalette) Implements IPaletteFactory.Initialize
                ' Only the main window's active background is set; every other palette colour
                ' keeps its default.
                palette.MainWindowActive.Background = SystemColors.AppWorkspace
            End Sub
            Public Function CreateAutoHideStrip(panel As DockPanel) As AutoHideStripBase Implements DockPanelExtender.IAutoHideStripFactory.CreateAutoHideStrip
                Return New PlainAutoHideStrip(panel)
            End Function
            Public Function CreateAutoHideWindow(panel As DockPanel) As DockPanel.AutoHideWindowControl Implements DockPanelExtender.IAutoHideWindowFactory.CreateAutoHideWindow
                Return New DockPanel.AutoHideWindowControl(panel)
            End Function
            Public Function CreateWindowSplitter(host As ISplitterHost) As SplitterBase Implements DockPanelExtender.IWindowSplitterControlFactory.CreateSplitterControl
                Return New SplitterBase()
            End Function
            Public Function CreateDockWindow(panel As DockPanel, state As DockState) As DockWindow Implements DockPanelExtender.IDockWindowFactory.CreateDockWindow
                Return New PlainDockWindow(panel, state)
            End Function
            Public Function CreatePaneSplitter(pane As DockPane) As DockPane.SplitterControlBase Implements DockPanelExtender.IDockPaneSplitterControlFactory.CreateSplitterControl
                Return New DockPane.SplitterControlBase(pane)
            End Function
            Public Function CreateDockPaneCaption(pane As DockPane) As DockPaneCaptionBase Implements DockPanelExtender.IDockPaneCaptionFactory.CreateDockPaneCaption
                Return New PlainCaption(pane)
            End Function
            Public Function CreateDockPaneStrip(pane As DockPane) As DockPaneStripBase Implements DockPanelExtender.IDockPaneStripFactory.CreateDockPaneStrip
                Return New PlainStrip(pane)
            End Function
            Public Function CreateDockIndicator(handler As DockPanel.DockDragHandler) As DockPanel.DockDragHandler.DockIndicator Implements DockPanelExtender.IDockIndicatorFactory.CreateDockIndicator
                Return New DockPanel.DockDragHandler.DockIndicator(handler)
            End Function
            Public Function CreateDockOutline() As DockOutlineBase Implements DockPanelExtender.IDockOutlineFactory.CreateDockOutline
                Return New PlainOutline()
            End Function
            Public Function CreatePaneIndicator(theme As ThemeBase) As DockPanel.IPaneIndicator Implements DockPanelExtender.IPaneIndicatorFactory.CreatePaneIndicator
                ' Pane indicators always report Fill, meaning dock into the pane; panel indicators
                ' carry the edge the library asks for.
                Return New PlainIndicator(DockStyle.Fill)
            End Function
            Public Function CreatePanelIndicator(style As DockStyle, theme As ThemeBase) As DockPanel.IPanelIndicator Implements DockPanelExtender.IPanelIndicatorFactory.CreatePanelIndicator
                Return New PlainIndicator(style)
            End Function
        End Class

        ''' <summary>
        ''' Passes both arguments straight to DockWindow and adds nothing.
        ''' </summary>
        Private Class PlainDockWindow
            Inherits DockWindow
            Public Sub New(panel As DockPanel, state As DockState)
                MyBase.New(panel, state)
            End Sub
        End Class

        ''' <summary>Page tabs side by side, the active one raised.</summary>
        Private Class PlainStrip
            Inherits DockPaneStripBase
            Public Sub New(pane As DockPane)
                MyBase.New(pane)
                ' ResizeRedraw repaints the whole strip on resize, since tab rectangles use the
                ' current Height. Double buffering keeps that repaint from flickering.
                SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
            End Sub
            Protected Overrides Function MeasureHeight() As Integer
                ' Text height plus 8 pixels of padding: a 13-pixel font gives a 21-pixel strip.
                Return Font.Height + 8
            End Function
            ''' <summary>
            ''' Left empty: tabs are laid out from x = 0 without scrolling, so there is no offset to
            ''' adjust.
            ''' </summary>
            Protected Overrides Sub EnsureTabVisible(content As IDockContent)
            End Sub
            ''' <summary>
            ''' Widths run on from the left, each being the text width plus 16. Texts 40 and 60 wide
            ''' give the second tab (56, 0, 76, Height). A tab not in Tabs gets Rectangle.Empty.
            ''' </summary>
            Protected Overrides Function GetTabBounds(tab As Tab) As Rectangle
                Dim x = 0
                For Each t As Tab In Tabs
                    Dim w = TextRenderer.MeasureText(t.Content.DockHandler.TabText, Font).Width + 16
                    If t Is tab Then Return New Rectangle(x, 0, w, Height)
                    x += w
                Next
                Return Rectangle.Empty
            End Function
            ''' <summary>
            ''' Returns the first tab under the point, or -1 when the point falls past the last tab.
            ''' </summary>
            Protected Overrides Function HitTest(pt As Point) As Integer
                For i = 0 To Tabs.Count - 1
                    If GetTabBounds(Tabs(i)).Contains(pt) Then Return i
                Next
                Return -1
            End Function
            ''' <summary>
            ''' Both rectangles are in screen coordinates: the dragged tab and the whole pane it
            ''' belongs to.
            ''' </summary>
            Public Overrides Function GetOutline(index As Integer) As GraphicsPath
                Dim gp As New GraphicsPath()
                gp.AddRectangle(RectangleToScreen(GetTabBounds(Tabs(index))))
                gp.AddRectangle(DockPane.RectangleToScreen(DockPane.ClientRectangle))
                Return gp
            End Function
            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                e.Graphics.Clear(SystemColors.Control)
                For Each t As Tab In Tabs
                    Dim r = GetTabBounds(t)
                    Dim bActive = t.Content Is DockPane.ActiveContent
                    ' Inactive tabs start 2 pixels lower, so the active one stands raised. Width -
                    ' 1 keeps the right border line inside the tab's own rectangle.
                    e.Graphics.FillRectangle(If(bActive, SystemBrushes.Window, SystemBrushes.ControlLight), r.X, r.Y + If(bActive, 0, 2), r.Width - 1, r.Height)
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, r.X, r.Y + If(bActive, 0, 2), r.Width - 1, r.Height)
                    TextRenderer.DrawText(e.Graphics, t.Content.DockHandler.TabText, Font, r, SystemColors.ControlText)
                Next
            End Sub
            ''' <summary>
            ''' Any change the library reports repaints the whole strip, since each tab's position
            ''' depends on the tabs before it.
            ''' </summary>
            Protected Overrides Sub OnRefreshChanges()
                Invalidate()
            End Sub
        End Class

        ''' <summary>The pane's caption text on one line (tool panes only).</summary>
        Private Class PlainCaption
            Inherits DockPaneCaptionBase
            Public Sub New(pane As DockPane)
                MyBase.New(pane)
            End Sub
            Protected Overrides Function MeasureHeight() As Integer
                Return Font.Height + 6
            End Function
            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                ' The fill follows whether the pane is activated, so the caption shows which pane
                ' has focus.
                e.Graphics.FillRectangle(If(DockPane.IsActivated, SystemBrushes.ActiveCaption, SystemBrushes.InactiveCaption), ClientRectangle)
                TextRenderer.DrawText(e.Graphics, DockPane.CaptionText, Font, ClientRectangle, SystemColors.ActiveCaptionText, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)
            End Sub
            Protected Overrides Sub OnRefreshChanges()
                Invalidate()
            End Sub
        End Class

        ''' <summary>Auto-hidden contents as text tabs along the panel's edges.</summary>
        Private Class PlainAutoHideStrip
            Inherits AutoHideStripBase
            Public Sub New(panel As DockPanel)
                MyBase.New(panel)
            End Sub
            Protected Overrides Function MeasureHeight() As Integer
                Return Font.Height + 6
            End Function
            ''' <summary>
            ''' The single layout behind bounds, hit tests and painting. Edges are walked top,
            ''' bottom, left, right; pos restarts at each edge and runs on across that edge's panes.
            ''' Left and right edges stack tabs downward, using the width as the height: texts 30
            ''' and 50 wide give (r.X, r.Y, r.Width, 38) and (r.X, r.Y + 38, r.Width, 58).
            ''' </summary>
            Private Iterator Function AllTabs() As IEnumerable(Of Tuple(Of Tab, Rectangle))
                For Each st In {DockState.DockTopAutoHide, DockState.DockBottomAutoHide, DockState.DockLeftAutoHide, DockState.DockRightAutoHide}
                    Dim r = GetTabStripRectangle(st)
                    Dim bVertical = st = DockState.DockLeftAutoHide OrElse st = DockState.DockRightAutoHide
                    Dim pos = 0
                    For Each p As Pane In GetPanes(st)
                        For Each t As Tab In p.AutoHideTabs
                            Dim w = TextRenderer.MeasureText(t.Content.DockHandler.TabText, Font).Width + 8
                            Yield Tuple.Create(t, If(bVertical, New Rectangle(r.X, r.Y + pos, r.Width, w), New Rectangle(r.X + pos, r.Y, w, r.Height)))
                            pos += w
                        Next
                    Next
                Next
            End Function
            ''' <summary>
            ''' Each call re-measures every tab. When the tab is not found, FirstOrDefault gives an
            ''' all-zero Rectangle.
            ''' </summary>
            Protected Overrides Function GetTabBounds(tab As Tab) As Rectangle
                Return AllTabs().Where(Function(x) x.Item1 Is tab).Select(Function(x) x.Item2).FirstOrDefault()
            End Function
            Protected Overrides Function HitTest(pt As Point) As IDockContent
                ' Returns Nothing when the point lies on no tab; otherwise the first matching tab
                ' in edge order wins.
                Return AllTabs().Where(Function(x) x.Item2.Contains(pt)).Select(Function(x) x.Item1.Content).FirstOrDefault()
            End Function
            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                e.Graphics.Clear(SystemColors.Control)
                For Each x In AllTabs()
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, x.Item2)
                    TextRenderer.DrawText(e.Graphics, x.Item1.Content.DockHandler.TabText, Font, x.Item2, SystemColors.ControlText)
                Next
            End Sub
        End Class

        ''' <summary>While a pane is dragged: a translucent form over the place it would dock.</summary>
        Private Class PlainOutline
            Inherits DockOutlineBase
            ''' <summary>
            ''' One translucent drag form per outline, moved by each OnShow and closed by OnClose.
            ''' </summary>
            Private ReadOnly m_form As New DragForm() With {.BackColor = SystemColors.ActiveCaption, .Opacity = 0.5}
            Protected Overrides Sub OnShow()
                Dim r As Rectangle
                ' Dropping onto a pane covers the whole pane. Dropping onto the panel covers a
                ' quarter of its dock area on the chosen edge. Otherwise the outline takes the
                ' floating window's bounds.
                If TypeOf DockTo Is DockPane Then
                    r = DockTo.RectangleToScreen(DockTo.ClientRectangle)
                ElseIf TypeOf DockTo Is DockPanel Then
                    r = DirectCast(DockTo, DockPanel).DockArea
                    r = DockTo.RectangleToScreen(r)
                    Select Case Dock
                        ' X and Y are moved before the size is cut, so they use the full size.
                        ' With the dock area at (100, 50), 800 by 600, Right gives X 700 and width
                        ' 200, and Bottom gives Y 500 and height 150. Fill and None keep the whole
                        ' area.
                        Case DockStyle.Left : r.Width \= 4
                        Case DockStyle.Right : r.X += r.Width * 3 \ 4 : r.Width \= 4
                        Case DockStyle.Top : r.Height \= 4
                        Case DockStyle.Bottom : r.Y += r.Height * 3 \ 4 : r.Height \= 4
                    End Select
                Else
                    r = FloatWindowBounds
                End If
                m_form.Bounds = r
                ' An empty rectangle hides the form instead of showing it at zero size. Show is
                ' called with False so the drag form is not activated.
                If r.IsEmpty Then m_form.Hide() Else m_form.Show(False)
            End Sub
            Protected Overrides Sub OnClose()
                m_form.Close()
            End Sub
        End Class

        ''' <summary>A drop target square on the drag indicator form: the whole pane (Fill) or one edge of the panel.</summary>
        Private Class PlainIndicator
            Inherits Panel
            Implements DockPanel.IPaneIndicator, DockPanel.IPanelIndicator
            ''' <summary>
            ''' The DockStyle this square reports when it is hit.
            ''' </summary>
            Private ReadOnly m_style As DockStyle
            Public Sub New(style As DockStyle)
                m_style = style
                Size = New Size(24, 24)
                BackColor = SystemColors.Highlight
            End Sub
            ''' <summary>
            ''' Stored for the library; this class never reads it.
            ''' </summary>
            Public Property Status As DockStyle Implements DockPanel.IHitTest.Status
            Public Function HitTest(pt As Point) As DockStyle Implements DockPanel.IHitTest.HitTest
                ' The point is in screen coordinates, so the square's own rectangle is converted
                ' to match. A hidden square never reports a hit.
                Return If(Visible AndAlso RectangleToScreen(ClientRectangle).Contains(pt), m_style, DockStyle.None)
            End Function
            ''' <summary>
            ''' Builds a new path on each read, in the square's own coordinates, from (0, 0) to its
            ''' size.
            ''' </summary>
            Public ReadOnly Property DisplayingGraphicsPath As GraphicsPath Implements DockPanel.IPaneIndicator.DisplayingGraphicsPath
                Get
                    Dim gp As New GraphicsPath()
                    gp.AddRectangle(New Rectangle(Point.Empty, Size))
                    Return gp
                End Get
            End Property
            ''' <summary>
            ''' These private members map the two interfaces onto the Panel's own Location, Visible,
            ''' edge and size members, which already hold the public names. Members listed with both
            ''' interfaces serve both; the rest serve only the interface they name.
            ''' </summary>
            Private Property Loc As Point Implements DockPanel.IPaneIndicator.Location, DockPanel.IPanelIndicator.Location
                Get
                    Return Location
                End Get
                Set(value As Point)
                    Location = value
                End Set
            End Property
            Private Property Vis As Boolean Implements DockPanel.IPaneIndicator.Visible, DockPanel.IPanelIndicator.Visible
                Get
                    Return Visible
                End Get
                Set(value As Boolean)
                    Visible = value
                End Set
            End Property
            Private ReadOnly Property L As Integer Implements DockPanel.IPaneIndicator.Left
                Get
                    Return Left
                End Get
            End Property
            Private ReadOnly Property T As Integer Implements DockPanel.IPaneIndicator.Top
                Get
                    Return Top
                End Get
            End Property
            Private ReadOnly Property R As Integer Implements DockPanel.IPaneIndicator.Right
                Get
                    Return Right
                End Get
            End Property
            Private ReadOnly Property B As Integer Implements DockPanel.IPaneIndicator.Bottom
                Get
                    Return Bottom
                End Get
            End Property
            Private ReadOnly Property CR As Rectangle Implements DockPanel.IPaneIndicator.ClientRectangle
                Get
                    Return ClientRectangle
                End Get
            End Property
            Private ReadOnly Property BR As Rectangle Implements DockPanel.IPanelIndicator.Bounds
                Get
                    Return Bounds
                End Get
            End Property
            Private ReadOnly Property W As Integer Implements DockPanel.IPaneIndicator.Width, DockPanel.IPanelIndicator.Width
                Get
                    Return Width
                End Get
            End Property
            Private ReadOnly Property H As Integer Implements DockPanel.IPaneIndicator.Height, DockPanel.IPanelIndicator.Height
                Get
                    Return Height
                End Get
            End Property
        End Class
    End Class
End Namespace
