' Grants component licenses keyed by each type's full name. At design time the name is stored as
' the context's saved license key, and at run time a license is issued only when that stored key
' matches the name again. The class also holds shared lock, cache and readiness fields,
' per-instance state words, numeric constants, and Win32 signatures for window, process, file and
' network-adapter calls.
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

<System.ComponentModel.DesignTimeVisible(False)> Partial Friend Class DesignLicenseProvider

    Inherits System.ComponentModel.LicenseProvider

#Region "Constants"

    ''' <summary>
    ''' These equal 1/2^31 and 1/2^32. A 32-bit unsigned value times ReciprocalTwoTo32 falls in [0,
    ''' 1); for example, 4294967295 times 2^-32 is about 0.9999999998.
    ''' </summary>
    Private Const ReciprocalTwoTo31 As Double = 4.656612873077393E-10
    Private Const ReciprocalTwoTo32 As Double = 2.3283064365386963E-10

    Private Const SeedAlpha As UInteger = 842502087UI
    Private Const SeedBeta As UInteger = 3579807591UI
    Private Const SeedGamma As UInteger = 273326509UI
    ''' <summary>
    ''' Bit30 is 1073741824. Bit31 is written as the literal 2147483648UI because 1 &lt;&lt; 31 on
    ''' an Integer gives a negative value, which cannot be a UInteger constant.
    ''' </summary>
    Private Const Bit30 As UInteger = 1 << 30
    Private Const Bit31 As UInteger = 2147483648UI
    Private Const ModeOne As UInteger = 1
    Private Const ModeTwo As UInteger = 2
    Private Const StateOne As UInteger = 1
    Private Const StateTwo As UInteger = 2
    Private Const StateThree As UInteger = 3
    Private Const StateFour As UInteger = 4

#End Region ' Constants

#Region "Fields"

    Friend Shared LockFirst As Object
    Friend Shared LockSecond As Object
    Private Shared _pendingFirst As Object
    Private Shared _pendingSecond As Object
    Private Shared _firstReady As Boolean
    Private Shared _secondReady As Boolean
    Friend Shared LockThird As Object
    ''' <summary>
    ''' These state words belong to each provider instance, while the lock and cache fields around
    ''' them are shared by all instances.
    ''' </summary>
    Private _stateLow As UInteger
    Private _stateHigh As UInteger
    Private _stateMid As UInteger
    Private _stateAux As UInteger
    Private _stateCounter As UInteger
    Private _stateIndex As UInteger
    Friend Shared CacheOne As Object
    Friend Shared CacheTwo As Object
    Friend Shared CacheThree As Object
    Private Shared _cacheFour As Object
    Friend Shared CacheFour As Object
    Friend Shared CacheFive As Object
    Private Shared _cacheSix As Object
    Private Shared _cacheSixReady As Boolean
    Private Shared _cacheSeven As Object
    Private Shared _cacheSevenReady As Boolean
    Private Shared _cacheEight As Object
    Private Shared _cacheEightReady As Boolean
    Private Shared _cacheNine As Object
    Private Shared _cacheNineReady As Boolean
    Private Shared _cacheTen As Object
    Private Shared _cacheTenReady As Boolean
    Private Shared _cacheEleven As Object
    Private Shared _cacheElevenReady As Boolean
    Private Shared _cacheTwelve As Object
    Private Shared _cacheTwelveReady As Boolean

#End Region ' Fields

#Region "License Provider"

    ''' <summary>
    ''' At design time this grants a license keyed by the type's full name and saves the key in
    ''' the context; at run time it grants the license only when that saved key is found.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
        ' The key is just the type's full name, so any type with that same name and namespace
        ' matches it. A Nothing type throws a NullReferenceException here.
        Dim key As String = type.FullName
        If context.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then
            ' The key is stored in the context so that the run-time branch below can read it back
            ' through GetSavedLicenseKey.
            context.SetSavedLicenseKey(type, key)
            Return New DesignLicense(key)
        End If
        ' The shared String.Equals returns False when no key was saved (Nothing), so a missing key
        ' falls through to the failure path instead of throwing.
        If System.String.Equals(context.GetSavedLicenseKey(type, Nothing), key) Then
            Return New DesignLicense(key)
        End If
        ' When allowExceptions is False, failure is reported by returning Nothing instead of
        ' throwing a LicenseException.
        If allowExceptions Then
            Throw New System.ComponentModel.LicenseException(type, instance)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The license granted by this provider; it holds only its key.
    ''' </summary>
    Private Class DesignLicense

        Inherits System.ComponentModel.License

        ''' <summary>
        ''' The key is set once in the constructor and is what LicenseKey reports.
        ''' </summary>
        Private ReadOnly _licenseKey As String

        Public Sub New(ByVal licenseKey As String)
            _licenseKey = licenseKey
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return _licenseKey
            End Get
        End Property

        ''' <summary>
        ''' Nothing is released because the license holds only a string.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub

    End Class

#End Region ' License Provider

#Region "Native Methods"

    ''' <summary>
    ''' EnableWindow returns a Boolean, but it reflects the window's previous disabled state, not
    ''' whether the call succeeded.
    ''' </summary>
    <DllImportAttribute("user32.dll", EntryPoint:="EnableWindow")> Friend Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' The returned UInteger is the count of characters written into lpFilename. Its capacity
    ''' should be at least nSize.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetModuleFileName", SetLastError:=True)> Public Shared Function GetModuleFileName( _
        <System.Runtime.InteropServices.InAttribute()> ByVal hModule As IntPtr, _
        <System.Runtime.InteropServices.OutAttribute()> ByVal lpFilename As System.Text.StringBuilder, _
        <System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal nSize As Integer) As UInteger
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="TerminateProcess", CharSet:=CharSet.Auto, SetLastError:=True)> Friend Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal exitCode As Integer) As Boolean
    End Function

    ''' <summary>
    ''' GetCurrentProcess returns a pseudo-handle for this process. Passed to TerminateProcess, it
    ''' ends the calling process with the given exit code.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetCurrentProcess", CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function GetCurrentProcess() As IntPtr
    End Function

    ''' <summary>
    ''' File handles are typed UInteger in these signatures, while CreateFileHandle below returns
    ''' IntPtr. A handle from one form only fits the other after an explicit conversion.
    ''' </summary>
    <DllImportAttribute("kernel32", EntryPoint:="GetFileSize", SetLastError:=True)> Private Shared Function GetFileSize(ByVal hFile As UInteger, ByVal lpFileSizeHigh As IntPtr) As UInteger
    End Function

    <DllImportAttribute("kernel32", EntryPoint:="ReadFile", SetLastError:=True)> Private Shared Function ReadFile(ByVal hFile As UInteger, ByVal lpBuffer() As Byte, _
   ByVal nNumberOfBytesToRead As UInteger, ByRef lpNumberOfBytesRead As UInteger, ByVal lpOverlapped As IntPtr) As UInteger
    End Function

    <DllImport("kernel32", EntryPoint:="CreateFile", SetLastError:=True)> _
    Private Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As UInteger, _
        ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As UInteger, ByVal dwFlagsAndAttributes As UInteger, ByVal hTemplateFile As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' This binds to the same CreateFile export as the declaration above but omits SetLastError.
    ''' Marshal.GetLastWin32Error is therefore not reliable after calling it.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="CreateFile")> Private Shared Function CreateFileHandle(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' WriteFile reports the bytes actually written through lpNumberOfBytesWritten, which can be
    ''' fewer than requested.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)> Private Shared Function WriteFile(ByVal hFile As UInteger, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As UInteger, ByRef lpNumberOfBytesWritten As UInteger, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)> Private Shared Function CloseHandle(ByVal hObject As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' pOutBufLen passes the buffer length in and receives the required size back when the buffer
    ''' at pAdapterInfo is too small. The Integer result is a Win32 error code, not a count.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Friend Shared Function GetAdaptersInfo(ByVal pAdapterInfo As IntPtr, ByRef pOutBufLen As Long) As Integer
    End Function

#End Region ' Native Methods

End Class
