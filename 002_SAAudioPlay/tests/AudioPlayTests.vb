Imports System.IO
Imports System.Threading

''' <summary>
''' SA_AudioPlay's commands over TCP on 127.0.0.1:11051, from StartService.
''' </summary>
Public Class AudioPlayTests
    Implements IDisposable

    ''' <summary>
    ''' The user name is sent in lower case while the stored name is "Player", because names are
    ''' matched without case.
    ''' </summary>
    Private Const Login As String = "LOGIN player Secret" & vbCrLf

    ''' <summary>
    ''' xUnit runs this constructor before each Fact: it writes the login file beside the assembly,
    ''' then starts the service.
    ''' </summary>
    Public Sub New()
        Dim strAppPath As String = Path.GetDirectoryName(GetType(clsStoreData).Assembly.Location)
        File.WriteAllText(Path.Combine(strAppPath, "SAAPStoreData.xml"), _
            "<clsStoreData><UserName>Player</UserName><Password>Secret</Password></clsStoreData>")
        Assert.True(StartService())
        'the listener starts on its own thread
        Thread.Sleep(300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'let the service drop the closed clients
        Thread.Sleep(600)
    End Sub

    Private Shared Function WriteWave() As String
        'a tenth of a second of silence, 8 kHz mono 16 bit
        WriteWave = Path.Combine(Path.GetTempPath(), "saaudioplay-test.wav")
        Using Writer As New BinaryWriter(File.Create(WriteWave))
            ' The header gives a RIFF size of 36 + 1600, a 16-byte fmt chunk, format 1, one
            ' channel, 8000 Hz and a byte rate of 16000 = 8000 × 2. Then come a block align of 2
            ' and 16 bits. The 1600 data bytes are 800 samples, which is 0.1 s.
            Writer.Write("RIFF".ToCharArray) : Writer.Write(36 + 1600) : Writer.Write("WAVEfmt ".ToCharArray)
            Writer.Write(16) : Writer.Write(CShort(1)) : Writer.Write(CShort(1)) : Writer.Write(8000) : Writer.Write(16000)
            Writer.Write(CShort(2)) : Writer.Write(CShort(16)) : Writer.Write("data".ToCharArray) : Writer.Write(1600)
            Writer.Write(New Byte(1599) {})
        End Using
    End Function

    <Fact>
    Public Sub VerGivesTheVersion()
        Using Client As New Peer(LISTENPORT)
            Client.Send("VER" & vbCrLf)
            Assert.Equal("SA_AudioPlay Version 1.00" & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub LoginChecksUserNameWithoutCaseAndPasswordWithCase()
        Using Client As New Peer(LISTENPORT)
            Client.Send("LOGIN PLAYER Secret" & vbCrLf)
            Assert.Equal("Login Succeeded" & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
        ' Each login holds only for its own connection, so the second attempt opens a new one
        ' after the service has dropped the first.
        Thread.Sleep(600)
        Using Client As New Peer(LISTENPORT)
            Client.Send("LOGIN player secret" & vbCrLf)
            Assert.Equal("Login Failed" & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub PlayAudioAsksForLoginThenPlays()
        Dim strWave As String = WriteWave()
        Using Client As New Peer(LISTENPORT)
            Client.Send("PLAYAUDIO " & strWave & vbCrLf)
            ' Before login PLAYAUDIO is refused. After login the reply names the file being
            ' played.
            Assert.StartsWith("Error Please Login", Client.WaitFor(vbCrLf))
            Client.Send(Login)
            Client.WaitFor("Login Succeeded" & vbCrLf)
            Client.Send("PLAYAUDIO " & strWave & vbCrLf)
            Assert.Equal("Playing " & strWave & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub TextToSpeechAsksForLoginThenSpeaks()
        Using Client As New Peer(LISTENPORT)
            Client.Send("TEXTTOSPEECH hello there" & vbCrLf)
            Assert.StartsWith("Error Please Login", Client.WaitFor(vbCrLf))
            Client.Send(Login)
            Client.WaitFor("Login Succeeded" & vbCrLf)
            Client.Send("TEXTTOSPEECH hello there" & vbCrLf)
            Assert.Equal("Speaking hello there" & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandGivesError()
        Using Client As New Peer(LISTENPORT)
            Client.Send("PLAY" & vbCrLf)
            Assert.Equal("ERROR bad command" & vbCrLf, Client.WaitFor(vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub CommandsAreTakenWholeLines()
        Using Client As New Peer(LISTENPORT)
            ' "VE" has no line end, so nothing is answered. Once "R" and CR LF complete it, both
            ' VER lines are answered.
            Client.Send("VE")
            Assert.Equal("", Client.Quiet())
            Client.Send("R" & vbCrLf & "VER" & vbCrLf)
            Assert.Equal("SA_AudioPlay Version 1.00" & vbCrLf & "SA_AudioPlay Version 1.00" & vbCrLf, Client.Quiet())
        End Using
    End Sub

    <Fact>
    Public Sub PortInUseLeavesTheServerClosed()
        ' Busy holds 11052, so opening the server fails, and PortOpen reads False afterwards
        ' instead of throwing.
        Dim Busy As New Net.Sockets.TcpListener(Net.IPAddress.Any, 11052)
        Busy.Start()
        Try
            Dim Server As New clsTCPServer
            Server.PortInfo.PortSettings = "11052"
            Server.PortOpen = True
            Assert.False(Server.PortOpen)
        Finally
            Busy.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LoginCountsForItsOwnConnectionOnly()
        ' Only First logs in. Second, connected at the same time, is still asked to log in.
        Using First As New Peer(LISTENPORT), Second As New Peer(LISTENPORT)
            First.Send(Login)
            First.WaitFor("Login Succeeded" & vbCrLf)
            Second.Send("TEXTTOSPEECH hi" & vbCrLf)
            Second.WaitFor("Error Please Login")
            First.Send("TEXTTOSPEECH hi" & vbCrLf)
            First.WaitFor("Speaking hi" & vbCrLf)
        End Using
    End Sub

End Class
