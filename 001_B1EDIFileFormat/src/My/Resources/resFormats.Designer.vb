Option Strict On
Option Explicit On


' Strongly typed access to the SQL scripts of NATIXIS, GP and BOWE (resFormat_*.resx beside this file).
Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resFormat_NATIXIS
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resFormat_NATIXIS", GetType(resFormat_NATIXIS).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_OPT1_fnNATIXIS_FACTURES_HANA() As String
            Get
                Return ResourceManager.GetString("CreateFunction_OPT1_fnNATIXIS_FACTURES_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_OPT1_fnNATIXIS_LETTRAGE_HANA() As String
            Get
                Return ResourceManager.GetString("CreateFunction_OPT1_fnNATIXIS_LETTRAGE_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_OPT1_fnNATIXIS_PAIEMENT_HANA() As String
            Get
                Return ResourceManager.GetString("CreateFunction_OPT1_fnNATIXIS_PAIEMENT_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_fnGetPIECE_NO_HANA() As String
            Get
                Return ResourceManager.GetString("CreateFunction_fnGetPIECE_NO_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_fnGetPIECE_NO_MSSQL() As String
            Get
                Return ResourceManager.GetString("CreateFunction_fnGetPIECE_NO_MSSQL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateView_vwMG2S_EDI_NATIXIS() As String
            Get
                Return ResourceManager.GetString("CreateView_vwMG2S_EDI_NATIXIS", resourceCulture)
            End Get
        End Property
    End Class

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resFormat_GP_HANA
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resFormat_GP_HANA", GetType(resFormat_GP_HANA).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_AvisExp() As String
            Get
                Return ResourceManager.GetString("CreateFunction_AvisExp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_DocEDIInitial() As String
            Get
                Return ResourceManager.GetString("CreateFunction_DocEDIInitial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_Invoice() As String
            Get
                Return ResourceManager.GetString("CreateFunction_Invoice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_ORDRSP() As String
            Get
                Return ResourceManager.GetString("CreateFunction_ORDRSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReqRecupInfoOITM() As String
            Get
                Return ResourceManager.GetString("ReqRecupInfoOITM", resourceCulture)
            End Get
        End Property
    End Class

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resFormat_GP_MSSQL
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resFormat_GP_MSSQL", GetType(resFormat_GP_MSSQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_AvisExp() As String
            Get
                Return ResourceManager.GetString("CreateFunction_AvisExp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_DocEDIInitial() As String
            Get
                Return ResourceManager.GetString("CreateFunction_DocEDIInitial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_Invoice() As String
            Get
                Return ResourceManager.GetString("CreateFunction_Invoice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_ORDRSP() As String
            Get
                Return ResourceManager.GetString("CreateFunction_ORDRSP", resourceCulture)
            End Get
        End Property
    End Class

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resFormat_BOWE_HANA
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resFormat_BOWE_HANA", GetType(resFormat_BOWE_HANA).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_Orders() As String
            Get
                Return ResourceManager.GetString("CreateFunction_Orders", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
