''' <summary>
''' FormWait shows a message with a progress bar that fills over a given number of milliseconds and
''' then closes itself; Load sets up the bar and starts a 100 ms timer, and each tick advances it.
''' ComMsgs answers whether a command code is recognised, routes JSON messages to JsonMesg, and logs
''' each message's text only when its index changes.
''' </summary>
Public Class FormWait
    Private waitTimeMs As Integer   ' The time in milliseconds that this form counts down
    Private message As String
    Private Const stepMs As Integer = 100

    Public Sub New(waitTimeMs As Integer, message As String)
        InitializeComponent()
        Me.waitTimeMs = waitTimeMs
        Me.message = message
    End Sub

    Private Sub FormWait_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Label.Text = message
        ' The bar starts one step in, so with waitTimeMs = 3000 it reaches 3000 after 29 ticks,
        ' about 2.9 seconds.
        ProgressBar.Value = stepMs
        ProgressBar.Maximum = waitTimeMs
        ProgressBar.Step = stepMs

        Timer.Interval = stepMs
        Timer.Enabled = True
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ProgressBar.PerformStep()

        If ProgressBar.Value >= waitTimeMs Then
            Me.Close()
        End If
    End Sub

End Class

Friend Module ComMsgs

    ''' <summary>
    ''' Starts at &amp;HFF, so the first message is logged unless its index is also &amp;HFF.
    ''' </summary>
    Private _JsonLogIdx As Byte = &HFF

    Public Function Command(ByVal cmd As Object, ByRef Messagedata As Object) As Object
        Dim Status As Boolean = True

        ' Command only reports True for the listed codes and False for any other; it takes no
        ' action on them.
        Select Case cmd
            '-------------------------------------------------------------------------------
            '   Get Revision Data
            '-------------------------------------------------------------------------------
            Case NetUsb.MESSAGES.ACMD_REVS_GET

            Case NetUsb.MESSAGES.ACMD_COM_SERVICE_ENABLE, _
                 NetUsb.MESSAGES.ACMD_COM_SERVICE_DISABLE, _
                 NetUsb.MESSAGES.ACMD_COM_JSON_LISTEN, _
                 NetUsb.MESSAGES.ACMD_COM_JSON_IGNORE

            Case Else
                Status = False
        End Select

        Return Status

    End Function

    Public Sub HandleCommand(ByVal cmd As Object, ByVal rcvBuff As Object)

        Select Case cmd
            Case NetUsb.MESSAGES.ACMD_COM_JSON_MSG
                JsonMesg(rcvBuff)
        End Select

    End Sub

    Public Sub Response(ByVal cmd As Object, ByVal rcvBuff As Object)


    End Sub

    Public Sub JsonMesg(ByVal msg() As Byte)
        Dim memoryStream As New IO.MemoryStream(msg, 0, msg.Length)
        Dim fswBinaryReader As New IO.BinaryReader(memoryStream)
        Dim msgidx As Byte
        Dim msglen As UInt16
        Dim msgdata(1024) As Byte

        ' Frame layout: a 4-byte header that is skipped, a 1-byte index, then a little-endian
        ' 16-bit length.
        fswBinaryReader.ReadBytes(4)
        msgidx = fswBinaryReader.ReadByte
        msglen = fswBinaryReader.ReadUInt16

        ' Reads msglen + 1 bytes, and fewer if the buffer ends first.
        msgdata = fswBinaryReader.ReadBytes(msglen + 1)

        Dim sData As String = ClassLibrary.GlobalData.BytesToString(msgdata)
        ' A message repeating the last index is not logged again.
        If msgidx <> _JsonLogIdx Then
            _JsonLogIdx = msgidx
            FormCommunicationSetup.JsonDebugLog(sData)
        End If

    End Sub

End Module
