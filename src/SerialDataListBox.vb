' Shows serial data packets as list items. Each item has a hex line prefixed TX or RX, coloured by
' the packet's direction, with an optional right-aligned ASCII rendering. A Settings instance read
' at construction decides whether ASCII is shown. The MeasureItem handler and OnDrawItem compare
' the same hex and ASCII text widths with the control width. When both fit, an item is one font
' height tall; otherwise the ASCII text is placed below the wrapped hex lines and the item grows
' to match.
Imports System.Text

Public Class SerialDataListBox
    Inherits ResizableListBox(Of SerialDataPacket)

    Private appSettings As Settings
    ''' <summary>
    ''' Far alignment pushes the ASCII text against the right edge of the item rectangle.
    ''' </summary>
    Private rightFormat As StringFormat

    ''' <summary>
    ''' Bytes outside 32 to 126, the printable ASCII range, are shown as a dot.
    ''' </summary>
    Private Const AsciiMin As Byte = 32
    Private Const AsciiMax As Byte = 126

    Public Sub New()
        rightFormat = New StringFormat
        rightFormat.Alignment = StringAlignment.Far

        appSettings = New Settings ' this is only once for every new box. The changes done to the app.config file at runtime
        ' should not be reflected on this list box
    End Sub

    ''' <summary>
    ''' Replaces the base drawing entirely and does not call it, so the base DrawItem event is not
    ''' raised for this control.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)

        Dim sdp As SerialDataPacket = Items.Item(e.Index)
        ' Nothing entries draw nothing, which leaves their area with the background filled by
        ' OnPaint.
        If sdp Is Nothing Then Exit Sub
        Dim backBrush As Brush
        Dim foreBrush As Brush

        If sdp.Direction = DataDirection.Transmit Then
            ' These brushes come from the colour properties and draw nothing until those are
            ' set.
            backBrush = tbBrush
            foreBrush = tfBrush
        Else
            backBrush = rbBrush
            foreBrush = rfBrush
        End If


        Dim hexString As String = GetHexString(sdp)
        Dim asciiString As String = GetAsciiString(sdp)

        ' The one-line text widths, which are compared against the control width.
        Dim hexWidth As Single = e.Graphics.MeasureString(hexString, e.Font).Width
        Dim asciiWidth As Single = e.Graphics.MeasureString(asciiString, e.Font).Width


        ' move the ascii part below the hex part if both do not fit in the list box width
        If e.State = DrawItemState.Selected Then
            ' Alpha 127 lays a half-transparent tint of the highlight colour over the item.
            Using b As New SolidBrush(Color.FromArgb(127, SystemColors.Highlight))
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using

            Using tfb As New SolidBrush(SystemColors.HighlightText)
                e.Graphics.DrawString(hexString, e.Font, tfb, e.Bounds)

                If appSettings.DisplayAscii Then
                    ' The ASCII rectangle starts below the lines the hex text wraps onto. For
                    ' example, hexWidth 450 and Width 200 give 450 \ 200 + 1 = 3 lines, so the
                    ' offset is 3 font heights.
                    If hexWidth + asciiWidth > Me.Width Then

                        e.Graphics.DrawString(asciiString, e.Font, tfb, New Rectangle(e.Bounds.X, e.Bounds.Y + (CInt(hexWidth) \ Me.Width + 1) * Me.FontHeight, e.Bounds.Width, e.Bounds.Height - (CInt(hexWidth) \ Me.Width + 1) * Me.FontHeight), rightFormat)
                    Else
                        e.Graphics.DrawString(asciiString, e.Font, tfb, e.Bounds, rightFormat)
                    End If
                End If

            End Using
        Else
            ' Unselected items use the direction brushes, while the selected branch above uses
            ' highlight colours.
            e.Graphics.FillRectangle(backBrush, e.Bounds)
            e.Graphics.DrawString(hexString, e.Font, foreBrush, e.Bounds)

            If appSettings.DisplayAscii Then
                If hexWidth + asciiWidth > Me.Width Then

                    e.Graphics.DrawString(asciiString, e.Font, foreBrush, New Rectangle(e.Bounds.X, e.Bounds.Y + (CInt(hexWidth) \ Me.Width + 1) * Me.FontHeight, e.Bounds.Width, e.Bounds.Height - (CInt(hexWidth) \ Me.Width + 1) * Me.FontHeight), rightFormat)
                Else
                    e.Graphics.DrawString(asciiString, e.Font, foreBrush, e.Bounds, rightFormat)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on every MeasureItem raise from the base, including the full pass, single-item
    ''' remeasures and inserts.
    ''' </summary>
    Private Sub SerialDataListBox_MeasureItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs) Handles MyBase.MeasureItem
        If e.Index < 0 Then Exit Sub

        Dim sdp As SerialDataPacket = Items.Item(e.Index)
        Dim hexString As String = GetHexString(sdp)
        Dim asciiString As String = GetAsciiString(sdp)

        Dim hexWidth As Single = e.Graphics.MeasureString(hexString, Me.Font).Width
        Dim asciiWidth As Single = e.Graphics.MeasureString(asciiString, Me.Font).Width

        ' When ASCII display is off, or both texts fit side by side, the item stays one line tall
        ' at the control width.
        If Not appSettings.DisplayAscii OrElse hexWidth + asciiWidth < Me.Width Then

            e.ItemHeight = Me.FontHeight
            e.ItemWidth = Me.Width

        Else

            ' Counts the whole-width lines each text needs plus one for each part. For example,
            ' hexWidth 450, asciiWidth 150 and Width 200 give 2 + 0 + 2 = 4 font heights.
            e.ItemHeight = (CInt(hexWidth) \ Me.Width + CInt(asciiWidth) \ Me.Width + 2) * Me.FontHeight

            ' The width is the largest of the control width and the two text widths.
            e.ItemWidth = CInt(Math.Max(Math.Max(Me.Width, hexWidth), asciiWidth))
        End If

    End Sub

    Private Function GetHexString(ByVal p As SerialDataPacket) As String
        If p.Direction = DataDirection.Transmit Then Return "TX: " & Utils.GetDataString(p.Data)
        Return "RX: " & Utils.GetDataString(p.Data)
    End Function

    ''' <summary>
    ''' Writes exactly one character per byte, so the result is as long as the data. For example,
    ''' bytes 65 and 10 become "A.".
    ''' </summary>
    Private Function GetAsciiString(ByVal p As SerialDataPacket) As String
        Dim sb As New StringBuilder(p.Data.Length)
        Dim b As Byte

        For i As Int32 = 0 To p.Data.Length - 1
            b = p.Data(i)

            If (b < AsciiMin) OrElse (b > AsciiMax) Then
                sb.Append("."c)
            Else
                sb.Append(Convert.ToChar(b))
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Each colour setter disposes the previous brush and makes a new one. Setting an equal
    ''' colour keeps the existing brush, which starts as one of the empty colour.
    ''' </summary>
    Private tbBrush As New SolidBrush(Color.Empty)
    Private rbBrush As New SolidBrush(Color.Empty)
    Private tfBrush As New SolidBrush(Color.Empty)
    Private rfBrush As New SolidBrush(Color.Empty)

    Private _tfColor As Color
    Private _tbColor As Color
    Private _rfColor As Color
    Private _rbColor As Color

    Public Property TransmitForeColor() As Color
        Get
            Return _tfColor
        End Get
        Set(ByVal value As Color)
            If value = _tfColor Then
                Return
            End If

            _tfColor = value

            If tfBrush IsNot Nothing Then
                tfBrush.Dispose()
            End If

            tfBrush = New SolidBrush(_tfColor)
        End Set
    End Property

    Public Property TransmitBackColor() As Color
        Get
            Return _tbColor
        End Get
        Set(ByVal value As Color)
            If value = _tbColor Then
                Return
            End If

            _tbColor = value

            If tbBrush IsNot Nothing Then
                tbBrush.Dispose()
            End If

            tbBrush = New SolidBrush(_tbColor)
        End Set
    End Property

    Public Property ReceiveForeColor() As Color
        Get
            Return _rfColor
        End Get
        Set(ByVal value As Color)
            If value = _rfColor Then
                Return
            End If

            _rfColor = value

            If rfBrush IsNot Nothing Then
                rfBrush.Dispose()
            End If

            rfBrush = New SolidBrush(_rfColor)
        End Set
    End Property

    Public Property ReceiveBackColor() As Color
        Get
            Return _rbColor
        End Get
        Set(ByVal value As Color)
            If value = _rbColor Then
                Return
            End If

            _rbColor = value

            If rbBrush IsNot Nothing Then
                rbBrush.Dispose()
            End If

            rbBrush = New SolidBrush(_rbColor)
        End Set
    End Property
End Class

''' <summary>
''' Holds a packet's bytes, its direction and its timestamp. Data returns the same array that was
''' passed in.
''' </summary>
Public Class SerialDataPacket
    Private _data() As Byte
    Private _time As DateTime
    Private _direction As DataDirection

    Public Sub New(ByVal data() As Byte, ByVal direction As DataDirection)
        ' This overload stamps the packet with the local time at construction.
        Me.New(data, direction, DateTime.Now)
    End Sub

    Public Sub New(ByVal data() As Byte, ByVal direction As DataDirection, ByVal time As DateTime)
        _data = data
        _direction = direction
        _time = time
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            Return _data
        End Get
    End Property

    Public ReadOnly Property Time() As DateTime
        Get
            Return _time
        End Get
    End Property

    Public ReadOnly Property Direction() As DataDirection
        Get
            Return _direction
        End Get
    End Property
End Class
