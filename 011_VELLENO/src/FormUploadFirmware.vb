' Uploads every memory image in FormMainVELLENO.img over the NetUsb link, running the whole
' sequence from the form's Load handler. SendCommandWait wraps SendCommand, pumps the message loop
' until the shared txBusy flag clears, then reads txRxFail. The load handler chains these calls:
' reset the HHPWR node, reset each target node while summing image sizes, then for each image
' request boot info, transfer the image and reset the node, and finally send BCMD_SEND to HHPWR.
' Any failed step closes the form and stops the sequence.
Imports ClassLibrary
Public Class FormUploadFirmware
    ''' <summary>
    ''' Total bytes of all images; sets the progress bar range.
    ''' </summary>
    Private totalImgLen
    Private Retries As Integer = 10
    ''' <summary>
    ''' Returns True only if SendCommand accepted the command and txRxFail is clear once txBusy
    ''' drops. The wait loop has no timeout and relies on DoEvents so other handlers can clear
    ''' txBusy.
    ''' </summary>
    Public Shared Function SendCommandWait(ByVal cmd As NetUsb.MESSAGES, ByVal node As NetUsb.NET_NODES, ByVal retries As Integer, ByVal delayInMs As Long) As Boolean
        If SendCommand(cmd, node, retries, delayInMs) Then
            While txBusy
                Application.DoEvents()
            End While
            If txRxFail Then Return False
        Else
            Return False
        End If
        Return True
    End Function

    Private Sub FormUploadFirmware_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ProgressBar1.Value = 0
        Label1.Text = ""
        ' Shows the form before the long blocking sequence so it is visible during the upload.
        Show()
        Focus()
        If Not SendCommandWait(NetUsb.MESSAGES.BCMD_SREQ, NetUsb.NET_NODES.UCID_HHPWR, Retries, 515) Then
            Me.Close()
            Exit Sub
        Else
            ' Gives the reset node three seconds to restart before the per-node requests.
            Threading.Thread.Sleep(3000)
            Application.DoEvents()
        End If
        totalImgLen = 0
        ' Sizes are summed for every memory, including UCID_FORMAT, but only non-format nodes are
        ' reset.
        For Each memory In FormMainVELLENO.img.memories ' Count bytes to send for status progress bar
            If memory.node <> MemoryClass.NodeId.UCID_FORMAT Then
                If Not SendCommandWait(NetUsb.MESSAGES.BCMD_SREQ, memory.node, Retries, 515) Then ' reset MCU to boot to get max tx/rx sizes
                    MessageBox.Show(String.Format("No Response from {0}", memory.node))
                    Me.Close()
                    Exit Sub
                End If
                ' The MSP430 gets a second reset request after a further three-second pause.
                If memory.node = MemoryClass.NodeId.UCID_MSP430 Then
                    Application.DoEvents()
                    Threading.Thread.Sleep(3000)
                    Application.DoEvents()
                    If Not SendCommandWait(NetUsb.MESSAGES.BCMD_SREQ, memory.node, Retries, 515) Then
                        Me.Close()
                        Exit Sub
                    End If
                End If
            End If
            totalImgLen += memory.img.Length
        Next
        ' The extra 1 covers the final command; images of 4000 and 2000 bytes give a maximum of
        ' 6001.
        ProgressBar1.Maximum = totalImgLen + 1 ' send final command to RCM

        For Each mem In FormMainVELLENO.img.memories
            ' imgData and TDir are shared state used by the transfer, so they must be set before
            ' BREQ and XREQ.
            imgData = mem
            [Label1].Text = "Loading: " & imgData.srcFile
            TDir = XfrReq.Direction.writeMem
            If Not SendCommandWait(NetUsb.MESSAGES.BCMD_BREQ, imgData.node, Retries, 500) Then
                Me.Close()
                Exit Sub
            Else
                LogText("MCU: " & imgData.node.ToString & " MaxTxBufSize=" & bootInfo.MaxTxPktLen.ToString & " MaxRxBufSize=" & bootInfo.MaxRxPktLen.ToString)
            End If
            ' Cleared first so the loop below waits for this image's own completion.
            xferDone = False
            If SendCommandWait(NetUsb.MESSAGES.BCMD_XREQ, imgData.node, Retries, 500) Then
                ' Exits when txBusy drops or xferDone is set, and aborts on txRxFail each pass.
                While txBusy And Not xferDone
                    Application.DoEvents()
                    If txRxFail Then
                        Me.Close()
                        Exit Sub
                    End If
                End While
            Else
                Me.Close()
                Exit Sub
            End If
            ' The format entry is transferred but never sent a reset request.
            If imgData.node <> MemoryClass.NodeId.UCID_FORMAT Then
                If Not SendCommandWait(NetUsb.MESSAGES.BCMD_SREQ, imgData.node, Retries, 515) Then ' reset MCU to get new image running
                    Me.Close()
                    Exit Sub
                End If
            End If
        Next
        If Not SendCommandWait(NetUsb.MESSAGES.BCMD_SEND, NetUsb.NET_NODES.UCID_HHPWR, Retries, 515) Then ' reset MCU to get new image running
            Me.Close()
            Exit Sub
        End If

        ' Waits three seconds after BCMD_SEND before reporting completion.
        Threading.Thread.Sleep(3000)
        Application.DoEvents()

        MsgBox("Firmware update complete")
        LogText("Firmware upload complete")
        Close()
    End Sub
End Class
