' Runs the sample window under an X display (Xvfb) against the stand-in driver.
Public Class MainFormTests

    <Fact>
    Public Sub SendsAndListsMessagesThenClosesTheChannel()
        Using form As New VbSample.MainForm
            form.Show()
            ' The assertion relies on the channel box already holding "CAN-1".
            form.btnOpen.PerformClick()
            Assert.Equal("CAN-1 open", form.lblStatus.Text)
            form.txtId.Text = "1A"
            form.txtData.Text = "01 02 03"
            form.btnSend.PerformClick()
            form.txtId.Text = "7FF"
            form.txtData.Text = "FF"
            form.btnSend.PerformClick()
            ' Received lines are added asynchronously, so messages are pumped for up to five
            ' seconds until both lines appear.
            Dim limit = Date.Now.AddSeconds(5)
            While form.lstMessages.Items.Count < 2 AndAlso Date.Now < limit
                Application.DoEvents()
            End While
            ' Both frames are expected back in the order they were sent.
            Assert.Equal({"kind 3  Id 1A  dlc 3  data 01 02 03", "kind 3  Id 7FF  dlc 1  data FF"}, form.lstMessages.Items.Cast(Of String)())
            form.Close()
        End Using
        ' After the form has closed and disposed its channel, a fresh channel must be able to open
        ' CAN-1 again.
        Using channel As New CANL2dotNET.CANL2Channel
            Assert.Equal(0, channel.INIL2_intitialize_channel("CAN-1"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheDriversCodeForAnUnknownChannel()
        Using form As New VbSample.MainForm
            form.Show()
            form.txtChannel.Text = "CAN-9"
            form.btnOpen.PerformClick()
            ' The driver's failure code for an unknown channel reaches the label unchanged.
            Assert.Equal("Error -3", form.lblStatus.Text)
        End Using
    End Sub
End Class
