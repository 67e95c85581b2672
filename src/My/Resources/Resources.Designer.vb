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
        Friend ReadOnly Property LoadBinaryData() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dbFile0", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property LoadBinaryAsset() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dbFile1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property LoadText() As String
            Get
                Return ResourceManager.GetString("DefaultDb", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadCaption() As String
            Get
                Return ResourceManager.GetString("GetVersionUrl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadBinaryBlob() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("icon", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property LoadBinaryStream() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("logoSmall", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property LoadTooltip() As String
            Get
                Return ResourceManager.GetString("Release_Notes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadMessage() As String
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
        
        Friend ReadOnly Property LoadTitle() As String
            Get
                Return ResourceManager.GetString("index", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadHeader() As String
            Get
                Return ResourceManager.GetString("Keyword", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadFooter() As String
            Get
                Return ResourceManager.GetString("TableOfContents", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Прочитать() As String
            Get
                Return ResourceManager.GetString("Read", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LoadHint() As String
            Get
                Return ResourceManager.GetString("WMT", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
