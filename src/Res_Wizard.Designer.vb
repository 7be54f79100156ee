'------------------------------------------------------------------------------
' Strongly typed access to Res_Wizard.resx, in the form the resource designer writes.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Res_Wizard

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("syrora.BIMeasy.Wizard.Res_Wizard", GetType(Res_Wizard).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Wizard_txt() As String
            Get
                Return ResourceManager.GetString("Wizard_txt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_txt() As String
            Get
                Return ResourceManager.GetString("License_txt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GoodBye_txt() As String
            Get
                Return ResourceManager.GetString("GoodBye_txt", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
