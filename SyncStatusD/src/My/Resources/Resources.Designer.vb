Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module MELRADEXText
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SyncStatusD.SPIText", GetType(MELRADEXText).Assembly)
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
        
        Friend ReadOnly Property Text112() As String
            Get
                Return ResourceManager.GetString("112", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2139() As String
            Get
                Return ResourceManager.GetString("2139", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2357() As String
            Get
                Return ResourceManager.GetString("2357", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2810() As String
            Get
                Return ResourceManager.GetString("2810", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2811() As String
            Get
                Return ResourceManager.GetString("2811", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2812() As String
            Get
                Return ResourceManager.GetString("2812", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2813() As String
            Get
                Return ResourceManager.GetString("2813", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2814() As String
            Get
                Return ResourceManager.GetString("2814", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2815() As String
            Get
                Return ResourceManager.GetString("2815", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2816() As String
            Get
                Return ResourceManager.GetString("2816", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2822() As String
            Get
                Return ResourceManager.GetString("2822", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2825() As String
            Get
                Return ResourceManager.GetString("2825", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2829() As String
            Get
                Return ResourceManager.GetString("2829", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2830() As String
            Get
                Return ResourceManager.GetString("2830", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2831() As String
            Get
                Return ResourceManager.GetString("2831", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2836() As String
            Get
                Return ResourceManager.GetString("2836", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2837() As String
            Get
                Return ResourceManager.GetString("2837", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2838() As String
            Get
                Return ResourceManager.GetString("2838", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2839() As String
            Get
                Return ResourceManager.GetString("2839", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2840() As String
            Get
                Return ResourceManager.GetString("2840", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2841() As String
            Get
                Return ResourceManager.GetString("2841", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2872() As String
            Get
                Return ResourceManager.GetString("2872", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text2873() As String
            Get
                Return ResourceManager.GetString("2873", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3352() As String
            Get
                Return ResourceManager.GetString("3352", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3361() As String
            Get
                Return ResourceManager.GetString("3361", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3362() As String
            Get
                Return ResourceManager.GetString("3362", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3372() As String
            Get
                Return ResourceManager.GetString("3372", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3373() As String
            Get
                Return ResourceManager.GetString("3373", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3383() As String
            Get
                Return ResourceManager.GetString("3383", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3384() As String
            Get
                Return ResourceManager.GetString("3384", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3399() As String
            Get
                Return ResourceManager.GetString("3399", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3405() As String
            Get
                Return ResourceManager.GetString("3405", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3406() As String
            Get
                Return ResourceManager.GetString("3406", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3407() As String
            Get
                Return ResourceManager.GetString("3407", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3414() As String
            Get
                Return ResourceManager.GetString("3414", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3416() As String
            Get
                Return ResourceManager.GetString("3416", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3417() As String
            Get
                Return ResourceManager.GetString("3417", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3426() As String
            Get
                Return ResourceManager.GetString("3426", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3427() As String
            Get
                Return ResourceManager.GetString("3427", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3428() As String
            Get
                Return ResourceManager.GetString("3428", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3429() As String
            Get
                Return ResourceManager.GetString("3429", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3430() As String
            Get
                Return ResourceManager.GetString("3430", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3431() As String
            Get
                Return ResourceManager.GetString("3431", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3432() As String
            Get
                Return ResourceManager.GetString("3432", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3434() As String
            Get
                Return ResourceManager.GetString("3434", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3435() As String
            Get
                Return ResourceManager.GetString("3435", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3436() As String
            Get
                Return ResourceManager.GetString("3436", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3437() As String
            Get
                Return ResourceManager.GetString("3437", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3438() As String
            Get
                Return ResourceManager.GetString("3438", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3439() As String
            Get
                Return ResourceManager.GetString("3439", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3441() As String
            Get
                Return ResourceManager.GetString("3441", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3442() As String
            Get
                Return ResourceManager.GetString("3442", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3443() As String
            Get
                Return ResourceManager.GetString("3443", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3654() As String
            Get
                Return ResourceManager.GetString("3654", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3656() As String
            Get
                Return ResourceManager.GetString("3656", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3701() As String
            Get
                Return ResourceManager.GetString("3701", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3704() As String
            Get
                Return ResourceManager.GetString("3704", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3835() As String
            Get
                Return ResourceManager.GetString("3835", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3836() As String
            Get
                Return ResourceManager.GetString("3836", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3837() As String
            Get
                Return ResourceManager.GetString("3837", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3893() As String
            Get
                Return ResourceManager.GetString("3893", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3894() As String
            Get
                Return ResourceManager.GetString("3894", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text3895() As String
            Get
                Return ResourceManager.GetString("3895", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4212() As String
            Get
                Return ResourceManager.GetString("4212", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4380() As String
            Get
                Return ResourceManager.GetString("4380", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4381() As String
            Get
                Return ResourceManager.GetString("4381", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4382() As String
            Get
                Return ResourceManager.GetString("4382", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4383() As String
            Get
                Return ResourceManager.GetString("4383", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4384() As String
            Get
                Return ResourceManager.GetString("4384", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4386() As String
            Get
                Return ResourceManager.GetString("4386", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4387() As String
            Get
                Return ResourceManager.GetString("4387", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4388() As String
            Get
                Return ResourceManager.GetString("4388", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Text4389() As String
            Get
                Return ResourceManager.GetString("4389", resourceCulture)
            End Get
        End Property
    End Module
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.SyncStatusD.MySettings
            Get
                Return Global.SyncStatusD.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
