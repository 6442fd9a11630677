' SpeechLib stand-in: the speech library the server speaks with is COM and not on this machine.
' Only the members Module1.SpeakToFileLocal calls are here; the speech itself is written to the
' WAV file by espeak-ng.

Public Enum SpeechStreamFileMode
    SSFMCreateForWrite = 3
End Enum

<Flags()> Public Enum SpeechVoiceSpeakFlags
    SVSFlagsAsync = 1
    SVSFIsXML = 8
End Enum

Public Interface ISpeechObjectToken
    Function GetDescription() As String
End Interface

Public Class SpAudioFormat
    Public Property Type As Integer
End Class

Public Class SpFileStream
    Public Property Format As SpAudioFormat
    Friend FileName As String

    Public Sub Open(ByVal FileName As String, ByVal FileMode As SpeechStreamFileMode, ByVal DoEvents As Boolean)
        Me.FileName = IO.Path.GetFullPath(FileName)
    End Sub

    Public Sub Close()
    End Sub
End Class

Public Class SpVoice
    Public Property Voice As ISpeechObjectToken
    Public Property AllowAudioOutputFormatChangesOnNextSet As Boolean
    Public Property AudioOutputStream As SpFileStream
    Public Property Volume As Integer = 100
    Private Speaking As Process

    Private Class VoiceToken
        Implements ISpeechObjectToken
        Public Name As String
        Public Function GetDescription() As String Implements ISpeechObjectToken.GetDescription
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' The voices espeak-ng lists (the fourth column of "espeak-ng --voices").
    ''' </summary>
    Public Function GetVoices() As List(Of ISpeechObjectToken)
        Dim voices As New List(Of ISpeechObjectToken)
        Dim p As Process = Process.Start(New ProcessStartInfo("espeak-ng", "--voices") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.StandardOutput.ReadLine()
        Do
            Dim cols() As String = Split(Trim(p.StandardOutput.ReadLine()), " ")
            If cols(0) = "" Then Exit Do
            cols = Array.FindAll(cols, Function(c) c <> "")
            voices.Add(New VoiceToken With {.Name = cols(3)})
        Loop
        Return voices
    End Function

    ''' <summary>
    ''' Speaks Text into the AudioOutputStream's file; with SVSFlagsAsync it returns at once and
    ''' WaitUntilDone waits for it.
    ''' </summary>
    Public Function Speak(ByVal Text As String, ByVal Flags As SpeechVoiceSpeakFlags) As Integer
        Dim args As String = "--stdin -a " & (Volume * 2).ToString & " -w """ & AudioOutputStream.FileName & """"
        If (Flags And SpeechVoiceSpeakFlags.SVSFIsXML) <> 0 Then args &= " -m"
        If Voice IsNot Nothing Then args &= " -v """ & Voice.GetDescription() & """"
        Speaking = Process.Start(New ProcessStartInfo("espeak-ng", args) With {.UseShellExecute = False, .RedirectStandardInput = True})
        Speaking.StandardInput.Write(Text)
        Speaking.StandardInput.Close()
        If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) = 0 Then Speaking.WaitForExit()
        Return 1
    End Function

    Public Function WaitUntilDone(ByVal msTimeout As Integer) As Boolean
        Return Speaking Is Nothing OrElse Speaking.WaitForExit(msTimeout)
    End Function
End Class
