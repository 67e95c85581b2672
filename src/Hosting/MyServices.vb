' Exposes application-wide entry points: the running WPF application cast to Raltarex.Application,
' provider-supplied Computer, User and Log objects, and a Windows collection that hands out one
' default instance per window type. Each service property only returns its provider's
' GetInstance() result, so callers never construct these objects themselves. Window properties
' build their window on first read through Create__Instance__, cache it in a public field, and
' return that same object until the property is set to Nothing. A per-thread table of types under
' construction turns a re-entrant read during a window's constructor into an exception instead of
' endless recursion. The module is compiled only when _MyType is not "Empty".
Imports Raltarex
#If _MyType <> "Empty" Then

Namespace Global.Hosting
    ''' <summary>
    ''' Module that provides application-wide access to the WPF windows and common services.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyServices
        ''' <summary>
        ''' The providers are held for the module's lifetime, and each property below returns its
        ''' provider's GetInstance() without caching anything here, so any creation or reuse policy
        ''' belongs to the provider.
        ''' </summary>
        Private computerProvider As New My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private userProvider As New My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private windowsProvider As New My.MyProject.ThreadSafeObjectProvider(Of WindowCollection)
        Private logProvider As New My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        Friend ReadOnly Property Application() As Global.Raltarex.Application
            Get
                ' DirectCast throws InvalidCastException if the running application is not a
                ' Raltarex.Application. It returns Nothing when no application is current.
                Return DirectCast(Global.System.Windows.Application.Current, Global.Raltarex.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return computerProvider.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return userProvider.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return logProvider.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' DebuggerHidden stops the debugger from stepping into this getter. The returned
        ''' collection is the object whose fields hold the cached window instances.
        ''' </summary>
        Friend ReadOnly Property Windows() As WindowCollection
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return windowsProvider.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Holds one default instance per window type in the public *Instance fields.
        ''' EditorBrowsable(Never) hides the type from IntelliSense without making it any less
        ''' usable.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class WindowCollection

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, and the table starts as Nothing on
            ''' every thread, hence the Nothing check before use. Keys are window types currently
            ''' inside their constructor, and the stored values are unused.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared windowsBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns Instance unchanged when it is already set. Otherwise it constructs a new T
            ''' and returns it, and the calling getter stores the result back into its field.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                Dim result As T
                If Instance Is Nothing Then
                    If windowsBeingCreated IsNot Nothing Then
                        ' When the same type is already being built on this thread, the window's
                        ' constructor has read its own property again. Throwing here stops the
                        ' recursion that would otherwise never end.
                        If windowsBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("")
                        End If
                    Else
                        windowsBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Add fails for a duplicate key, but the ContainsKey check above has already
                    ' ruled that out.
                    windowsBeingCreated.Add(GetType(T), Nothing)
                    Try
                        result = New T()
                    Finally
                        ' Removed once construction ends, whether or not it threw, so the window
                        ' can be created again after the property is cleared.
                        windowsBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' For example, a second read of MainWindow finds MainWindowInstance set and
                    ' returns it without constructing anything.
                    result = Instance
                End If
                Return result
            End Function

            ''' <summary>
            ''' Clears only the caller's field through ByRef and does nothing to the window itself,
            ''' which stays open if it was shown. The next read of the property then creates a fresh
            ''' instance.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden(), _
             Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides just defer to Object. EditorBrowsable(Never) keeps them out of
            ''' IntelliSense so the window properties are what users see.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            ''' <summary>
            ''' Returns the collection's own type. Nothing in this module calls it.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Function GetCollectionType() As Global.System.Type
                Return GetType(WindowCollection)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function

#Region "AboutWindow"
            ''' <summary>
            ''' Reading this field directly does not create a window, unlike the property below.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public AboutWindowInstance As Global.Raltarex.AboutWindow

            ''' <summary>
            ''' On the first read, AboutWindowInstance is Nothing, so a new AboutWindow is
            ''' constructed and stored. Later reads return that same object.
            ''' </summary>
            Public Property AboutWindow() As Global.Raltarex.AboutWindow
                Get
                    AboutWindowInstance = Create__Instance__(AboutWindowInstance)
                    Return AboutWindowInstance
                End Get
                Set(ByVal value As Global.Raltarex.AboutWindow)
                    ' Setting accepts only two values: the cached instance, which changes nothing,
                    ' or Nothing, which clears the cache. Any other window throws below, so the
                    ' property cannot be pointed at a window built elsewhere.
                    If (value Is AboutWindowInstance) Then Return
                    If (value Is Nothing) Then
                        Dispose__Instance__(Of Global.Raltarex.AboutWindow)(AboutWindowInstance)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("")
                End Set
            End Property
#End Region

#Region "MainWindow"
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public MainWindowInstance As Global.Raltarex.MainWindow

            Public Property MainWindow() As Global.Raltarex.MainWindow
                Get
                    ' Assigning the result back to the field is what makes the cache stick.
                    ' Without it, every read would construct another MainWindow.
                    MainWindowInstance = Create__Instance__(MainWindowInstance)
                    Return MainWindowInstance
                End Get
                Set(ByVal value As Global.Raltarex.MainWindow)
                    If (value Is MainWindowInstance) Then Return
                    If (value Is Nothing) Then
                        ' The explicit type argument fixes T for the ByRef field. After this call,
                        ' MainWindowInstance is Nothing and the next Get builds a new window.
                        Dispose__Instance__(Of Global.Raltarex.MainWindow)(MainWindowInstance)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("")
                End Set
            End Property
#End Region

#Region "ScriptParamsWindow"
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public ScriptParamsWindowInstance As Global.Raltarex.ScriptParamsWindow

            ''' <summary>
            ''' This follows the same lazy pattern: the first read constructs a ScriptParamsWindow,
            ''' and setting the property to Nothing allows a rebuild on the next read.
            ''' </summary>
            Public Property ScriptParamsWindow() As Global.Raltarex.ScriptParamsWindow
                Get
                    ScriptParamsWindowInstance = Create__Instance__(ScriptParamsWindowInstance)
                    Return ScriptParamsWindowInstance
                End Get
                Set(ByVal value As Global.Raltarex.ScriptParamsWindow)
                    If (value Is ScriptParamsWindowInstance) Then Return
                    If (value Is Nothing) Then
                        Dispose__Instance__(Of Global.Raltarex.ScriptParamsWindow)(ScriptParamsWindowInstance)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("")
                End Set
            End Property
#End Region

#Region "ScriptScopeWindow"
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public ScriptScopeWindowInstance As Global.Raltarex.ScriptScopeWindow

            ''' <summary>
            ''' If the ScriptScopeWindow constructor reads this property, Create__Instance__ throws
            ''' InvalidOperationException instead of recursing.
            ''' </summary>
            Public Property ScriptScopeWindow() As Global.Raltarex.ScriptScopeWindow
                Get
                    ScriptScopeWindowInstance = Create__Instance__(ScriptScopeWindowInstance)
                    Return ScriptScopeWindowInstance
                End Get
                Set(ByVal value As Global.Raltarex.ScriptScopeWindow)
                    If (value Is ScriptScopeWindowInstance) Then Return
                    If (value Is Nothing) Then
                        Dispose__Instance__(Of Global.Raltarex.ScriptScopeWindow)(ScriptScopeWindowInstance)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("")
                End Set
            End Property
#End Region

#Region "WindowData"
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public WindowDataInstance As Global.Raltarex.WindowData

            Public Property WindowData() As Global.Raltarex.WindowData
                Get
                    ' Create__Instance__ requires New and Window, so WindowData is built here
                    ' through its parameterless constructor, the same way as the other windows.
                    WindowDataInstance = Create__Instance__(WindowDataInstance)
                    Return WindowDataInstance
                End Get
                Set(ByVal value As Global.Raltarex.WindowData)
                    If (value Is WindowDataInstance) Then Return
                    If (value Is Nothing) Then
                        ' Clearing drops only the reference held in WindowDataInstance. Any other
                        ' references to the old object remain valid.
                        Dispose__Instance__(Of Global.Raltarex.WindowData)(WindowDataInstance)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("")
                End Set
            End Property
#End Region

        End Class
    End Module
End Namespace

#End If
