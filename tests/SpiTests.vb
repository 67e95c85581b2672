Imports System.IO
Imports Raltarex.Ftdi
Imports Xunit

''' <summary>
''' SPI jobs, driven as MainWindow drives them, against the libMPSSE stand-in.
''' </summary>
<Collection("Raltarex")>
Public Class SpiTests

    ''' <summary>Counts the channels and makes the first as BwScanDevices_DoWork does, then opens it.</summary>
    Private Shared Function OpenFirstChannel() As MpsseSpiNotify
        Assert.Equal(2, MpsseBase.GetNumSpiChannels())
        Dim dev As New MpsseSpiNotify(0, False)
        dev.OpenChannel()
        Assert.True(dev.IsOpened)
        Return dev
    End Function

    ''' <summary>
    ''' Write blocks until the worker logs its closing text, so a read or file check that follows
    ''' sees every written byte already sent.
    ''' </summary>
    Private Shared Sub Write(dev As MpsseSpiNotify)
        dev.BeginWrite()
        TestSettings.WaitForLog(dev, "bytes were written.")
    End Sub

    ''' <summary>
    ''' ReadBufferSize is set before BeginRead so the job reads exactly size bytes. The extra wait
    ''' on IsSaving is needed because saving to disk can still be running after "bytes were read."
    ''' is logged.
    ''' </summary>
    Private Shared Sub Read(dev As MpsseSpiNotify, size As Integer)
        dev.ReadBufferSize = size
        dev.BeginRead()
        TestSettings.WaitForLog(dev, "bytes were read.")
        TestSettings.WaitFor(Function() Not dev.IsSaving)
    End Sub

    <Fact>
    Public Sub WrittenPreambleAndFileAreReadBackAndSaved()
        Dim dev = OpenFirstChannel()
        Try
            ' Gives 11, 22, … 220; the largest, 20 × 11, still fits in a byte, so CByte never
            ' overflows.
            Dim data = Enumerable.Range(1, 20).Select(Function(i) CByte(i * 11)).ToArray()
            dev.FileToWrite = TestSettings.NewFile(data)
            dev.AddPreamble = True
            dev.Preamble = New List(Of Byte) From {&H7E, &H7E, &H7E}
            ' Set below the 23 bytes sent, which are 3 preamble bytes plus the 20 file bytes.
            dev.WriteBufferSize = 8
            Write(dev)
            ' A write alone produces no text file; only a read with SaveReadToText set does.
            Assert.False(dev.FileToReadTxt.Exists)
            dev.SaveReadToText = True
            dev.SaveReadToBin = True
            ' Reads back all 23 bytes, preamble first.
            Read(dev, 23)

            Dim expected = {CByte(&H7E), CByte(&H7E), CByte(&H7E)}.Concat(data).ToArray()
            Assert.Equal(expected, dev.ReceivedBytes)
            Assert.Equal(expected, File.ReadAllBytes(dev.FileToReadBin.FullName))
            Dim lines = File.ReadAllLines(dev.FileToReadTxt.FullName)
            Assert.Equal(2, lines.Length)
            ' Sixteen bytes per line here, each as two hex digits and a space, so the first line
            ' is 48 characters.
            Assert.Equal(String.Concat(expected.Take(16).Select(Function(b) b.ToString("X2") & " ")), lines(0))
            ' The last line holds only the bytes that were read.
            Assert.Equal(String.Concat(expected.Skip(16).Select(Function(b) b.ToString("X2") & " ")), lines(1))
        Finally
            dev.CloseChannel()
            ' Deleted in Finally so an assert that fails still leaves no read files behind.
            dev.FileToReadTxt.Delete()
            dev.FileToReadBin.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub CommandIsSentBeforeTheRead()
        Dim dev = OpenFirstChannel()
        Try
            dev.AddCommand = True
            dev.Command = New List(Of Byte) From {&H9F}
            ' The received data window follows this event.
            Dim sender As Object = Nothing
            ' The handler keeps the sender so the test can check that the event is raised with dev
            ' itself.
            AddHandler dev.BytesReceived, Sub(s, e) sender = s
            ' With a one-byte command, a 3-byte read yields the echoed &H9F and then two filler
            ' bytes.
            Read(dev, 3)
            ' The stand-in's slave gives back what it was sent, then &HFF.
            Assert.Equal(New Byte() {&H9F, &HFF, &HFF}, dev.ReceivedBytes)
            Assert.Same(dev, sender)
        Finally
            dev.CloseChannel()
        End Try
    End Sub

    <Fact>
    Public Sub LsbFirstReversesTheBitsOnTheWire()
        Dim dev = OpenFirstChannel()
        Try
            ' Writing LSB first and reading MSB first shows the reversal: &H01 becomes &H80, &H02
            ' becomes &H40, and &HF0 becomes &H0F.
            dev.MsbFirst = False
            dev.FileToWrite = TestSettings.NewFile(&H1, &H2, &HF0)
            Write(dev)
            dev.MsbFirst = True
            Read(dev, 3)
            Assert.Equal(New Byte() {&H80, &H40, &HF}, dev.ReceivedBytes)
            ' ReceivedBytes changes with MsbFirst without a new read, so the property applies the
            ' current bit order to the stored bytes.
            dev.MsbFirst = False
            Assert.Equal(New Byte() {&H1, &H2, &HF0}, dev.ReceivedBytes)
        Finally
            dev.CloseChannel()
        End Try
    End Sub

    <Fact>
    Public Sub GpioValueWrittenIsReadBack()
        Dim dev = OpenFirstChannel()
        Try
            dev.WriteGpio(&HFF, &H5A)
            Assert.Equal(CByte(&H5A), dev.ReadGpio())
        Finally
            ' Closed here, before the check after the block, which needs a channel without a
            ' handle.
            dev.CloseChannel()
        End Try
        ' A closed channel has no handle, so libMPSSE refuses it.
        Assert.Equal(1, Assert.Throws(Of MpsseException)(Function() dev.ReadGpio()).Status)
    End Sub

    <Fact>
    Public Sub GeneratorSendsTheCountedPulses()
        Dim dev = OpenFirstChannel()
        Try
            dev.GeneratorPulsesCount = 3
            dev.StartGenerator()
            TestSettings.WaitForLog(dev, "generating was stopped.")
            ' 31 is one past the 3 × 10 pulse bytes; that extra byte comes back as &HFF.
            Read(dev, 31)
            ' Duty cycle 0.5 over a 10-byte pulse: five bytes high, five low.
            Dim pulse = {&HFF, &HFF, &HFF, &HFF, &HFF, 0, 0, 0, 0, 0}.Select(Function(b) CByte(b))
            Assert.Equal(pulse.Concat(pulse).Concat(pulse).Concat({CByte(&HFF)}).ToArray(), dev.ReceivedBytes)
        Finally
            dev.CloseChannel()
        End Try
    End Sub

    <Fact>
    Public Sub LogKeepsTheNewestRecordsUntilCleared()
        ' Channel -1 is never opened; logging needs no channel.
        Dim dev As New MpsseSpiNotify(-1)
        Dim kept = MpsseBase.LogMaxSize
        ' LogMaxSize is shared, so its value is kept and restored in Finally to leave other tests
        ' in the collection unaffected.
        MpsseBase.LogMaxSize = 3
        Try
            For i = 1 To 5
                dev.Log($"record {i}")
            Next
            ' Five records with a cap of 3 keep only the newest three. Substring(9) skips the nine
            ' characters that precede the logged text.
            Assert.Equal({"record 3", "record 4", "record 5"}, dev.LogRecords.Select(Function(r) r.TextRecord.Substring(9)))
            dev.ClearLog()
            Assert.Empty(dev.LogRecords)
        Finally
            MpsseBase.LogMaxSize = kept
        End Try
    End Sub

    <Fact>
    Public Sub ChannelThatDoesNotExistIsNotFound()
        ' Only channels 0 and 1 exist, so index 2 fails with status 2.
        Assert.Equal(2, Assert.Throws(Of MpsseException)(Function() MpsseSpi.GetChannelInfo(2)).Status)
        ' Channel 1 is held open here so the second instance meets a channel already in use.
        Dim dev As New MpsseSpiNotify(1)
        dev.OpenChannel()
        Try
            ' A second open of the same channel is refused and only logged.
            Dim again As New MpsseSpiNotify(1)
            again.OpenChannel()
            Assert.False(again.IsOpened)
            Assert.Contains(again.LogRecords, Function(r) r.TextRecord.Contains("Opening channel failed"))
        Finally
            ' Only dev is closed; again never opened.
            dev.CloseChannel()
        End Try
    End Sub

End Class
