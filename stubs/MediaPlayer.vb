' Stand-in for WPF's System.Windows.Media.MediaPlayer (PresentationCore), which does not run
' under Mono. It holds only what frmMantra calls. Playing prints one line to standard output and
' lasts as long as the file does (read from the WAV header by NAudio); the events are raised on
' the thread that opened the file, from a WinForms timer.

Namespace System.Windows.Media

    Public Class MediaPlayer

        Private WithEvents Clock As New Timer
        Private Source As Uri
        Private Playing As Boolean

        Public Property Volume As Double = 0.5

        Public Event MediaOpened As EventHandler
        Public Event MediaEnded As EventHandler

        Public Sub Open(ByVal Source As Uri)
            Me.Source = Source
            Playing = False
            Clock.Enabled = False
            If File.Exists(Source.LocalPath) Then
                Clock.Interval = 1
                Clock.Enabled = True
            End If
        End Sub

        Public Sub Play()
            Using Reader As New NAudio.Wave.WaveFileReader(Source.LocalPath)
                Clock.Interval = Math.Max(1, CInt(Reader.TotalTime.TotalMilliseconds))
            End Using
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
            Else
                RaiseEvent MediaOpened(Me, EventArgs.Empty)
            End If
        End Sub

    End Class

End Namespace
