''' <summary>
''' Drives Form1 as the program does, through its own controls, with the engine stand-in from
''' stubs/ (LD_LIBRARY_PATH) and Paul's DB folder (DFTTS_DRIVE_C), as the README's test command
''' sets them. Word messages come through the form's message loop, so waits pump it. The tests run
''' in Mono's root application domain (xunit.runner.json), where the stand-in posts its messages.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Each FirstWord and LastWord message is the progress text for one word of Words, and its end
    ''' character is one past the word's last character. For example, "one" spans 0 to 3 and "eight"
    ''' spans 34 to 39 in the 39-character string.
    ''' </summary>
    Private Const Words As String = "one two three four five six seven eight"
    Private Const FirstWord As String = "OnWord: Start Character: 0, End Character: 3"
    Private Const LastWord As String = "OnWord: Start Character: 34, End Character: 39"

    <Fact>
    Public Sub StartListsPaulAndSelectsIt()
        Using app As New Shown()
            Dim voices As ComboBox = app.Form.Controls("ComboBox1")
            Assert.Equal(New String() {"Paul"}, voices.Items.Cast(Of Object)().Select(Function(v) v.ToString()))
            Assert.Equal(0, voices.SelectedIndex)
            Assert.Empty(app.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithNoVoiceFolderSaysSo()
        ' The old value is kept so that Finally can restore it for later tests, even when an
        ' assertion fails.
        Dim driveC As String = Environment.GetEnvironmentVariable("DFTTS_DRIVE_C")
        Environment.SetEnvironmentVariable("DFTTS_DRIVE_C", Path.GetTempPath())
        Try
            Using app As New Shown()
                Assert.Empty(CType(app.Form.Controls("ComboBox1"), ComboBox).Items)
                ' Assert.Single below requires these four clicks together to raise exactly one
                ' message box. Its entry starts with ": ", so the box's caption is empty.
                For Each button As String In {"button1", "button2", "button4", "button3"}
                    app.Click(button)
                Next
                Assert.StartsWith(": No voices can be found", Assert.Single(app.Boxes))
            End Using
        Finally
            Environment.SetEnvironmentVariable("DFTTS_DRIVE_C", driveC)
        End Try
    End Sub

    <Fact>
    Public Sub SpeakShowsEachWordUnderTheButtons()
        Using app As New Shown(Words)
            app.Click("button1")
            ' WaitFor pumps the message loop, because word messages only reach label1 while
            ' messages are being processed. It gives up after the 5-second default.
            Assert.True(app.WaitFor(Function() app.Progress.Contains(FirstWord)))
            Assert.True(app.WaitFor(Function() app.Progress.Contains(LastWord)))
            Assert.Empty(app.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub SpeakWithNoTextGivesTheSpeakError()
        Using app As New Shown("")
            app.Click("button1")
            Assert.Equal("Error: SDK Speak error: DFTTS_SPEAK_ERROR_TEXT_ZERO_LEN", Assert.Single(app.Boxes))
        End Using
    End Sub

    <Fact>
    Public Sub PauseHoldsTheWordsAndResumeGoesOnToTheLast()
        Using app As New Shown(Words)
            app.Click("button1")
            Assert.True(app.WaitFor(Function() app.Progress.Contains(FirstWord)))
            app.Click("button2")
            ' Settle lets a word message that was already sent before the pause click land, so no
            ' new progress text for 1.5 seconds afterwards shows the words are being held.
            Dim paused As Integer = app.Settle()
            Assert.False(app.WaitFor(Function() app.Progress.Count > paused, 1.5))
            app.Click("button2")
            Assert.True(app.WaitFor(Function() app.Progress.Contains(LastWord)))
            Assert.Empty(app.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub PauseAfterStopGivesThePauseError()
        Using app As New Shown(Words)
            app.Click("button1")
            ' No waits come between these clicks, and only the final pause, which follows the
            ' stop, is expected to raise a box.
            app.Click("button2")
            app.Click("button4")
            app.Click("button2")
            Assert.Equal("Error: SDK Pause error: DFTTS_PAUSE_ERROR_OBJECT_NOT_FOUND", Assert.Single(app.Boxes))
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheWords()
        Using app As New Shown(Words)
            app.Click("button1")
            Assert.True(app.WaitFor(Function() app.Progress.Contains(FirstWord)))
            app.Click("button4")
            Dim stopped As Integer = app.Settle()
            Assert.False(app.WaitFor(Function() app.Progress.Count > stopped, 1))
            Assert.Empty(app.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTestWavThatGrowsWithTheWords()
        Using app As New Shown("one")
            ' The file is deleted first so the read below cannot find one from an earlier run.
            ' ReadAllBytes throws if the export wrote nothing.
            File.Delete("test.wav")
            app.Click("button3")
            ' The export's success box is the sign that the export has finished, so the test waits
            ' on the number of boxes.
            Assert.True(app.WaitFor(Function() app.Boxes.Count = 1))
            Dim wav As Byte() = File.ReadAllBytes("test.wav")
            ' These are offsets in the standard RIFF/WAVE header: 22 holds the channel count, 24
            ' the sample rate and 34 the bits per sample.
            Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
            Assert.Equal("WAVE", Text.Encoding.ASCII.GetString(wav, 8, 4))
            Assert.Equal(2, BitConverter.ToInt16(wav, 22))
            Assert.Equal(16000, BitConverter.ToInt32(wav, 24))
            Assert.Equal(16, BitConverter.ToInt16(wav, 34))
            app.Form.Controls("textBox1").Text = Words
            app.Click("button3")
            Assert.True(app.WaitFor(Function() app.Boxes.Count = 2))
            ' The second export overwrites test.wav, and eight words must give a longer file than
            ' one word.
            Assert.True(New FileInfo("test.wav").Length > wav.Length)
            Assert.All(app.Boxes, Sub(box) Assert.Equal("Success: Export succesful!", box))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWithNoTextGivesTheExportError()
        Using app As New Shown("")
            app.Click("button3")
            Assert.Equal("Error: SDK Export error: DFTTS_EXPORT_ERROR_TEXT_ZERO_LEN", Assert.Single(app.Boxes))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingMidSpeechLeavesNoSpeechGoing()
        Using app As New Shown(Words)
            app.Click("button1")
            Assert.True(app.WaitFor(Function() app.Progress.Contains(FirstWord)))
            app.Form.Close()
            Assert.True(app.Form.IsDisposed)
        End Using
        ' A fresh Form1 must speak without any error box after the first form was closed while it
        ' was speaking.
        Using app As New Shown(Words)
            app.Click("button1")
            Assert.True(app.WaitFor(Function() app.Progress.Contains(FirstWord)))
            Assert.Empty(app.Boxes)
        End Using
    End Sub

End Class

''' <summary>
''' A Form1 shown as the program shows it. Each message box it shows is closed by a timer, which
''' keeps the box's caption and text as "caption: text" in Boxes.
''' </summary>
Friend Class Shown
    Implements IDisposable

    Public ReadOnly Form As New Form1()
    Public ReadOnly Boxes As New List(Of String)
    ''' <summary>Each text that the line under the buttons has shown, in order.</summary>
    Public ReadOnly Progress As New List(Of String)
    ''' <summary>
    ''' The Tick signature makes this a Windows Forms timer, so it only fires while messages are
    ''' pumped. That happens in WaitFor or inside a modal box's own loop.
    ''' </summary>
    Private ReadOnly boxCloser As New Timer With {.Interval = 50}

    Public Sub New(Optional text As String = Nothing)
        AddHandler boxCloser.Tick, AddressOf CloseBoxes
        ' The handler is attached before Show, so label1 texts set while the form loads are
        ' recorded too.
        AddHandler Form.Controls("label1").TextChanged, Sub() Progress.Add(Form.Controls("label1").Text)
        boxCloser.Start()
        Form.Show()
        ' Nothing leaves the form's own default text, while "" clears it for the empty-text tests.
        If text IsNot Nothing Then Form.Controls("textBox1").Text = text
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        ' The list is copied because closing a box changes OpenForms during the loop. The Visible
        ' check skips a box that is already closing.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not TypeOf box Is Form1 AndAlso box.Visible Then
                ' The text is read by reflection from a non-public instance field of the box's
                ' form type.
                Dim text As Object = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                Boxes.Add(box.Text & ": " & text)
                box.Close()
            End If
        Next
    End Sub

    Public Sub Click(button As String)
        ' PerformClick runs the handler on this thread. If the handler shows a message box, the
        ' call returns only after the timer closes it.
        CType(Form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>Pumps the form's messages until the condition holds or the time is up.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        ' The 10 ms sleep keeps the loop from spinning at full speed between pumps.
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        ' The condition is checked once more so that a condition met on the last pump still counts
        ' as met.
        Return condition()
    End Function

    ''' <summary>Lets a word message sent just before a click arrive, then counts the texts shown.</summary>
    Public Function Settle() As Integer
        ' The condition is never true, so this call just pumps messages for 0.1 seconds.
        WaitFor(Function() False, 0.1)
        Return Progress.Count
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is disposed before the form is closed, so no tick runs while the form is
        ' closing.
        boxCloser.Dispose()
        Form.Close()
    End Sub

End Class
