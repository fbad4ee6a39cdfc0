''' <summary>
''' The unit behind the serial port. Its reader polls the unit for MainForm's panels.
''' </summary>
Public Class DeviceAdapter
    Public Shared ReadOnly Current As New DeviceAdapter
    Private ReadOnly Reader As New SampleReader

    Public Function GetReader() As SampleReader
        Return Reader
    End Function

    ''' <summary>
    ''' Polls on the UI thread, one round per timer tick. A round asks the unit for every
    ''' DisplayChannels entry in order with three bytes, address high, address low and Size, and
    ''' the unit answers Size bytes, most significant first. The answers fill
    ''' SampleBlocks(SampleCount), then SampleCount moves on, until all 20000 blocks are full.
    ''' </summary>
    Public Class SampleReader
        Private WithEvents PollTimer As New Timer With {.Interval = 100}
        ' The port's read loop pumps messages, so a tick can arrive while a round is running.
        Private InRound As Boolean

        Public Sub InitBuffer()
            MainForm.IsRunning = True
            PollTimer.Start()
        End Sub

        ''' <summary> Stops polling; clearing IsRunning ends the worker, which then exports. </summary>
        Public Sub ExitBuffer()
            PollTimer.Stop()
            MainForm.IsRunning = False
        End Sub

        Private Sub PollTimer_Tick(sender As Object, e As EventArgs) Handles PollTimer.Tick
            If InRound OrElse MainForm.SampleCount >= MainForm.SampleBlocks.Count Then Exit Sub
            InRound = True
            ReadRound()
            InRound = False
        End Sub

        Private Sub ReadRound()
            Dim block As MainForm.SampleBlock = MainForm.SampleBlocks(MainForm.SampleCount)
            For k As Integer = 0 To MainForm.DisplayChannels.Count - 1
                Dim channel As MainForm.ChannelDefinition = MainForm.DisplayChannels(k)
                SerialPortController.TrySend(Chr(channel.Address \ 256 And 255) & Chr(channel.Address And 255) & Chr(channel.Size))
                Dim value As UInteger = 0
                Dim b As Byte
                block.ValidFlags(k) = True
                For byteIndex As Integer = 1 To channel.Size
                    If Not SerialPortController.TryReadByte(b) Then block.ValidFlags(k) = False : Exit For
                    value = value * 256 + b
                Next
                block.RawValues(k) = value
            Next
            MainForm.SampleCount += 1
        End Sub
    End Class
End Class
