''' <summary>
''' Tests check the hex text format and how SerialDataListBox sizes and paints packets. Each box is
''' rendered to a bitmap with DrawToBitmap, and single pixels are sampled in the middle column.
''' NewBox gives transmit rows a red background and receive rows a blue one, so one pixel shows
''' which packet covers a height, and white shows the empty area below the last row.
''' </summary>
Public Class SerialDataListBoxTests

    Private Shared Function NewBox() As SerialDataListBox
        Dim box As New SerialDataListBox()
        box.Size = New Size(300, 400)
        box.Font = New Font(FontFamily.GenericMonospace, 10)
        box.TransmitForeColor = Color.Black
        box.TransmitBackColor = Color.Red
        box.ReceiveForeColor = Color.Black
        box.ReceiveBackColor = Color.Blue
        Return box
    End Function

    Private Shared Function Paint(ByVal box As Control) As Bitmap
        Dim bmp As New Bitmap(box.Width, box.Height)
        ' The bitmap is the same size as the control, so pixel coordinates match the control's
        ' client coordinates.
        box.DrawToBitmap(bmp, New Rectangle(0, 0, box.Width, box.Height))
        Return bmp
    End Function

    <Fact>
    Public Sub HexTextIsUppercasePairsSeparatedBySpaces()
        Assert.Equal("48 65 0D", Utils.GetDataString(New Byte() {&H48, &H65, &HD}))
        Assert.Equal("", Utils.GetDataString(New Byte() {}))
    End Sub

    <Fact>
    Public Sub PacketThatDoesNotFitTakesOneRowPerWidthOfEachText()
        Dim box As SerialDataListBox = NewBox()
        Dim h As Integer = box.Font.Height
        Dim x As Integer = box.Width \ 2
        box.Items.Add(New SerialDataPacket(New Byte() {&H41}, DataDirection.Receive))
        Using bmp As Bitmap = Paint(box)
            ' The one-byte packet fills exactly one font height: blue just above y = h and white
            ' just below it.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(x, h - 1).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(x, h + 1).ToArgb())
        End Using

        ' Forty bytes make hex and ASCII texts wider than the 300-pixel box, so both must wrap.
        Dim longData(39) As Byte
        box.Items.Add(New SerialDataPacket(longData, DataDirection.Receive))
        Dim rows As Integer
        Using g As Graphics = box.CreateGraphics()
            Dim hexWidth As Single = g.MeasureString("RX: " & Utils.GetDataString(longData), box.Font).Width
            Dim asciiWidth As Single = g.MeasureString(New String("."c, 40), box.Font).Width
            ' Each text takes its measured width integer-divided by the box width, plus one row.
            ' For example, widths of 1000 and 350 give 3 + 1 + 2 = 6 rows.
            rows = CInt(hexWidth) \ box.Width + CInt(asciiWidth) \ box.Width + 2
        End Using
        ' This guards that the packet really wraps, so the test is not checking only the simple
        ' two-row case.
        Assert.True(rows > 2)
        Using bmp As Bitmap = Paint(box)
            ' The second packet starts below the one-row first packet at y = h and ends at h +
            ' rows * h.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(x, h + rows * h - 1).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(x, h + rows * h + 1).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub RowsArePaintedInTheirDirectionsColoursAndTheSelectedOneInNeither()
        Dim box As SerialDataListBox = NewBox()
        Dim h As Integer = box.Font.Height
        Dim x As Integer = box.Width \ 2
        box.Items.Add(New SerialDataPacket(New Byte() {&H41}, DataDirection.Transmit))
        box.Items.Add(New SerialDataPacket(New Byte() {&H42}, DataDirection.Receive))
        Using bmp As Bitmap = Paint(box)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(x, h - 1).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(x, 2 * h - 1).ToArgb())
        End Using

        ' The selected row must be painted in a colour that is neither the white background nor
        ' its transmit red.
        box.SelectedIndex = 0
        Using bmp As Bitmap = Paint(box)
            Dim selected As Integer = bmp.GetPixel(x, h - 1).ToArgb()
            Assert.NotEqual(Color.White.ToArgb(), selected)
            Assert.NotEqual(Color.Red.ToArgb(), selected)
        End Using

        ' A box whose colours were not set paints a receive row white at mid-row.
        Dim plain As New SerialDataListBox()
        plain.Items.Add(New SerialDataPacket(New Byte() {&H41}, DataDirection.Receive))
        Using bmp As Bitmap = Paint(plain)
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(plain.Width \ 2, plain.Font.Height \ 2).ToArgb())
        End Using
    End Sub

End Class
