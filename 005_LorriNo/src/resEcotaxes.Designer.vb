Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module resEcotaxes

        Private resourceMan As Global.System.Resources.ResourceManager

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorriNo.resEcotaxes", GetType(resEcotaxes).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property XML_UDO_v9_1() As String
            Get
                Return ResourceManager.GetString("XML_UDO_v9_1")
            End Get
        End Property

        Friend ReadOnly Property XML_UDO_v9_0() As String
            Get
                Return ResourceManager.GetString("XML_UDO_v9_0")
            End Get
        End Property

        Friend ReadOnly Property FMS_UDOExpnsCode() As String
            Get
                Return ResourceManager.GetString("FMS_UDOExpnsCode")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetExpnsCode() As String
            Get
                Return ResourceManager.GetString("FMS_GetExpnsCode")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetUnitPrice() As String
            Get
                Return ResourceManager.GetString("FMS_GetUnitPrice")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetVATCode_HANA() As String
            Get
                Return ResourceManager.GetString("FMS_GetVATCode_HANA")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetVATCode_MSSQL() As String
            Get
                Return ResourceManager.GetString("FMS_GetVATCode_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property FMS_CardIsExclusion() As String
            Get
                Return ResourceManager.GetString("FMS_CardIsExclusion")
            End Get
        End Property

        Friend ReadOnly Property FMS_CountryList() As String
            Get
                Return ResourceManager.GetString("FMS_CountryList")
            End Get
        End Property
    End Module
End Namespace
