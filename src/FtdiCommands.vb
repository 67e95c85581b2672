Imports System.Windows.Input

''' <summary>
''' The main window's commands. Each is named after its field, which ShowSpiInfoFile_Executed
''' compares.
''' </summary>
Public Class FtdiCommands
    ''' <summary>
    ''' RoutedUICommand takes the text the UI shows, then the command name, which must stay equal to
    ''' the field name for the comparison, then the owner type that registers it.
    ''' </summary>
    Public Shared ReadOnly OpenCloseChannel As New RoutedUICommand("Open/Close", "OpenCloseChannel", GetType(FtdiCommands))
    Public Shared ReadOnly RefreshDevices As New RoutedUICommand("Refresh", "RefreshDevices", GetType(FtdiCommands))
    Public Shared ReadOnly OpenConfiguration As New RoutedUICommand("Open configuration", "OpenConfiguration", GetType(FtdiCommands))
    Public Shared ReadOnly SaveConfiguration As New RoutedUICommand("Save configuration", "SaveConfiguration", GetType(FtdiCommands))
    Public Shared ReadOnly ClearLog As New RoutedUICommand("Clear log", "ClearLog", GetType(FtdiCommands))
    ''' <summary>
    ''' The two file commands keep the Cmd suffix in both field and name, so the compared string
    ''' includes the suffix.
    ''' </summary>
    Public Shared ReadOnly OpenAsciiInfoCmd As New RoutedUICommand("Open ASCII file", "OpenAsciiInfoCmd", GetType(FtdiCommands))
    Public Shared ReadOnly OpenBinaryInfoCmd As New RoutedUICommand("Open binary file", "OpenBinaryInfoCmd", GetType(FtdiCommands))
    Public Shared ReadOnly StartReading As New RoutedUICommand("Read", "StartReading", GetType(FtdiCommands))
    Public Shared ReadOnly StartWriting As New RoutedUICommand("Write", "StartWriting", GetType(FtdiCommands))
    Public Shared ReadOnly ShowAbout As New RoutedUICommand("About", "ShowAbout", GetType(FtdiCommands))
End Class
