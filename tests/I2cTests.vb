Imports System.IO
Imports Raltarex.Ftdi
Imports Xunit

''' <summary>
''' I2C jobs, driven as MainWindow and the I2C scanner drive them, against the libMPSSE stand-in,
''' whose slaves answer at &amp;H50 and &amp;H68.
''' </summary>
<Collection("Raltarex")>
Public Class I2cTests

    Private Shared Function OpenFirstChannel() As MpsseI2cNotify
        Assert.Equal(2, MpsseBase.GetNumI2cChannels())
        Dim dev As New MpsseI2cNotify(0, False)
        dev.OpenChannel()
        Assert.True(dev.IsOpened)
        Return dev
    End Function

    <Fact>
    Public Sub ScanFindsEveryAddressThatAnswers()
        Dim dev = OpenFirstChannel()
        Try
            dev.ScanI2cBus()
            TestSettings.WaitForLog(dev, "Done scanning bus")
            TestSettings.WaitFor(Function() dev.FoundI2cAddresses.Count = 2)
            Assert.Equal({"104", "80"}, dev.FoundI2cAddresses.OrderBy(Function(a) a))
        Finally
            dev.CloseChannel()
        End Try
    End Sub

    <Fact>
    Public Sub WrittenFileIsReadBackAndSaved()
        Dim dev = OpenFirstChannel()
        Try
            dev.Address = &H50
            ' The first byte of a write sets the slave's register pointer.
            Dim data = Enumerable.Range(1, 20).Select(Function(i) CByte(i)).ToArray()
            dev.FileToWrite = TestSettings.NewFile({CByte(&H10)}.Concat(data).ToArray())
            dev.BeginWrite()
            TestSettings.WaitForLog(dev, "Total bytes written: 21.")

            dev.AddCommand = True
            dev.Command = New List(Of Byte) From {&H10}
            dev.ReadBufferSize = data.Length
            dev.SaveReadToText = True
            dev.SaveReadToBin = True
            dev.BeginRead()
            TestSettings.WaitForLog(dev, "Saving to disk done.")
            Assert.Equal(data, dev.ReceivedBytes)
            Assert.Equal(data, File.ReadAllBytes(dev.FileToReadBin.FullName))
            ' Every line of BytesPerLine bytes starts with a line break.
            Dim text = String.Concat(data.Select(Function(b) b.ToString("X2") & " "))
            Assert.Equal(Environment.NewLine & text.Substring(0, 48) & Environment.NewLine & text.Substring(48), File.ReadAllText(dev.FileToReadTxt.FullName))
        Finally
            dev.CloseChannel()
            dev.FileToReadTxt.Delete()
            dev.FileToReadBin.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub AddressThatDoesNotAnswerIsReported()
        Dim dev = OpenFirstChannel()
        Try
            Assert.Equal(2, Assert.Throws(Of MpsseException)(Function() dev.Read(&H33, 1, MpsseI2c.I2C_TRANSFER_OPTIONS.START_BIT)).Status)
            dev.Address = &H33
            dev.BeginRead()
            ' The reader logs the failure and tries again until Read is pressed once more.
            TestSettings.WaitForLog(dev, "I2C_DeviceRead failed with FT_STATUS 2.")
            dev.BeginRead()
            TestSettings.WaitForLog(dev, "Total bytes read: 0.")
        Finally
            dev.CloseChannel()
        End Try
    End Sub

End Class
