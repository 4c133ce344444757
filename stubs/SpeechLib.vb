' Stand-in for the SAPI speech library's COM interop (namespace SpeechLib), a Windows service that
' does not exist here. It holds only what frmMantra calls. Speaking prints one line to standard
' output (voice, volume, text as given) and lasts as long as the text would take to say.

Namespace SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        SVSFlagsAsync = 1
        SVSFIsXML = 8
    End Enum

    Public Enum SpeechRunState
        SRSEDone = 1
        SRSEIsSpeaking = 2
    End Enum

    Public Interface ISpeechObjectTokens
        Inherits IEnumerable
    End Interface

    Public Class SpObjectToken
        Private ReadOnly Description As String

        Friend Sub New(ByVal Description As String)
            Me.Description = Description
        End Sub

        Public Function GetDescription(Optional ByVal Locale As Integer = 0) As String
            Return Description
        End Function
    End Class

    Public Class SpVoiceStatus
        Friend SpeakingUntil As DateTime

        Public ReadOnly Property RunningState As SpeechRunState
            Get
                Return If(DateTime.Now < SpeakingUntil, SpeechRunState.SRSEIsSpeaking, SpeechRunState.SRSEDone)
            End Get
        End Property
    End Class

    Public Class SpVoice

        Private Class Tokens
            Inherits List(Of SpObjectToken)
            Implements ISpeechObjectTokens
        End Class

        ' The voices of a Windows machine; the first is the default voice.
        Private Shared ReadOnly Installed As New Tokens From {
            New SpObjectToken("Microsoft David Desktop - English (United States)"),
            New SpObjectToken("Microsoft Hazel Desktop - English (Great Britain)"),
            New SpObjectToken("Microsoft Zira Desktop - English (United States)")}

        Public Property Voice As SpObjectToken = Installed(0)
        Public Property Volume As Integer = 100
        Public ReadOnly Property Status As New SpVoiceStatus

        Public Function GetVoices() As ISpeechObjectTokens
            Return Installed
        End Function

        ''' <summary>
        ''' Returns at once. About 0.3 s a word with the tags taken out, three times as fast at
        ''' absspeed 10 and as slow at -10, plus each silence tag's milliseconds.
        ''' </summary>
        Public Sub Speak(ByVal Text As String, ByVal Flags As SpeechVoiceSpeakFlags)
            Dim Rate As Match = Regex.Match(Text, "<rate absspeed=""(-?\d+)"">")
            Dim Words As Integer = Regex.Matches(Regex.Replace(Text, "<[^>]*>", " "), "\S+").Count
            Dim Milliseconds As Double = Words * 300 / 3 ^ (If(Rate.Success, CInt(Rate.Groups(1).Value), 0) / 10)

            For Each Silence As Match In Regex.Matches(Text, "<silence msec=""(\d+)""\s*/>")
                Milliseconds += CInt(Silence.Groups(1).Value)
            Next
            Console.WriteLine("Speak [{0}, volume {1}] {2}", Voice.GetDescription(), Volume, Text)
            Status.SpeakingUntil = DateTime.Now.AddMilliseconds(Milliseconds)
        End Sub

        ''' <summary>
        ''' Ends the speaking at once.
        ''' </summary>
        Public Function Skip(ByVal Type As String, ByVal NumItems As Integer) As Integer
            Status.SpeakingUntil = DateTime.Now
            Return NumItems
        End Function

    End Class

End Namespace
