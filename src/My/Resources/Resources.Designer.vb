Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Raltarex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            
            Get
                Return resourceCulture
            End Get
            
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dbFile0() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dbFile0", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dbFile1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dbFile1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property DefaultDb() As String
            Get
                Return ResourceManager.GetString("DefaultDb", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GetVersionUrl() As String
            Get
                Return ResourceManager.GetString("GetVersionUrl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property icon() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("icon", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property logoSmall() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("logoSmall", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Release_Notes() As String
            Get
                Return ResourceManager.GetString("Release_Notes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ScriptHelloWorld() As String
            Get
                Return ResourceManager.GetString("ScriptHelloWorld", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Записать() As String
            Get
                Return ResourceManager.GetString("Write", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Остановить() As String
            Get
                Return ResourceManager.GetString("Stop", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property index() As String
            Get
                Return ResourceManager.GetString("index", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Keyword() As String
            Get
                Return ResourceManager.GetString("Keyword", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TableOfContents() As String
            Get
                Return ResourceManager.GetString("TableOfContents", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Прочитать() As String
            Get
                Return ResourceManager.GetString("Read", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property WMT() As String
            Get
                Return ResourceManager.GetString("WMT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CloseWhileBusyQuestion() As String
            Get
                Return ResourceManager.GetString("CloseWhileBusyQuestion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CloseWhileBusyQuestionTitle() As String
            Get
                Return ResourceManager.GetString("CloseWhileBusyQuestionTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SpiChannelClosed() As String
            Get
                Return ResourceManager.GetString("SpiChannelClosed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SpiChannelOpened() As String
            Get
                Return ResourceManager.GetString("SpiChannelOpened", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SpiChannelNotOpened() As String
            Get
                Return ResourceManager.GetString("SpiChannelNotOpened", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CantOpenCloseFtdiChannel() As String
            Get
                Return ResourceManager.GetString("CantOpenCloseFtdiChannel", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FileNotFound() As String
            Get
                Return ResourceManager.GetString("FileNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Explorer() As String
            Get
                Return ResourceManager.GetString("Explorer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DeletedNMb() As String
            Get
                Return ResourceManager.GetString("DeletedNMb", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property numFormat0_000() As String
            Get
                Return ResourceManager.GetString("numFormat0_000", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DelTxtFileQuestion() As String
            Get
                Return ResourceManager.GetString("DelTxtFileQuestion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DelTxtFileQuestionTitle() As String
            Get
                Return ResourceManager.GetString("DelTxtFileQuestionTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ConfNameInputBox() As String
            Get
                Return ResourceManager.GetString("ConfNameInputBox", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ConfNameInputBoxTitle() As String
            Get
                Return ResourceManager.GetString("ConfNameInputBoxTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestartPrg() As String
            Get
                Return ResourceManager.GetString("RestartPrg", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestartPrgTitle() As String
            Get
                Return ResourceManager.GetString("RestartPrgTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestartPrgErroTitle() As String
            Get
                Return ResourceManager.GetString("RestartPrgErroTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NewScriptTitleQuestion() As String
            Get
                Return ResourceManager.GetString("NewScriptTitleQuestion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NewScriptTitleQuestionTitle() As String
            Get
                Return ResourceManager.GetString("NewScriptTitleQuestionTitle", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DefaultNewScriptTitle() As String
            Get
                Return ResourceManager.GetString("DefaultNewScriptTitle", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
