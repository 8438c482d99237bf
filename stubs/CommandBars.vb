' Stand-in for Codejock's Xtreme CommandBars ActiveX (AxXtremeCommandBars, XtremeCommandBars), a
' commercial COM control that can't be had: menus, popups and the status bar on WinForms'
' MenuStrip, ContextMenuStrip and StatusStrip. Icons are not drawn, and the layout is fixed.
Imports System.ComponentModel

Namespace AxXtremeCommandBars

    ''' <summary>
    ''' What the designer sets on an ActiveX control; the stand-ins read no OcxState and stay hidden.
    ''' </summary>
    Public Class AxStandIn
        Inherits Control
        Implements ISupportInitialize

        Public OcxState As AxHost.State

        Public Sub New()
            Visible = False
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class AxCommandBars
        Inherits AxStandIn

        Public Event Execute(ByVal sender As Object, ByVal e As _DCommandBarsEvents_ExecuteEvent)
        Public Event UpdateEvent(ByVal sender As Object, ByVal e As _DCommandBarsEvents_UpdateEvent)
        Public Event ResizeEvent As EventHandler

        Public ReadOnly ActiveMenuBar As XtremeCommandBars.CommandBar
        Public ReadOnly StatusBar As New XtremeCommandBars.StatusBar
        Public ReadOnly DesignerControls As XtremeCommandBars.CommandBarControls

        Public Sub New()
            ActiveMenuBar = New XtremeCommandBars.CommandBar(Me, New MenuStrip)
            DesignerControls = New XtremeCommandBars.CommandBar(Me, New ContextMenuStrip).Controls
        End Sub

        ' The menu bar goes to the top and the status bar to the bottom of the form it is placed on.
        Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing Then Return
            ActiveMenuBar.strip.Dock = DockStyle.Top
            Parent.Controls.Add(ActiveMenuBar.strip)
            Parent.Controls.Add(StatusBar.strip)
            If TypeOf Parent Is Form Then CType(Parent, Form).MainMenuStrip = ActiveMenuBar.strip
            AddHandler Parent.ClientSizeChanged, AddressOf ParentResized
            AddHandler Parent.VisibleChanged, AddressOf ParentResized
        End Sub

        Private Sub ParentResized(ByVal sender As Object, ByVal e As EventArgs)
            If Parent.Visible Then RaiseEvent ResizeEvent(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The area between the menu bar and the status bar.
        ''' </summary>
        Public Sub GetClientRect(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer)
            left = 0
            top = ActiveMenuBar.strip.Bottom
            right = Parent.ClientSize.Width
            bottom = If(StatusBar.strip.Visible, StatusBar.strip.Top, Parent.ClientSize.Height)
        End Sub

        ''' <summary>
        ''' The position is ignored here: every bar made by this stub is a context menu that
        ''' ShowPopup opens, and it is kept in no collection. Codejock's Add instead places the new
        ''' bar at the given position among the control's bars.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal position As XtremeCommandBars.XTPBarPosition) As XtremeCommandBars.CommandBar
            Return New XtremeCommandBars.CommandBar(Me, New ContextMenuStrip With {.Name = name})
        End Function

        ' The stand-in's layout is fixed, so there is nothing to save.
        Public Sub SaveCommandBars(ByVal appName As String, ByVal section As String, ByVal key As String)
        End Sub

        Friend Sub RaiseExecute(ByVal control As XtremeCommandBars.CommandBarControl)
            RaiseEvent Execute(Me, New _DCommandBarsEvents_ExecuteEvent(control))
        End Sub

        Friend Sub RaiseUpdate(ByVal controls As XtremeCommandBars.CommandBarControls)
            For Each control As XtremeCommandBars.CommandBarControl In controls
                RaiseEvent UpdateEvent(Me, New _DCommandBarsEvents_UpdateEvent(control))
            Next
        End Sub
    End Class

    Public Class AxImageManager
        Inherits AxStandIn
    End Class

    Public Class _DCommandBarsEvents_ExecuteEvent
        Public ReadOnly control As XtremeCommandBars.CommandBarControl

        Public Sub New(ByVal control As XtremeCommandBars.CommandBarControl)
            Me.control = control
        End Sub
    End Class

    Public Class _DCommandBarsEvents_UpdateEvent
        Public ReadOnly control As XtremeCommandBars.CommandBarControl

        Public Sub New(ByVal control As XtremeCommandBars.CommandBarControl)
            Me.control = control
        End Sub
    End Class

End Namespace

Namespace XtremeCommandBars

    Public Enum XTPBarPosition
        xtpBarPopup
    End Enum

    Public Class CommandBar
        Friend ReadOnly strip As ToolStrip
        Public ReadOnly Controls As CommandBarControls

        Friend Sub New(ByVal owner As AxXtremeCommandBars.AxCommandBars, ByVal strip As ToolStrip)
            Me.strip = strip
            Controls = New CommandBarControls(owner, Me)
            If TypeOf strip Is ContextMenuStrip Then AddHandler CType(strip, ContextMenuStrip).Opening, Sub() owner.RaiseUpdate(Controls)
        End Sub

        ' A popup opens at the mouse.
        Public Sub ShowPopup()
            CType(strip, ContextMenuStrip).Show(Cursor.Position)
        End Sub
    End Class

    Public Class CommandBarControls
        Implements IEnumerable(Of CommandBarControl)
        Private ReadOnly owner As AxXtremeCommandBars.AxCommandBars
        Private ReadOnly bar As CommandBar
        Private ReadOnly list As New List(Of CommandBarControl)

        Friend Sub New(ByVal owner As AxXtremeCommandBars.AxCommandBars, ByVal bar As CommandBar)
            Me.owner = owner
            Me.bar = bar
        End Sub

        Public Function Add(ByVal id As Integer, ByVal caption As String) As CommandBarControl
            Dim control As New CommandBarControl(owner, id, caption)
            AddHandler control.item.Click, Sub() If Not control.item.HasDropDownItems Then owner.RaiseExecute(control)
            bar.strip.Items.Add(control.item)
            list.Add(control)
            Return control
        End Function

        ''' <summary>
        ''' Finds the control with this id here or in the menus below.
        ''' </summary>
        Public Function Find(Optional ByVal type As Integer = 0, Optional ByVal id As Integer = 0) As CommandBarControl
            Dim found As CommandBarControl
            For Each control As CommandBarControl In list
                If control.Id = id Then Return control
                If control.childBar IsNot Nothing Then
                    found = control.childBar.Controls.Find(type, id)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator(Of CommandBarControl) Implements IEnumerable(Of CommandBarControl).GetEnumerator
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class CommandBarControl
        Public ReadOnly Id As Integer
        Friend ReadOnly item As ToolStripMenuItem
        Friend childBar As CommandBar
        Private ReadOnly owner As AxXtremeCommandBars.AxCommandBars

        Friend Sub New(ByVal owner As AxXtremeCommandBars.AxCommandBars, ByVal id As Integer, ByVal caption As String)
            Me.owner = owner
            Me.Id = id
            item = New ToolStripMenuItem(caption) With {.Tag = Me}
        End Sub

        Public Property Checked As Boolean
            Get
                Return item.Checked
            End Get
            Set(value As Boolean)
                item.Checked = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return item.Enabled
            End Get
            Set(value As Boolean)
                item.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' The menu that opens from this control; its commands are updated before it opens.
        ''' </summary>
        Public ReadOnly Property CommandBar As CommandBar
            Get
                If childBar Is Nothing Then
                    childBar = New CommandBar(owner, item.DropDown)
                    AddHandler item.DropDownOpening, Sub() owner.RaiseUpdate(childBar.Controls)
                End If
                Return childBar
            End Get
        End Property

        Public Sub Copy(ByVal bar As CommandBar)
            bar.Controls.Add(Id, item.Text)
        End Sub
    End Class

    Public Class StatusBar
        Friend ReadOnly strip As New StatusStrip
        Private ReadOnly panes As New List(Of StatusBarPane)

        ''' <summary>
        ''' Button is 1 for left, 2 for right and 4 for middle; Shift is 1 Shift, 2 Ctrl, 4 Alt.
        ''' </summary>
        Public Event MouseDownEvent(ByVal Button As Short, ByVal Shift As Short, ByVal x As Integer, ByVal y As Integer)

        Public Sub New()
            AddHandler strip.MouseDown, AddressOf StripMouseDown
        End Sub

        Private Sub StripMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim button As Short = 0
            If e.Button = MouseButtons.Left Then button = 1
            If e.Button = MouseButtons.Right Then button = 2
            If e.Button = MouseButtons.Middle Then button = 4
            Dim shift As Short = (Control.ModifierKeys And Keys.Shift) \ Keys.Shift + 2 * ((Control.ModifierKeys And Keys.Control) \ Keys.Control) + 4 * ((Control.ModifierKeys And Keys.Alt) \ Keys.Alt)
            RaiseEvent MouseDownEvent(button, shift, e.X, e.Y)
        End Sub

        Public Function AddPane(ByVal id As Integer) As StatusBarPane
            Dim pane As New StatusBarPane(id)
            strip.Items.Add(pane.label)
            panes.Add(pane)
            Return pane
        End Function

        Public Function FindPane(ByVal id As Integer) As StatusBarPane
            Return panes.Find(Function(p) p.Id = id)
        End Function

        ' The pane under a point of the status bar, or Nothing.
        Public Function HitTest(ByVal x As Integer, ByVal y As Integer) As StatusBarPane
            Return panes.Find(Function(p) p.label.Bounds.Contains(x, y))
        End Function
    End Class

    Public Class StatusBarPane
        Public ReadOnly Id As Integer
        Public IconIndex As Integer
        Friend ReadOnly label As New ToolStripStatusLabel

        Friend Sub New(ByVal id As Integer)
            Me.Id = id
        End Sub

        Public Property Text As String
            Get
                Return label.Text
            End Get
            Set(value As String)
                label.Text = value
            End Set
        End Property
    End Class

End Namespace
