Imports APDUSimulator

Public Class LogTests
    Private ReadOnly Logged As New List(Of String)
    Private ReadOnly Log As New WelroVoLog

    ''' <summary>
    ''' The three output buffers are reached through the type rather than the instance, so they are
    ''' shared. Each test empties them first, or text from an earlier test would pass or break the
    ''' EndsWith and length checks.
    ''' </summary>
    Public Sub New()
        WelroVoLog.InfoOutput.Clear()
        WelroVoLog.DebugOutput.Clear()
        WelroVoLog.ErrorOutput.Clear()
    End Sub

    Private Sub OnLog(e As String)
        Logged.Add(e)
    End Sub

    <Fact>
    Public Sub InfoFillsInfoAndDebugAndRaisesOnLogTwice()
        ' OnLog is a shared event, so the handler is removed before asserting. A handler left
        ' attached would keep adding later tests' entries to this list.
        AddHandler WelroVoLog.OnLog, AddressOf OnLog
        Log.Info("card {0}", "7")
        RemoveHandler WelroVoLog.OnLog, AddressOf OnLog
        ' Info formats its arguments before logging. It is expected to raise OnLog twice, once for
        ' each of the two buffers it writes.
        Assert.Equal({"card 7", "card 7"}, Logged)
        Assert.EndsWith(": card 7" & Environment.NewLine, WelroVoLog.InfoOutput.ToString())
        Assert.EndsWith(": card 7" & Environment.NewLine, WelroVoLog.DebugOutput.ToString())
    End Sub

    <Fact>
    Public Sub ErrorAndDebugFillTheirOwnBuffers()
        AddHandler WelroVoLog.OnLog, AddressOf OnLog
        Log.Error("no reader")
        Log.Debug("select app")
        RemoveHandler WelroVoLog.OnLog, AddressOf OnLog
        Assert.Equal({"no reader", "select app"}, Logged)
        Assert.EndsWith(": no reader" & Environment.NewLine, WelroVoLog.ErrorOutput.ToString())
        Assert.EndsWith(": select app" & Environment.NewLine, WelroVoLog.DebugOutput.ToString())
        Assert.Equal("", WelroVoLog.InfoOutput.ToString())
    End Sub

    <Fact>
    Public Sub BuffersClearPastTheirThresholds()
        Dim lengths As New List(Of Integer), infoLengths As New List(Of Integer)
        For i = 1 To 10
            Log.Error("entry number " & i)
            lengths.Add(WelroVoLog.ErrorOutput.Length)
            Log.Info("entry number " & i)
            infoLengths.Add(WelroVoLog.InfoOutput.Length)
        Next
        ' Each reading is taken right after a write, so a 0 shows that a buffer was emptied once
        ' it passed its limit. The largest reading, between 151 and 200, bounds that limit, and
        ' the equal sequences show that info clears by the same rule as error.
        Assert.Contains(0, lengths)
        Assert.InRange(lengths.Max(), 151, 200)
        Assert.Equal(lengths, infoLengths)
    End Sub

    <Fact>
    Public Sub FlushClearsOnlyBuffersShorterThan200()
        ' Exactly 200 characters puts the debug buffer at the limit, so Flush must leave it alone
        ' while it empties the shorter error buffer. Fatal is expected to write to neither buffer.
        WelroVoLog.DebugOutput.Append("d"c, 200)
        Log.Error("kept until flush")
        Log.Fatal("nothing happens")
        Assert.Contains("kept until flush", WelroVoLog.ErrorOutput.ToString())
        Assert.DoesNotContain("nothing happens", WelroVoLog.ErrorOutput.ToString() & WelroVoLog.DebugOutput.ToString())
        Log.Flush()
        Assert.Equal("", WelroVoLog.ErrorOutput.ToString())
        Assert.Equal(200, WelroVoLog.DebugOutput.Length)
    End Sub
End Class
