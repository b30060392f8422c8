' Plays WAV files named by callers or by inline cues in message text, but only when the session
' allows sounds. Plain names are looked up beside the executable and in Assets folders. Voice
' sounds first try a male or female variant chosen from the session's voice, then a shared Sounds
' folder, then the plain lookup. Missing files and playback errors are ignored.
Imports System.IO
Imports System.Text.RegularExpressions

Public Module SoundHelper

    Private Const FemaleVoiceFolder As String = "Female"
    Private Const MaleVoiceFolder As String = "Male"
    ''' <summary>
    ''' Matches a cue like "{s ding}": "s", whitespace, then a name of letters, digits or
    ''' underscores, all in braces.
    ''' </summary>
    Private ReadOnly InlineSoundRegex As New Regex("\{s\s+([A-Za-z0-9_]+)\}", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Sub PlayNamedSound(session As UserSession, soundName As String, Optional waitForCompletion As Boolean = False)
        If session Is Nothing OrElse Not session.AllowSounds Then Exit Sub

        Dim resolvedPath As String = ResolveSoundPath(soundName)
        If String.IsNullOrWhiteSpace(resolvedPath) Then Exit Sub

        ' Background returns at once, while WaitToComplete blocks the calling thread until the
        ' sound ends; any exception, such as an unreadable file, is swallowed.
        Try
            If waitForCompletion Then
                My.Computer.Audio.Play(resolvedPath, AudioPlayMode.WaitToComplete)
            Else
                My.Computer.Audio.Play(resolvedPath, AudioPlayMode.Background)
            End If
        Catch
        End Try
    End Sub

    Public Sub PlayVoiceSound(session As UserSession, soundName As String, Optional waitForCompletion As Boolean = False)
        If session Is Nothing OrElse Not session.AllowSounds Then Exit Sub

        Dim resolvedPath As String = ResolveVoiceSoundPath(session, soundName)
        If String.IsNullOrWhiteSpace(resolvedPath) Then Exit Sub

        Try
            If waitForCompletion Then
                My.Computer.Audio.Play(resolvedPath, AudioPlayMode.WaitToComplete)
            Else
                My.Computer.Audio.Play(resolvedPath, AudioPlayMode.Background)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the name from the first cue and removes every cue from message, then trims it. For
    ''' example, "hi {s ding} {s pop}" becomes "hi" and returns "ding". Without a cue, message is
    ''' left unchanged.
    ''' </summary>
    Public Function ExtractInlineSoundCue(ByRef message As String) As String
        If String.IsNullOrWhiteSpace(message) Then Return String.Empty

        Dim match = InlineSoundRegex.Match(message)
        If Not match.Success Then Return String.Empty

        message = InlineSoundRegex.Replace(message, "").Trim()
        Return match.Groups(1).Value
    End Function

    Private Function ResolveSoundPath(soundName As String) As String
        If String.IsNullOrWhiteSpace(soundName) Then Return String.Empty

        Dim cleanName As String = soundName.Trim()
        ' Adds .wav only when it is missing, so "ding" and "ding.wav" resolve to the same file.
        If Not cleanName.EndsWith(".wav", StringComparison.CurrentCultureIgnoreCase) Then
            cleanName &= ".wav"
        End If

        ' Candidates are tried in order and the first existing file wins: the base directory, its
        ' Assets, the startup path, its Assets, then Assets in the startup folder's parent.
        Dim candidateFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, cleanName)
        If File.Exists(candidateFile) Then Return candidateFile

        candidateFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", cleanName)
        If File.Exists(candidateFile) Then Return candidateFile

        candidateFile = Path.Combine(System.Windows.Forms.Application.StartupPath, cleanName)
        If File.Exists(candidateFile) Then Return candidateFile

        candidateFile = Path.Combine(System.Windows.Forms.Application.StartupPath, "Assets", cleanName)
        If File.Exists(candidateFile) Then Return candidateFile

        candidateFile = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.StartupPath), "Assets", cleanName)
        If File.Exists(candidateFile) Then Return candidateFile

        Return String.Empty
    End Function

    Private Function ResolveVoiceSoundPath(session As UserSession, soundName As String) As String
        If String.IsNullOrWhiteSpace(soundName) Then Return String.Empty

        ' Any directory or extension is dropped from the name, so "Voice\hello.wav" becomes
        ' "hello".
        Dim cleanName As String = Path.GetFileNameWithoutExtension(soundName.Trim())
        Dim voiceFolder As String = GetVoiceFolderName(session)
        ' Variant files carry the voice's initial: with the male voice, "hello" looks for
        ' Sounds\Male\helloM.wav, otherwise Sounds\Female\helloF.wav.
        Dim voiceSuffix As String = If(voiceFolder.Equals(MaleVoiceFolder, StringComparison.CurrentCultureIgnoreCase), "M", "F")

        Dim candidateFiles As String() = {
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "Sounds", voiceFolder, cleanName & voiceSuffix & ".wav"),
            Path.Combine(System.Windows.Forms.Application.StartupPath, "Assets", "Sounds", voiceFolder, cleanName & voiceSuffix & ".wav"),
            Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.StartupPath), "Assets", "Sounds", voiceFolder, cleanName & voiceSuffix & ".wav"),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "Sounds", cleanName & ".wav"),
            Path.Combine(System.Windows.Forms.Application.StartupPath, "Assets", "Sounds", cleanName & ".wav"),
            Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.StartupPath), "Assets", "Sounds", cleanName & ".wav")
        }

        For Each candidateFile In candidateFiles
            If File.Exists(candidateFile) Then Return candidateFile
        Next

        ' Falls back to the plain lookup with the original name, which keeps any extension it had.
        Return ResolveSoundPath(soundName)
    End Function

    Private Function GetVoiceFolderName(session As UserSession) As String
        ' Any voice text starting with M, such as "Male" or "m", picks the male folder; blank or
        ' any other text picks female.
        If session IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(session.SoundVoice) AndAlso
           session.SoundVoice.Trim().StartsWith("M", StringComparison.CurrentCultureIgnoreCase) Then
            Return MaleVoiceFolder
        End If

        Return FemaleVoiceFolder
    End Function
End Module
