''' <summary>
''' Stores and reads the program's language choices and plotter install locations in the current
''' user's registry, under a fixed SOFTWARE, company and application key chain. Most methods walk
''' that chain themselves. Readers open keys with OpenSubKey and return Nothing, an empty collection
''' or a default when a level is missing. Writers create missing levels with CreateSubKey. Language
''' data sits under the Languages key in four branches: Default, ProgramLanguages (keyed by a
''' version string built from the application's major, minor and zero-padded build numbers),
''' LastActiveProgramLanguage (one entry per version) and CurrentLanguage (one entry per running
''' process ID). Only the constructor and CleanCurrentLanguagesRegistry are instance members,
''' sharing the process ID captured at construction.
''' </summary>
Public Class RegistryAccess

#Region "Constants"

    ''' <summary>
    ''' Every registry path starts at HKEY_CURRENT_USER and descends SOFTWARE_KEY, then
    ''' COMPANY_NAME, then APPLICATION_NAME, so changing any of these three names moves all stored
    ''' data for every method at once.
    ''' </summary>
    Private Const SOFTWARE_KEY As String = "SOFTWARE"
    Private Const COMPANY_NAME As String = "GARNEMEX"
    Private Const APPLICATION_NAME As String = "GARNEMEX-EFM"
    ''' <summary>
    ''' Parent key of the four language branches: Default, ProgramLanguages,
    ''' LastActiveProgramLanguage and CurrentLanguage.
    ''' </summary>
    Private Const LANGUAGES As String = "Languages"
    ''' <summary>
    ''' Entries under this key are named by a fixed English label plus the version string, built the
    ''' same way in SetDefaultLanguageRegistry and GetDefaultLanguageRegistry.
    ''' </summary>
    Private Const DEFAULTLANGUAGES As String = "Default" 'This is the name of the subkey for the default languages

    ''' <summary>
    ''' Set once in the constructor; CleanCurrentLanguagesRegistry uses it so that the
    ''' CurrentLanguage entry of this very process is never treated as stale.
    ''' </summary>
    Private MyProcessID As Integer 'This is used in Registry Access. 

#End Region

#Region "Public Constants"

    'Sub Keys of Languages
    Public Const CURRENTLANGUAGE As String = "CurrentLanguage" 'During initialization as it opens, the program saves the list of current languages as well
    ''' <summary>
    ''' Under this key each subkey is a version string that holds the five language values directly,
    ''' with no per-language level beneath it.
    ''' </summary>
    Public Const LASTACTIVEPROGRAMLANGUAGE As String = "LastActiveProgramLanguage" 'This is language that was last used. It becomes the current language upon startup.
    ''' <summary>
    ''' Under this key each version subkey, e.g. 2.5.007, holds one subkey per language associated
    ''' with that version, each carrying the five language values.
    ''' </summary>
    Public Const PROGRAMLANGUAGES As String = "ProgramLanguages"
    'When the user switches to another language, this activeLanguage is saved in registery.
    Public Const LASTACTIVELANGUAGE As String = "LastLanguage"

    'Plotter Locations
    Public Const EFMPLOTTER As String = "Plotter"
    ''' <summary>
    ''' Subkey of the plotter key whose values map a version name (the value name) to an install
    ''' location string (the value data).
    ''' </summary>
    Public Const EFMPLOTTERLOCATIONS As String = "InstallLocations"
    ''' <summary>
    ''' Value name used when a plotter method is called without a version; GetPlottersRegistry
    ''' always seeds a Default entry, so its result is never empty.
    ''' </summary>
    Public Const EFMPLOTTERDEFAULT As String = "Default"

#End Region

#Region "LastLanguage"
    'This is a public shared which will allow other classes to access this information as long as they have access to RegistryAccess.dll

    Public Shared Property LastLanguage As clsLanguage = Nothing

#End Region

#Region "Public Methods for Language Retrieval"

    ''' <summary>
    ''' Captures the current process ID once, so CleanCurrentLanguagesRegistry can tell its own
    ''' CurrentLanguage entry apart from those left by other processes.
    ''' </summary>
    Sub New()

        'Registry Access
        MyProcessID = Process.GetCurrentProcess.Id

    End Sub

    ''' <summary>
    ''' Writes the language to the Default branch under a name made of a fixed English label, a
    ''' space and the version. For example, version 2.5.7 appends 2.5.007.
    ''' GetDefaultLanguageRegistry builds the identical name, so the two format strings must stay in
    ''' step or the entry is never found again.
    ''' </summary>
    Public Shared Sub SetDefaultLanguageRegistry(ByVal LanguageIn As clsLanguage)

        'Set the Registry Language Versions for the Last Active Language.....
        Dim KeyName As String = String.Format("{0} {1}.{2}.{3:000}", "English (GARNEMEX)", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        ' Passing True routes the write to Languages\Default\<KeyName> instead of the versioned
        ' ProgramLanguages branch.
        SetLanguageRegistryValues(KeyName, LanguageIn, True)

    End Sub

    ''' <summary>
    ''' Reads back the entry stored by SetDefaultLanguageRegistry for the running version; it
    ''' returns Nothing when that entry has not been written yet.
    ''' </summary>
    Public Shared Function GetDefaultLanguageRegistry() As clsLanguage

        Dim KeyName As String = String.Format("{0} {1}.{2}.{3:000}", "English (GARNEMEX)", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        ' The True flag sends the lookup to the Default branch, where entries have no version
        ' level of their own; the version is carried in the key name instead.
        Return GetLanguageFromRegistry(KeyName, True)

    End Function

    ''' <summary>
    ''' Thin wrapper that records the language under this process's ID in the CurrentLanguage
    ''' branch, replacing what this process stored before.
    ''' </summary>
    Public Shared Sub SetCurrentLanguage(ByVal LanguageIn As clsLanguage)

        'Data access calls to set values in the registry or configuration settings.
        SetCurrentLanguageRegistry(LanguageIn)

    End Sub

    Public Shared Sub DeleteCurrentLanguage()

        ' Removes the CurrentLanguage entry of the calling process. The ID is looked up afresh
        ' because a shared method cannot reach the instance field MyProcessID.
        DeleteCurrentLangaugeRegistry(Process.GetCurrentProcess.Id)

    End Sub

#End Region

#Region "Isolated Registry Access Methods"

    ''' <summary>
    ''' Scans every value name directly under the application key and returns the first one equal to
    ''' key. The comparison is case-sensitive, so a name differing only in case returns defaultValue
    ''' even though the registry itself treats names case-insensitively.
    ''' </summary>
    Public Shared Function GetStringRegistryValue(ByVal key As String, ByVal defaultValue As String) As String

        'Returns the specified key from the application registry.
        'If the key is not found, then it returns defaultValue.

        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                For Each keyname As String In reqApplication.GetValueNames
                    ' CType converts the stored object to String. A missing company or application
                    ' key, or no matching name, falls through to defaultValue.
                    If keyname = key Then Return CType(reqApplication.GetValue(keyname), String)
                Next
            End If
        End If

        Return defaultValue

    End Function

    ''' <summary>
    ''' Creates the company and application keys if they are absent, then writes stringValue under
    ''' key, replacing any earlier value of that name; GetStringRegistryValue reads it back from the
    ''' same place.
    ''' </summary>
    Public Shared Sub SetStringRegistryValue(ByVal key As String, ByVal stringValue As String)

        'Sets the specified key value to stringValue.
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        ' CreateSubKey opens the key when it exists and creates it otherwise, so this writer also
        ' works on a first run when nothing has been stored yet.
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then reqApplication.SetValue(key, stringValue)
        End If

    End Sub

#End Region

#Region "clsLanguaage Retrieval from the Registy"

    ''' <summary>
    ''' Reads the whole ProgramLanguages list for the running version on every call, then checks for
    ''' the language's upper-cased Name. It only matches entries whose key name, once upper-cased,
    ''' equals that name, e.g. an entry stored under KeyName French matches a Name of french.
    ''' </summary>
    Public Shared Function IsAssociatedLanguage(language As clsLanguage) As Boolean
        Dim Languages = GetLanguagesFromRegistry()
        Return Languages.Languages.ContainsKey(language.Name.ToUpper)
    End Function

    ''' <summary>
    ''' Builds a clsLanguages from every subkey of ProgramLanguages\&lt;version&gt;, keyed by the
    ''' upper-cased subkey name. For example, version 2.5.7 reads ProgramLanguages\2.5.007. Any
    ''' missing level yields an empty collection rather than Nothing, so callers can always use
    ''' .Languages.
    ''' </summary>
    Public Shared Function GetLanguagesFromRegistry() As clsLanguages

        ' The build number is zero-padded to at least three digits: build 7 gives 2.5.007 and
        ' build 1234 gives 2.5.1234. Every reader and writer must produce exactly this text for
        ' the entries to line up.
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware, reqCompany, reqApplication, reqLanguages, reqProgramLanguages, reqLanguageKey As Microsoft.Win32.RegistryKey
        Dim Languages As New clsLanguages

        reqSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        reqCompany = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            reqApplication = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If reqApplication IsNot Nothing Then
                reqLanguages = reqApplication.OpenSubKey(RegistryAccess.LANGUAGES, True)
                If reqLanguages IsNot Nothing Then
                    reqProgramLanguages = reqLanguages.OpenSubKey(PROGRAMLANGUAGES, True)
                    If reqProgramLanguages IsNot Nothing Then
                        'Retrieve all the Languages from the Version for the Language that are associated with the program version...
                        Dim reqVersion As Microsoft.Win32.RegistryKey = reqProgramLanguages.OpenSubKey(VersionName, True)
                        If reqVersion IsNot Nothing Then
                            ' ToList takes a snapshot of the names before the loop opens each
                            ' subkey in turn.
                            For Each SubKeyName As String In reqVersion.GetSubKeyNames.ToList
                                'for each Language associated with the program version
                                reqLanguageKey = reqVersion.OpenSubKey(SubKeyName, True)
                                If reqLanguageKey IsNot Nothing Then
                                    ' A fresh clsLanguage for each subkey; values not present in
                                    ' the entry leave the clsLanguage defaults in place.
                                    Dim Language As New clsLanguage
                                    For Each LanguageKeyName As String In reqLanguageKey.GetValueNames
                                        Select Case LanguageKeyName
                                            Case "Name" : Language.Name = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                            Case "LanguageFile" : Language.LanguageFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                            Case "DemonstrationProject" : Language.DemonstrationProject = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                            Case "QuickStartGuideFile" : Language.QuickStartGuideFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                            Case "LanguageCulture" : Language.LanguageCulture = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                            ' Flags are set from the mere presence of a value with
                                            ' that name, not from its content: IsAssociated
                                            ' becomes True, while IsSelected and IsDefault are
                                            ' forced to False.
                                            Case "IsAssociated" : Language.IsAssociated = True
                                            Case "IsSelected" : Language.IsSelected = False
                                            Case "IsDefault" : Language.IsDefault = False
                                        End Select
                                    Next
                                    ' A clone of the parsed object is added under the upper-cased
                                    ' subkey name, the same key IsAssociatedLanguage looks up.
                                    Languages.Languages.Add(SubKeyName.ToUpper, DirectCast(Language.Clone, clsLanguage))
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return Languages

    End Function

    ''' <summary>
    ''' Reads the single entry LastActiveProgramLanguage\&lt;version&gt; written by
    ''' SetLastActiveLanguageRegistry. It returns Nothing when the running version has no entry, so
    ''' an entry saved under another version is not picked up.
    ''' </summary>
    Public Shared Function GetLastActiveProgramLanguage() As clsLanguage

        'Retrieve the LastActiveLanguage from Registry for the Current Program version (VERSION)
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware, reqCompany, reqApplication, reqLanguages, reqLastActiveProgramLanguage, reqLanguageKey As Microsoft.Win32.RegistryKey
        Dim LastActiveLanguage As clsLanguage = Nothing

        reqSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        reqCompany = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            reqApplication = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If reqApplication IsNot Nothing Then
                reqLanguages = reqApplication.OpenSubKey(LANGUAGES, True)
                If reqLanguages IsNot Nothing Then
                    reqLastActiveProgramLanguage = reqLanguages.OpenSubKey(LASTACTIVEPROGRAMLANGUAGE, True)
                    If reqLastActiveProgramLanguage IsNot Nothing Then
                        'Retrieve the LastActiveProgramLanguage for the Current Program Version
                        reqLanguageKey = reqLastActiveProgramLanguage.OpenSubKey(VersionName, True)
                        If reqLanguageKey IsNot Nothing Then
                            LastActiveLanguage = New clsLanguage
                            For Each LanguageKeyName As String In reqLanguageKey.GetValueNames
                                Select Case LanguageKeyName
                                    Case "Name" : LastActiveLanguage.Name = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                    Case "LanguageFile" : LastActiveLanguage.LanguageFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                    Case "DemonstrationProject" : LastActiveLanguage.DemonstrationProject = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                    Case "QuickStartGuideFile" : LastActiveLanguage.QuickStartGuideFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                    Case "LanguageCulture" : LastActiveLanguage.LanguageCulture = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                    ' Flag values, when present, only reset the matching
                                    ' properties to False; the Case labels compare value names
                                    ' with exact spelling.
                                    Case "IsAssociated" : LastActiveLanguage.IsAssociated = False
                                    Case "IsSelected" : LastActiveLanguage.IsSelected = False
                                    Case "isDefault" : LastActiveLanguage.IsDefault = False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return LastActiveLanguage

    End Function

    ''' <summary>
    ''' Reads one named entry, from Default\&lt;KeyLanguageName&gt; when isDefault is True or from
    ''' ProgramLanguages\&lt;version&gt;\&lt;KeyLanguageName&gt; otherwise. It returns Nothing when
    ''' the entry or its version key is missing.
    ''' </summary>
    Public Shared Function GetLanguageFromRegistry(ByVal KeyLanguageName As String, Optional ByVal isDefault As Boolean = False) As clsLanguage

        'Retrieve the LastActiveLanguage from Registry for the Current Program version (VERSION)
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware, reqCompany, reqApplication, reqLanguages, reqLanguageKey, reqProgramLanguages As Microsoft.Win32.RegistryKey
        Dim LastActiveLanguage As clsLanguage = Nothing

        reqSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        reqCompany = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            reqApplication = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If reqApplication IsNot Nothing Then
                reqLanguages = reqApplication.OpenSubKey(LANGUAGES, True)
                If reqLanguages IsNot Nothing Then
                    If isDefault Then
                        ' CreateSubKey creates an empty Default key when none exists, so even this
                        ' read can add a key to the registry; the lookup below then finds nothing
                        ' and returns Nothing.
                        Dim reqLanguagesDefault As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(DEFAULTLANGUAGES)
                        If reqLanguagesDefault IsNot Nothing Then
                            reqLanguageKey = reqLanguagesDefault.OpenSubKey(KeyLanguageName, True)
                            If reqLanguageKey IsNot Nothing Then
                                LastActiveLanguage = New clsLanguage
                                For Each LanguageKeyName As String In reqLanguageKey.GetValueNames
                                    Select Case LanguageKeyName
                                        Case "Name" : LastActiveLanguage.Name = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "LanguageFile" : LastActiveLanguage.LanguageFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "DemonstrationProject" : LastActiveLanguage.DemonstrationProject = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "QuickStartGuideFile" : LastActiveLanguage.QuickStartGuideFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "LanguageCulture" : LastActiveLanguage.LanguageCulture = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        ' IsAssociated and IsDefault follow the branch being read,
                                        ' but only when the entry carries values with those names.
                                        ' SetLanguageRegistryValues does not write them, so
                                        ' entries it created keep the clsLanguage defaults.
                                        Case "IsAssociated" : LastActiveLanguage.IsAssociated = Not isDefault
                                        Case "IsSelected" : LastActiveLanguage.IsSelected = False
                                        Case "IsDefault" : LastActiveLanguage.IsDefault = isDefault
                                    End Select
                                Next
                            End If
                        End If

                    Else
                        ' This likewise creates an empty ProgramLanguages key if absent. The
                        ' version key is only opened, so a missing version returns Nothing without
                        ' creating it.
                        reqProgramLanguages = reqLanguages.CreateSubKey(PROGRAMLANGUAGES)
                        Dim reqVersion As Microsoft.Win32.RegistryKey = reqProgramLanguages.OpenSubKey(VersionName, True)
                        If reqVersion IsNot Nothing Then
                            reqLanguageKey = reqVersion.OpenSubKey(KeyLanguageName, True)
                            If reqLanguageKey IsNot Nothing Then
                                LastActiveLanguage = New clsLanguage
                                For Each LanguageKeyName As String In reqLanguageKey.GetValueNames
                                    Select Case LanguageKeyName
                                        Case "Name" : LastActiveLanguage.Name = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "LanguageFile" : LastActiveLanguage.LanguageFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "DemonstrationProject" : LastActiveLanguage.DemonstrationProject = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "QuickStartGuideFile" : LastActiveLanguage.QuickStartGuideFile = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "LanguageCulture" : LastActiveLanguage.LanguageCulture = CType(reqLanguageKey.GetValue(LanguageKeyName), String)
                                        Case "IsAssociated" : LastActiveLanguage.IsAssociated = Not isDefault
                                        Case "IsSelected" : LastActiveLanguage.IsSelected = False
                                        Case "IsDefault" : LastActiveLanguage.IsDefault = isDefault
                                    End Select
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return LastActiveLanguage

    End Function

#End Region

#Region "clsLanguages Delete from Registery "

    ''' <summary>
    ''' Removes ProgramLanguages\&lt;version&gt;\&lt;KeyLanguageName&gt; for the running version.
    ''' DeleteSubKey with False does nothing when the key is absent, but it throws if that key has
    ''' subkeys of its own.
    ''' </summary>
    Public Shared Sub DeleteLanguageFromRegistry(ByVal KeyLanguageName As String)

        'Modify to get the VersionName
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        ' Every level is created if missing, so deleting from an empty registry still leaves the
        ' chain down to the version key behind.
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqProgramLanguages = reqLanguages.CreateSubKey(PROGRAMLANGUAGES)
                    If reqProgramLanguages IsNot Nothing Then
                        Dim reqVersion As Microsoft.Win32.RegistryKey = reqProgramLanguages.CreateSubKey(VersionName)
                        If reqVersion IsNot Nothing Then
                            reqVersion.DeleteSubKey(KeyLanguageName, False)
                        End If
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes the LastActiveProgramLanguage entry for the running version only; entries stored for
    ''' other versions are kept.
    ''' </summary>
    Public Shared Sub DeleteLastActiveLanguageFromRegistry()

        'Modify to get the VersionName
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqLastActiveProgramLanguage = reqLanguages.CreateSubKey(LASTACTIVEPROGRAMLANGUAGE)
                    If reqLastActiveProgramLanguage IsNot Nothing Then
                        ' False suppresses the error when this version has no entry.
                        reqLastActiveProgramLanguage.DeleteSubKey(VersionName, False)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes each subtree directly under ProgramLanguages, which removes every version's list of
    ''' associated languages. Only a subkey whose name equals LASTACTIVEPROGRAMLANGUAGE is spared.
    ''' </summary>
    Public Shared Sub DeleteAllAssociatedLanguagesFromRegistry()

        'Decided to delete all but the last active language
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqProgramLanguages = reqLanguages.CreateSubKey(PROGRAMLANGUAGES)
                    If Not IsNothing(reqProgramLanguages) Then
                        ' ToList copies the names first because subkeys are deleted while the loop
                        ' runs.
                        For Each SubKeyName As String In reqProgramLanguages.GetSubKeyNames.ToList
                            If SubKeyName <> LASTACTIVEPROGRAMLANGUAGE Then
                                ' DeleteSubKeyTree removes the version key together with all
                                ' language subkeys beneath it; False ignores a name that is
                                ' already gone.
                                reqProgramLanguages.DeleteSubKeyTree(SubKeyName, False)
                            End If
                        Next
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prunes CurrentLanguage entries left by processes that have ended. It lists the registered
    ''' process IDs and deletes each one that is neither this process nor a live process found by
    ''' the name passed to GetProcessesByName.
    ''' </summary>
    Public Sub CleanCurrentLanguagesRegistry()

        'Get all the current languages...
        Dim CurrentLanguagesProcesses As List(Of String) = GetCurrentLanguagesProcessIDs()

        'current language is greater than 1 count (itself)....must delete old entries marked as deprecated.
        If CurrentLanguagesProcesses.Count > 1 Then
            ' Only processes with this exact name count as live, so an entry belonging to a
            ' process running under any other name is treated as stale.
            Dim Processes As Process() = Process.GetProcessesByName("EFM")

            'IDs of All existing EFM programs..
            Dim ProcessIDs As New List(Of String)
            For Each ProcessObject As Process In Processes
                'We need to get the process ID correctly..
                If Not ProcessObject.Id.ToString = MyProcessID Then ProcessIDs.Add(ProcessObject.Id.ToString)
            Next

            'Deleting "Current Language" entries that are not active.....
            For Each ProcessID As String In CurrentLanguagesProcesses
                ' Convert.ToInt32 parses the subkey name back into the integer
                ' DeleteCurrentLangaugeRegistry expects, and it throws on a subkey name that is
                ' not numeric.
                If Not ProcessIDs.Contains(ProcessID) AndAlso ProcessID <> CStr(MyProcessID) Then DeleteCurrentLangaugeRegistry(Convert.ToInt32(ProcessID))
            Next
        End If

    End Sub

#End Region

#Region "Custom Language Registry....in EFM 2.5"

    ''' <summary>
    ''' Returns the subkey names under CurrentLanguage, each a process ID as decimal text written by
    ''' SetCurrentLanguageRegistry. It returns an empty list when any level is missing.
    ''' </summary>
    Public Shared Function GetCurrentLanguagesProcessIDs() As List(Of String)

        Dim reqSoftware, reqCompany, reqApplication, reqLanguages, reqLanguage As Microsoft.Win32.RegistryKey

        'Let's get all of the process IDs of the current languages
        Dim listCurrentIDs As New List(Of String)

        reqSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        reqCompany = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            reqApplication = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                reqLanguages = reqApplication.OpenSubKey(LANGUAGES, True)
                If reqLanguages IsNot Nothing Then
                    reqLanguage = reqLanguages.OpenSubKey(CURRENTLANGUAGE, True)
                    If (reqLanguage IsNot Nothing) Then
                        listCurrentIDs = reqLanguage.GetSubKeyNames.ToList
                    End If
                End If
            End If
        End If

        Return listCurrentIDs

    End Function

    ''' <summary>
    ''' Reads the CurrentLanguage entry of the calling process and returns Nothing when this process
    ''' has not stored one. IsSelected becomes True only if the entry has an IsSelected value, which
    ''' SetCurrentLanguageRegistry does not write.
    ''' </summary>
    Public Shared Function GetCurrentLanguage() As clsLanguage

        Dim reqSoftware, reqCompany, reqApplication, reqLanguages, reqCurrentLanguages As Microsoft.Win32.RegistryKey
        Dim CurrentLanguage As clsLanguage = Nothing

        reqSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        reqCompany = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            reqApplication = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                reqLanguages = reqApplication.OpenSubKey(LANGUAGES, True)
                If reqLanguages IsNot Nothing Then
                    ' CreateSubKey adds an empty CurrentLanguage key when it is absent, so this
                    ' read may create it.
                    reqCurrentLanguages = reqLanguages.CreateSubKey(RegistryAccess.CURRENTLANGUAGE)
                    If reqCurrentLanguages IsNot Nothing Then
                        ' The subkey name is the process ID as decimal text, the same text that
                        ' CreateSubKey receives in SetCurrentLanguageRegistry.
                        Dim reqLanguage As Microsoft.Win32.RegistryKey = reqCurrentLanguages.OpenSubKey(Process.GetCurrentProcess.Id.ToString, True)
                        If reqLanguage IsNot Nothing Then
                            CurrentLanguage = New clsLanguage
                            For Each LanguageKeyName As String In reqLanguage.GetValueNames
                                Select Case LanguageKeyName
                                    Case "Name" : CurrentLanguage.Name = CType(reqLanguage.GetValue(LanguageKeyName), String)
                                    Case "LanguageFile" : CurrentLanguage.LanguageFile = CType(reqLanguage.GetValue(LanguageKeyName), String)
                                    Case "DemonstrationProject" : CurrentLanguage.DemonstrationProject = CType(reqLanguage.GetValue(LanguageKeyName), String)
                                    Case "QuickStartGuideFile" : CurrentLanguage.QuickStartGuideFile = CType(reqLanguage.GetValue(LanguageKeyName), String)
                                    Case "LanguageCulture" : CurrentLanguage.LanguageCulture = CType(reqLanguage.GetValue(LanguageKeyName), String)
                                    Case "IsAssociated" : CurrentLanguage.IsAssociated = False
                                    Case "IsSelected" : CurrentLanguage.IsSelected = True
                                    Case "IsDefault" : CurrentLanguage.IsDefault = False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return CurrentLanguage

    End Function

    ''' <summary>
    ''' Removes CurrentLanguage\&lt;ProcessID&gt;. DeleteCurrentLanguage calls it for this process
    ''' and CleanCurrentLanguagesRegistry for stale ones. Missing levels are created on the way, and
    ''' an absent process entry is ignored.
    ''' </summary>
    Public Shared Sub DeleteCurrentLangaugeRegistry(ByVal ProcessID As Integer)

        'Get all the CurrentLanguage languages and delete the process that is gone.
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    'Deleting the current language for the given process
                    Dim reqCurrentLanguages As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(CURRENTLANGUAGE)
                    If Not IsNothing(reqCurrentLanguages) Then
                        reqCurrentLanguages.DeleteSubKey(ProcessID.ToString, False)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates or overwrites CurrentLanguage\&lt;process ID&gt; with the language's five string
    ''' values, so several running instances each keep their own current language side by side.
    ''' </summary>
    Public Shared Sub SetCurrentLanguageRegistry(ByVal LanguageIn As clsLanguage)

        'Sets the current language values for this process.
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqCurrentLanguages As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(CURRENTLANGUAGE)
                    If reqCurrentLanguages IsNot Nothing Then
                        ' The Integer ID is converted to its decimal text, matching the name that
                        ' GetCurrentLanguage and DeleteCurrentLangaugeRegistry use.
                        Dim reqLanguage As Microsoft.Win32.RegistryKey = reqCurrentLanguages.CreateSubKey(Process.GetCurrentProcess.Id)
                        If reqLanguage IsNot Nothing Then
                            ' Each property is stored as a string value under the exact name that
                            ' GetCurrentLanguage matches when reading it back.
                            reqLanguage.SetValue("Name", LanguageIn.Name)
                            reqLanguage.SetValue("LanguageFile", LanguageIn.LanguageFile)
                            reqLanguage.SetValue("DemonstrationProject", LanguageIn.DemonstrationProject)
                            reqLanguage.SetValue("QuickStartGuideFile", LanguageIn.QuickStartGuideFile)
                            reqLanguage.SetValue("LanguageCulture", LanguageIn.LanguageCulture)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

#End Region

#Region " Complicated  Registery Methods.   Be careful."

    ''' <summary>
    ''' Writes the five language values directly on the LastActiveProgramLanguage key, not under a
    ''' version subkey. GetLastActiveProgramLanguage reads only version subkeys, so it does not see
    ''' values written here.
    ''' </summary>
    Public Shared Sub SetLastActiveLanguageRegistry_Old(ByVal LanguageIn As clsLanguage)

        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqLastActiveLanguages As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(LASTACTIVEPROGRAMLANGUAGE)
                    If reqLastActiveLanguages IsNot Nothing Then
                        reqLastActiveLanguages.SetValue("Name", LanguageIn.Name)
                        reqLastActiveLanguages.SetValue("LanguageFile", LanguageIn.LanguageFile)
                        reqLastActiveLanguages.SetValue("DemonstrationProject", LanguageIn.DemonstrationProject)
                        reqLastActiveLanguages.SetValue("QuickStartGuideFile", LanguageIn.QuickStartGuideFile)
                        reqLastActiveLanguages.SetValue("LanguageCulture", LanguageIn.LanguageCulture)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the language under LastActiveProgramLanguage\&lt;version&gt;, creating each level as
    ''' needed and overwriting a previous entry for the same version. For example, version 2.5.7
    ''' writes LastActiveProgramLanguage\2.5.007, the exact location GetLastActiveProgramLanguage
    ''' reads.
    ''' </summary>
    Public Shared Sub SetLastActiveLanguageRegistry(ByVal LanguageIn As clsLanguage)

        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    Dim reqLastActiveProgramLanguages As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(LASTACTIVEPROGRAMLANGUAGE)
                    If reqLastActiveProgramLanguages IsNot Nothing Then
                        Dim reqLastActiveVersion As Microsoft.Win32.RegistryKey = reqLastActiveProgramLanguages.CreateSubKey(VersionName)
                        If reqLastActiveVersion IsNot Nothing Then
                            reqLastActiveVersion.SetValue("Name", LanguageIn.Name)
                            reqLastActiveVersion.SetValue("LanguageFile", LanguageIn.LanguageFile)
                            reqLastActiveVersion.SetValue("DemonstrationProject", LanguageIn.DemonstrationProject)
                            reqLastActiveVersion.SetValue("QuickStartGuideFile", LanguageIn.QuickStartGuideFile)
                            reqLastActiveVersion.SetValue("LanguageCulture", LanguageIn.LanguageCulture)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes an entry named KeyName under Default when isDefault is True, or under
    ''' ProgramLanguages\&lt;version&gt; when it is False, creating missing keys and overwriting
    ''' existing values. GetLanguageFromRegistry with the same KeyName and flag reads it back, and
    ''' GetLanguagesFromRegistry lists the versioned ones.
    ''' </summary>
    Public Shared Sub SetLanguageRegistryValues(ByVal KeyName As String, ByVal LanguageIn As clsLanguage, Optional ByVal isDefault As Boolean = False)

        'Modify to get the VersionName
        Dim VersionName As String = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqLanguages As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(LANGUAGES)
                If reqLanguages IsNot Nothing Then
                    If isDefault Then
                        'Project Database Language
                        Dim reqDefaultLanguage As Microsoft.Win32.RegistryKey = reqLanguages.CreateSubKey(DEFAULTLANGUAGES)
                        If reqDefaultLanguage IsNot Nothing Then
                            Dim reqLanguage As Microsoft.Win32.RegistryKey = reqDefaultLanguage.CreateSubKey(KeyName)
                            If reqLanguage IsNot Nothing Then
                                reqLanguage.SetValue("Name", LanguageIn.Name)
                                ' IIf turns a Nothing LanguageFile into an empty string, since
                                ' SetValue rejects a null value; the other properties are written
                                ' as they are.
                                reqLanguage.SetValue("LanguageFile", IIf(IsNothing(LanguageIn.LanguageFile), "", LanguageIn.LanguageFile))
                                reqLanguage.SetValue("DemonstrationProject", LanguageIn.DemonstrationProject)
                                reqLanguage.SetValue("QuickStartGuideFile", LanguageIn.QuickStartGuideFile)
                                reqLanguage.SetValue("LanguageCulture", LanguageIn.LanguageCulture)
                            End If
                        End If
                    Else
                        ' The versioned branch adds the version level that the Default branch
                        ' lacks, so the same KeyName can exist once per program version.
                        Dim reqProgramLanguages = reqLanguages.CreateSubKey(PROGRAMLANGUAGES)
                        If reqProgramLanguages IsNot Nothing Then
                            Dim reqVersion As Microsoft.Win32.RegistryKey = reqProgramLanguages.CreateSubKey(VersionName)
                            If reqVersion IsNot Nothing Then
                                Dim reqLanguage As Microsoft.Win32.RegistryKey = reqVersion.CreateSubKey(KeyName)
                                If reqLanguage IsNot Nothing Then
                                    reqLanguage.SetValue("Name", LanguageIn.Name)
                                    reqLanguage.SetValue("LanguageFile", IIf(IsNothing(LanguageIn.LanguageFile), "", LanguageIn.LanguageFile))
                                    reqLanguage.SetValue("DemonstrationProject", LanguageIn.DemonstrationProject)
                                    reqLanguage.SetValue("QuickStartGuideFile", LanguageIn.QuickStartGuideFile)
                                    reqLanguage.SetValue("LanguageCulture", LanguageIn.LanguageCulture)
                                End If
                            End If

                        End If

                    End If
                End If
            End If
        End If

    End Sub

#End Region

#Region "EFM Plotter Access"

    ''' <summary>
    ''' Stores stringValue as a value named stringVersion under the plotter locations key, creating
    ''' missing keys and replacing any earlier value of that name. Without a version it writes the
    ''' Default value.
    ''' </summary>
    Public Shared Sub SetPlotterRegistry(ByVal stringValue As String, Optional stringVersion As String = EFMPLOTTERDEFAULT)
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, True)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.CreateSubKey(COMPANY_NAME)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.CreateSubKey(APPLICATION_NAME)
            If (reqApplication IsNot Nothing) Then
                Dim reqPlotter As Microsoft.Win32.RegistryKey = reqApplication.CreateSubKey(EFMPLOTTER)
                If reqPlotter IsNot Nothing Then
                    Dim reqPlotterLocations As Microsoft.Win32.RegistryKey = reqPlotter.CreateSubKey(EFMPLOTTERLOCATIONS)
                    If reqPlotterLocations IsNot Nothing Then reqPlotterLocations.SetValue(stringVersion, stringValue)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the location stored under stringVersion, or an empty string when any key level is
    ''' missing. If the keys exist but the value does not, GetValue yields Nothing and that is
    ''' returned.
    ''' </summary>
    Public Shared Function GetPlotterRegistry(Optional stringVersion As String = EFMPLOTTERDEFAULT) As String
        Dim Value As String = ""
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                Dim reqPlotter As Microsoft.Win32.RegistryKey = reqApplication.OpenSubKey(EFMPLOTTER, True)
                If reqPlotter IsNot Nothing Then
                    Dim reqPlotterLocations As Microsoft.Win32.RegistryKey = reqPlotter.OpenSubKey(EFMPLOTTERLOCATIONS, True)
                    If reqPlotterLocations IsNot Nothing Then
                        Value = CType(reqPlotterLocations.GetValue(stringVersion), String)
                    End If
                End If
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Returns every value under the plotter locations key as a name-to-location map, always
    ''' including a Default entry that is empty when none is stored.
    ''' </summary>
    Public Shared Function GetPlottersRegistry() As Dictionary(Of String, String)
        Dim Dictionary As New Dictionary(Of String, String)
        ' Seeded first so callers always find the Default key, even on a fresh registry.
        Dictionary.Add(EFMPLOTTERDEFAULT, "")
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                Dim reqPlotter As Microsoft.Win32.RegistryKey = reqApplication.OpenSubKey(EFMPLOTTER, True)
                If reqPlotter IsNot Nothing Then
                    Dim reqPlotterLocations As Microsoft.Win32.RegistryKey = reqPlotter.OpenSubKey(EFMPLOTTERLOCATIONS, True)
                    If reqPlotterLocations IsNot Nothing Then
                        For Each Key In reqPlotterLocations.GetValueNames
                            ' ContainsKey guards the seeded Default name, so a stored Default
                            ' value overwrites the empty seed instead of making Add throw.
                            If Not Dictionary.ContainsKey(Key) Then Dictionary.Add(Key, "")
                            Dictionary(Key) = CType(reqPlotterLocations.GetValue(Key), String)
                        Next
                    End If
                End If
            End If
        End If
        Return Dictionary
    End Function

    ''' <summary>
    ''' Deletes the value named stringVersion from the plotter locations key. False means an absent
    ''' value is ignored, and nothing is created when the keys are missing.
    ''' </summary>
    Public Shared Sub DeletePlotterRegistry(Optional stringVersion As String = EFMPLOTTERDEFAULT)

        'Applying the Plotter Command
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                Dim reqPlotter As Microsoft.Win32.RegistryKey = reqApplication.OpenSubKey(EFMPLOTTER, True)
                If reqPlotter IsNot Nothing Then
                    Dim reqPlotterLocations As Microsoft.Win32.RegistryKey = reqPlotter.OpenSubKey(EFMPLOTTERLOCATIONS, True)
                    If reqPlotterLocations IsNot Nothing Then reqPlotterLocations.DeleteValue(stringVersion, False)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes each stored plotter location except the Default value, which is dropped from the
    ''' list first and so stays in the registry.
    ''' </summary>
    Public Shared Sub DeleteAllPlotterRegistry()

        'Applying the Plotter Command
        Dim Dictionary As Dictionary(Of String, String) = GetPlottersRegistry()
        If Dictionary.ContainsKey(EFMPLOTTERDEFAULT) Then Dictionary.Remove(EFMPLOTTERDEFAULT)
        ' The loop enumerates the local dictionary, not the registry key, so deleting registry
        ' values inside it does not disturb the iteration.
        For Each Key As String In Dictionary.Keys
            DeletePlotterRegistry(Key)
        Next
        Dictionary.Clear()
        Dictionary = Nothing

    End Sub

    ''' <summary>
    ''' Reports whether a value named stringVersion exists, comparing upper-cased names so the check
    ''' ignores case as the registry does. A missing key level gives False.
    ''' </summary>
    Public Shared Function ExistPlotterRegistry(Optional stringVersion As String = EFMPLOTTERDEFAULT) As Boolean

        Dim Exists = False

        'Applying the Plotter Command
        Dim reqSoftware As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SOFTWARE_KEY, False)
        Dim reqCompany As Microsoft.Win32.RegistryKey = reqSoftware.OpenSubKey(COMPANY_NAME, False)
        If (reqCompany IsNot Nothing) Then
            Dim reqApplication As Microsoft.Win32.RegistryKey = reqCompany.OpenSubKey(APPLICATION_NAME, True)
            If (reqApplication IsNot Nothing) Then
                Dim reqPlotter As Microsoft.Win32.RegistryKey = reqApplication.OpenSubKey(EFMPLOTTER, True)
                If reqPlotter IsNot Nothing Then
                    Dim reqPlotterLocations As Microsoft.Win32.RegistryKey = reqPlotter.OpenSubKey(EFMPLOTTERLOCATIONS, True)
                    If reqPlotterLocations IsNot Nothing Then
                        For Each Key As String In reqPlotterLocations.GetValueNames
                            If Key.ToUpper = stringVersion.ToUpper Then
                                Exists = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If

        Return Exists

    End Function

#End Region

End Class
