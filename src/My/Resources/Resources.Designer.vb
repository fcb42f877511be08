Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Yerelleştirilmiş dizeleri aramak vb. için kullanılan, kesin yazılmış bir kaynak sınıfı.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Bu sınıf tarafından kullanılan önbelleğe alınmış ResourceManager örneğini döndürür.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LogoDepoTransfer.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property AMBARFIS() As String
            Get
                Return ResourceManager.GetString("AMBARFIS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AMBARLINE() As String
            Get
                Return ResourceManager.GetString("AMBARLINE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ayarsatel() As String
            Get
                Return ResourceManager.GetString("ayarsatel", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property detaytex() As String
            Get
                Return ResourceManager.GetString("detaytex", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SAYIMFIS() As String
            Get
                Return ResourceManager.GetString("SAYIMFIS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SAYIMLINE() As String
            Get
                Return ResourceManager.GetString("SAYIMLINE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SLTRANS() As String
            Get
                Return ResourceManager.GetString("SLTRANS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property tirnak() As String
            Get
                Return ResourceManager.GetString("tirnak", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
