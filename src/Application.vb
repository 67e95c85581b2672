' Reads startup settings, prepares resource files at launch, and logs unhandled UI exceptions. The
' startup handler must call ReadLanguage before InitializeResourceData, because the latter chooses
' its embedded data from the shared Variant field that ReadLanguage may overwrite. IsFileValid
' lets InitializeResourceData skip rewriting an unchanged file. The error handler appends details
' to errors.txt under the user's application data folder, then shows them in a message box.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Public Class Application
    ''' <summary>
    ''' Keeps this default unless the settings file already exists and GetStartupMode returns
    ''' without throwing.
    ''' </summary>
    Friend Shared [Variant] As AppSettings.ScriptRepository.StartupMode = AppSettings.ScriptRepository.StartupMode.German
    Friend Shared WorkingMode As Ftdi.MpsseBase.DeviceWorkingMode = Ftdi.MpsseBase.DeviceWorkingMode.Spi

    Private Sub OnApplicationStartup(sender As Object, e As System.Windows.StartupEventArgs)
        ' Order matters: InitializeResourceData reads the Variant that ReadLanguage sets.
        ReadLanguage()
        InitializeResourceData()
    End Sub

    Private Sub ReadLanguage()
        Try
            ' The new file holds only comments and an empty Settings root, so nothing is read back
            ' on this run.
            If Not AppSettings.ScriptRepository.ScriptFile.Exists Then
                Using fs = AppSettings.ScriptRepository.ScriptFile.Create()
                    Using sw As New StreamWriter(fs, Text.Encoding.Unicode)
                        sw.WriteLine("<!-- Language code for user interface. Valid are DE and EN -->")
                        sw.WriteLine("<!-- Applies only when locale is not DE or EN -->")
                        sw.WriteLine("<Settings />")
                    End Using
                End Using
            Else
                ' Any exception is swallowed, so if GetDefaultWorkingMode throws, the new Variant
                ' stays but WorkingMode keeps its Spi default.
                [Variant] = AppSettings.ScriptRepository.GetStartupMode()
                WorkingMode = AppSettings.ScriptRepository.GetDefaultWorkingMode()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub InitializeResourceData()
        Try
            ' A failure here is swallowed so the language file step below still runs.
            If Directory.Exists(My.Resources.DefaultDb()) = False Then IO.Directory.CreateDirectory(My.Resources.DefaultDb())
        Catch ex As Exception
        End Try

        ' This relative path resolves against the process working directory.
        Dim LanguageFileName As New FileInfo("user\language.ini")
        Try
            Dim ByteData As Byte() = Nothing
            ' German uses the icon resource and English uses logoSmall; any other value leaves
            ' ByteData as Nothing.
            Select Case [Variant]
                Case AppSettings.ScriptRepository.StartupMode.German
                    ByteData = My.Resources.icon()
                Case AppSettings.ScriptRepository.StartupMode.English
                    ByteData = My.Resources.logoSmall()
            End Select
            ' The file is rewritten only when its content differs from the embedded data, so an
            ' identical copy is left untouched.
            ' Standard and Custom carry no language data, so the file is left as it is.
            If ByteData IsNot Nothing AndAlso Not IsFileValid(LanguageFileName, ByteData) Then
                ' File.Create truncates an existing file, so no old bytes remain when the new data
                ' is shorter.
                Using bw As New BinaryWriter(File.Create("user\language.ini"))
                    bw.Write(ByteData)
                End Using
            End If
        Catch ex As Exception
            ' The error is only shown; startup continues afterwards.
            MessageBox.Show(ex.Message, String.Format("fehler beim überspielen von Laufwerk {0}", LanguageFileName.Name), MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Function IsFileValid(FileInfo As FileInfo, ByteData As Byte()) As Boolean
        ' Sizes are compared first, so bytes are read only when the lengths match. True only if
        ' the file exists and every byte matches.
        If FileInfo.Exists AndAlso FileInfo.Length = ByteData.Count Then
            Using fs As New FileStream(FileInfo.FullName, FileMode.Open)
                Using br As New BinaryReader(fs)
                    ' For 3 bytes of data against a 3-byte file that differs at index 1, this
                    ' returns False after reading two bytes.
                    For i = 0 To ByteData.Count - 1
                        If ByteData(i) <> br.ReadByte() Then Return False
                    Next
                End Using
            End Using
            Return True
        End If
        Return False
    End Function

    Private Sub OnApplicationDispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        Dim fn = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "errors.txt")
        Try
            ' The True argument opens the file for appending, so each error is added after earlier
            ' ones.
            Using sw As New StreamWriter(fn, True)
                sw.WriteLine(DateTime.Now)
                sw.WriteLine(String.Format("Application error {0}", sender))
                sw.WriteLine(String.Format("Message: {0}", e.Exception.Message))
                sw.WriteLine(e.Exception.ToString())
                sw.WriteLine()
            End Using
            ' This is inside the Try, so if writing the log throws, the message box is never
            ' shown.
            MessageBox.Show(String.Format("Ooops! Problem encountered: {0} {1}Schlepp dieses nach {2} mit an {1}Dann kann man das Problem beim nächsten Mal leichter lösen.{1}Vielen Dank.", e.Exception.Message, vbCrLf, fn), "Oje,  etwas ist passiert!", MessageBoxButton.OK, MessageBoxImage.Stop)
        Catch ex As Exception
        End Try
    End Sub

    <DebuggerHidden()>
    Friend Function GetAssemblyInfo() As AssemblyInfo
        Return New AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
    End Function
End Class
