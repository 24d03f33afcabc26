''' <summary>
''' Opens a CAN channel named on the form, sends frames typed as hex, and lists the frames that the
''' channel reports back through its event. One channel object is shared by every handler, and
''' closing the form disposes it. Received frames arrive off the window's thread and are handed to
''' it with BeginInvoke.
''' </summary>
Public Class MainForm
    Private WithEvents channel As New CANL2Channel

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        ' Each later setup step runs only while the previous one returned 0, so the label shows
        ' the code of the first step that failed.
        Dim ret = channel.INIL2_intitialize_channel(txtChannel.Text)
        If ret = 0 Then ret = channel.CANL2_initialize_fifo_mode(New L2CONFIG)
        If ret = 0 Then ret = channel.CANL2_enable_fifo_transmit_ack()
        If ret = 0 Then ret = channel.CANL2_start_chip()
        lblStatus.Text = If(ret = 0, txtChannel.Text & " open", "Error " & ret)
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim bytes = txtData.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim msg As New CanMsg
        ' The Id is parsed as hex, so "7FF" gives 2047.
        msg.Id = Convert.ToInt32(txtId.Text, 16)
        ' The dlc is the count of space-separated tokens, so "01 02 03" gives 3.
        msg.dlc = CByte(bytes.Length)
        For i = 0 To bytes.Length - 1
            msg.data(i) = Convert.ToByte(bytes(i), 16)
        Next
        Dim ret = channel.CANL2_send_data(CUInt(msg.Id), 0, msg.dlc, msg.data)
        If ret <> 0 Then lblStatus.Text = "Error " & ret
    End Sub

    ' Runs on the channel's event thread; the line is added on the window's thread.
    Private Sub channel_CANEvent(param As PARAM_CLASS, type As Integer) Handles channel.CANEvent
        Dim msg As New CanMsg
        msg.Id = CInt(param.Ident)
        msg.dlc = CByte(param.DataLength)
        ' Only the first dlc bytes are copied from the received buffer.
        Array.Copy(param.RCV_data, msg.data, msg.dlc)
        ' BitConverter gives "01-02-03" and Replace turns it into "01 02 03". The Id prints as
        ' unpadded uppercase hex.
        Dim line = $"kind {type}  Id {msg.Id:X}  dlc {msg.dlc}  data {BitConverter.ToString(msg.data, 0, msg.dlc).Replace("-", " ")}"
        BeginInvoke(New MethodInvoker(Sub() lstMessages.Items.Add(line)))
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        channel.Dispose()
    End Sub
End Class
