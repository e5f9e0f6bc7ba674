''' <summary>
''' Tests check that ResizableListBox(Of String) selects rows by mouse and keyboard and keeps its
''' selection on the same items as the item list changes. The nested TestList drives the protected
''' mouse and key handlers directly, with no window messages. Each test builds a fresh TestList,
''' clicks rows or presses keys, then checks SelectedIndices, SelectedItem(s) and how often
''' SelectedIndexChanged was raised.
''' </summary>
Public Class ResizableListBoxTests

    ''' <summary>
    ''' Raises the protected mouse and key handlers as the window would.
    ''' </summary>
    Private Class TestList
        Inherits ResizableListBox(Of String)

        ''' <summary>
        ''' Counts SelectedIndexChanged raises, so tests can check that each selection change raises
        ''' the event exactly once.
        ''' </summary>
        Public Changes As Integer

        Public Sub New()
            Me.Size = New Size(200, 200)
            Me.Items.AddRange(New String() {"zero", "one", "two", "three"})
            AddHandler Me.SelectedIndexChanged, Sub() Changes += 1
        End Sub

        Public Sub ClickRow(ByVal row As Integer, Optional ByVal ctrl As Boolean = False)
            ' Ctrl is pressed before the click and released after it, so the list sees the
            ' modifier for this click only.
            If ctrl Then Me.OnKeyDown(New KeyEventArgs(Keys.ControlKey Or Keys.Control))
            ' The y position is the middle of the row, assuming every row is one font height tall.
            ' For example, with a font height of 15, row 2 gives 2 * 15 + 7 = 37.
            Me.OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 5, row * Me.Font.Height + Me.Font.Height \ 2, 0))
            If ctrl Then Me.OnKeyUp(New KeyEventArgs(Keys.ControlKey))
        End Sub

        Public Sub Press(ByVal key As Keys)
            Me.OnKeyDown(New KeyEventArgs(key))
        End Sub
    End Class

    <Fact>
    Public Sub ClickSelectsTheRowUnderThePointerWithoutAMeasureItemHandler()
        Dim list As New TestList()
        list.ClickRow(1)
        Assert.Equal(New Integer() {1}, list.SelectedIndices)
        Assert.Equal("one", list.SelectedItem)
        Assert.Equal(1, list.Changes)
    End Sub

    <Fact>
    Public Sub CtrlClickAddsAndRemovesARow()
        Dim list As New TestList()
        list.ClickRow(0)
        list.ClickRow(2, ctrl:=True)
        Assert.Equal(New Integer() {0, 2}, list.SelectedIndices)
        list.ClickRow(0, ctrl:=True)
        Assert.Equal(New Integer() {2}, list.SelectedIndices)
        Assert.Equal(New String() {"two"}, list.SelectedItems)
    End Sub

    <Fact>
    Public Sub DownAndPageDownMoveTheSelectionClampAndRaiseTheEvent()
        Dim list As New TestList()
        list.ClickRow(0)
        list.Press(Keys.Down)
        Assert.Equal(1, list.SelectedIndex)
        Assert.Equal("one", list.SelectedItem)
        ' PageDown from row 1 must stop at the last index, 3. The click, Down and PageDown each
        ' raise the event once, which makes 3.
        list.Press(Keys.PageDown)
        Assert.Equal(3, list.SelectedIndex)
        Assert.Equal(3, list.Changes)
        ' Down on the last row must leave the selection on row 3.
        list.Press(Keys.Down)
        Assert.Equal(New Integer() {3}, list.SelectedIndices)
    End Sub

    <Fact>
    Public Sub SettingSelectedIndexReplacesAMultiSelectionAndMinusOneClears()
        Dim list As New TestList()
        list.ClickRow(0)
        list.ClickRow(2, ctrl:=True)
        list.SelectedIndex = 1
        Assert.Equal(New Integer() {1}, list.SelectedIndices)
        Assert.Equal(New String() {"one"}, list.SelectedItems)

        ' The count is taken first so that clearing with -1 can be shown to raise exactly one more
        ' event.
        Dim before As Integer = list.Changes
        list.SelectedIndex = -1
        Assert.Empty(list.SelectedIndices)
        Assert.Equal(before + 1, list.Changes)
    End Sub

    <Fact>
    Public Sub InsertingRemovingAndClearingItemsKeepTheSelectionOnItsItems()
        Dim list As New TestList()
        list.ClickRow(2)
        ' Inserting at 0 shifts the selected item from index 2 to 3.
        list.Items.Insert(0, "new")
        Assert.Equal(New Integer() {3}, list.SelectedIndices)
        ' Replacing the selected item's slot keeps it selected, so after RemoveAt(0) the selected
        ' item is "2" at index 2.
        list.Items(3) = "2"
        list.Items.RemoveAt(0)
        Assert.Equal(New Integer() {2}, list.SelectedIndices)
        Assert.Equal("2", list.SelectedItem)
        ' Removing the selected item empties the selection.
        list.Items.RemoveAt(2)
        Assert.Empty(list.SelectedIndices)
        Assert.Empty(list.SelectedItems)

        list.ClickRow(1)
        list.Items.Clear()
        ' Up on an empty list must leave the selection empty.
        list.Press(Keys.Up)
        Assert.Empty(list.SelectedIndices)
    End Sub

End Class
