Imports SysaviaRSA
Imports DAL
Imports System.Globalization
Imports CoreR
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Shared helpers for the license lifecycle: reading the hardware ID and license text kept under
''' HKLM, loading license settings, checking the clock against a stored last run time and expiry
''' date, checking invalidation state, and keeping a shadow hardware ID. Several lookups loop over
''' _regKeyPaths and keep the first key that opens.
''' </summary>
Friend Class LicensingServices

    Private Shared ReadOnly _HIDDEN_REGISTRY_OLD As String = "SOFTWARE\Microsoft"

    ''' <summary>
    ''' The space before the backslash is part of the key name, so this path is a different key from
    ''' "SOFTWARE\Microsoft\Net".
    ''' </summary>
    Private Shared ReadOnly _HIDDEN_REGISTRY As String = "SOFTWARE\Microsoft \Net"

    Private Shared ReadOnly _SYSAVIA_REGISTRY_KEY_NAME As String = "Sysavia"

    ''' <summary>
    ''' These two names combine into HKLM\SOFTWARE\Microsoft\Sysavia, which is where the ShadowHID
    ''' value is kept.
    ''' </summary>
    Private Shared ReadOnly _HIDDEN_REGISTRY_KEY_NAME As String = "SOFTWARE\Microsoft"
    Private Shared ReadOnly _COMMON_REGISTRY As String = "Sysavia"

    ''' <summary>
    ''' TimeCheck reads LastRunTime and ExpiresOn from the Installs key that GetHiddenRegKeyForWrite
    ''' opens.
    ''' </summary>
    Private Shared ReadOnly _HIDDEN_KEY_LASTRUNTIME As String = "LastRunTime"
    Private Shared ReadOnly _HIDDEN_KEY_EXPIRESON As String = "ExpiresOn"
    Private Shared ReadOnly _HIDDEN_KEY_INVALIDATED As String = "Invalidated"
    Private Shared ReadOnly _HIDDEN_KEY_PRODUCTS As String = "PRODUCTS"
    Private Shared ReadOnly _HIDDEN_KEY_SHADOWHID As String = "ShadowHID"

    ''' <summary>
    ''' Order matters here: the loops keep the first path that opens, so the newer path wins over
    ''' the old one when both exist. The field is declared without As, so its type is Object, and
    ''' callers must CType it to a List before calling ForEach.
    ''' </summary>
    Private Shared ReadOnly _regKeyPaths = New List(Of String)(New String() {_HIDDEN_REGISTRY, _HIDDEN_REGISTRY_OLD})

    ''' <summary>
    ''' Key text for StyleLib AES encryption of the stored id, license and ShadowHID values.
    ''' Anything written with it must be read back with the same text.
    ''' </summary>
    Private Shared ReadOnly passPhrase As String = "<PASS_PHRASE>"

    Private Shared _hid_cached As String = ""

#Region "Licensing"
    Public Shared Function GetHID_License(ByVal product As String, ByVal logger As AdvancedLogger) As String

        Dim hid As String = ""
        Try
            ' Plain concatenation with no separator: a product "P" gives
            ' "SOFTWARE\MicrosoftP\Contract". WriteFingerPrintToRegistry and LoadLicense build the
            ' same key.
            Dim key As String = String.Concat(_HIDDEN_REGISTRY_OLD, product, "\Contract")
            ' OpenSubKey returns Nothing for a missing key, which makes the next line throw; the
            ' Catch turns that into an empty result.
            Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
            hid = CStr(hiddenSubKeyMachine.GetValue("id"))
            If logger IsNot Nothing Then
                logger.EventLog("Got encrypted HID for license: " + hid)
            End If
            ' The stored value is AES-encrypted, and the encrypted form is what gets logged above.
            hid = StyleLib.AESDecrypt(hid, passPhrase)
        Catch ex As Exception
            If logger IsNot Nothing Then
                logger.EventLog("Exception: could not find HID for license: " + ex.Message)
            End If
        End Try

        Return hid
    End Function

    Public Shared Function GetHID_Hardware(ByVal logger As AdvancedLogger) As String
        Return DiskInfo.GetHID(logger)
    End Function

    ''' <summary>
    ''' Loads the license and, on success, writes its hardware ID and file contents back encrypted
    ''' under the product's Contract key. A write failure only appends text to errorMsg and does not
    ''' fail the load. A Nothing result or any exception replaces errorMsg with "Bad license.".
    ''' </summary>
    Public Shared Function LoadLicense_FirstTime(ByVal product As String, ByVal licenseFile As String, ByVal logger As AdvancedLogger, ByRef errorMsg As String) As LicenseSettings

        Try
            Dim sr = LoadLicense(product, licenseFile, logger, errorMsg)
            If sr IsNot Nothing Then
                WriteFingerPrintToRegistry(product, sr.SysaviaLicenseTerms, logger, errorMsg)
                Return sr
            Else
                errorMsg = "Bad license."
                Return Nothing
            End If
        Catch
            errorMsg = "Bad license."
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' In Visual Basic, Nothing = "" is True, so both an empty and a Nothing licenseFile take the
    ''' registry path. In that case a missing key or value is swallowed and reported as "Unable to
    ''' Load License". Otherwise the file is read through FromFileName.
    ''' </summary>
    Public Shared Function LoadLicense(ByVal product As String, ByVal licenseFile As String, ByVal logger As AdvancedLogger, ByRef errorMsg As String) As LicenseSettings
        Dim settings As LicenseSettings

        ' either load it from pre-provided file name, or first time read from value provided via setup
        If licenseFile = "" Then
            Dim licenseKey As String = ""
            Try
                Dim key = String.Concat(_HIDDEN_REGISTRY_OLD, product, "\Contract")
                Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)

                ' CStr of a missing value gives Nothing, which also passes the empty check below.
                licenseKey = CStr(hiddenSubKeyMachine.GetValue("license"))

            Catch ex As Exception

            End Try

            If licenseKey = "" Then
                errorMsg = "Unable to Load License"
                Return Nothing
            End If

            settings = FromLicenseKey(licenseKey, "", errorMsg)
        Else
            settings = FromFileName(licenseFile, "", errorMsg)
        End If


        Return settings
    End Function

    ''' <summary>
    ''' OpenSubKey with write access does not create the key. If the key is missing, the first
    ''' SetValue throws and the exception message is appended to errorMsg. The id is written before
    ''' the license, so a failure on the second write leaves only the id updated.
    ''' </summary>
    Private Shared Sub WriteFingerPrintToRegistry(ByVal product As String, ByVal terms As SysaviaRSA.LicenseTerms, ByVal logger As AdvancedLogger, ByRef errorMsg As String)
        Try
            Dim key = String.Concat(_HIDDEN_REGISTRY_OLD, product, "\Contract")
            Dim hiddenSubKeyMachine = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, True)

            hiddenSubKeyMachine.SetValue("id", StyleLib.AESEncrypt(terms.HardwareID(), passPhrase))
            hiddenSubKeyMachine.SetValue("license", StyleLib.AESEncrypt(terms.ToFileContents(), passPhrase))
        Catch ex As Exception
            errorMsg += ex.Message
        End Try
    End Sub

    Private Shared Sub RemoveFingerPrintFromRegistry(ByVal product As String, ByVal logger As AdvancedLogger, ByRef errorMsg As String)
    End Sub

    ''' <summary>
    ''' Runs TimeCheck first and stops on its failure, then requires the Contract key to exist. Only
    ''' TimeCheck sets failReason, so a False from the existence check leaves failReason at its
    ''' incoming value.
    ''' </summary>
    Public Shared Function AdvancedLicenseCheck(ByVal product As String, ByVal terms As SysaviaRSA.LicenseTerms, ByRef failReason As LicenseFailReason, ByRef msg As String, ByVal logger As AdvancedLogger) As Boolean
        If Not TimeCheck(product, logger, failReason) Then
            Return False
        End If

        If Not ExpireDateExistsFor(product, logger) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True when "&lt;base&gt;\Products\&lt;product&gt;\Contract" opens under HKLM or HKCU
    ''' for either base path; no value is read. For example, product "P" and the newer base path
    ''' give "SOFTWARE\Microsoft \Net\Products\P\Contract". Any exception, such as denied access,
    ''' yields False.
    ''' </summary>
    Private Shared Function ExpireDateExistsFor(ByVal product As String, ByVal logger As AdvancedLogger) As Boolean


        Try

            Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Nothing
            Dim hiddenSubKeyUser As Microsoft.Win32.RegistryKey = Nothing

            CType(_regKeyPaths, List(Of String)).ForEach(Sub(regKey As String)
                                     Dim key = String.Concat(regKey, "\Products\", product, "\Contract")
                                     ' Each hive keeps the first path that opened, so the older
                                     ' path is only tried when the newer one is missing.
                                     If hiddenSubKeyMachine Is Nothing Then
                                         hiddenSubKeyMachine = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
                                     End If
                                     If hiddenSubKeyUser Is Nothing Then
                                         hiddenSubKeyUser = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, False)
                                     End If
                                 End Sub)

            If hiddenSubKeyMachine Is Nothing AndAlso hiddenSubKeyUser Is Nothing Then
                Return False
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region "Time Check"

    ''' <summary>
    ''' Only records the current time as the last run. It returns False only on an exception, so a
    ''' False from StoreLastRunTime when no writable key exists still yields True here.
    ''' </summary>
    Public Shared Function GenerateKeyPair(ByVal logger As AdvancedLogger) As Boolean
        Try
            StoreLastRunTime(logger)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works in two phases, each of which opens the Installs key again. First, a stored LastRunTime
    ''' later than the current time fails with failTimeCheck, and a missing one is created. Then a
    ''' stored ExpiresOn earlier than now fails with failExpired; otherwise the current time is
    ''' recorded. If the key cannot be opened for writing, both checks are skipped and the result is
    ''' True. For example, with the clock set an hour behind the stored time, the first phase fails.
    ''' </summary>
    Public Shared Function TimeCheck(ByVal product As String, ByVal logger As AdvancedLogger, ByRef failreason As LicenseFailReason) As Boolean
        Dim key As Microsoft.Win32.RegistryKey

        ' make sure date of this run is not earlier than last knwon run
        If GetHiddenRegKeyForWrite(key, logger) Then
            Dim iReturn = key.GetValue(_HIDDEN_KEY_LASTRUNTIME)
            If iReturn IsNot Nothing Then
                ' The stored text comes from DateTime.Now.ToString() and is converted back here
                ' with the current culture, so the write and the read must use the same date
                ' format.
                Dim lastRunTime As DateTime = iReturn
                If DateTime.Now < lastRunTime Then
                    failreason = StyleLib.failTimeCheck
                    Return False
                End If
            Else
                ' create LastRunTime
                StoreLastRunTime(logger)
            End If
        End If

        ' make sure license did not expire
        If GetHiddenRegKeyForWrite(key, logger) Then
            Dim aValue = key.GetValue(_HIDDEN_KEY_EXPIRESON)
            If (aValue IsNot Nothing) Then
                Dim expiryDate As DateTime = aValue
                If DateTime.Now > expiryDate Then
                    failreason = StyleLib.failExpired
                    Return False
                End If
            End If
            ' Each passing check moves LastRunTime forward, which raises the floor that the next
            ' run is compared against.
            StoreLastRunTime(logger)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the time as culture-formatted text. It returns False without writing when no writable
    ''' Installs key can be opened.
    ''' </summary>
    Private Shared Function StoreLastRunTime(ByVal logger As AdvancedLogger) As Boolean
        Dim k As Microsoft.Win32.RegistryKey
        If Not GetHiddenRegKeyForWrite(k, logger) Then
            Return False
        End If
        k.SetValue(_HIDDEN_KEY_LASTRUNTIME, DateTime.Now.ToString(), Microsoft.Win32.RegistryValueKind.[String])
        Return True
    End Function

    ''' <summary>
    ''' Tries "&lt;base&gt;\Installs" under HKLM for writing, for each base path in order, and keeps
    ''' the first one that opens. A missing key is not created. Any exception, such as lacking write
    ''' rights to HKLM, leaves key Nothing, so the result is False and the caller's key is Nothing
    ''' too.
    ''' </summary>
    Private Shared Function GetHiddenRegKeyForWrite(ByRef key As Microsoft.Win32.RegistryKey, ByVal logger As AdvancedLogger) As Boolean
        Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Nothing

        ' accept even broken registry - just let it fail
        Try
            CType(_regKeyPaths, List(Of String)).ForEach(Sub(regKey As String)
                                     If hiddenSubKeyMachine Is Nothing Then
                                         Dim key3 As String = String.Concat(regKey, "\Installs")
                                         hiddenSubKeyMachine = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key3, True)
                                     End If
                                 End Sub)
            key = hiddenSubKeyMachine
        Catch
            key = Nothing
        End Try

        Return key IsNot Nothing
    End Function

#End Region

#Region "Invalidation"
    Private Shared Sub StoreExpireDate(ByVal product As String, ByVal expiresOn As DateTime, ByVal logger As AdvancedLogger, ByRef errorMsg As String)
    End Sub

    ''' <summary>
    ''' Rejects the lock, returning Nothing, when either base path has no Installs key in both hives
    ''' or when the licensed hardware list shows an invalidated entry for this product. Otherwise
    ''' the server result from LicensingClient_LMS.LockInvalidate is returned.
    ''' </summary>
    Public Shared Function LockInvalidate(ByVal product As String, ByVal logger As AdvancedLogger) As String
        Dim isRejected As Boolean = False
        CType(_regKeyPaths, List(Of String)).ForEach(Sub(regKey As String)
                                 Dim key As String = String.Concat(regKey, "\Installs")
                                 Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
                                 Dim hiddenSubKeyUser As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, False)

                                 If hiddenSubKeyMachine Is Nothing AndAlso hiddenSubKeyUser Is Nothing Then
                                     isRejected = True
                                     ' Exit Sub leaves only the lambda for this path; ForEach
                                     ' still runs the next path, and isRejected stays True.
                                     Exit Sub
                                 End If

                                 ' is anyone is yet invalidated - reject it now
                                 Dim gResponse As String = StyleLib.GetLicensedHardware(product)
                                 Dim cvResponse = JsonDeserilize(Of List(Of CustomerProduct))(gResponse)
                                 Dim vList = cvResponse.Data
                                 If vList.Exists(Function(v) v.productGUID = product AndAlso v.isInvalidated) Then
                                     isRejected = True
                                     Exit Sub
                                 End If

                             End Sub)
        If isRejected Then
            Return Nothing
        End If
        Return LicensingClient_LMS.LockInvalidate(product)
    End Function

    ''' <summary>
    ''' Applies the same checks as LockInvalidate but only reports the outcome: True when neither
    ''' base path hit a rejecting case.
    ''' </summary>
    Private Shared Function IsNotInvalidated(ByVal product As String, ByVal logger As AdvancedLogger) As Boolean
        Dim isInvalidated As Boolean = False
        CType(_regKeyPaths, List(Of String)).ForEach(Sub(regKey As String)
                                 Dim key As String = String.Concat(regKey, "\Installs")
                                 Dim hiddenSubKeyMachine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
                                 Dim hiddenSubKeyUser As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, False)

                                 If hiddenSubKeyMachine Is Nothing AndAlso hiddenSubKeyUser Is Nothing Then
                                     isInvalidated = True
                                     Exit Sub
                                 End If

                                 ' is anyone is yet invalidated - reject it now
                                 Dim gResponse As String = StyleLib.GetLicensedHardware(product)

                                 Dim cvResponse = JsonDeserilize(Of List(Of CustomerProduct))(gResponse)
                                 Dim vList = cvResponse.Data
                                 If vList.Exists(Function(v) v.productGUID = product AndAlso v.isInvalidated) Then
                                     isInvalidated = True
                                     Exit Sub
                                 End If
                             End Sub)

        Return Not isInvalidated
    End Function

    ''' <summary>
    ''' The logged path is the fixed text "undefined". The server call receives the fixed package
    ''' string "CoreL" and the product.
    ''' </summary>
    Public Shared Function ReleaseInvalidate(ByVal product As String, ByVal logger As AdvancedLogger) As Boolean

        Dim key As String = "undefined"

        If logger IsNot Nothing Then
            logger.EventLog("Regkey Path: " + key)
        End If

        Dim PackageVersion As String = "CoreL"

        Return LicensingClient_LMS.ReleaseInvalidate(PackageVersion, product)
    End Function

    ''' <summary>
    ''' Same as ReleaseInvalidate, but for all products at once, with no product argument.
    ''' </summary>
    Public Shared Function ReleaseInvalidateAll(ByVal logger As AdvancedLogger) As Boolean

        Dim key As String = "undefined"

        If logger IsNot Nothing Then
            logger.EventLog("Regkey Path: " + key)
        End If

        Dim PackageVersion As String = "CoreL"

        Return LicensingClient_LMS.ReleaseInvalidateAll(PackageVersion)
    End Function

#End Region

    ''' <summary>
    ''' An empty result from HidStoreRateLimited leads to a fresh code from GetReactivationCode. A
    ''' non-empty result is returned as is in place of a code.
    ''' </summary>
    Public Shared Function GenerateReactivationCode(ByVal hid As String, ByVal product As String, ByVal logger As AdvancedLogger) As String
        Dim key As New license With {
            .hid = hid,
            .productID = product
        }
        Dim hResponse As String = LicensingClient_LMS.HidStoreRateLimited(key, logger)
        If hResponse = "" Then
            Dim response = LicensingClient_LMS.GetReactivationCode(key)
            Return response
        Else
            Return hResponse
        End If
    End Function

    ''' <summary>
    ''' An empty result from HidStoreRateLimited leads to a HidStore call, whose Success becomes the
    ''' result. A non-empty result returns True without storing anything.
    ''' </summary>
    Public Shared Function GenerateReactivationCode(ByVal lic As license, ByVal logger As AdvancedLogger) As Boolean
        Dim previouslyStored = LicensingClient_LMS.HidStoreRateLimited(lic, logger)
        If previouslyStored = "" Then
            Dim response = LicensingClient_LMS.HidStore(lic)
            Return response.Success
        Else
            Return True
        End If
    End Function

    Public Shared Function GetLastLicensedHardwareID(ByVal product As String, ByVal index As Integer) As String
        Dim tler = StyleLib.GetLicensedHardware(product)
        Dim licenseResponse As List(Of CustomerProduct)
        licenseResponse = JsonDeserilize(Of List(Of CustomerProduct))(tler).Data
        ' The index is not checked; one outside the list throws ArgumentOutOfRangeException.
        Return licenseResponse(index).hid
    End Function

    ''' <summary>
    ''' Returns the stored shadow HID, creating one from the override or hardware HID when none is
    ''' stored yet; the input HID is only used for that creation. isNewShadowHID is reset at the
    ''' start and set True only when a new ID is written.
    ''' </summary>
    Public Shared Function GetShadowHardwareID(ByVal logger As AdvancedLogger, Optional ByVal overrideHID As String = Nothing, Optional ByRef isNewShadowHID As Boolean = False) As String
        isNewShadowHID = False

        ' If overrideHID is provided, base the shadow HID off of it, otherwise use the hardware HID
        Dim hid As String
        If String.IsNullOrWhiteSpace(overrideHID) Then
            hid = GetHID_Hardware(logger)
        Else
            hid = overrideHID
        End If

        ' Get the previously used (real) shadow HID.
        Dim realShadowHID As String
        ' CreateSubKey opens or creates the key with write access. Without write rights to HKLM it
        ' throws, and this method does not catch that.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(_HIDDEN_REGISTRY_KEY_NAME)
        Dim hiddenSubKey As Microsoft.Win32.RegistryKey = key.CreateSubKey(_SYSAVIA_REGISTRY_KEY_NAME)

        Dim encryptedRealShadowHID = CStr(hiddenSubKey.GetValue(_HIDDEN_KEY_SHADOWHID))
        If String.IsNullOrWhiteSpace(encryptedRealShadowHID) Then
            realShadowHID = ""
        Else
            realShadowHID = AESDecrypt(encryptedRealShadowHID, passPhrase)
        End If

        ' No shadow HID existed in registry before; create a new one now
        If String.IsNullOrWhiteSpace(realShadowHID) Then
            realShadowHID = StyleLib.GenerateNewShadowHID(hid)
            hiddenSubKey.SetValue(_HIDDEN_KEY_SHADOWHID, AESEncrypt(realShadowHID, passPhrase))

            isNewShadowHID = True

        Else
            ' The existing value is encrypted again and written back, so the stored text is
            ' rewritten on every call even when the ID stays the same.
            hiddenSubKey.SetValue(_HIDDEN_KEY_SHADOWHID, AESEncrypt(realShadowHID, passPhrase))
        End If

        Return realShadowHID
    End Function

    Public Shared Sub RemoveShadowHardwareID(ByVal logger As AdvancedLogger)
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(_HIDDEN_REGISTRY_KEY_NAME)
        Dim hiddenSubKey As Microsoft.Win32.RegistryKey = key.CreateSubKey(_SYSAVIA_REGISTRY_KEY_NAME)

        ' DeleteValue without a second argument throws ArgumentException when ShadowHID is absent,
        ' so calling this twice fails.
        hiddenSubKey.DeleteValue(_HIDDEN_KEY_SHADOWHID)
    End Sub

    ''' <summary>
    ''' Validates a HID deactivation code by comparing it to the hardware HID.
    ''' </summary>
    ''' <param name="product">This parameter is unused.</param>
    ''' <param name="code">The code to be compared to the hardware HID.</param>
    ''' <param name="logger">Logger.</param>
    ''' <returns>Boolean.</returns>
    Public Shared Function ValidateReactivationCode(ByVal product As String, ByVal code As String, ByVal logger As AdvancedLogger) As Boolean

        ' The code passes only when it matches the current machine's hardware HID exactly, using
        ' the plain string = comparison.
        Dim hid As String = GetHID_Hardware(logger)

        Return ValidateDeactivationCode(hid, code, logger)

    End Function

    Public Shared Function ValidateDeactivationCode(ByVal lic As license, ByVal code As String, ByVal logger As AdvancedLogger) As Boolean
        ' In Visual Basic, = treats Nothing and "" as equal, so a license with no hid accepts an
        ' empty code.
        Return lic.hid = code
    End Function

    Public Shared Function ValidateDeactivationCode(ByVal hid As String, ByVal code As String, ByVal logger As AdvancedLogger) As Boolean
        ' In Visual Basic, = treats Nothing and "" as equal, so a Nothing HID matches an empty
        ' code.
        Return hid = code
    End Function

    Public Shared Function RemoveLicense(ByVal product As String, ByVal logger As AdvancedLogger) As Boolean
        Return True
    End Function


End Class

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As System.Resources.ResourceManager

        Private resourceCulture As System.Globalization.CultureInfo

        ''' <summary>
        '''   Returns the cached ResourceManager instance used by this class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager for "CoreL.Resources" is created on first use and then reused for
                ' every later lookup.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CoreL.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        '''   Overrides the current thread's CurrentUICulture property for all
        '''   resource lookups using this strongly typed resource class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        '''   Looks up a localized string similar to the RSA public key.
        ''' </summary>
        Friend ReadOnly Property public_key() As String
            Get
                ' If resourceCulture is Nothing, ResourceManager looks up the key with the current
                ' thread's UI culture.
                Return ResourceManager.GetString("public_key", resourceCulture)
            End Get
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' The Synchronized wrapper shares one thread-safe settings instance, which Default
        ''' returns.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
