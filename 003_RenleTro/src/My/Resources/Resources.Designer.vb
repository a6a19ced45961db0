Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RenleTro.GalaxyTrack.Midalor.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string from resource ArgNm_Gen2PC.
        '''</summary>
        Friend ReadOnly Property ArgNm_Gen2PC() As String
            Get
                Return ResourceManager.GetString("ArgNm_Gen2PC", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Filter_Value.
        '''</summary>
        Friend ReadOnly Property Filter_Value() As String
            Get
                Return ResourceManager.GetString("Filter_Value", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Hex_Word_Format.
        '''</summary>
        Friend ReadOnly Property Hex_Word_Format() As String
            Get
                Return ResourceManager.GetString("Hex_Word_Format", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Hex_Word_Separator.
        '''</summary>
        Friend ReadOnly Property Hex_Word_Separator() As String
            Get
                Return ResourceManager.GetString("Hex_Word_Separator", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource MIDALOR96_Display_String.
        '''</summary>
        Friend ReadOnly Property MIDALOR96_Display_String() As String
            Get
                Return ResourceManager.GetString("MIDALOR96_Display_String", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource MIDALOR96_Encoding_String_Format.
        '''</summary>
        Friend ReadOnly Property MIDALOR96_Encoding_String_Format() As String
            Get
                Return ResourceManager.GetString("MIDALOR96_Encoding_String_Format", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Reserved_1.
        '''</summary>
        Friend ReadOnly Property Reserved_1() As String
            Get
                Return ResourceManager.GetString("Reserved_1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Serial_Number_Digits.
        '''</summary>
        Friend ReadOnly Property Serial_Number_Digits() As String
            Get
                Return ResourceManager.GetString("Serial_Number_Digits", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Serial_Number_Format.
        '''</summary>
        Friend ReadOnly Property Serial_Number_Format() As String
            Get
                Return ResourceManager.GetString("Serial_Number_Format", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Serial_Number_Prefix.
        '''</summary>
        Friend ReadOnly Property Serial_Number_Prefix() As String
            Get
                Return ResourceManager.GetString("Serial_Number_Prefix", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource SNPref_Dec_Invalid.
        '''</summary>
        Friend ReadOnly Property SNPref_Dec_Invalid() As String
            Get
                Return ResourceManager.GetString("SNPref_Dec_Invalid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource SNPref_Dec_Unknown.
        '''</summary>
        Friend ReadOnly Property SNPref_Dec_Unknown() As String
            Get
                Return ResourceManager.GetString("SNPref_Dec_Unknown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource tst_CtrProtCtrWd_Bad_Tag_Type.
        '''</summary>
        Friend ReadOnly Property tst_CtrProtCtrWd_Bad_Tag_Type() As String
            Get
                Return ResourceManager.GetString("tst_CtrProtCtrWd_Bad_Tag_Type", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string from resource Unique_ID.
        '''</summary>
        Friend ReadOnly Property Unique_ID() As String
            Get
                Return ResourceManager.GetString("Unique_ID", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
