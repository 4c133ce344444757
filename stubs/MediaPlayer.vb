' Stand-in for WPF's System.Windows.Media.MediaPlayer (PresentationCore), which does not run
' under Mono. It holds only what frmMantra calls. Playing prints one line to standard output and
' lasts as long as the file does (read from the WAV header by NAudio); a file that NAudio cannot
' read raises MediaFailed. The events are raised on the thread that opened the file, from a
' WinForms timer.

Namespace System.Windows.Media

    Public Class MediaPlayer

        Private WithEvents Clock As New Timer
        Private Source As Uri
        Private Playing As Boolean

        Public Property Volume As Double = 0.5

        Public Event MediaOpened As EventHandler
        Public Event MediaEnded As EventHandler
        Public Event MediaFailed As EventHandler

        Public Sub Open(ByVal Source As Uri)
            Me.Source = Source
            Playing = False
            Clock.Interval = 1
            Clock.Enabled = True
        End Sub

        Public Sub Play()
            Console.WriteLine("Play [volume {0}] {1}", Volume, Source.LocalPath)
            Playing = True
            Clock.Enabled = True
        End Sub

        Public Sub [Stop]()
            Clock.Enabled = False
        End Sub

        Public Sub Close()
            Clock.Enabled = False
        End Sub

        Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
            Clock.Enabled = False
            If Playing Then
                RaiseEvent MediaEnded(Me, EventArgs.Empty)
                Return
            End If
            Try
                Using Reader As New NAudio.Wave.WaveFileReader(Source.LocalPath)
                    Clock.Interval = Math.Max(1, CInt(Reader.TotalTime.TotalMilliseconds))
                End Using
            Catch
                RaiseEvent MediaFailed(Me, EventArgs.Empty)
                Return
            End Try
            RaiseEvent MediaOpened(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
