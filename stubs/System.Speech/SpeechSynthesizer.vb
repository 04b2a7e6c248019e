' Stand-in for the framework's System.Speech, which Mono lacks: only the member SA_AudioPlay
' calls. The speaking is done by Debian's espeak-ng.
Namespace Synthesis

    Public Class SpeechSynthesizer

        ''' <summary>
        ''' Hands the text to espeak-ng on its standard input and returns without waiting.
        ''' </summary>
        Public Sub SpeakAsync(ByVal textToSpeak As String)
            Dim StartInfo As New Diagnostics.ProcessStartInfo("espeak-ng", "--stdin")
            StartInfo.UseShellExecute = False
            StartInfo.RedirectStandardInput = True
            Dim Speaker As Diagnostics.Process = Diagnostics.Process.Start(StartInfo)
            Speaker.StandardInput.Write(textToSpeak)
            Speaker.StandardInput.Close()
        End Sub

    End Class

End Namespace
