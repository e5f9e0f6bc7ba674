' A generic owner-drawn list panel whose items can each have their own height. Items live in the
' nested ItemCollection, which raises added, removed and updated events after each change. The
' panel's handlers for those events keep three parallel lists (heights, selected indices, selected
' items) aligned with the collection. Heights come from MeasureItem, starting at the font height,
' and are gathered for every item during a paint when remeasureItems is set, or one at a time on
' insert, update and selection change. OnPaint stacks items from the scroll offset and sizes the
' scroll area from their total height, and ItemHitTest walks the same heights to turn a click into
' an index.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class ResizableListBox(Of T)
    Inherits Panel

    ''' <summary>
    ''' Passing Me lets the collection's ClearItems reset this panel's selection and repaint it.
    ''' </summary>
    Private m_Items As New ItemCollection(Of T)(Me)

    ''' <summary>
    ''' Kept parallel with m_SelectedItemIndices: position k in both lists describes the same
    ''' selection, and position 0 is what SelectedItem and SelectedIndex return.
    ''' </summary>
    Private m_SelectedItems As New List(Of T)
    Private m_SelectedItemIndices As New List(Of Integer)
    ''' <summary>
    ''' Once measured, holds one height per item in item order; OnPaint and ItemHitTest both sum it
    ''' from the top to find positions.
    ''' </summary>
    Private m_ItemHeights As New List(Of Integer)
    ''' <summary>
    ''' Only the key handlers update this, so a Ctrl-click toggles selection only after a key event
    ''' has reported the Ctrl state.
    ''' </summary>
    Private m_CtrlPressed As Boolean = False

    Private m_AllowMultiSelect As Boolean = True
    ''' <summary>
    ''' Set by keyboard navigation so the next paint scrolls the single selected item into view;
    ''' OnPaint clears it after one check.
    ''' </summary>
    Private checkSelectedLocation As Boolean = False
    ''' <summary>
    ''' When True, the next OnPaint discards all heights and measures every item again. Handlers
    ''' that have just measured one item set it False so that paint reuses the stored heights, and
    ''' OnPaint sets it back to True at its end.
    ''' </summary>
    Private remeasureItems As Boolean = True

    Public Sub New()

        ' With Opaque and AllPaintingInWmPaint set, OnPaint fills the background itself.
        ' ResizeRedraw repaints on resize, so width-dependent heights are measured again.
        Me.SetStyle(ControlStyles.Selectable Or ControlStyles.Opaque Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.DoubleBuffer, True)

        Me.BackColor = Color.White
        Me.AutoScroll = True
        Me.HScroll = False

        AddHandler m_Items.ItemAdded, AddressOf Items_ItemAdded
        AddHandler m_Items.ItemRemoved, AddressOf Items_ItemRemoved
        AddHandler m_Items.ItemUpdated, AddressOf Items_ItemUpdated

    End Sub

#Region "Event"
    Public Event SelectedIndexChanged As EventHandler
    Public Event MeasureItem As MeasureItemEventHandler
    Public Event DrawItem As DrawItemEventHandler
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Lays items out top to bottom, measures them first when remeasureItems is set, draws those
    ''' that overlap the client area, and then sets the scrollable height to the sum of all heights.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim r As New Rectangle

        ' AutoScrollPosition.Y is zero or negative, so items scrolled above the view get negative
        ' Y values and are skipped by the visibility test below.
        Dim y As Integer = Me.AutoScrollPosition.Y
        Dim i As Integer

        ' Draw overall background, will take care of padding too.
        Using b As New SolidBrush(Me.BackColor)
            g.FillRectangle(b, Me.ClientRectangle)
        End Using

        ' clear the heights of existing items
        If remeasureItems Then m_ItemHeights.Clear()

        For i = 0 To m_Items.Count - 1

            ' We need to determine the size of the item
            If remeasureItems Then

                ' OnMeasureItem appends to m_ItemHeights, so after the Clear above the i-th call
                ' fills entry i, which the lookup just below relies on.
                Dim args As New MeasureItemEventArgs(g, i)
                Me.OnMeasureItem(args)

            End If

            ' We move down to the next Y position
            r.Location = New Point(0, y)

            ' We set the height of the rectangle. Using FontHeight for unmeasured items will give a best guess.
            If i < m_ItemHeights.Count Then
                r.Size = New Size(Me.ClientRectangle.Width, m_ItemHeights(i))
            Else
                r.Size = New Size(Me.ClientRectangle.Right, Me.FontHeight)
            End If

            ' Initialize the state, then override if we're selected
            Dim state As DrawItemState

            If m_SelectedItemIndices.Contains(i) Then ' selected item

                state = DrawItemState.Selected

                ' check if we need to bring the selected item into view
                If checkSelectedLocation AndAlso m_SelectedItemIndices.Count = 1 Then
                    ' The flag is cleared before scrolling so the repaint triggered by Invalidate
                    ' does not scroll a second time.
                    checkSelectedLocation = False

                    ' Leaving the loop early also skips the reset of remeasureItems at the end, so
                    ' the repaint keeps the current measuring choice and draws at the new offset.
                    If r.Bottom >= Me.ClientRectangle.Bottom Then
                        ' scroll down
                        Me.AutoScrollPosition = New Point(Me.AutoScrollPosition.X, r.Bottom - Me.ClientRectangle.Bottom - Me.AutoScrollPosition.Y)
                        Me.Invalidate()
                        Exit Sub

                    ElseIf y <= Me.ClientRectangle.Top Then
                        ' scroll up
                        Me.AutoScrollPosition = New Point(Me.AutoScrollPosition.X, y - Me.ClientRectangle.Top - Me.AutoScrollPosition.Y)
                        Me.Invalidate()
                        Exit Sub

                    End If

                End If

            Else ' not a selected item
                state = DrawItemState.Default

            End If

            ' Draw the individual item, now just setting the rectangle and text
            ' The DrawItem event will do the rest
            If y <= Me.ClientRectangle.Bottom AndAlso r.Bottom >= Me.ClientRectangle.Top Then
                Dim e2 As New DrawItemEventArgs(g, Me.Font, r, i, state, Me.ForeColor, Me.BackColor)
                Me.OnDrawItem(e2)
            End If

            ' Add this height to our moving Y coordinate
            If i < m_ItemHeights.Count Then
                y += m_ItemHeights(i)
            Else
                y += Me.FontHeight
            End If

        Next
        ' After the loop, y equals the scroll offset plus the sum of all heights, so subtracting
        ' the offset leaves the content height. For example, offset -40 and three items of 20 give
        ' y = 20 and a height of 60.
        Me.AutoScrollMinSize = New Size(Me.Width - 50, y - Me.AutoScrollPosition.Y)
        ' Re-arms full measurement for the next paint unless a handler clears it first.
        remeasureItems = True
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Taking focus makes the following key events, including the Ctrl state, reach this
        ' control.
        Me.Focus()

        If e.Button <> MouseButtons.Left Then Exit Sub

        Dim index As Integer = Me.ItemHitTest(e.X, e.Y)
        If index >= 0 Then

            ' A Ctrl-click toggles the clicked item in or out of the selection and leaves the
            ' others unchanged.
            If m_CtrlPressed AndAlso m_AllowMultiSelect Then

                If m_SelectedItemIndices.Contains(index) Then
                    Me.RemoveSelectedItem(index)
                Else
                    Me.AddSelectedItem(index)
                End If

            Else

                ' If it is the only selected index, don't do anything.
                If (m_SelectedItemIndices.Contains(index) AndAlso m_SelectedItemIndices.Count = 1) Then Exit Sub
                ' RemoveAllSelectedItems raises no event, so a plain click raises
                ' SelectedIndexChanged once, from AddSelectedItem.
                Me.RemoveAllSelectedItems()
                Me.AddSelectedItem(index)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Marking Up and Down as input keys routes them to OnKeyDown instead of letting them move
    ''' focus.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If (keyData = Keys.Up) OrElse (keyData = Keys.Down) Then
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

    ''' <summary>
    ''' Navigation applies only while exactly one item is selected. Page keys move six items and
    ''' clamp at the ends, so index 3 with PageUp goes to 0.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        m_CtrlPressed = e.Control
        If Me.SelectedIndices.Count = 1 Then
            checkSelectedLocation = True
            e.Handled = True

            If e.KeyCode = Keys.Up AndAlso Me.SelectedIndex > 0 Then
                Me.SelectedIndex = Me.SelectedIndex - 1

            ElseIf e.KeyCode = Keys.Down AndAlso Me.SelectedIndex < Me.Items.Count - 1 Then
                Me.SelectedIndex = Me.SelectedIndex + 1

            ElseIf e.KeyCode = Keys.PageUp Then
                Me.SelectedIndex = Math.Max(0, Me.SelectedIndex - 6)

            ElseIf e.KeyCode = Keys.PageDown Then
                Me.SelectedIndex = Math.Min(Me.Items.Count - 1, Me.SelectedIndex + 6)

            Else
                ' Keys other than navigation keys are left unhandled and do not trigger
                ' scroll-into-view.
                checkSelectedLocation = False
                e.Handled = False
            End If
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyUp(e)
        m_CtrlPressed = e.Control
    End Sub

    ''' <summary>
    ''' Only the vertical coordinate decides the result. With offset -30 and heights 20, 20, 20, the
    ''' running bottoms are -10, 10 and 30, so Y = 15 returns 2. Below the last item it returns -1.
    ''' </summary>
    Private Function ItemHitTest(ByVal X As Integer, ByVal Y As Integer) As Integer
        ' Walk down the item heights from the current scroll offset
        ' to find the item under the given Y coordinate.
        Dim y2 As Integer = Me.AutoScrollPosition.Y

        For i As Integer = 0 To m_ItemHeights.Count - 1
            y2 += m_ItemHeights(i)
            If Y < y2 Then Return i
        Next

        Return -1
    End Function

    Protected Overrides Sub OnScroll(ByVal se As System.Windows.Forms.ScrollEventArgs)

        MyBase.OnScroll(se)

        ' There may be applications for re-evaluating the sizes when
        ' scrolling with particularly large items to be measured.
        ' This is important to consider, as it can be a DB hit.

        remeasureItems = False

        Me.Invalidate()
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Items() As ItemCollection(Of T)
        Get
            Return m_Items
        End Get
    End Property

    Public Property SelectedItem() As T
        Get
            If m_SelectedItems.Count > 0 Then
                Return m_SelectedItems(0)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As T)
            ' IndexOf finds the first equal item; a value not in the collection leaves the
            ' selection unchanged.
            Dim index As Integer = m_Items.IndexOf(Value)
            If index >= 0 Then
                Me.RemoveAllSelectedItems()
                Me.AddSelectedItem(index)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the internal list itself, so changes made through it bypass events, remeasuring and
    ''' the parallel index list.
    ''' </summary>
    Public ReadOnly Property SelectedItems() As List(Of T)
        Get
            Return m_SelectedItems
        End Get
    End Property

    Public Property SelectedIndex() As Integer
        Get
            If (m_SelectedItemIndices.Count > 0) Then
                Return m_SelectedItemIndices(0)
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            ' does not check for control key pressed, remove all
            ' previously selected items and add item at SelectedIndex
            If Value = -1 Then
                Me.AddSelectedItem(-1)

            ElseIf (m_SelectedItemIndices.Count = 1) Then
                ' Optimization: only one item previously selected
                Dim previousIndex As Integer = m_SelectedItemIndices(0)
                ' With a single item selected, both lists are updated in place. The old item is
                ' measured without a repaint and the new one with a repaint, then remeasureItems
                ' stays False so that paint keeps those heights.
                m_SelectedItemIndices(0) = Value
                m_SelectedItems(0) = m_Items(Value)

                ' re-measure these items.
                Me.RemeasureItem(previousIndex, False)
                Me.RemeasureItem(Value)

                remeasureItems = False

                ' Re-draw
                Me.Invalidate()
                Me.OnSelectedIndexChanged(New EventArgs)

            ElseIf Value < m_Items.Count AndAlso Value >= -1 Then
                Me.RemoveAllSelectedItems()
                Me.AddSelectedItem(Value)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Like SelectedItems, this is the live internal list.
    ''' </summary>
    Public ReadOnly Property SelectedIndices() As List(Of Integer)
        Get
            Return m_SelectedItemIndices
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds one index to the selection, or clears it for -1. Either way SelectedIndexChanged is
    ''' raised once; RemeasureItem triggers the repaint for a real index.
    ''' </summary>
    Private Sub AddSelectedItem(ByVal index As Integer)

        ' Set it, fire the event
        If index = -1 Then
            Me.RemoveAllSelectedItems()
            Me.Invalidate()
        Else
            m_SelectedItemIndices.Add(index)
            m_SelectedItems.Add(m_Items(index))
            Me.RemeasureItem(index)
        End If

        Me.OnSelectedIndexChanged(New EventArgs)
    End Sub

    Private Sub RemoveSelectedItem(ByVal index As Integer)

        ' The two lists are removed by value, so the entry at index and its item leave their lists
        ' together.
        m_SelectedItemIndices.Remove(index)
        m_SelectedItems.Remove(m_Items(index))

        Me.RemeasureItem(index)

        Me.OnSelectedIndexChanged(New EventArgs)
    End Sub

    Private Sub RemoveAllSelectedItems()
        ' The indices are copied before clearing so each formerly selected item can still be
        ' measured again. No repaint or event happens here; callers supply them.
        Dim sel As Integer() = m_SelectedItemIndices.ToArray
        m_SelectedItemIndices.Clear()
        m_SelectedItems.Clear()

        ' reset these items.
        Dim i As Integer
        For i = 0 To sel.Length - 1
            Me.RemeasureItem(sel(i), False)
        Next
    End Sub

    ''' <summary>
    ''' The default drawing fills the highlight for the Selected state and writes ToString at the
    ''' top left. DrawItem is raised afterwards so handlers can paint over it.
    ''' </summary>
    Protected Overridable Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        e.DrawBackground()
        e.DrawFocusRectangle()

        Dim rect As Rectangle = e.Bounds
        Dim fc As Color = SystemColors.ControlText

        If e.State = DrawItemState.Selected Then
            Using b As New SolidBrush(SystemColors.Highlight)
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
            fc = SystemColors.HighlightText
        End If

        Using b As New SolidBrush(fc)
            Dim item As T = m_Items.Item(e.Index)
            e.Graphics.DrawString(item.ToString, Me.Font, b, rect.Left, rect.Top)
        End Using

        RaiseEvent DrawItem(Me, e)
    End Sub

    ''' <summary>
    ''' Used only by the full pass in OnPaint. Handlers may change the font-height default, and the
    ''' result is appended, so calls must come in index order after the heights are cleared.
    ''' </summary>
    Protected Overridable Sub OnMeasureItem(ByVal e As System.Windows.Forms.MeasureItemEventArgs)
        If m_Items.Count <= e.Index Then Exit Sub
        e.ItemHeight = Me.Font.Height
        RaiseEvent MeasureItem(Me, e)

        m_ItemHeights.Add(e.ItemHeight)
    End Sub

    Protected Sub RemeasureItem(ByVal index As Integer)
        Me.RemeasureItem(index, True)
    End Sub

    ''' <summary>
    ''' Overwrites the stored height for an item that was already measured, using a Graphics from
    ''' CreateGraphics because it runs outside a paint. It raises MeasureItem directly rather than
    ''' through OnMeasureItem.
    ''' </summary>
    Protected Overridable Sub RemeasureItem(ByVal index As Integer, ByVal invalidate As Boolean)
        If m_Items.Count <= index Then Exit Sub

        ' Create a MeasureItemEventArgs and raise MeasureItem.
        Using g As Graphics = Me.CreateGraphics
            Dim e As New MeasureItemEventArgs(g, index, Me.Font.Height)
            RaiseEvent MeasureItem(Me, e)
            m_ItemHeights.Item(index) = e.ItemHeight
        End Using

        ' Re-draw
        If invalidate Then
            ' Keeps the next paint from measuring everything again, which would discard nothing
            ' new but cost a full pass.
            remeasureItems = False
            Me.Invalidate()
        End If

    End Sub
#End Region

#Region "Delegating Methods"
    Protected Overridable Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        RaiseEvent SelectedIndexChanged(Me, e)
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' A replaced item keeps its selection slot, so only the stored item object changes before its
    ''' height is measured again.
    ''' </summary>
    Private Sub Items_ItemUpdated(ByVal sender As Object, ByVal e As ItemEventArgs)
        ' a replaced selected item stays selected as the new item
        Dim k As Integer = m_SelectedItemIndices.IndexOf(e.Index)
        If k >= 0 Then m_SelectedItems(k) = m_Items(e.Index)
        Me.RemeasureItem(e.Index)
    End Sub

    Private Sub Items_ItemRemoved(ByVal sender As Object, ByVal e As ItemEventArgs)
        ' remove the height markings
        If e.Index < m_ItemHeights.Count Then m_ItemHeights.RemoveAt(e.Index)

        ' drop the removed item from the selection and move the later indices up
        Dim k As Integer = m_SelectedItemIndices.IndexOf(e.Index)
        If k >= 0 Then
            m_SelectedItemIndices.RemoveAt(k)
            m_SelectedItems.RemoveAt(k)
        End If
        ' Later selected indices move up by one. For example, with {1, 4} selected, removing item
        ' 1 leaves {3}.
        For k = 0 To m_SelectedItemIndices.Count - 1
            If m_SelectedItemIndices(k) > e.Index Then m_SelectedItemIndices(k) -= 1
        Next

        ' Re-draw
        remeasureItems = False
        Me.Invalidate()
    End Sub

    Private Sub Items_ItemAdded(ByVal sender As Object, ByVal e As ItemEventArgs)
        Console.WriteLine(e.Index)
        ' An insert reports the index where the new item now sits, which is always below Count, so
        ' this check passes for any insert from the collection.
        If e.Index >= m_Items.Count Then Exit Sub

        ' selected items at or after the insert move down one
        For k As Integer = 0 To m_SelectedItemIndices.Count - 1
            If m_SelectedItemIndices(k) >= e.Index Then m_SelectedItemIndices(k) += 1
        Next

        ' Create a MeasureItemEventArgs and raise MeasureItem.
        Using g As Graphics = Me.CreateGraphics
            Dim args As New MeasureItemEventArgs(g, e.Index, Me.Font.Height)
            RaiseEvent MeasureItem(Me, args)
            ' Inserting, rather than appending, puts the new height at the same position as the
            ' new item.
            m_ItemHeights.Insert(e.Index, args.ItemHeight)
        End Using

        ' Re-draw
        remeasureItems = False
        Me.Invalidate()
    End Sub
#End Region

#Region "Sub Classes"
    ''' <summary>
    ''' Raises its events after the base change, so handlers see the collection in its new
    ''' state. Clear raises no ItemRemoved; it clears the parent's selection and asks it to redraw.
    ''' </summary>
    Public Class ItemCollection(Of TItem)
        Inherits Collection(Of TItem)

        ''' <summary>
        ''' Used only by ClearItems to reach the owning panel's selection.
        ''' </summary>
        Private _parent As ResizableListBox(Of TItem)

        Public Event ItemUpdated As EventHandler(Of ItemEventArgs)
        Public Event ItemAdded As EventHandler(Of ItemEventArgs)
        Public Event ItemRemoved As EventHandler(Of ItemEventArgs)

        Public Sub New(ByVal parent As ResizableListBox(Of TItem))
            _parent = parent
        End Sub

        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As TItem)
            MyBase.SetItem(index, item)
            RaiseEvent ItemUpdated(Me, New ItemEventArgs(index))
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TItem)
            MyBase.InsertItem(index, item)
            RaiseEvent ItemAdded(Me, New ItemEventArgs(index))
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            RaiseEvent ItemRemoved(Me, New ItemEventArgs(index))
        End Sub

        ' Addrange for T()
        Public Sub AddRange(ByVal items() As TItem)

            ' Each element goes through Add and so InsertItem, raising one ItemAdded per element;
            ' each one measures an item and invalidates the panel.
            If items Is Nothing Then
                Exit Sub
            ElseIf items.Length = 0 Then
                Exit Sub
            End If

            For i As Integer = 0 To items.Length - 1
                Me.Add(items(i))
            Next

        End Sub

        ' ClearItems
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            ' A clear raises no ItemRemoved, so the selection lists are emptied here directly.
            _parent.RemoveAllSelectedItems()
            _parent.Invalidate()
        End Sub

    End Class

    ''' <summary>
    ''' Carries the collection position affected by an insert, replacement or removal.
    ''' </summary>
    Public Class ItemEventArgs
        Inherits EventArgs

        Private _index As Integer

        Public Sub New(ByVal index As Integer)
            _index = index
        End Sub

        Public ReadOnly Property Index() As Integer
            Get
                Return _index
            End Get
        End Property

    End Class
#End Region

End Class
