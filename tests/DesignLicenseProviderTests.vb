''' <summary>
''' A component that names the provider by its type name, as a user's component does.
''' </summary>
<System.ComponentModel.LicenseProvider("Licensing.DesignLicenseProvider, Licensing")> Public Class LicensedComponent

    Public ReadOnly License As System.ComponentModel.License

    Public Sub New()
        License = System.ComponentModel.LicenseManager.Validate(GetType(LicensedComponent), Me)
    End Sub

End Class

''' <summary>
''' A context that keeps only the keys the provider saves in it, so that what was saved at design
''' time can be read back once its mode is switched to run time.
''' </summary>
Friend Class CarriedLicenseContext

    Inherits System.ComponentModel.LicenseContext

    Public Mode As System.ComponentModel.LicenseUsageMode = System.ComponentModel.LicenseUsageMode.Designtime
    Private ReadOnly _savedKeys As New System.Collections.Generic.Dictionary(Of System.Type, String)

    Public Overrides ReadOnly Property UsageMode() As System.ComponentModel.LicenseUsageMode
        Get
            Return Mode
        End Get
    End Property

    Public Overrides Sub SetSavedLicenseKey(ByVal type As System.Type, ByVal key As String)
        _savedKeys(type) = key
    End Sub

    Public Overrides Function GetSavedLicenseKey(ByVal type As System.Type, ByVal resourceAssembly As System.Reflection.Assembly) As String
        Dim key As String = Nothing
        _savedKeys.TryGetValue(type, key)
        Return key
    End Function

End Class

Public Class DesignLicenseProviderTests

    Private Shared Function CreateIn(ByVal context As System.ComponentModel.LicenseContext) As LicensedComponent
        Return CType(System.ComponentModel.LicenseManager.CreateWithContext(GetType(LicensedComponent), context), LicensedComponent)
    End Function

    <Fact> Public Sub DesignTimeGrantsTheTypeFullNameAsKey()
        Dim component As LicensedComponent = CreateIn(New System.ComponentModel.Design.DesigntimeLicenseContext())
        Assert.Equal(GetType(LicensedComponent).FullName, component.License.LicenseKey)
    End Sub

    <Fact> Public Sub RunTimeWithoutSavedKeyIsRefused()
        Assert.Throws(Of System.ComponentModel.LicenseException)(Function() New LicensedComponent())
        Assert.False(System.ComponentModel.LicenseManager.IsValid(GetType(LicensedComponent)))
    End Sub

    <Fact> Public Sub RunTimeGrantsTheKeySavedAtDesignTime()
        Dim context As New CarriedLicenseContext()
        CreateIn(context)
        context.Mode = System.ComponentModel.LicenseUsageMode.Runtime
        Assert.Equal(GetType(LicensedComponent).FullName, CreateIn(context).License.LicenseKey)
    End Sub

End Class
