Imports System.IO

''' <summary>
''' Example.exe FILE: shows the packets in FILE, one a line ("TX 48 65 0D"), in a
''' SerialDataListBox and writes the selected indices on each selection change.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim form As New Form()
        form.Text = "Terminal example"
        form.Size = New Size(600, 400)

        Dim box As New SerialDataListBox()
        box.Dock = DockStyle.Fill
        box.Font = New Font(FontFamily.GenericMonospace, 10)
        box.TransmitForeColor = Color.DarkBlue
        box.TransmitBackColor = Color.LightYellow
        box.ReceiveForeColor = Color.DarkGreen
        box.ReceiveBackColor = Color.Honeydew
        AddHandler box.SelectedIndexChanged, Sub() Console.WriteLine(String.Join(" ", box.SelectedIndices))
        ' Added before the packets, so they are measured at the box's real width.
        form.Controls.Add(box)

        For Each line As String In File.ReadAllLines(args(0))
            Dim fields() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 Then Continue For
            Dim data(fields.Length - 2) As Byte
            For i As Integer = 1 To fields.Length - 1
                data(i - 1) = Convert.ToByte(fields(i), 16)
            Next
            Dim direction As DataDirection = If(fields(0) = "TX", DataDirection.Transmit, DataDirection.Receive)
            box.Items.Add(New SerialDataPacket(data, direction))
        Next

        Application.Run(form)
    End Sub

End Module
