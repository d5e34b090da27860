''' <summary>
''' Pauses the caller while keeping the WinForms UI responsive: wait arms a shared timer and pumps
''' messages until the Tick handler stops it. Callers share one timer, so a call made from inside
''' the DoEvents loop resets the count.
''' </summary>
Public Class clsSleep
    Private Shared iWaitCount As Integer = 0
    Private Shared WithEvents timer_wait As New System.Windows.Forms.Timer
    Private Const sleep_wait As Integer = 300
    Sub New()

    End Sub

    Public Shared Sub wait(ByVal how_long_in_second As Integer)
        With timer_wait
            .Enabled = False
            .Interval = sleep_wait
            .Stop()
        End With

        If how_long_in_second <= 0 Then Exit Sub

        iWaitCount = 0

        With timer_wait
            .Tag = how_long_in_second
            .Enabled = True
            .Start()
        End With


        ' The Tick event only fires while DoEvents processes messages, so this must run on the UI
        ' thread.
        Do While timer_wait.Enabled
            Application.DoEvents()
        Loop
    End Sub


    Private Shared Sub timer_wait_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer_wait.Tick
        iWaitCount = iWaitCount + 1
        ' Tag holds the tick target, and ticks come 300 ms apart, so wait(10) returns after about
        ' 3 seconds.
        If iWaitCount = Val(timer_wait.Tag) Then
            timer_wait.Stop()
            timer_wait.Enabled = False
        End If
    End Sub
End Class
