Imports System.IO
Imports System.Reflection
Imports AppSettings
Imports Raltarex.Ftdi
Imports Xunit

''' <summary>
''' Configurations, scripts and start-up settings in the settings file, through the calls that
''' MainWindow, ConfigurationsWindow, ScriptScopeWindow and the Scripts panel make.
''' </summary>
<Collection("Raltarex")>
Public Class ConfigurationTests

    ''' <summary>
    ''' Saves every setting of a SPI configuration from one instance and loads it into another, so
    ''' the round trip covers lists and file paths as well as numbers.
    ''' </summary>
    <Fact>
    Public Sub SpiConfigurationIsSavedListedAndLoaded()
        ' Indexes 0 and 1 are separate instances; the only path between them is the saved
        ' configuration.
        Dim source As New MpsseSpiNotify(0) With {.ClockFrequency = 2000000, .SpiMode = 3, .MsbFirst = False,
            .AddCommand = True, .Command = New List(Of Byte) From {&H3, &H0}, .AddPreamble = True,
            .Preamble = New List(Of Byte) From {&HAA, &H55}, .FileToWrite = TestSettings.NewFile(1, 2, 3),
            .ReadCyclesCount = 4, .WriteBufferSize = 512}
        source.SaveConfiguration("Spi flash")
        Assert.Contains("Spi flash", ScriptRepository.GetScriptTitles(MpsseBase.DeviceWorkingMode.Spi, True))

        Dim target As New MpsseSpiNotify(1)
        ' Index 0 loads the first configuration stored under the title.
        target.LoadConfiguration("Spi flash", 0)
        ' The integers are compared as one array, so a mismatch shows all four values at once.
        Assert.Equal({2000000, 3, 4, 512}, {target.ClockFrequency, target.SpiMode, target.ReadCyclesCount, target.WriteBufferSize})
        Assert.False(target.MsbFirst)
        Assert.Equal(source.Command, target.Command)
        Assert.Equal(source.Preamble, target.Preamble)
        ' Compared by FullName, because two FileInfo instances are not equal by value.
        Assert.Equal(source.FileToWrite.FullName, target.FileToWrite.FullName)
    End Sub

    <Fact>
    Public Sub I2cConfigurationIsSavedAndLoaded()
        Dim source As New MpsseI2cNotify(0) With {.Speed = MpsseI2c.I2cSpeed.FAST_MODE, .Address = &H68, .StopBit = False,
            .AddCommand = True, .Command = New List(Of Byte) From {&H10}, .FileToWrite = TestSettings.NewFile(4)}
        source.SaveConfiguration("I2c clock")
        Assert.Contains("I2c clock", ScriptRepository.GetScriptTitles(MpsseBase.DeviceWorkingMode.I2c, True))

        Dim target As New MpsseI2cNotify(1)
        target.LoadConfiguration("I2c clock", 0)
        ' Speed compares to 400000 because FAST_MODE's value is its clock rate.
        Assert.Equal({400000, &H68}, {target.Speed, target.Address})
        Assert.False(target.StopBit)
        Assert.Equal(source.Command, target.Command)
        Assert.Equal(source.FileToWrite.FullName, target.FileToWrite.FullName)
    End Sub

    <Fact>
    Public Sub ConfigurationIsRenamedExportedDeletedAndImported()
        Dim mode = MpsseBase.DeviceWorkingMode.Spi
        Dim dev As New MpsseSpiNotify(0) With {.ClockFrequency = 500000}
        dev.SaveConfiguration("Eeprom")
        ' A title may hold an apostrophe.
        ScriptRepository.RenameScript("Eeprom", "Bob's sensor", mode)
        Assert.Contains("Bob's sensor", ScriptRepository.GetScriptTitles(mode, True))
        Assert.DoesNotContain("Eeprom", ScriptRepository.GetScriptTitles(mode, True))

        Dim exported = Path.Combine(TestSettings.Folder, "Sensor.json")
        ' The export is written to a file under TestSettings.Folder, and the title is then
        ' removed, so only the file can bring it back.
        ScriptRepository.ExportScript("Bob's sensor", exported)
        ScriptRepository.RemoveScript("Bob's sensor", mode)
        Assert.DoesNotContain("Bob's sensor", ScriptRepository.GetScriptTitles(mode, True))

        ' ImportScripts takes no mode, yet the title reappears under SPI, so the mode travels in
        ' the exported file.
        ScriptRepository.ImportScripts(exported)
        Assert.Contains("Bob's sensor", ScriptRepository.GetScriptTitles(mode, True))
        Dim loaded As New MpsseSpiNotify(1)
        loaded.LoadConfiguration("Bob's sensor", 0)
        ' 500000 shows that the step settings came back with the title, not only the name.
        Assert.Equal(500000, loaded.ClockFrequency)

        ' A taken title gets a suffix, and the caller (the script scope window) is handed it back.
        dev.SaveConfiguration("Eeprom")
        ' A variable rather than a literal is passed, so RenameScript can write the suffixed title
        ' back into it; with a literal argument the result would be lost.
        Dim newTitle = "Bob's sensor"
        ScriptRepository.RenameScript("Eeprom", newTitle, mode)
        ' The first free suffix for a taken title is #1.
        Assert.Equal("Bob's sensor #1", newTitle)
        Assert.NotNull(ScriptRepository.FindScript(newTitle, mode))
    End Sub

    ''' <summary>What AddCurrentConfigurationToScript does once its dialog is confirmed.</summary>
    Private Shared Sub AddStep(dev As MpsseBase, action As MpsseBase.ConfigActions, comment As String)
        ' The three step fields are set on the device before its configuration is copied into the
        ' script.
        dev.ConfigAction = action
        dev.ConfigDelay = 0
        dev.ConfigComment = comment
        ' scriptsCacheMonitor is a non-public instance field of MpsseSpiNotify, read by
        ' reflection. If it is renamed, GetField returns Nothing and the test fails with
        ' NullReferenceException.
        Dim monitor = CType(GetType(MpsseSpiNotify).GetField("scriptsCacheMonitor", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dev), ScriptRepository)
        ' Because of this CType, the helper accepts only MpsseSpiNotify even though its parameter
        ' is MpsseBase.
        monitor.AddSpiToScript(dev.CurrentScript.Title, CType(dev, MpsseSpiNotify))
    End Sub

    <Fact>
    Public Sub ScriptStepsRunInOrderAndAreMovedAndRemoved()
        Dim mode = MpsseBase.DeviceWorkingMode.Spi
        Dim dev As New MpsseSpiNotify(0)
        ' Channel 0 is opened for real transfers; the Finally closes it and deletes the saved file
        ' even when an assert fails.
        dev.OpenChannel()
        Try
            dev.CreateNewScript("Loopback")
            ' The script selector lists the mode's scripts; the one chosen becomes CurrentScript.
            dev.CurrentScript = ScriptRepository.GetScripts(mode, False).Single(Function(s) s.Title = "Loopback")
            dev.FileToWrite = TestSettings.NewFile(&H11, &H22, &H33)
            ' ReadBufferSize 3 matches the three bytes written. It is set before both AddStep
            ' calls, so both steps carry it.
            dev.ReadBufferSize = 3
            AddStep(dev, MpsseBase.ConfigActions.Write, "send")
            ' Each step stores the device settings as they stand when it is added, so clearing
            ' FileToWrite and setting SaveReadToBin here affects only the second step.
            dev.FileToWrite = Nothing
            dev.SaveReadToBin = True
            AddStep(dev, MpsseBase.ConfigActions.Read, "receive")
            Assert.Equal(2, dev.CurrentScript.Configs.Length)

            dev.RunScript()
            ' The asserts expect the three bytes written by the first step to come back from the
            ' second, the last read.
            Assert.Equal(New Byte() {&H11, &H22, &H33}, dev.ReceivedBytes)
            ' What the script read is saved once it has run.
            TestSettings.WaitFor(Function() Not dev.IsSaving)
            ' The bin file is named after channel 0's serial number.
            Assert.Equal(New Byte() {&H11, &H22, &H33}, File.ReadAllBytes(dev.FileToReadBin.FullName))

            ' MoveCommandDown, MoveCommandUp and RemoveCommand are instance methods, so a new
            ' ScriptRepository is made; the step order is read back through the shared FindScript.
            Dim scope As New ScriptRepository
            ' A lambda, so each call reads the script again and sees the latest order.
            Dim comments = Function() ScriptRepository.FindScript("Loopback", mode).Configs.Select(Function(c) c.ConfigComment).ToArray()
            ' Moving step 0 down swaps it with step 1; moving step 1 up swaps them back.
            scope.MoveCommandDown("Loopback", mode, 0)
            Assert.Equal({"receive", "send"}, comments())
            scope.MoveCommandUp("Loopback", mode, 1)
            Assert.Equal({"send", "receive"}, comments())
            scope.RemoveCommand("Loopback", mode, 0)
            Assert.Equal({"receive"}, comments())
        Finally
            dev.CloseChannel()
            ' FileInfo.Delete does not throw for a missing file, so this cleanup also works when
            ' nothing was saved.
            dev.FileToReadBin.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub I2cScriptWritesThenReadsTheSlave()
        Dim mode = MpsseBase.DeviceWorkingMode.I2c
        Dim dev As New MpsseI2cNotify(0) With {.Address = &H50}
        dev.OpenChannel()
        Try
            ' Index -1: these instances only hold step settings and never touch a device.
            Dim stepToWrite As New MpsseI2cNotify(-1) With {.Address = &H50, .FileToWrite = TestSettings.NewFile(&H20, &H7, &H8),
                .ConfigAction = MpsseBase.ConfigActions.Write}
            ' Each read step saves what it read; the first save is done before the second read.
            Dim stepToRead As New MpsseI2cNotify(-1) With {.Address = &H50, .AddCommand = True, .Command = New List(Of Byte) From {&H20},
                .ReadBufferSize = 2, .ConfigAction = MpsseBase.ConfigActions.Read, .SaveReadToBin = True, .ConfigDelay = 300}
            ' The same read step is listed twice, so the script reads twice and saves both reads
            ' one after the other.
            ScriptRepository.AddI2cScript("Slave memory", {stepToWrite, stepToRead, stepToRead})
            dev.CurrentScript = ScriptRepository.GetScripts(mode, False).Single(Function(s) s.Title = "Slave memory")
            dev.RunScript()
            ' The write step sends &H20, &H07, &H08. Each read step sends &H20 and reads two
            ' bytes, and the asserts expect &H07, &H08 back.
            Assert.Equal(New Byte() {&H7, &H8}, dev.ReceivedBytes)
            TestSettings.WaitFor(Function() Not dev.IsSaving)
            ' Four bytes: the bin file holds both reads, &H07 &H08 twice.
            Assert.Equal(New Byte() {&H7, &H8, &H7, &H8}, File.ReadAllBytes(dev.FileToReadBin.FullName))
        Finally
            dev.CloseChannel()
            dev.FileToReadBin.Delete()
        End Try
    End Sub

    ''' <summary>A script run on a channel that is not open: every step reports why it failed.</summary>
    <Fact>
    Public Sub ScriptStepsThatFailAreLogged()
        ' Channel 0 is never opened, so every transfer passes a zero handle and fails.
        Dim spi As New MpsseSpiNotify(0)
        ' WriteRead makes the single step both write and read, so both failures are expected.
        ScriptRepository.AddSpiScript("Closed spi", {New MpsseSpiNotify(-1) With {.FileToWrite = TestSettings.NewFile(1),
            .ConfigAction = MpsseBase.ConfigActions.WriteRead}})
        spi.CurrentScript = ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.Spi).Single(Function(s) s.Title = "Closed spi")
        spi.RunScript()
        ' The read is still attempted after the write has failed, so a failed call does not end
        ' the step. The texts match MpsseException's message, which starts with the function name.
        Assert.Contains(spi.LogRecords, Function(r) r.TextRecord.Contains("SPI_Write failed"))
        Assert.Contains(spi.LogRecords, Function(r) r.TextRecord.Contains("SPI_Read failed"))

        Dim i2c As New MpsseI2cNotify(0)
        ScriptRepository.AddI2cScript("Closed i2c", {New MpsseI2cNotify(-1) With {.Address = &H50, .FileToWrite = TestSettings.NewFile(1),
            .ConfigAction = MpsseBase.ConfigActions.WriteRead}})
        i2c.CurrentScript = ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.I2c).Single(Function(s) s.Title = "Closed i2c")
        i2c.RunScript()
        Assert.Contains(i2c.LogRecords, Function(r) r.TextRecord.Contains("I2C_DeviceWrite failed"))
        Assert.Contains(i2c.LogRecords, Function(r) r.TextRecord.Contains("I2C_DeviceRead failed"))
    End Sub

    <Fact>
    Public Sub StartupAndWorkingModesAreReadBack()
        ' The two modes are stored separately: setting the startup mode back to Standard leaves
        ' the working mode at I2c.
        ScriptRepository.SetStartupMode(ScriptRepository.StartupMode.Custom)
        ScriptRepository.SetDefaultWorkingMode(MpsseBase.DeviceWorkingMode.I2c)
        Assert.Equal(ScriptRepository.StartupMode.Custom, ScriptRepository.GetStartupMode())
        Assert.Equal(MpsseBase.DeviceWorkingMode.I2c, ScriptRepository.GetDefaultWorkingMode())
        ScriptRepository.SetStartupMode(ScriptRepository.StartupMode.Standard)
        Assert.Equal(ScriptRepository.StartupMode.Standard, ScriptRepository.GetStartupMode())
        Assert.Equal(MpsseBase.DeviceWorkingMode.I2c, ScriptRepository.GetDefaultWorkingMode())
    End Sub

    ''' <summary>The user folder and language.ini of the start, Help, How-to and About texts.</summary>
    <Fact>
    Public Sub DataThatTheStartAndHelpReadIsInTheResources()
        ' Each resource is checked only for being present or for holding a marker string, read as
        ' UTF-8.
        Assert.Equal("user", Global.Raltarex.My.Resources.DefaultDb)
        Assert.Contains("Code=DE", Text.Encoding.UTF8.GetString(Global.Raltarex.My.Resources.icon))
        Assert.Contains("Code=EN", Text.Encoding.UTF8.GetString(Global.Raltarex.My.Resources.logoSmall))
        Assert.NotEmpty(Global.Raltarex.My.Resources.dbFile1)
        Assert.NotEmpty(Global.Raltarex.My.Resources.dbFile0)
        Assert.NotEmpty(Global.Raltarex.My.Resources.ScriptHelloWorld)
    End Sub

    <Fact>
    Public Sub ScriptTitlesAndHexTextAreChecked()
        Dim mode = MpsseBase.DeviceWorkingMode.Spi
        Dim dev As New MpsseSpiNotify(0)
        Dim before = ScriptRepository.GetScriptTitles(mode, False)
        ' A title of only spaces adds nothing; the title list stays the same.
        dev.CreateNewScript("   ")
        Assert.Equal(before, ScriptRepository.GetScriptTitles(mode, False))

        dev.CreateNewScript("Twin")
        ' The second "Twin" becomes "Twin #1".
        dev.CreateNewScript("Twin")
        Assert.Contains("Twin #1", ScriptRepository.GetScriptTitles(mode, False))
        ' Only the title and its numbered copies count, and a removed copy's number is not reused.
        dev.CreateNewScript("Twinkle")
        dev.CreateNewScript("Twin")
        ScriptRepository.RemoveScript("Twin", mode)
        ' Trace: Twin, Twin #1, Twinkle, then Twin #2. After the plain "Twin" is removed, a new
        ' one still becomes "Twin #3", one past the highest copy, instead of taking the free plain
        ' title. Twinkle is never counted as a copy.
        dev.CreateNewScript("Twin")
        ' The filter also keeps Twinkle. The expected order puts it last, after "Twin #3", so
        ' titles come back sorted rather than in creation order.
        Assert.Equal({"Twin #1", "Twin #2", "Twin #3", "Twinkle"},
                     ScriptRepository.GetScriptTitles(mode, False).Where(Function(t) t.StartsWith("Twin")))

        ' Pairs are separated by "-", and a pair that is not hex, such as ZZ, throws
        ' FormatException.
        Assert.Throws(Of FormatException)(Function() ScriptRepository.HexToBytes("0A-ZZ"))
    End Sub

End Class
