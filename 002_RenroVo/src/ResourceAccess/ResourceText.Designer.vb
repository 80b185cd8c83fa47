Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module ResourceText

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("RenroVo.Mivivio.Core.Resources", GetType(ResourceText).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up the string SelectProductsByBrandGroup: the products whose SKU is @brandGroup.
        '''</summary>
        Friend ReadOnly Property SelectProductsByBrandGroup() As String
            Get
                Return ResourceManager.GetString("SelectProductsByBrandGroup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up the string SelectProductsByBrandFamily: the products whose GTIN is @brandFamilyId.
        '''</summary>
        Friend ReadOnly Property SelectProductsByBrandFamily() As String
            Get
                Return ResourceManager.GetString("SelectProductsByBrandFamily", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up the string GtProductsServiceErrorExecutingSql: the log line for a failed product query; {0} is the message.
        '''</summary>
        Friend ReadOnly Property GtProductsServiceErrorExecutingSql() As String
            Get
                Return ResourceManager.GetString("GtProductsServiceErrorExecutingSql", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
