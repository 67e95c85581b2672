Imports System.IO
Imports System.Runtime.CompilerServices
Imports Xunit

''' <summary>
''' Points the settings folder at a new temporary folder before the program's code first reads
''' it, and leaves there the settings file that the program's first start writes.
''' </summary>
Public Class TestSettings
    Implements IDisposable
    Public Shared ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "raltarex-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
        WriteFirstSettingsFile()
    End Sub

    ''' <summary>
    ''' Kept out of the constructor: Mono may set ScriptRepository's fields up as soon as a method
    ''' that reads them is compiled, which would be before the folder is moved.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub WriteFirstSettingsFile()
        File.WriteAllText(AppSettings.ScriptRepository.ScriptFile.FullName,
                          "<!-- Language code for user interface. Valid are DE and EN -->" & vbCrLf &
                          "<!-- Applies only when locale is not DE or EN -->" & vbCrLf & "<Settings />" & vbCrLf,
                          Text.Encoding.Unicode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.ElapsedMilliseconds > 10000 Then Throw New TimeoutException()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Waits for a log record with the text; workers log when they are done.</summary>
    Public Shared Sub WaitForLog(dev As Ftdi.MpsseBase, text As String)
        WaitFor(Function()
                    SyncLock dev.LogRecords
                        Return dev.LogRecords.Any(Function(r) r.TextRecord.Contains(text))
                    End SyncLock
                End Function)
    End Sub

    Public Shared Function NewFile(ParamArray bytes As Byte()) As FileInfo
        Dim fileName = Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".bin")
        File.WriteAllBytes(fileName, bytes)
        Return New FileInfo(fileName)
    End Function
End Class

<CollectionDefinition("Raltarex")>
Public Class RaltarexCollection
    Implements ICollectionFixture(Of TestSettings)
End Class
