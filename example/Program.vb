''' <summary>
''' A component licensed by the library's provider, named by its type name.
''' </summary>
<System.ComponentModel.LicenseProvider("Licensing.DesignLicenseProvider, Licensing")> Public Class LicensedComponent

    Public ReadOnly License As System.ComponentModel.License

    Public Sub New()
        ' Validate asks the provider named in the class attribute for a license and throws
        ' LicenseException if none is granted, so no instance is produced without one.
        License = System.ComponentModel.LicenseManager.Validate(GetType(LicensedComponent), Me)
    End Sub

End Class

Module Program

    Sub Main()
        ' CreateWithContext makes the design-time context current while the constructor runs, so
        ' Validate is judged in design-time mode.
        Dim designed As LicensedComponent = CType(System.ComponentModel.LicenseManager.CreateWithContext(GetType(LicensedComponent), New System.ComponentModel.Design.DesigntimeLicenseContext()), LicensedComponent)
        System.Console.WriteLine("Design time license key: " & designed.License.LicenseKey)
        Try
            ' Created directly, the component is validated under the default run-time context, and
            ' any refusal arrives as the exception caught below.
            Dim running As New LicensedComponent()
        Catch ex As System.ComponentModel.LicenseException
            System.Console.WriteLine("Run time: " & ex.Message)
        End Try
    End Sub

End Module
