' Platzhalter für die SAPI-Sprachausgabe (COM "Microsoft Speech Object Library", SpeechLib.SpVoice),
' die es hier nicht gibt: der Text geht an espeak-ng (Debian), falls installiert, sonst geschieht nichts.
Namespace Global.SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        SVSFDefault = 0
        SVSFlagsAsync = 1
    End Enum

    Public Class SpVoice
        Private Const Programm As String = "/usr/bin/espeak-ng"

        ''' <summary>Spricht Text (SSML wird von espeak-ng mit -m ausgewertet); ohne SVSFlagsAsync wird gewartet.</summary>
        Public Function Speak(ByVal Text As String, Optional ByVal Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
            If Not IO.File.Exists(Programm) Then Return 0
            Dim psi As New Diagnostics.ProcessStartInfo(Programm, "-m -v de")
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            Dim p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
            p.StandardInput.BaseStream.Write(b, 0, b.Length)
            p.StandardInput.Close()
            If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) = 0 Then p.WaitForExit()
            Return 1
        End Function
    End Class

End Namespace
