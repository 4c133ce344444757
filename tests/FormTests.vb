''' <summary>
''' Runs frmMantra as the program does, on the data files beside the executable (the test runner's
''' folder), reading what the speech and media stand-ins print.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Public and private instance members alike, so M and CallPrivate can reach the form's
    ''' controls, fields and private methods by name.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly Folder As String = Path.GetDirectoryName(Application.ExecutablePath)
    ''' <summary>
    ''' The original text of Mantra.txt and Annex.txt, read before any test rewrites them, so that
    ''' Dispose can put them back.
    ''' </summary>
    Private ReadOnly Saved As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keeps the real console writer, so captured output still reaches the runner and can be
    ''' restored in Dispose.
    ''' </summary>
    Private ReadOnly Output As New Tee With {.Original = Console.Out}
    Private ReadOnly Forms As New List(Of Form)

    ''' <summary>
    ''' Each test gets a new instance, so each starts with no saved Voice.txt settings and an empty
    ''' capture of the console.
    ''' </summary>
    Sub New()
        For Each Name In {"Mantra.txt", "Annex.txt"}
            Saved(Name) = File.ReadAllText(Path.Combine(Folder, Name))
        Next
        File.Delete(Path.Combine(Folder, "Voice.txt"))
        Console.SetOut(Output)
    End Sub

    ''' <summary>
    ''' The writer goes back first, then every form from Start is disposed, then the data files are
    ''' rewritten and the two files the tests may create are deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(Output.Original)
        Forms.ForEach(Sub(f) f.Dispose())
        For Each Pair In Saved
            File.WriteAllText(Path.Combine(Folder, Pair.Key), Pair.Value)
        Next
        File.Delete(Path.Combine(Folder, "Voice.txt"))
        File.Delete(Path.Combine(Folder, "Mantra_Zira.txt"))
    End Sub

    ''' <summary>
    ''' One round of DoEvents lets the form finish showing before the test reads its controls.
    ''' </summary>
    Private Function Start() As frmMantra
        Dim f As New frmMantra
        Forms.Add(f)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>A control or field of the form, by its name.</summary>
    Private Function M(ByVal f As Object, ByVal Name As String) As Object
        ' A property is tried first, then a field. A name that is neither makes GetField return
        ' Nothing, and the call then throws.
        Dim P = f.GetType().GetProperty(Name, Flags)
        Return If(P IsNot Nothing, P.GetValue(f), f.GetType().GetField(Name, Flags).GetValue(f))
    End Function

    ''' <summary>
    ''' Invoke wraps any exception the method throws in a TargetInvocationException.
    ''' </summary>
    Private Function CallPrivate(ByVal f As Object, ByVal Name As String, ParamArray Args() As Object) As Object
        Return f.GetType().GetMethod(Name, Flags).Invoke(f, Args)
    End Function

    Private Function Ticks(ByVal Panel As Control) As String()
        ' Each box becomes "Text True" or "Text False". Duplicates are dropped and the rest
        ' sorted, so the result does not depend on control order, e.g. {"Ganesha False", "Gayatri
        ' True"}. Cast throws if the panel holds anything but check boxes.
        Return Panel.Controls.Cast(Of CheckBox).Select(Function(c) c.Text & " " & c.Checked).Distinct().OrderBy(Function(t) t).ToArray()
    End Function

    ''' <summary>
    ''' Only the named boxes end up checked, so passing no names unchecks the whole panel.
    ''' </summary>
    Private Sub Tick(ByVal Panel As Control, ParamArray Names() As String)
        For Each c As CheckBox In Panel.Controls
            c.Checked = Names.Contains(c.Text)
        Next
    End Sub

    ''' <summary>What the speech and media stand-ins printed.</summary>
    Private Function Lines() As String()
        ' Splits on LF and trims the trailing CR that WriteLine leaves, then keeps only the lines
        ' the speech and media classes print.
        Return Output.Copy.ToString().Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Speak [") Or l.StartsWith("Play [")).Select(Function(l) l.TrimEnd()).ToArray()
    End Function

    ''' <summary>Passes what is written on to the runner's output and keeps a copy.</summary>
    Private Class Tee
        Inherits TextWriter
        Public ReadOnly Copy As New Text.StringBuilder
        Public Original As TextWriter

        Public Overrides ReadOnly Property Encoding As Text.Encoding = Text.Encoding.UTF8

        ''' <summary>
        ''' Only Write(Char) is overridden, since TextWriter's other Write and WriteLine overloads
        ''' end up calling it.
        ''' </summary>
        Public Overrides Sub Write(ByVal value As Char)
            Copy.Append(value)
            Original.Write(value)
        End Sub
    End Class

    ''' <summary>
    ''' Clicks Chant; Action runs from a timer Every ms into the run, once or till the run ends.
    ''' Returns the seconds the run took.
    ''' </summary>
    Private Function Chant(ByVal f As frmMantra, Optional ByVal Every As Integer = 0, Optional ByVal Again As Boolean = False, Optional ByVal Action As Action = Nothing) As Double
        ' A WinForms timer needs an interval above zero, hence the Max. With no Action the timer
        ' stays off.
        Dim Clock As New Timer With {.Interval = Math.Max(1, Every), .Enabled = Action IsNot Nothing}
        AddHandler Clock.Tick, Sub()
                                   ' The timer is switched off before the action runs, so a
                                   ' one-shot action fires once even if it closes the form.
                                   Clock.Enabled = Again
                                   Action()
                               End Sub
        Dim Watch = Stopwatch.StartNew()
        ' The tick runs on the UI thread, so it can only fire while the Chant handler pumps
        ' messages. The stopwatch therefore measures the whole run.
        M(f, "btnChant").PerformClick()
        ' Disposing the timer keeps a repeating action from firing after the run.
        Clock.Dispose()
        Return Watch.Elapsed.TotalSeconds
    End Function

    <Fact>
    Public Sub StartListsTheInstalledVoicesAndRestoresTheSavedSettings()
        File.WriteAllLines(Path.Combine(Folder, "Voice.txt"), {"Voice=Hazel", "Iterations=3", "Volume=7", "ChantingSpeed=-2", "Position=10,20"})
        ' Adding Checked=0 under Ganesha should leave that mantra unticked when the form opens.
        File.WriteAllText(Path.Combine(Folder, "Mantra.txt"), Saved("Mantra.txt").Replace("[Ganesha]", "[Ganesha]" & vbLf & "Checked=0"))
        Dim f = Start()
        Dim Voices As ComboBox = M(f, "cbVoice")
        Assert.Equal({"David", "Hazel", "Zira"}, Voices.Items.Cast(Of String))
        Assert.Equal(New Object() {"Hazel", "3", 7, -2, "10,20"}, {Voices.Text, M(f, "tbRepeat").Text, M(f, "utbVolume").Value, M(f, "utbChantingSpeed").Value, f.Left & "," & f.Top})
        Assert.Equal({"Ganesha False", "Gayatri True"}, Ticks(M(f, "Panel1")))
        Assert.Equal({"Bell True", "Invocation True"}, Ticks(M(f, "MyPanel1")))
        Assert.Equal(64, M(f, "PictureBox1").Image.Width)
    End Sub

    <Fact>
    Public Sub ChoosingAVoiceLoadsItsOwnMantraFileWhenItHasOne()
        ' A one-section file for Zira. Switching back to David must bring back the default file's
        ' two mantras.
        File.WriteAllText(Path.Combine(Folder, "Mantra_Zira.txt"), "[Om]" & vbLf & "Speak=Om" & vbLf)
        Dim f = Start()
        M(f, "cbVoice").Text = "Zira"
        Assert.Equal({"Om True"}, Ticks(M(f, "Panel1")))
        M(f, "cbVoice").Text = "David"
        Assert.Equal({"Ganesha True", "Gayatri True"}, Ticks(M(f, "Panel1")))
    End Sub

    <Fact>
    Public Sub ChantRecitesTheTickedMantrasBetweenTheAnnexEntriesAndSavesTheTicks()
        Dim f = Start()
        M(f, "cbVoice").Text = "Hazel"
        M(f, "tbRepeat").Text = "2"
        Tick(M(f, "Panel1"), "Gayatri")
        Dim Seen As New List(Of String)
        ' Every 50 ms during the run this records the label, the count, the first mantra box's
        ' colour and the picture width.
        Chant(f, 50, True, Sub() Seen.Add(M(f, "lblMantra").Text & "|" & M(f, "lblCount").Text & "|" & M(f, "Panel1").Controls(0).ForeColor.Name & "|" & M(f, "PictureBox1").Image?.Width))

        Dim Hazel = "Speak [Microsoft Hazel Desktop - English (Great Britain), volume 0] <rate absspeed=""0"">"
        ' Annex lines come first, then the mantra twice for a repeat count of 2, then the bell. In
        ' the speech class, "Om Bhur Bhuvah Svah" has 4 words, so at absspeed 0 it lasts 4 × 300 /
        ' 3^0 = 1200 ms.
        Assert.Equal({Hazel & "Let us begin.", Hazel & "<silence msec=""500""/>Be still.", Hazel & "Om Bhur Bhuvah Svah", Hazel & "Om Bhur Bhuvah Svah", "Play [volume 0] " & Path.Combine(Folder, "Bell.wav")}, Lines())
        Assert.Contains("Be still.||White|80", Seen)
        Assert.Contains("Om Bhur Bhuvah Svah|1|Orange|80", Seen)
        ' The only change to Mantra.txt is a Checked line after each section header, written with
        ' CRLF.
        Assert.Equal(Saved("Mantra.txt").Replace("[Gayatri]", "[Gayatri]" & vbCrLf & "Checked=1").Replace("[Ganesha]", "[Ganesha]" & vbCrLf & "Checked=0"), File.ReadAllText(Path.Combine(Folder, "Mantra.txt")))
        Assert.Equal({"Ganesha False", "Gayatri True"}, Ticks(M(Start(), "Panel1")))

        ' Annex files that cannot be opened are passed over, and the run ends by itself.
        File.WriteAllText(Path.Combine(Folder, "Annex.txt"), Saved("Annex.txt").Replace("File=", "File=Missing"))
        f = Start()
        Tick(M(f, "Panel1"))
        ' Stop is clicked only at 6000 ms, but the run must take 5 s or less. It therefore has to
        ' end by itself once the missing files are passed over.
        Assert.InRange(Chant(f, 6000, False, Sub() M(f, "btnStop").PerformClick()), 0, 5)
    End Sub

    <Fact>
    Public Sub StopEndsTheSpeechAtOnceAndResetsTheWindow()
        Dim f = Start()
        M(f, "cbVoice").Text = "David"
        ' Stop at 300 ms, while the first line is still being spoken, must end the run within a
        ' second.
        Assert.InRange(Chant(f, 300, False, Sub() M(f, "btnStop").PerformClick()), 0, 1)
        Assert.Equal(SpeechRunState.SRSEDone, M(f, "Voice").Status.RunningState)
        Assert.Single(Lines())
        Assert.Equal({True, False, False}, {M(f, "btnChant").Enabled, M(f, "btnStop").Enabled, M(f, "picDeity").Visible})
    End Sub

    <Fact>
    Public Sub VolumeSetsTheSpeechVolumeAndThePlaybackVolumeWhileMediaPlays()
        Dim f = Start()
        Dim PlayingVolume As Double
        M(f, "cbVoice").Text = "David"
        M(f, "utbVolume").Value = 6
        ' The slider's 6 becomes a speech volume of 60.
        Assert.Equal(60, M(f, "Voice").Volume)
        Tick(M(f, "Panel1"))
        Tick(M(f, "MyPanel1"), "Bell")
        Dim Seconds = Chant(f, 400, False, Sub()
                                               M(f, "utbVolume").Value = 3
                                               PlayingVolume = M(f, "Player").Volume
                                               M(f, "btnStop").PerformClick()
                                           End Sub)
        ' The assertions pair slider 6 with a playback volume of 0.4 and slider 3 with 0.2. The
        ' precision of 3 digits absorbs double rounding.
        Assert.Equal(0.2, PlayingVolume, 3)
        Assert.Equal({"Play [volume 0.4] " & Path.Combine(Folder, "Bell.wav")}, Lines())
        Assert.InRange(Seconds, 0, 1)
    End Sub

    <Fact>
    Public Sub ChantingSpeedSetsTheRateOfTheMantraSpeech()
        Dim f = Start()
        M(f, "cbVoice").Text = "David"
        M(f, "utbChantingSpeed").Value = 10
        Tick(M(f, "Panel1"), "Gayatri")
        Tick(M(f, "MyPanel1"))
        Chant(f)
        ' At absspeed 10 the speech class times these 4 words at 4 × 300 / 3 = 400 ms.
        Assert.EndsWith("<rate absspeed=""10"">Om Bhur Bhuvah Svah", Lines().Single())
    End Sub

    <Fact>
    Public Sub TheSlidersShowTheirTooltips()
        Dim f = Start()
        Dim Tips As ToolTip = M(f, "UltraToolTipManager1")
        ' The manager inherits ToolTip, so the plain GetToolTip reads what SetUltraToolTip set.
        Assert.Equal({"Volume", "Chanting Speed"}, {Tips.GetToolTip(M(f, "utbVolume")), Tips.GetToolTip(M(f, "utbChantingSpeed"))})
    End Sub

    <Fact>
    Public Sub ClosingTheWindowMidRunStopsAndCloses()
        Dim f = Start()
        M(f, "cbVoice").Text = "David"
        ' Closing from the timer mid-speech must return within a second and dispose the form, with
        ' only one line spoken.
        Assert.InRange(Chant(f, 300, False, Sub() f.Close()), 0, 1)
        Assert.True(f.IsDisposed)
        Assert.Single(Lines())
    End Sub

    <Fact>
    Public Sub GetIniValueReadsAValueFromTheMantraFile()
        Assert.Equal("Gayatri.jpg", New frmMantra().GetIniValue(Folder & "\Mantra.txt", "Gayatri", "Image"))
    End Sub

    <Fact>
    Public Sub GetIniValueTakesTheFirstReadableKeyAndGivesEmptyForWhatIsMissing()
        Dim f As New frmMantra
        Dim Ini = Path.Combine(Folder, "Rules.txt")
        File.WriteAllLines(Ini, {"[A]", "Key=a=b", " Key=1 ", "Key=2", "[ B ]", "Other=3"})
        ' The assertions expect these rules: "Key=a=b" is passed over, " Key=1 " is trimmed and
        ' wins over the later Key=2, and "[ B ]" matches B. A missing key, section or file gives
        ' an empty string.
        Assert.Equal({"1", "3", "", "", ""}, {f.GetIniValue(Ini, "A", "Key"), f.GetIniValue(Ini, "B", "Other"), f.GetIniValue(Ini, "B", "Key"), f.GetIniValue(Ini, "C", "Key"), f.GetIniValue(Ini & ".none", "A", "Key")})
    End Sub

    <Fact>
    Public Sub SetIniValueReplacesOrAddsTheKeyAndLeavesTheOtherLines()
        Dim Ini = Path.Combine(Folder, "Rules.txt")
        File.WriteAllLines(Ini, {"; note", "[A]", "Checked=1", "Text=x", "", "[B]", "Text=y"})
        CallPrivate(New frmMantra, "SetIniValue", Ini, "A", "Checked", "0")
        CallPrivate(New frmMantra, "SetIniValue", Ini, "B", "Checked", "1")
        ' The existing key in A is replaced in place. The missing key in B goes right after its
        ' header, and the comment and the blank line stay.
        Assert.Equal({"; note", "[A]", "Checked=0", "Text=x", "", "[B]", "Checked=1", "Text=y"}, File.ReadAllLines(Ini))
    End Sub

    <Fact>
    Public Sub RemoveTagsRemovesTheTagsAndKeepsAnUnclosedBracket()
        ' Each "<...>" pair is removed. A "<" with no closing ">" is kept, so "a<b>c < d" becomes
        ' "ac < d".
        Assert.Equal("ac < d", CallPrivate(New frmMantra, "RemoveTags", "a<b>c < d"))
    End Sub

    <Fact>
    Public Sub ChantNeedsAVoiceAndSpeaksNoMantraForANonNumericRepeatCount()
        Dim f = Start()
        ' With no voice chosen, the click writes no Voice.txt.
        Chant(f)
        Assert.False(File.Exists(Path.Combine(Folder, "Voice.txt")))
        M(f, "cbVoice").Text = "David"
        M(f, "tbRepeat").Text = "many"
        Tick(M(f, "MyPanel1"))
        ' With a voice chosen, settings are saved even though "many" is not a number. Nothing is
        ' spoken, since the annex is also unticked.
        Chant(f)
        Assert.True(File.Exists(Path.Combine(Folder, "Voice.txt")))
        Assert.Empty(Lines())
    End Sub

End Class
