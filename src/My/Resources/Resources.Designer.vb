Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute,  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute,  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SQLDataProvider.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string similar to Индекс,Поле,Значение
        '''1,1,11111
        '''2,2,11111
        '''3,3,11111
        '''1,2,22222
        '''2,1,22222
        '''3,4,22222
        '''1,3,33333
        '''3,2,33333
        '''2,3,33333
        '''2,4,99999.
        '''</summary>
        Friend ReadOnly Property _Integer() As String
            Get
                Return ResourceManager.GetString("Integer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Индекс,Поле,Значение
        '''1,1,11111
        '''1,2,22222
        '''1,3,33333
        '''1,4,99999.
        '''</summary>
        Friend ReadOnly Property Relation() As String
            Get
                Return ResourceManager.GetString("Relation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Индекс,Поле,Значение
        '''1,1,МоеЛюбимоеЗначени
        '''2,2,ЭтоТожеЗначение
        '''1,2,ЗначениеЧтоНадо
        '''1,3,А это не надо
        '''2,3,Ну только если очень надо.
        '''</summary>
        Friend ReadOnly Property ShortText() As String
            Get
                Return ResourceManager.GetString("ShortText", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
