' Stand-in for the StedySoft SenseSDK, a list-style UI library for handheld Windows that no
' registry serves: the list control and its items, built on standard Windows Forms controls,
' with only the members that the program calls.
Namespace StedySoft.SenseSDK

    ''' <summary>
    ''' Shows the visible items of its current level from top to bottom. A more item opens its
    ''' children as the current level; ShowParent goes back one level.
    ''' </summary>
    Public Class SenseListControl
        Inherits Panel

        Public Interface ISenseListItem
            Property Name As String
            Property Children As List(Of ISenseListItem)
        End Interface

        Public Event OnShowItemChildren(ByVal Sender As ISenseListItem)
        Public Event OnHideItemChildren(ByVal Sender As ISenseListItem)

        ' The handheld's kinetic scrolling settings; the stand-in scrolls with a scroll bar.
        Public Property IsSecondaryScrollType As Boolean
        Public Property MinimumMovement As Integer
        Public Property ShowScrollIndicator As Boolean
        Public Property Springback As Single
        Public Property ThreadSleep As Integer
        Public Property TopIndex As Integer
        Public Property Velocity As Single

        Private ReadOnly m_Items As New List(Of ISenseListItem)
        ' The more items whose children are shown, the innermost on top.
        Private ReadOnly m_Opened As New Stack(Of SensePanelBase)
        Private m_Updating As Boolean

        Public Sub New()
            AutoScroll = True
            BackColor = SystemColors.Window
            DoubleBuffered = True
        End Sub

        ''' <summary>Finds an item by its Name at any depth.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As ISenseListItem
            Get
                Return Find(m_Items, Name)
            End Get
        End Property

        Private Shared Function Find(ByVal Items As List(Of ISenseListItem), ByVal Name As String) As ISenseListItem
            For Each listItem As ISenseListItem In Items
                If listItem.Name = Name Then Return listItem
                Dim child As ISenseListItem = Find(listItem.Children, Name)
                If child IsNot Nothing Then Return child
            Next
            Return Nothing
        End Function

        Public Sub BeginUpdate()
            m_Updating = True
        End Sub

        Public Sub EndUpdate()
            m_Updating = False
            Relayout()
        End Sub

        Public Sub AddItem(ByVal Item As ISenseListItem)
            m_Items.Add(Item)
            Relayout()
        End Sub

        Public Sub Clear()
            m_Items.Clear()
            m_Opened.Clear()
            Relayout()
        End Sub

        Friend Sub ShowChildren(ByVal Item As SensePanelBase)
            m_Opened.Push(Item)
            Relayout()
            RaiseEvent OnShowItemChildren(Item)
        End Sub

        Public Sub ShowParent()
            If m_Opened.Count = 0 Then Return
            Dim closed As SensePanelBase = m_Opened.Pop()
            Relayout()
            RaiseEvent OnHideItemChildren(closed)
        End Sub

        Private Function CurrentLevel() As List(Of ISenseListItem)
            If m_Opened.Count = 0 Then Return m_Items
            Return m_Opened.Peek().Children
        End Function

        ''' <summary>Places the visible items of the current level one under the other.</summary>
        Friend Sub Relayout()
            If m_Updating Then Return
            SuspendLayout()
            Controls.Clear()
            Dim y As Integer = 0
            For Each listItem As SensePanelBase In CurrentLevel()
                If listItem.Visible Then y += listItem.Height
            Next
            ' The items leave room for the vertical scroll bar when they need it.
            Dim w As Integer = Width - If(y > Height, SystemInformation.VerticalScrollBarWidth, 0)
            y = 0
            For Each listItem As SensePanelBase In CurrentLevel()
                If listItem.Visible Then
                    listItem.Owner = Me
                    listItem.Width = w
                    listItem.ClientRectangle = New Rectangle(0, y, w, listItem.Height)
                    If listItem.View IsNot Nothing Then
                        listItem.View.SetBounds(0, y + AutoScrollPosition.Y, w, listItem.Height)
                        Controls.Add(listItem.View)
                        listItem.View.PerformLayout()
                    End If
                    y += listItem.Height
                End If
            Next
            AutoScrollMinSize = New Size(0, y)
            ResumeLayout()
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Relayout()
        End Sub

        ''' <summary>Items without a control of their own draw themselves in their place.</summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)
            For Each listItem As SensePanelBase In CurrentLevel()
                If listItem.Visible AndAlso listItem.View Is Nothing Then listItem.OnRender(e.Graphics)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' An item of the list. The base item has no control: the list calls OnRender with
    ''' ClientRectangle set to the item's place in the list.
    ''' </summary>
    Public Class SensePanelBase
        Implements SenseListControl.ISenseListItem

        Friend View As Control
        Friend Owner As SenseListControl
        Private m_Visible As Boolean = True
        Private m_Enabled As Boolean = True

        Public Property Name As String Implements SenseListControl.ISenseListItem.Name
        Private m_Children As New List(Of SenseListControl.ISenseListItem)
        Public Overridable Property ButtonAnimation As Boolean
        Public Overridable Property ClientRectangle As Rectangle
        Public Overridable Property Height As Integer = 30
        Public Overridable Property Index As Integer
        Public Overridable Property Width As Integer

        Public Overridable Property Children As List(Of SenseListControl.ISenseListItem) Implements SenseListControl.ISenseListItem.Children
            Get
                Return m_Children
            End Get
            Set(ByVal value As List(Of SenseListControl.ISenseListItem))
                m_Children = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
                If Owner IsNot Nothing Then Owner.Relayout()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return m_Enabled
            End Get
            Set(ByVal value As Boolean)
                m_Enabled = value
                If View IsNot Nothing Then View.Enabled = value
            End Set
        End Property

        Public Sub Invalidate()
            If Owner IsNot Nothing Then Owner.Invalidate()
        End Sub

        Public Overridable Sub OnRender(ByVal g As Graphics)
            g.FillRectangle(SystemBrushes.Window, ClientRectangle)
            g.DrawLine(SystemPens.ControlDark, ClientRectangle.Left, ClientRectangle.Bottom - 1, ClientRectangle.Right, ClientRectangle.Bottom - 1)
        End Sub

        Public Overridable Sub Dispose()
            If View IsNot Nothing Then View.Dispose()
        End Sub
    End Class

    ''' <summary>A button that shows its Text and raises OnClick when clicked while enabled.</summary>
    Public Class SensePanelButtonItem
        Inherits SensePanelBase

        Public Event OnClick(ByVal Sender As Object)

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            View = New Button()
            AddHandler View.Click, Sub() RaiseEvent OnClick(Me)
        End Sub

        Public Property Text As String
            Get
                Return View.Text
            End Get
            Set(ByVal value As String)
                View.Text = value
            End Set
        End Property
    End Class

    ''' <summary>Shows its primary and secondary text; a click while enabled opens its children.</summary>
    Public Class SensePanelMoreItem
        Inherits SensePanelBase

        Private m_PrimaryText As String = ""
        Private m_SecondaryText As String = ""

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            Height = 40
            View = New Button With {.TextAlign = ContentAlignment.MiddleLeft}
            AddHandler View.Click, Sub() If Owner IsNot Nothing Then Owner.ShowChildren(Me)
        End Sub

        Public Property PrimaryText As String
            Get
                Return m_PrimaryText
            End Get
            Set(ByVal value As String)
                m_PrimaryText = value
                View.Text = (m_PrimaryText & vbNewLine & m_SecondaryText).Trim()
            End Set
        End Property

        Public Property SecondaryText As String
            Get
                Return m_SecondaryText
            End Get
            Set(ByVal value As String)
                m_SecondaryText = value
                View.Text = (m_PrimaryText & vbNewLine & m_SecondaryText).Trim()
            End Set
        End Property
    End Class

    ''' <summary>A label over a drop-down list of Item.</summary>
    Public Class SensePanelComboItem
        Inherits SensePanelBase

        Public Class Item
            Public ReadOnly Text As String
            Public ReadOnly Value As Object

            Public Sub New(ByVal Text As String, ByVal Value As Object)
                Me.Text = Text
                Me.Value = Value
            End Sub

            Public Overrides Function ToString() As String
                Return Text
            End Function
        End Class

        Private ReadOnly m_Label As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly m_Combo As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            Height = 48
            View = New Panel()
            View.Controls.Add(m_Combo)
            View.Controls.Add(m_Label)
        End Sub

        Public Property LabelText As String
            Get
                Return m_Label.Text
            End Get
            Set(ByVal value As String)
                m_Label.Text = value
            End Set
        End Property

        Public ReadOnly Property Items As ComboBox.ObjectCollection
            Get
                Return m_Combo.Items
            End Get
        End Property

        ''' <summary>-1 while none is picked; setting it picks.</summary>
        Public Property SelectedIndex As Integer
            Get
                Return m_Combo.SelectedIndex
            End Get
            Set(ByVal value As Integer)
                m_Combo.SelectedIndex = value
            End Set
        End Property

        ''' <summary>The picked Item's Value, or Nothing.</summary>
        Public ReadOnly Property SelectedValue As Object
            Get
                If m_Combo.SelectedItem Is Nothing Then Return Nothing
                Return CType(m_Combo.SelectedItem, Item).Value
            End Get
        End Property

        ''' <summary>The picked Item's Text, or "".</summary>
        Public ReadOnly Property SelectedText As String
            Get
                If m_Combo.SelectedItem Is Nothing Then Return ""
                Return CType(m_Combo.SelectedItem, Item).Text
            End Get
        End Property
    End Class

    Public Enum SenseTexboxLayoutStyle
        Stacked
        SideBySide
    End Enum

    ''' <summary>A label and a text box, side by side or the label on top.</summary>
    Public Class SensePanelTextboxItem
        Inherits SensePanelBase

        Private ReadOnly m_Label As New Label With {.Dock = DockStyle.Top, .Height = 18, .Visible = False}
        Private ReadOnly m_TextBox As New TextBox With {.Dock = DockStyle.Fill}
        Private m_Layout As SenseTexboxLayoutStyle

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            View = New Panel()
            View.Controls.Add(m_TextBox)
            View.Controls.Add(m_Label)
        End Sub

        Public Property LabelText As String
            Get
                Return m_Label.Text
            End Get
            Set(ByVal value As String)
                m_Label.Text = value
                m_Label.Visible = value <> ""
            End Set
        End Property

        Public Property LayoutSytle As SenseTexboxLayoutStyle
            Get
                Return m_Layout
            End Get
            Set(ByVal value As SenseTexboxLayoutStyle)
                m_Layout = value
                m_Label.Dock = If(value = SenseTexboxLayoutStyle.SideBySide, DockStyle.Left, DockStyle.Top)
                m_Label.Width = 80
            End Set
        End Property

        Public Property Multiline As Boolean
            Get
                Return m_TextBox.Multiline
            End Get
            Set(ByVal value As Boolean)
                m_TextBox.Multiline = value
                m_TextBox.ScrollBars = If(value, ScrollBars.Vertical, ScrollBars.None)
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return m_TextBox.WordWrap
            End Get
            Set(ByVal value As Boolean)
                m_TextBox.WordWrap = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_TextBox.Text
            End Get
            Set(ByVal value As String)
                m_TextBox.Text = value
            End Set
        End Property
    End Class

End Namespace
