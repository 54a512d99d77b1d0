' Stand-in for the Whisper transcription runner whisper_runner2.exe: it recognizes no speech.
' It reports each voiced stretch of the wav file as a word named voice1, voice2, and so on.

Module Program

    Sub Main(args As String())
        ' args(1), the model name, is accepted and not used.
        Dim bytes = File.ReadAllBytes(args(0))

        ' FFmpeg writes a LIST chunk before data, so the chunks after the RIFF header are walked.
        Dim sampleRate = 16000
        Dim dataStart = 0
        Dim dataLength = 0
        Dim pos = 12
        Do
            Dim id = Encoding.ASCII.GetString(bytes, pos, 4)
            Dim size = BitConverter.ToInt32(bytes, pos + 4)
            If id = "fmt " Then sampleRate = BitConverter.ToInt32(bytes, pos + 12)
            If id = "data" Then
                dataStart = pos + 8
                dataLength = Math.Min(size, bytes.Length - dataStart)
                Exit Do
            End If
            ' Chunks are padded to an even length.
            pos += 8 + size + (size And 1)
        Loop

        ' 20 ms frames of 16-bit samples; a trailing part frame is left out.
        Dim frameSamples = sampleRate \ 50
        Dim frameSeconds = frameSamples / sampleRate
        Dim frameCount = (dataLength \ 2) \ frameSamples
        Dim levels(frameCount - 1) As Double
        Dim loudest As Double = 0
        For f = 0 To frameCount - 1
            Dim sum As Long = 0
            For k = 0 To frameSamples - 1
                ' As Integer, since Math.Abs of the Short -32768 overflows.
                sum += Math.Abs(CInt(BitConverter.ToInt16(bytes, dataStart + (f * frameSamples + k) * 2)))
            Next
            levels(f) = sum / frameSamples
            loudest = Math.Max(loudest, levels(f))
        Next

        ' A word is a run of voiced frames that ends at 0.2 s of unvoiced ones.
        Dim gapFrames = CInt(Math.Round(0.2 / frameSeconds))
        Dim wordCount = 0
        Dim wordStart = -1
        Dim lastVoiced = -1
        Dim lastPercent = -1
        For f = 0 To frameCount - 1
            If levels(f) > loudest / 10 Then
                If wordStart < 0 Then wordStart = f
                lastVoiced = f
            ElseIf wordStart >= 0 AndAlso f - lastVoiced >= gapFrames Then
                wordCount += 1
                WriteWord(wordCount, wordStart * frameSeconds, (lastVoiced + 1) * frameSeconds)
                wordStart = -1
            End If

            Dim percent = (f + 1) * 100 \ frameCount
            If percent <> lastPercent Then
                Console.Error.WriteLine($"{percent}%|")
                lastPercent = percent
            End If
        Next
        If wordStart >= 0 Then
            wordCount += 1
            WriteWord(wordCount, wordStart * frameSeconds, (lastVoiced + 1) * frameSeconds)
        End If
        If lastPercent < 100 Then Console.Error.WriteLine("100%|")
    End Sub

    Private Sub WriteWord(number As Integer, startSeconds As Double, endSeconds As Double)
        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "WORD_DATA|{0:0.00}|{1:0.00}|voice{2}", startSeconds, endSeconds, number))
    End Sub

End Module
