' Runs a chanting session on the form's UI thread. Pressing Chant saves the settings and checkbox
' states, then ProcessFile plays the checked annex items whose Sequence is Before, speaks each
' checked mantra's Speak text as many times as tbRepeat asks, and then plays the annex items whose
' Sequence is After. Settings and sections live in plain key=value text files beside the
' executable (Voice.txt, Annex.txt, and Mantra_<voice>.txt or Mantra.txt). GetIniValue reads these
' files and SetIniValue rewrites them. Every wait is an Application.DoEvents loop, so Stop and
' FormClosing can run in the middle of a session; they set StopSpeaking, which each loop checks so
' it can unwind. Pause depends on tmrPause ticking to set PauseCompleted.
Imports System.IO
Imports System.Runtime.InteropServices
Imports SpeechLib

Public Class frmMantra

    ''' <summary>
    ''' Scratch copy of the last file parsed by GetIniValue, rebuilt on every call. Slot 0 is
    ''' unused, so sections occupy indexes 1 to UBound.
    ''' </summary>
    Dim arrIni() As recIni
    ''' <summary>
    ''' Mantra checkboxes built by LoadMantras, 1-based with slot 0 left empty. Each entry's Tag is
    ''' its index minus one, which ToggleColour and ChkBoxChecked use to find it.
    ''' </summary>
    Dim ChkBox() As MyCheckBox
    ''' <summary>
    ''' Annex checkboxes built by LoadAnnex, laid out the same way as ChkBox: 1-based, with Tag
    ''' equal to the index minus one.
    ''' </summary>
    Dim ChkBoxAnnex() As MyCheckBox
    ''' <summary>
    ''' The last checked mantra that ProcessFile reached. After its loop exits, normally or on stop,
    ''' that checkbox's label is reset to white.
    ''' </summary>
    Dim ChkBoxSelected As MyCheckBox

    'Declare static instance of Voice
    Dim Voice As New SpVoice

    ''' <summary>
    ''' Cleared at the start of btnChant_Click and set by btnStop_Click and FormClosing. Every wait
    ''' loop and every step of ProcessFile tests it, so a stop unwinds the whole call chain.
    ''' </summary>
    Dim StopSpeaking As Boolean = False
    ''' <summary>
    ''' Cleared by Pause and set by tmrPause_Tick; Pause's wait loop ends only when this becomes
    ''' True.
    ''' </summary>
    Dim PauseCompleted As Boolean

    'The Player instance
    Dim WithEvents Player As New System.Windows.Media.MediaPlayer

    ''' <summary>
    ''' Set by PlayMedia and cleared by MediaEnded, MediaFailed or Stop; PlayMedia waits on it.
    ''' </summary>
    Dim MediaPlaying As Boolean = False

    ''' <summary>
    ''' Tooltip texts attached to the two sliders in frmMantra_Load.
    ''' </summary>
    Dim ttVolume As New Infragistics.Win.UltraWinToolTip.UltraToolTipInfo("Volume", Infragistics.Win.ToolTipImage.Default, "", Infragistics.Win.DefaultableBoolean.Default)
    Dim ttChantingSpeed As New Infragistics.Win.UltraWinToolTip.UltraToolTipInfo("Chanting Speed", Infragistics.Win.ToolTipImage.Default, "", Infragistics.Win.DefaultableBoolean.Default)

    ''' <summary>
    ''' Blocks the caller for about ms milliseconds while Application.DoEvents keeps the form
    ''' responsive. For example, Pause(1500) arms tmrPause for 1500 ms and loops until its Tick sets
    ''' PauseCompleted. A stop click during the wait does not shorten it; only FormClosing forces
    ''' PauseCompleted early.
    ''' </summary>
    Private Sub Pause(ByVal ms As Integer)

        ' If a stop is already pending, the timer is disarmed and the method returns at once, so
        ' the steps after a stop do not add delays.
        If StopSpeaking Then
            tmrPause.Enabled = False
            PauseCompleted = True
        Else
            PauseCompleted = False
            tmrPause.Interval = ms
            tmrPause.Enabled = True
            Do Until PauseCompleted
                Application.DoEvents()
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Makes the first installed voice whose description contains VoiceName the active voice and
    ''' returns True. When nothing matches, the current voice stays as it was and the result is
    ''' False. frmMantra_Load uses the same call to test which listed voices exist.
    ''' </summary>
    Private Function SelectVoice(ByVal VoiceName As String) As Boolean

    On Error Resume Next

        Dim Voices As ISpeechObjectTokens
        ' This local shadows the Voice field, which is why the field is reached through Me.Voice.
        Dim Voice As SpObjectToken

        SelectVoice = False

        Voices = Me.Voice.GetVoices()
        For Each Voice In Voices
            ' InStr returns a 1-based position, or 0 when there is no match; CompareMethod.Text
            ' makes the match ignore case.
            If InStr(1, Voice.GetDescription, VoiceName, CompareMethod.Text) > 0 Then
                Me.Voice.Voice = Voice
                SelectVoice = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' MediaPlaying is set before Open. Play is issued from MediaOpened because Open completes
    ''' asynchronously, and MediaEnded or MediaFailed clears the flag, which ends the wait loop
    ''' below.
    ''' </summary>
    Private Sub PlayMedia(ByVal FN As String, ByVal Img As String)

    On Error Resume Next

        MediaPlaying = True
        ' An empty or blank Img hides the deity frame and picture and shows the idle wallpaper
        ' instead of the active one.
        picFrame.Visible = Trim(Img) <> ""
        picDeity.Visible = Trim(Img) <> ""
        ' IIf evaluates both of its arguments, so both wallpaper files are loaded on every call
        ' and only one of them is used.
        PictureBox1.Image = IIf(Trim(Img) <> "", Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/Wallpaper.jpg"), Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg"))
        If Trim(Img) <> "" Then
            picDeity.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/" & Img)
        End If
        ' The short pump lets the form repaint the new images before playback starts.
        Pause(50)
        ' Media volume runs from 0 to 1, and the slider is scaled to two thirds of it. For
        ' example, a slider value of 9 gives 9 * 2 / 3 / 10 = 0.6.
        Player.Volume = utbVolume.Value * 2 / 3 / 10
        ' Uri needs an absolute path; ProcessFile builds one by prefixing the executable's folder
        ' to the annex File value.
        Player.Open(New System.Uri(FN))

        Do While MediaPlaying
            Application.DoEvents()
            If StopSpeaking Then Exit Do
        Loop

        ' Restores the idle look whether playback ended, failed or was stopped.
        picFrame.Visible = False
        picDeity.Visible = False
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg")

    End Sub

    ''' <summary>
    ''' Returns S with every span from a "&lt;" to the next "&gt;" removed, so SAPI markup in a line
    ''' is not shown on screen. For example, "Om &lt;silence msec=""500""/&gt; Namah" becomes "Om
    ''' Namah". A "&lt;" with no "&gt;" after it is kept, and the search resumes just past it.
    ''' </summary>
    Private Function RemoveTags(ByVal S As String)

        'Find text within < and > and remove
        Dim StartTagAt As Integer
        Dim EndTagAt As Integer
        Dim Tag As String

        ' Returns the 1-based position of the first "<", or 0 if there is none; 0 ends the loop.
        StartTagAt = InStr(1, S, "<", CompareMethod.Text)
        Do While StartTagAt > 0
            EndTagAt = InStr(StartTagAt + 1, S, ">", CompareMethod.Text)
            If EndTagAt > 0 Then
                ' InStr positions are 1-based while Substring is 0-based, hence StartTagAt - 1.
                ' For "a<b>c", StartTagAt = 2 and EndTagAt = 4, which gives Substring(1, 3) =
                ' "<b>".
                Tag = S.Substring(StartTagAt - 1, EndTagAt - StartTagAt + 1)
                ' Replace removes every copy of this exact tag at once, and the search then
                ' restarts from the beginning of the shortened string.
                S = S.Replace(Tag, "")
                StartTagAt = InStr(1, S, "<", CompareMethod.Text)
            Else
                StartTagAt = InStr(StartTagAt + 1, S, "<", CompareMethod.Text)
            End If
        Loop

        Return S

    End Function

    ''' <summary>
    ''' Reads a text file line by line. Each non-blank line is shown without its tags and spoken as
    ''' SAPI XML at absolute rate 0, and the next line waits until the voice finishes or a stop is
    ''' requested. Img controls the deity picture the same way as in PlayMedia.
    ''' </summary>
    Private Sub SpeakFile(ByVal FileName As String, ByVal Img As String)

    On Error Resume Next
        Dim FileHandle As Integer
        Dim FileLine As String
        Dim Opened As Boolean

        picFrame.Visible = Trim(Img) <> ""
        picDeity.Visible = Trim(Img) <> ""
        PictureBox1.Image = IIf(Trim(Img) <> "", Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/Wallpaper.jpg"), Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg"))
        If Trim(Img) <> "" Then
            picDeity.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/" & Img)
        End If
        Pause(50)

        ' FreeFile hands out an unused file number for the VB file functions.
        FileHandle = FreeFile()

        Err.Clear()
        ' FileName is passed exactly as stored in Annex.txt, without the executable folder that
        ' PlayMedia's path receives.
        FileOpen(FileHandle, FileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        ' EOF fails on a file that did not open, and Resume Next would then run the loop forever.
        Opened = Err.Number = 0
        lblMantra.Font = New Font(lblMantra.Font.FontFamily, 18, FontStyle.Regular)
        lblMantra.Visible = True
        ' Blank lines are skipped without being spoken, and a pending stop ends the loop before
        ' the next line is read.
        Do While Opened AndAlso Not EOF(FileHandle) And Not StopSpeaking
            FileLine = LineInput(FileHandle)
            If Trim(FileLine) <> "" Then
                'Display contents without tags (tags used for custom pause duration)
                lblMantra.Text = RemoveTags(FileLine)

                'Speak contents
                Voice.Speak("<rate absspeed=""0"">" & FileLine, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFIsXML)

                ' btnStop_Click skips the rest of the queued speech, so this loop can also end
                ' through the StopSpeaking test.
                Do Until Voice.Status.RunningState = SpeechRunState.SRSEDone
                    Application.DoEvents()
                    If StopSpeaking Then
                        Exit Do
                    End If
                Loop
            End If
        Loop
        lblMantra.Font = New Font(lblMantra.Font.FontFamily, 28, FontStyle.Bold)
        lblMantra.Text = ""
        lblMantra.Visible = False

        FileClose(FileHandle)
        picFrame.Visible = False
        picDeity.Visible = False
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg")

    End Sub

    ''' <summary>
    ''' Sets the fore colour of the first control in PNL whose Tag equals Tag. ProcessFile uses it
    ''' to turn the running item orange and back to white. A Tag with no match changes nothing.
    ''' </summary>
    Private Sub ToggleColour(ByRef PNL As Panel, ByVal Tag As Integer, ByVal CLR As Color)

    On Error Resume Next

        Dim PNLControl As Control

        For Each PNLControl In PNL.Controls

            ' Control.Tag is an Object, so this is a late-bound comparison with the integer index
            ' stored by LoadAnnex or LoadMantras.
            If PNLControl.Tag = Tag Then
                PNLControl.ForeColor = CLR
                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs one session in three stages: annex items marked Before, then the checked mantras, then
    ''' annex items marked After. StopSpeaking is tested after each item and between stages, so a
    ''' stop skips everything that remains.
    ''' </summary>
    Private Sub ProcessFile()

    On Error Resume Next

        Dim FI As FileInfo
        Dim IX As Integer
        Dim IY As Integer
        Dim Value As String

        'Speak annex file(s) before mantra
        For IX = 1 To UBound(ChkBoxAnnex)
            If ChkBoxAnnex(IX).Checked Then
                Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Sequence")
                If Value = "Before" Then
                    Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Type")
                    If Value = "TTS" Then
                        Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Image")
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.Orange)
                        SpeakFile(GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "File"), Value)
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.White)
                        ' A 1.5 second gap separates each annex item from whatever follows it.
                        Pause(1500)
                    ElseIf Value = "Media" Then
                        Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Image")
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.Orange)
                        ' For Media items, File is taken as relative to the executable folder.
                        PlayMedia(Path.GetDirectoryName(Application.ExecutablePath) & "\" & GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "File"), Value)
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.White)
                        Pause(1500)
                    End If
                    If StopSpeaking Then Exit Sub
                End If
            End If
        Next

        If StopSpeaking Then Exit Sub

        'Find relevant Mantra file and load
        Dim FNIni As String
        ' Shows the deity frame and active wallpaper for the whole mantra stage.
        picFrame.Visible = True
        picDeity.Visible = True
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/Wallpaper.jpg")
        Pause(50)

        ' A file named for the voice is preferred when it exists. For example, voice "Anna" uses
        ' Mantra_Anna.txt, and Mantra.txt otherwise. LoadMantras and btnChant_Click choose the
        ' file by the same rule, so the checkboxes and the sections read here come from the same
        ' file.
        FI = New FileInfo(Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt")

        If FI.Exists Then
            FNIni = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt"
        Else
            FNIni = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra.txt"
        End If

        lblMantra.Visible = True
        ' Each mantra section supplies Image (relative to the executable folder), Text (shown on
        ' screen) and Speak (the words sent to the voice). A mantra whose Speak value is blank is
        ' shown and highlighted but never spoken.
        For IX = 1 To UBound(ChkBox)
            If ChkBox(IX).Checked Then
                ChkBoxSelected = ChkBox(IX)
                ToggleColour(Panel1, ChkBox(IX).Tag, Color.Orange)
                lblCount.Text = "0"
                Value = GetIniValue(FNIni, ChkBox(IX).Text, "Image")
                picDeity.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/" & Value)
                Value = GetIniValue(FNIni, ChkBox(IX).Text, "Text")
                lblMantra.Text = Value
                Value = GetIniValue(FNIni, ChkBox(IX).Text, "Speak")
                ' A one second pause between showing a mantra and speaking it.
                Pause(1000)

                'Speak contents of Speak section
                If Trim(Value) <> "" Then
                    ' Val reads the leading number, so "108" gives 108 repetitions and "12x" gives
                    ' 12. Non-numeric text gives 0, and the mantra is then not spoken at all.
                    For IY = 1 To Val(tbRepeat.Text)
                        ' Str puts a leading space before positive numbers and Trim removes it. A
                        ' speed slider value of 3 therefore sends <rate absspeed="3"> before the
                        ' text.
                        Voice.Speak("<rate absspeed=""" & Trim(Str(utbChantingSpeed.Value)) & """>" & Value, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFIsXML)
                        Do Until Voice.Status.RunningState = SpeechRunState.SRSEDone
                            Application.DoEvents()
                            If StopSpeaking Then
                                Exit For
                            End If
                        Loop
                        ' The counter shows completed repetitions and is not advanced when a stop
                        ' cuts one short.
                        lblCount.Text = Trim(Str(IY))
                    Next
                    If StopSpeaking Then Exit For
                    Pause(1500)
                End If
                ToggleColour(Panel1, ChkBox(IX).Tag, Color.White)
            End If
            If StopSpeaking Then Exit For
        Next
        lblMantra.Visible = False
        ToggleColour(Panel1, ChkBoxSelected.Tag, Color.White)
        lblCount.Text = ""

        picFrame.Visible = False
        picDeity.Visible = False
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg")

        lblMantra.Text = ""

        If StopSpeaking Then Exit Sub


        'Speak annex file(s) after mantra
        For IX = 1 To UBound(ChkBoxAnnex)
            If ChkBoxAnnex(IX).Checked Then
                Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Sequence")
                If Value = "After" Then
                    Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Type")
                    If Value = "TTS" Then
                        Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Image")
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.Orange)
                        SpeakFile(GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "File"), Value)
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.White)
                        Pause(1500)
                    ElseIf Value = "Media" Then
                        Value = GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "Image")
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.Orange)
                        PlayMedia(Path.GetDirectoryName(Application.ExecutablePath) & "\" & GetIniValue(Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt", ChkBoxAnnex(IX).Text, "File"), Value)
                        ToggleColour(MyPanel1, ChkBoxAnnex(IX).Tag, Color.White)
                        Pause(1500)
                    End If
                    If StopSpeaking Then Exit Sub
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Saves the settings, writes every checkbox's state back to its file, applies the volume and
    ''' voice, and then runs ProcessFile. The buttons and the voice list stay locked until
    ''' ProcessFile returns or btnStop_Click unlocks them.
    ''' </summary>
    Private Sub btnChant_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChant.Click

    On Error Resume Next

        ' Does nothing until a voice is chosen, because the mantra file name depends on the voice.
        If cbVoice.SelectedIndex = -1 Then Exit Sub

        'Write values to Voice.txt
        Dim FileHandle As Integer
        Dim ChkBoxTemp As MyCheckBox
        Dim FI As FileInfo
        Dim FNIni As String
        Dim IX As Integer

        FileHandle = FreeFile()
        ' Voice.txt is rewritten in full as key=value lines, which frmMantra_Load reads back at
        ' the next start. Position is the form's current Left and Top.
        FileOpen(FileHandle, Path.GetDirectoryName(Application.ExecutablePath) & "\Voice.txt", OpenMode.Output, OpenAccess.Write, OpenShare.Shared)
        PrintLine(FileHandle, "Voice=" & cbVoice.Text)
        PrintLine(FileHandle, "Iterations=" & tbRepeat.Text)
        PrintLine(FileHandle, "Volume=" & Trim(Str(utbVolume.Value)))
        PrintLine(FileHandle, "ChantingSpeed=" & Trim(Str(utbChantingSpeed.Value)))
        PrintLine(FileHandle, "Position=" & Trim(Str(Left)) & "," & Trim(Str(Top)))
        FileClose(FileHandle)

        FI = New FileInfo(Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt")
        If FI.Exists Then
            FNIni = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt"
        Else
            FNIni = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra.txt"
        End If

        'Update checkboxes to ini file
        For Each ChkBoxTemp In Panel1.Controls
            For IX = 1 To UBound(ChkBox)
                If ChkBox(IX).Text = ChkBoxTemp.Text Then
                    ChkBox(IX).Checked = ChkBoxTemp.Checked
                    ' SetIniValue adds a Checked line when the section has none, and writes
                    ' nothing when the file cannot be opened.
                    SetIniValue(FNIni, ChkBox(IX).Text, "Checked", IIf(ChkBox(IX).Checked, "1", "0"))
                    Exit For
                End If
            Next
        Next

        FNIni = Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt"

        'Update Annex checkboxes to ini file
        For Each ChkBoxTemp In MyPanel1.Controls
            For IX = 1 To UBound(ChkBoxAnnex)
                If ChkBoxAnnex(IX).Text = ChkBoxTemp.Text Then
                    ChkBoxAnnex(IX).Checked = ChkBoxTemp.Checked
                    SetIniValue(FNIni, ChkBoxAnnex(IX).Text, "Checked", IIf(ChkBoxAnnex(IX).Checked, "1", "0"))
                    Exit For
                End If
            Next
        Next

        'Set chosen voice
        Voice.Volume = utbVolume.Value * 10

        SelectVoice(cbVoice.Text)

        ' Cleared here so that a stop from an earlier session does not end this one at once.
        StopSpeaking = False

        ' DoEvents inside ProcessFile keeps the form live, so Chant is disabled to stop a second
        ' session from starting on top of the first.
        btnChant.Enabled = False
        btnStop.Enabled = True
        cbVoice.Enabled = False
        ProcessFile()
        btnChant.Enabled = True
        btnStop.Enabled = False
        lblCount.Text = ""
        cbVoice.Enabled = True

    End Sub

    ''' <summary>
    ''' Requests a stop, cuts off current speech and media, and resets the display at once.
    ''' ProcessFile sees StopSpeaking when its current wait loop next checks it, and then runs its
    ''' own cleanup.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStop.Click

    On Error Resume Next

        StopSpeaking = True
        ' Skipping Integer.MaxValue sentences throws away the rest of the queued text, so
        ' RunningState reaches done and the speech wait loops end.
        If Voice.Status.RunningState = SpeechRunState.SRSEIsSpeaking Then Voice.Skip("Sentence", Integer.MaxValue)

        If MediaPlaying Then
            Player.Stop()
            ' Closing the player and clearing MediaPlaying releases PlayMedia's wait loop even
            ' though no MediaEnded event follows a manual stop.
            Player.Close()
            MediaPlaying = False
        End If

        picFrame.Visible = False
        picDeity.Visible = False
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg")
        lblMantra.Text = ""
        btnChant.Enabled = True
        btnStop.Enabled = False
        lblCount.Text = ""
        cbVoice.Enabled = True

    End Sub

    ''' <summary>
    ''' Clearing the flag releases the wait loop in PlayMedia. A file the player cannot open raises
    ''' MediaFailed instead of MediaEnded, so it releases the loop too.
    ''' </summary>
    Private Sub Player_MediaEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Player.MediaEnded, Player.MediaFailed
    On Error Resume Next

        Player.Close()
        MediaPlaying = False

    End Sub

    ''' <summary>
    ''' Play is issued here because Open only starts loading the media and finishes later.
    ''' </summary>
    Private Sub Player_MediaOpened(ByVal sender As Object, ByVal e As System.EventArgs) Handles Player.MediaOpened
    On Error Resume Next

        Player.Play()

    End Sub

    ''' <summary>
    ''' The timer is one-shot: it disables itself before signalling Pause.
    ''' </summary>
    Private Sub tmrPause_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPause.Tick
        tmrPause.Enabled = False
        PauseCompleted = True
    End Sub

    ''' <summary>
    ''' One parsed section: the name between the brackets and its name/value pairs, stored 1-based
    ''' with slot 0 unused.
    ''' </summary>
    Private Structure recIni
        Dim SectionName As String
        Dim arrIniValues() As recSubIni
    End Structure

    Private Structure recSubIni
        Dim Name As String
        Dim Value As String
    End Structure

    ''' <summary>
    ''' Adds a section to arrIni unless one with the same name already exists, so repeated headers
    ''' share the first entry. The new entry's values array starts with only the unused slot 0, so
    ''' its UBound is 0.
    ''' </summary>
    Private Sub InsertIniSectionName(ByVal SectionName As String)

        Dim Index As Integer

        For Index = 1 To UBound(arrIni)
            If arrIni(Index).SectionName = SectionName Then Exit Sub
        Next

        ' Growing by one with ReDim Preserve keeps the sections in the order their headers appear
        ' in the file.
        Index = UBound(arrIni) + 1
        ReDim Preserve arrIni(Index)

        arrIni(Index).SectionName = SectionName
        ReDim arrIni(Index).arrIniValues(0)

    End Sub

    ''' <summary>
    ''' Adds a name and value to the section's values after those already there.
    ''' </summary>
    Private Sub InsertIniSectionValues(ByVal SectionName As String, ByVal Name As String, ByVal Value As String)

        Dim Index As Integer
        Dim Index2 As Integer

        ' A pair whose section is not in arrIni is dropped. GetIniValue always inserts a section
        ' before any of its values, so this does not happen there.
        For Index = 1 To UBound(arrIni)
            If arrIni(Index).SectionName = SectionName Then
                Index2 = UBound(arrIni(Index).arrIniValues) + 1
                ReDim Preserve arrIni(Index).arrIniValues(Index2)
                arrIni(Index).arrIniValues(Index2).Name = Name
                arrIni(Index).arrIniValues(Index2).Value = Value
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Parses the whole file into arrIni on every call and then returns the value of ItemName in
    ''' TargetSectionName. It returns "" when the file cannot be opened, the section is missing or
    ''' the key is missing. Lines before the first header are ignored.
    ''' </summary>
    Public Function GetIniValue(ByVal FileName As String, ByVal TargetSectionName As String, ByVal ItemName As String) As String

    On Error Resume Next

        'Supply a filename and section name and current value is returned (if it exists)

        ReDim arrIni(0)
        Dim arrCurrentLine() As String
        Dim Index As Integer
        Dim Index2 As Long
        Dim CloseBracketAt As Integer
        Dim File_No As Long
        Dim Line As String
        Dim CurrentSectionName As String = ""

        File_No = FreeFile()

        Err.Clear()
        FileOpen(File_No, FileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        If Err.Number <> 0 Then
            'File could not be opened, no values available
        Else
            Do Until EOF(File_No)
                Line = LineInput(File_No)
                Line = Trim(Line)
                If Line <> "" Then
                    'Section header found
                    If Line.Substring(0, 1) = "[" Then
                        ' CloseBracketAt is the position of "]". For "[Gayatri]" it is 9, and
                        ' Mid(Line, 2, 7) gives "Gayatri".
                        CloseBracketAt = InStr(2, Line, "]", CompareMethod.Text)
                        'Check if square bracket open and close brackets exist
                        If CloseBracketAt > 0 Then
                            ' An empty header such as "[]" yields the name "", and lines under it
                            ' are then ignored because CurrentSectionName is blank.
                            CurrentSectionName = Trim(Mid(Line, 2, CloseBracketAt - 2))
                            InsertIniSectionName(CurrentSectionName)
                        End If
                    Else
                        'If no sections have been set skip for now
                        If CurrentSectionName <> "" Then
                            'Split lines at '=' symbol
                            arrCurrentLine = Split(Line, "=")
                            'If this contains 2 items all rite if more skip this line
                            If UBound(arrCurrentLine) = 1 Then
                                InsertIniSectionValues(CurrentSectionName, arrCurrentLine(0), arrCurrentLine(1))
                            End If
                        End If
                    End If
                End If
            Loop
            FileClose(File_No)
        End If

        GetIniValue = ""
        'For loop for finding value
        For Index = 1 To UBound(arrIni)
            'if find target section name then...
            If arrIni(Index).SectionName = TargetSectionName Then
                ' Within a section, the first line with a matching key wins, and later duplicates
                ' are never returned.
                For Index2 = 1 To UBound(arrIni(Index).arrIniValues)
                    If arrIni(Index).arrIniValues(Index2).Name = ItemName Then
                        GetIniValue = arrIni(Index).arrIniValues(Index2).Value
                        Exit Function
                    End If
                Next Index2
            End If
        Next Index
    End Function

    ''' <summary>
    ''' Writes ItemName=Value into the section, read the way GetIniValue reads it: the first line
    ''' of that key gets the new value, or the key is added under the section's first header. Every
    ''' other line is written back as it was.
    ''' </summary>
    Private Sub SetIniValue(ByVal FileName As String, ByVal SectionName As String, ByVal ItemName As String, ByVal Value As String)

    On Error Resume Next

        Dim arrLines() As String
        Dim arrCurrentLine() As String
        Dim Index As Integer
        Dim CloseBracketAt As Integer
        Dim HeaderAt As Integer = 0
        Dim ItemAt As Integer = 0
        Dim File_No As Integer
        Dim Line As String
        Dim CurrentSectionName As String = ""

        ' Lines are kept untrimmed from index 1, so the rewrite reproduces them exactly as they
        ' were read.
        ReDim arrLines(0)
        File_No = FreeFile()

        Err.Clear()
        FileOpen(File_No, FileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        ' A file that cannot be opened is left untouched; this method never creates one.
        If Err.Number <> 0 Then Exit Sub
        Do Until EOF(File_No)
            Line = LineInput(File_No)
            ReDim Preserve arrLines(UBound(arrLines) + 1)
            arrLines(UBound(arrLines)) = Line
            Line = Trim(Line)
            If Line <> "" Then
                If Line.Substring(0, 1) = "[" Then
                    CloseBracketAt = InStr(2, Line, "]", CompareMethod.Text)
                    If CloseBracketAt > 0 Then
                        CurrentSectionName = Trim(Mid(Line, 2, CloseBracketAt - 2))
                        ' Only the first matching header is recorded, because a missing key is
                        ' inserted directly below it.
                        If CurrentSectionName = SectionName And HeaderAt = 0 Then HeaderAt = UBound(arrLines)
                    End If
                ElseIf CurrentSectionName = SectionName And ItemAt = 0 Then
                    arrCurrentLine = Split(Line, "=")
                    If UBound(arrCurrentLine) = 1 AndAlso arrCurrentLine(0) = ItemName Then ItemAt = UBound(arrLines)
                End If
            End If
        Loop
        FileClose(File_No)

        File_No = FreeFile()
        ' The file is rewritten from arrLines. If the section is never found, HeaderAt and ItemAt
        ' stay 0 and the content comes back unchanged.
        FileOpen(File_No, FileName, OpenMode.Output, OpenAccess.Write, OpenShare.Shared)
        For Index = 1 To UBound(arrLines)
            If Index = ItemAt Then
                PrintLine(File_No, ItemName & "=" & Value)
            Else
                PrintLine(File_No, arrLines(Index))
                ' For example, a file holding "[Gayatri]" and "Image=g.jpg", with Checked set to
                ' "0", becomes "[Gayatri]", "Checked=0", "Image=g.jpg".
                If Index = HeaderAt And ItemAt = 0 Then PrintLine(File_No, ItemName & "=" & Value)
            End If
        Next
        FileClose(File_No)

    End Sub

    ''' <summary>
    ''' A different voice can have its own mantra file, so the checkboxes are rebuilt from that
    ''' file.
    ''' </summary>
    Private Sub cbVoice_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbVoice.SelectedIndexChanged

        LoadMantras()

    End Sub

    ''' <summary>
    ''' Makes PictureBox1 the parent of the overlay controls. A control with a transparent BackColor
    ''' shows its parent, so these controls appear over the wallpaper image.
    ''' </summary>
    Private Sub RepaintControls()

        btnChant.Parent = PictureBox1
        btnStop.Parent = PictureBox1
        picFrame.Parent = PictureBox1
        Panel1.Parent = PictureBox1
        MyPanel1.Parent = PictureBox1
        lblMantra.Parent = PictureBox1
        lblCount.Parent = PictureBox1
        utbVolume.Parent = PictureBox1
        utbChantingSpeed.Parent = PictureBox1

    End Sub

    Private Sub MyPanel1_Scroll(sender As Object, e As ScrollEventArgs) Handles MyPanel1.Scroll
        'Repaints panel to avoid disappearing checkboxes when using scroll wheel on mouse
        MyPanel1.Refresh()
    End Sub

    'Resynch parent and Annex checkboxes when click event used
    Protected Sub ChkBoxAnnexChecked(sender As Object, e As EventArgs)
        Dim ChkBoxTemp As MyCheckBox
        Dim IX As Integer

        ChkBoxTemp = DirectCast(sender, MyCheckBox)
        If ChkBoxTemp.Parent Is MyPanel1 Then
            For IX = 1 To UBound(ChkBoxAnnex)
                If ChkBoxAnnex(IX).Tag = ChkBoxTemp.Tag Then
                    ChkBoxAnnex(IX).Checked = ChkBoxTemp.Checked
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the annex checkboxes from the headers in Annex.txt. Each checkbox is stacked below
    ''' the previous one, and its checked state comes from the section's Checked value.
    ''' </summary>
    Private Sub LoadAnnex()

    On Error Resume Next

        Dim FileHandle As Integer
        Dim sFileName As String
        Dim TempControl As Control
        Dim Index As Integer
        Dim Count As Integer
        Dim sValue As String

        FileHandle = FreeFile()
        sFileName = Path.GetDirectoryName(Application.ExecutablePath) & "\Annex.txt"
        FileOpen(FileHandle, sFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

        For Each TempControl In MyPanel1.Controls
            MyPanel1.Controls.Remove(TempControl)
            TempControl.Dispose()
        Next

        For Index = 1 To UBound(ChkBoxAnnex)
            ChkBoxAnnex(Index).Dispose()
        Next

        ReDim ChkBoxAnnex(0)

        'Load Checkbox(es) onto panel
        Count = 0
        Do While Not EOF(FileHandle)
            sValue = LineInput(FileHandle)
            If Trim(sValue) <> "" Then
                ' Mid drops the first and last characters, so "[Om]" gives "Om"; the header must
                ' end exactly in "]" to give a clean name.
                If sValue.Substring(0, 1) = "[" Then
                    sValue = Mid(sValue, 2, Len(sValue) - 2)
                    ReDim Preserve ChkBoxAnnex(UBound(ChkBoxAnnex) + 1)
                    ChkBoxAnnex(UBound(ChkBoxAnnex)) = New MyCheckBox
                    With ChkBoxAnnex(UBound(ChkBoxAnnex))
                        If UBound(ChkBoxAnnex) = 1 Then
                            .Top = 0
                        Else
                            ' Each checkbox starts 3 pixels below the bottom of the one before it.
                            .Top = ChkBoxAnnex(UBound(ChkBoxAnnex) - 1).Top + ChkBoxAnnex(UBound(ChkBoxAnnex) - 1).Height + 3
                        End If
                        .Left = 0
                        .Width = 280
                        .BackColor = Color.Transparent
                        .ForeColor = Color.White
                        .Text = sValue
                        ' Each call parses Annex.txt again.
                        sValue = GetIniValue(sFileName, .Text, "Checked")
                        ' A missing Checked value counts as checked, "1" counts as checked, and
                        ' any other value counts as unchecked.
                        .Checked = IIf(sValue = "", True, IIf(sValue = "1", True, False))
                        ' Tag is 0-based, so ChkBoxAnnex(i).Tag is i - 1. The handler and
                        ' ToggleColour match entries by this value.
                        .Tag = Count
                        Count = Count + 1
                        .Visible = True
                    End With

                    'Synchronise Annex checkbox with parent
                    AddHandler ChkBoxAnnex(UBound(ChkBoxAnnex)).CheckedChanged, AddressOf ChkBoxAnnexChecked
                    MyPanel1.Controls.Add(ChkBoxAnnex(UBound(ChkBoxAnnex)))
                End If
            End If
        Loop

        FileClose(FileHandle)
        'Repaints panel to avoid disappearing checkboxes when using scroll wheel on mouse
        MyPanel1.Refresh()

    End Sub

    Private Sub Panel1_Scroll(sender As Object, e As ScrollEventArgs) Handles Panel1.Scroll
        'Repaints panel to avoid disappearing checkboxes when using scroll wheel on mouse
        Panel1.Refresh()
    End Sub

    ''' <summary>
    ''' The mantra-panel counterpart of ChkBoxAnnexChecked, which copies a click into the ChkBox
    ''' entry with the same Tag.
    ''' </summary>
    Protected Sub ChkBoxChecked(sender As Object, e As EventArgs)

        Dim ChkBoxTemp As MyCheckBox
        Dim IX As Integer

        ChkBoxTemp = DirectCast(sender, MyCheckBox)
        If ChkBoxTemp.Parent Is Panel1 Then
            For IX = 1 To UBound(ChkBox)
                If ChkBox(IX).Tag = ChkBoxTemp.Tag Then
                    ChkBox(IX).Checked = ChkBoxTemp.Checked
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the mantra checkboxes from the headers in the voice's mantra file, laid out and
    ''' initialised the same way as in LoadAnnex. When no voice is selected the panel is left as it
    ''' is and only repainted.
    ''' </summary>
    Private Sub LoadMantras()

    On Error Resume Next

        If Not (cbVoice.SelectedIndex = -1) Then

            Dim FileHandle As Integer
            Dim FI As FileInfo
            Dim sFileName As String
            Dim TempControl As Control
            Dim Index As Integer
            Dim Count As Integer
            Dim sValue As String

            FileHandle = FreeFile()

            FI = New FileInfo(Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt")

            ' The file is chosen by the same rule as in ProcessFile and btnChant_Click.
            If FI.Exists Then
                sFileName = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra_" & cbVoice.Text & ".txt"
            Else
                sFileName = Path.GetDirectoryName(Application.ExecutablePath) & "\Mantra.txt"
            End If

            FileOpen(FileHandle, sFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

            For Each TempControl In Panel1.Controls
                Panel1.Controls.Remove(TempControl)
                TempControl.Dispose()
            Next

            For Index = 1 To UBound(ChkBox)
                ChkBox(Index).Dispose()
            Next

            ReDim ChkBox(0)

            'Load Checkbox(es) onto panel
            Count = 0
            Do While Not EOF(FileHandle)
                sValue = LineInput(FileHandle)
                If Trim(sValue) <> "" Then
                    If sValue.Substring(0, 1) = "[" Then
                        sValue = Mid(sValue, 2, Len(sValue) - 2)
                        ReDim Preserve ChkBox(UBound(ChkBox) + 1)
                        ChkBox(UBound(ChkBox)) = New MyCheckBox
                        With ChkBox(UBound(ChkBox))
                            If UBound(ChkBox) = 1 Then
                                .Top = 0
                            Else
                                .Top = ChkBox(UBound(ChkBox) - 1).Top + ChkBox(UBound(ChkBox) - 1).Height + 3
                            End If
                            .Left = 0
                            .Width = 280
                            .BackColor = Color.Transparent
                            .ForeColor = Color.White
                            .Text = sValue
                            sValue = GetIniValue(sFileName, .Text, "Checked")
                            ' A missing Checked value counts as checked, "1" counts as checked,
                            ' and any other value counts as unchecked.
                            .Checked = IIf(sValue = "", True, IIf(sValue = "1", True, False))
                            .Visible = True
                            .Tag = Count
                            Count = Count + 1
                        End With

                        AddHandler ChkBox(UBound(ChkBox)).CheckedChanged, AddressOf ChkBoxChecked
                        Panel1.Controls.Add(ChkBox(UBound(ChkBox)))

                    End If
                End If
            Loop

            FileClose(FileHandle)
        End If

        Panel1.Refresh()

    End Sub

    Private Sub utbVolume_ValueChanged(sender As Object, e As EventArgs) Handles utbVolume.ValueChanged

    On Error Resume Next

        'Set speech volume (0-10)
        Voice.Volume = utbVolume.Value * 10
        ' While media plays, a slider change applies the same two-thirds scale as PlayMedia.
        If MediaPlaying Then Player.Volume = utbVolume.Value * 2 / 3 / 10

    End Sub

    ''' <summary>
    ''' Closing can happen while ProcessFile is still on the stack inside DoEvents. Forcing both
    ''' flags lets those loops unwind before the stop handler resets the UI. Mono's Application.Exit
    ''' raises FormClosing again without guarding against re-entry, hence the CloseReason test.
    ''' </summary>
    Private Sub frmMantra_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        StopSpeaking = True
        tmrPause.Enabled = False
        PauseCompleted = True
        ' Runs the stop handler directly so that speech and media are halted before the references
        ' below are dropped.
        btnStop_Click(btnStop, New System.EventArgs())
        MediaPlaying = False
        ' Drops the speech and player objects once nothing can still be waiting on them.
        Voice = Nothing
        Player = Nothing
        If e.CloseReason <> CloseReason.ApplicationExitCall Then Application.Exit()
    End Sub

    ''' <summary>
    ''' Attaches tooltips, removes voices that are not installed, restores the saved settings from
    ''' Voice.txt, and then builds both checkbox panels and shows the idle wallpaper.
    ''' </summary>
    Private Sub frmMantra_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    On Error Resume Next

        Dim StringArray As String()
        Dim Index As Integer
        Dim FileHandle As Integer
        Dim FileLine As String


        UltraToolTipManager1.SetUltraToolTip(utbVolume, ttVolume)
        UltraToolTipManager1.SetUltraToolTip(utbChantingSpeed, ttChantingSpeed)

        'Speech initiation
        lblMantra.Font = New Font(lblMantra.Font.FontFamily, 28, FontStyle.Bold)
        lblMantra.Visible = False
        RepaintControls()
        'List available voices
        For Index = cbVoice.Items.Count - 1 To 0 Step -1
            SelectVoice(cbVoice.Items(Index))
            If InStr(1, Voice.Voice.GetDescription, cbVoice.Items(Index), CompareMethod.Text) = 0 Then
                cbVoice.Items.Remove(cbVoice.Items(Index))
            End If
        Next

        'Read Voice.txt

        FileHandle = FreeFile()
        Err.Clear()
        ' Voice.txt holds one key=value per line as written by btnChant_Click; unknown keys and
        ' lines without exactly one "=" are ignored.
        FileOpen(FileHandle, Path.GetDirectoryName(Application.ExecutablePath) & "\Voice.txt", OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        If Err.Number <> 0 Then
            'No saved settings available
        Else
            Do Until EOF(FileHandle)
                FileLine = LineInput(FileHandle)
                StringArray = Split(FileLine, "=")
                If UBound(StringArray) = 1 Then
                    Select Case StringArray(0)
                        Case "Voice"
                            ' When the saved text matches a listed voice, the combo box selects
                            ' it, which can run LoadMantras through SelectedIndexChanged.
                            cbVoice.Text = StringArray(1)
                        Case "Iterations"
                            tbRepeat.Text = StringArray(1)
                        Case "Volume"
                            ' Val turns text into a number and gives 0 for text that is not
                            ' numeric.
                            utbVolume.Value = Val(StringArray(1))
                        Case "ChantingSpeed"
                            utbChantingSpeed.Value = Val(StringArray(1))
                        Case "Position"
                            StringArray = Split(StringArray(1), ",")
                            If UBound(StringArray) = 1 Then
                                ' The saved position is restored only if the window's right and
                                ' bottom edges stay inside the primary working area. For example,
                                ' with a working area starting at 0 and 1920 wide and a form 1200
                                ' wide, Left must be at most 720. Mono centres a CenterScreen form
                                ' after Load, so the start position is made Manual first.
                                If ((Val(StringArray(0)) + Width) <= (Screen.PrimaryScreen.WorkingArea.Left + Screen.PrimaryScreen.WorkingArea.Width)) And ((Val(StringArray(1)) + Height) <= (Screen.PrimaryScreen.WorkingArea.Top + Screen.PrimaryScreen.WorkingArea.Height)) Then
                                    StartPosition = FormStartPosition.Manual
                                    Left = Val(StringArray(0))
                                    Top = Val(StringArray(1))
                                End If
                            End If
                        Case Else

                    End Select
                End If
            Loop
            FileClose(FileHandle)
        End If

        ' An array whose UBound is 0 makes the dispose loop in LoadAnnex run no times on the first
        ' build.
        ReDim ChkBoxAnnex(0)
        LoadAnnex()

        ' Gives LoadMantras the same empty starting array.
        ReDim ChkBox(0)
        LoadMantras()

        picFrame.Visible = False
        picDeity.Visible = False
        PictureBox1.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) & "/IdleWallpaper.jpg")

    End Sub

    ''' <summary>
    ''' The designer controls below enable transparent back colours, without which setting BackColor
    ''' to Transparent is rejected. LoadAnnex and LoadMantras create these checkboxes with a
    ''' transparent BackColor so that the wallpaper shows behind them.
    ''' </summary>
    Public Class MyCheckBox
        Inherits CheckBox
        Sub New()
            MyBase.New()
            SetStyle(System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

    Public Class MyButton
        Inherits Button
        Sub New()
            MyBase.New()
            SetStyle(System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

    Public Class MyPictureBox
        Inherits PictureBox
        Sub New()
            MyBase.New()
            SetStyle(System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

    Public Class MyPanel
        Inherits Panel
        Sub New()
            MyBase.New()
            SetStyle(System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

End Class
