' A WPF window that takes one audio or video file, by dialog or drag-and-drop, and uses FFmpeg to
' turn it into a 16 kHz mono 16-bit WAV in the application's base directory, with optional
' denoising. It then runs an external transcription runner on that WAV with the chosen model name.
' Runner output lines tagged WORD_DATA become WordItem entries in an observable list bound to the
' list box, and progress parsed from the error streams of both tools drives the progress bar.
' selectedFilePath links the steps: Start does nothing until it is set, and it seeds the default
' SRT name when the words are saved as numbered cues.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Public Class MainWindow

    ''' <summary>
    ''' Empty until a file is chosen; btnStart_Click ignores clicks while it is empty.
    ''' </summary>
    Private selectedFilePath As String = ""
    ''' <summary>
    ''' Set from ffprobe before each conversion and read by FFmpeg's stderr handler on a background
    ''' thread; it stays zero when ffprobe fails, and then no conversion progress is shown.
    ''' </summary>
    Private totalDuration As Double = 0

    ''' <summary>
    ''' Cleared at the start of each run and read in order when saving; because it is bound to the
    ''' list box, items are added only through Dispatcher.Invoke on the UI thread.
    ''' </summary>
    Public Property WordList As New ObservableCollection(Of WordItem)

    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, since WordListBox exists only after it.
        WordListBox.ItemsSource = WordList
    End Sub

#Region "ファイル選択"

    Private Sub btnSelectFile_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFile.Click

        ' A chosen file goes through the same SetSelectedFile path as a dropped one.
        Dim ofd As New OpenFileDialog() With {
            .Filter = "動画・音声ファイル|*.mp4;*.mov;*.avi;*.mkv;*.wmv;*.mp3;*.wav;*.flac"
        }

        If ofd.ShowDialog() = True Then
            SetSelectedFile(ofd.FileName)
        End If

    End Sub

    Private Sub DropArea_PreviewDragOver(sender As Object, e As DragEventArgs) Handles DropArea.PreviewDragOver
        ' Only file drops are accepted; marking the event handled with Copy shows a copy cursor,
        ' while other data keeps the default no-drop behaviour.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
            e.Handled = True
        End If
    End Sub

    Private Sub DropArea_Drop(sender As Object, e As DragEventArgs) Handles DropArea.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Length > 0 Then
                ' When several files are dropped, only the first is used.
                SetSelectedFile(files(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the window to its pre-run state: drop area shown, results hidden, save disabled
    ''' until a new transcription finishes; WordList itself is left until Start clears it.
    ''' </summary>
    Private Sub SetSelectedFile(filePath As String)
        selectedFilePath = filePath
        lblSelectedFile.Text = Path.GetFileName(selectedFilePath)
        btnStart.IsEnabled = True

        DropArea.Visibility = Visibility.Visible
        ResultArea.Visibility = Visibility.Collapsed
        lblStatus.Text = "準備完了。開始ボタンを押してください。"
        btnSaveSRT.IsEnabled = False
    End Sub
#End Region

    '保存ボタン押下
    Private Sub btnSaveSRT_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveSRT.Click
        ' The default name follows the input, so "clip.mp4" suggests "clip.srt".
        Dim sfd As New SaveFileDialog() With {
            .Filter = "SRTファイル|*.srt",
            .FileName = Path.GetFileNameWithoutExtension(selectedFilePath) & ".srt"
        }

        If sfd.ShowDialog() = True Then
            Dim sb As New StringBuilder()
            ' Each word becomes its own cue: a 1-based index, a time range line, the word, then a
            ' blank line.
            For i As Integer = 0 To WordList.Count - 1
                Dim item = WordList(i)
                sb.AppendLine((i + 1).ToString())
                sb.AppendLine($"{FormatSrtTime(item.StartTime)} --> {FormatSrtTime(item.EndTime)}")
                sb.AppendLine(item.Word)
                sb.AppendLine()
            Next
            ' Encoding.UTF8 makes File.WriteAllText write a byte order mark before the text.
            File.WriteAllText(sfd.FileName, sb.ToString(), Encoding.UTF8)
            MessageBox.Show("保存しました。")
        End If

    End Sub
    Private Function FormatSrtTime(sec As Double) As String
        Dim ts = TimeSpan.FromSeconds(sec)
        ' Hours come from the floored TotalHours, so times past a day do not wrap; 3725.5 seconds
        ' gives 01:02:05,500.
        Return $"{Math.Floor(ts.TotalHours):00}:{ts.Minutes:00}:{ts.Seconds:00},{ts.Milliseconds:000}"
    End Function

#Region "Whisper処理"
    ''' <summary>
    ''' Locks the buttons, clears old results, converts, then transcribes; a failure in either
    ''' awaited step lands in the Catch below.
    ''' </summary>
    Private Async Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        If Not String.IsNullOrEmpty(selectedFilePath) Then

            DropArea.Visibility = Visibility.Collapsed
            ResultArea.Visibility = Visibility.Visible
            btnSelectFile.IsEnabled = False
            btnStart.IsEnabled = False
            btnSaveSRT.IsEnabled = False
            WordList.Clear()
            pbProgress.Value = 0
            lblStatus.Text = "音声準備中..."

            ' Fixed output path, overwritten on each run because of -y.
            Dim mjokswavPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mjoks.wav")
            Dim ffmpegArgs As String
            ' IsChecked is a nullable Boolean; Nothing counts as unchecked here.
            If chkDenoise.IsChecked Then
                ' Both variants drop video and write 16-bit PCM at 16 kHz mono; this one also
                ' applies FFT denoising at a -20 dB noise floor, triples the volume and limits
                ' peaks to 0.9.
                ffmpegArgs = $"-y -i ""{selectedFilePath}"" -vn -acodec pcm_s16le -ar 16000 -ac 1 -af ""afftdn=nf=-20, volume=3, alimiter=limit=0.9"" ""{mjokswavPath}"""
            Else
                ffmpegArgs = $"-y -i ""{selectedFilePath}"" -vn -acodec pcm_s16le -ar 16000 -ac 1 ""{mjokswavPath}"""
            End If

            Try
                Await RunFfmpegWithProgress(ffmpegArgs)

                ' The combo item's Content text is passed verbatim as the model argument; with no
                ' selection the cast yields Nothing, and the resulting exception is caught below.
                Dim modelName = CType(cmbModel.SelectedItem, ComboBoxItem).Content.ToString()

                Await StartWhisperProcessAsync(mjokswavPath, modelName)
            Catch ex As Exception
                ' A program that cannot start, or a failed conversion, ends the run and gives the
                ' buttons back.
                lblStatus.Text = $"エラー: {ex.Message}"
                ' Save stays disabled, since no complete transcription exists.
                btnSelectFile.IsEnabled = True
                btnStart.IsEnabled = True
            End Try

        End If
    End Sub

    Private Async Function RunFfmpegWithProgress(args As String) As Task
        ' The duration is fetched first so the stderr handler can turn FFmpeg's time stamps into a
        ' percentage.
        totalDuration = Await GetDurationAsync(selectedFilePath)
        ' Task.Run keeps the blocking WaitForExit off the UI thread.
        Await Task.Run(Sub()
                           Using ffmpeg As New Process()
                               ffmpeg.StartInfo.FileName = "ffmpeg"
                               ffmpeg.StartInfo.Arguments = args
                               ffmpeg.StartInfo.CreateNoWindow = True
                               ffmpeg.StartInfo.UseShellExecute = False
                               ffmpeg.StartInfo.RedirectStandardError = True

                               AddHandler ffmpeg.ErrorDataReceived, Sub(s, e)
                                                                        If Not String.IsNullOrEmpty(e.Data) Then
                                                                            ' FFmpeg prints progress such as "time=00:01:30.50";
                                                                            ' at a total of 181 seconds that is 90.5 / 181, or
                                                                            ' 50 percent, capped at 100.
                                                                            Dim match = Regex.Match(e.Data, "time=(\d{2}:\d{2}:\d{2}\.\d+)")
                                                                            If match.Success AndAlso totalDuration > 0 Then
                                                                                Dim currentSeconds = TimeSpan.Parse(match.Groups(1).Value).TotalSeconds
                                                                                Dim percent = Math.Min(CInt((currentSeconds / totalDuration) * 100), 100)
                                                                                ' The handler runs on a background thread, so the
                                                                                ' bar is updated through the dispatcher.
                                                                                Dispatcher.Invoke(Sub() pbProgress.Value = percent)
                                                                            End If
                                                                        End If
                                                                    End Sub

                               ffmpeg.Start()
                               ffmpeg.BeginErrorReadLine()
                               ' The parameterless WaitForExit also waits for the redirected
                               ' stderr to drain, so every progress line is handled before the
                               ' exit code is checked.
                               ffmpeg.WaitForExit()
                               ' A file FFmpeg cannot decode must not leave the previous run's wav for
                               ' the runner.
                               If ffmpeg.ExitCode <> 0 Then Throw New InvalidOperationException($"音声の変換に失敗しました (終了コード {ffmpeg.ExitCode})")
                           End Using
                       End Sub)
    End Function

    Private Async Function StartWhisperProcessAsync(audioPath As String, modelName As String) As Task
        ' Runs on the UI thread, before work moves to Task.Run.
        lblStatus.Text = "文字起こし準備中..."

        Await Task.Run(Sub()
                           Using p As New Process()
                               p.StartInfo.FileName = "whisper_runner2.exe"
                               ' The audio path is quoted for spaces; the model name is passed
                               ' unquoted.
                               p.StartInfo.Arguments = $"""{audioPath}"" {modelName}"
                               p.StartInfo.CreateNoWindow = True
                               p.StartInfo.UseShellExecute = False
                               p.StartInfo.RedirectStandardOutput = True
                               p.StartInfo.RedirectStandardError = True

                               AddHandler p.OutputDataReceived, Sub(s, e)
                                                                    ' Expected form is WORD_DATA|start|end|word with
                                                                    ' invariant-culture seconds, so
                                                                    ' "WORD_DATA|1.25|1.70|hello" adds hello from 1.25
                                                                    ' to 1.70; text after a fourth "|" is dropped.
                                                                    If Not String.IsNullOrEmpty(e.Data) AndAlso e.Data.StartsWith("WORD_DATA|") Then
                                                                        Dim parts = e.Data.Split("|"c)
                                                                        Dispatcher.Invoke(Sub()
                                                                                              WordList.Add(New WordItem With {
                                                                                                           .StartTime = Double.Parse(parts(1), System.Globalization.CultureInfo.InvariantCulture),
                                                                                                           .EndTime = Double.Parse(parts(2), System.Globalization.CultureInfo.InvariantCulture),
                                                                                                           .Word = parts(3)
                                                                                                       })
                                                                                          End Sub)
                                                                    End If
                                                                End Sub

                               AddHandler p.ErrorDataReceived, Sub(s, e)
                                                                   If Not String.IsNullOrEmpty(e.Data) Then
                                                                       ' Captures the number before "%|" in a text progress
                                                                       ' bar, so a line containing " 45%|" sets the bar to
                                                                       ' 45.
                                                                       Dim m = Regex.Match(e.Data, "\s*(\d+)%\|")
                                                                       If m.Success Then
                                                                           Dim progress = Integer.Parse(m.Groups(1).Value)
                                                                           Dispatcher.Invoke(Sub()
                                                                                                 pbProgress.Value = progress
                                                                                                 lblStatus.Text = $"文字起こし中... {progress}%"
                                                                                             End Sub)
                                                                       End If
                                                                   End If
                                                               End Sub

                               p.Start()
                               p.BeginOutputReadLine()
                               p.BeginErrorReadLine()
                               p.WaitForExit()

                               ' Runs however the runner exited, so the status always reads
                               ' complete and save is enabled once the process ends.
                               Dispatcher.Invoke(Sub()
                                                     lblStatus.Text = "文字起こし完了"
                                                     btnSelectFile.IsEnabled = True
                                                     btnStart.IsEnabled = True
                                                     btnSaveSRT.IsEnabled = True
                                                 End Sub)
                           End Using
                       End Sub)
    End Function

    ''' <summary>
    ''' Returns zero whenever ffprobe cannot run or prints nothing numeric; every exception is
    ''' swallowed.
    ''' </summary>
    Private Async Function GetDurationAsync(path As String) As Task(Of Double)
        Dim duration As Double = 0
        Await Task.Run(Sub()
                           Try
                               Using p As New Process()
                                   p.StartInfo.FileName = "ffprobe"
                                   p.StartInfo.Arguments = $"-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 ""{path}"""
                                   p.StartInfo.RedirectStandardOutput = True
                                   p.StartInfo.UseShellExecute = False
                                   p.StartInfo.CreateNoWindow = True
                                   p.Start()
                                   ' Standard output is read to the end before WaitForExit so a
                                   ' full pipe cannot stall the process; output such as "N/A"
                                   ' fails TryParse and leaves zero.
                                   Double.TryParse(p.StandardOutput.ReadToEnd().Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, duration)
                                   p.WaitForExit()
                               End Using
                           Catch
                           End Try
                       End Sub)
        Return duration
    End Function
#End Region
End Class
