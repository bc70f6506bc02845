Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.Resources
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Threading
Imports System.IO

''' <summary>
''' Builds the interface text into .resources files under the temp folder and points EFM_RM at them,
''' so the module works once SetGUILanguage has run.
''' </summary>
Module ModLanguage

#Region "Declarations"
    Private strResourcesPath As String = $"{IO.Path.GetTempPath()}GARNEMEX-EFM"
    Private strDefaultLanguageFile As String = "EFMLanguage_GARNEMEX.txt"
    Private strDefaultLanguageName As String = "English (GARNEMEX)"
    Private strDefaultQuickStartGuide As String = "GARNEMEX-EFM Quick Start Guide.pdf"
    Private strDefaultDemoProject As String = "Rolling River.exe"
    ''' <summary>
    ''' Captured once when the module first loads, before SetCulture changes the thread culture, so
    ''' the default language keeps reporting the starting culture.
    ''' </summary>
    Private cultureDefaultOS As CultureInfo = System.Globalization.CultureInfo.CurrentCulture
    ''' <summary>
    ''' Used as a folder name so each running instance writes its resources into its own folder and
    ''' does not overwrite another instance's files.
    ''' </summary>
    Public MyProcessID As Integer = Process.GetCurrentProcess.Id
#End Region

#Region "Properties"
    Public Property LanguageResoucePath() As String
        Get
            Return strResourcesPath
        End Get
        Set(ByVal Value As String)
            strResourcesPath = Value
        End Set
    End Property
#End Region

    Public Function GetDefaultLanguage() As clsLanguage
        Return New clsLanguage With {
            .Name = strDefaultLanguageName,
            .LanguageFile = Path.Combine(Application.StartupPath, strDefaultLanguageFile),
            .DemonstrationProject = Path.Combine(Application.StartupPath, strDefaultDemoProject),
            .QuickStartGuideFile = Path.Combine(Application.StartupPath, strDefaultQuickStartGuide),
            .IsAssociated = True,
            .IsDefault = True,
            .LanguageCulture = cultureDefaultOS.Name()
        }
    End Function

    Public Property strCulture() As String = "en-US"

#Region "Resource Manager"

    Public Property EFM_RM() As ResourceManager

    Private Sub SetResource(strResourcePath As String)
        ' The file-based manager looks for "EFM_Language_Eng.<culture>.resources" in this folder,
        ' so the base name must match the strOutputName the files are written with.
        EFM_RM = ResourceManager.CreateFileBasedResourceManager("EFM_Language_Eng", strResourcePath, Nothing)
    End Sub

#End Region

#Region "Set Language"
    Private Sub SetCulture()
        Dim ci As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(strCulture)
        Threading.Thread.CurrentThread.CurrentCulture = ci
        Threading.Thread.CurrentThread.CurrentUICulture = ci
    End Sub

    ''' <summary>
    ''' The culture is set before the manager is created so lookups resolve to the file for this
    ''' culture.
    ''' </summary>
    Public Sub SetLanguage(strCultureIn As String, strResourcePathIn As String)
        strCulture = strCultureIn
        SetCulture()
        SetResource(strResourcePathIn)
    End Sub

    ''' <summary>
    ''' Sometimes for some reason the EFM_RM doesn't get set even though the Resource file was created
    ''' </summary>
    Public Sub CheckSetEFM_RM()
        If IsNothing(EFM_RM) Then
            'Get Current Language File Selected
            Dim objLanguage As clsLanguage = RegistryAccess.GetCurrentLanguage()

            'Use Default Language File if Language File Doesn't Exist
            If IsNothing(objLanguage) OrElse Not System.IO.File.Exists(objLanguage.LanguageFile) Then
                ' Falls back from the current language to the last active program language, then
                ' to the default, whenever the object is Nothing or its file is gone.
                objLanguage = RegistryAccess.GetLastActiveProgramLanguage()

                If IsNothing(objLanguage) OrElse Not System.IO.File.Exists(objLanguage.LanguageFile) Then
                    objLanguage = RegistryAccess.GetDefaultLanguageRegistry
                End If

            End If

            SetGUILanguage(objLanguage)
        End If

        ' There is no retry limit: this sleeps 10 ms and recurses until EFM_RM is set.
        If IsNothing(EFM_RM) Then
            Threading.Thread.Sleep(10)
            CheckSetEFM_RM()
        End If
    End Sub

    Public Sub SetGUILanguage(objLanguage As clsLanguage)
        'If culture is given as "none" then it means there is no translator for that particular language, so set it to the default language
        If objLanguage.LanguageCulture.ToUpper() = "NONE" OrElse objLanguage.LanguageCulture.Trim.Length = 0 Then
            ' For "NONE" or a blank culture, this takes the thread's current culture, which an
            ' earlier SetCulture call may already have changed.
            strCulture = System.Globalization.CultureInfo.CurrentCulture.Name
        Else
            strCulture = objLanguage.LanguageCulture
        End If
        Dim cultureInfo As New System.Globalization.CultureInfo(strCulture)

        ' The path is rebuilt from the temp root each time so repeated calls do not nest
        ' process-id folders.
        strResourcesPath = $"{IO.Path.GetTempPath()}GARNEMEX-EFM"
        If Not Directory.Exists(strResourcesPath) Then Directory.CreateDirectory(strResourcesPath)

        strResourcesPath = Path.Combine(strResourcesPath, CStr(MyProcessID))
        If Not Directory.Exists(strResourcesPath) Then Directory.CreateDirectory(strResourcesPath)
        LanguageResoucePath = strResourcesPath

        ' The default file is written as is only when both the name and the path (ignoring case)
        ' match the default; any other file gets its missing IDs filled.
        If objLanguage.Name <> GetDefaultLanguage.Name OrElse
            (objLanguage.Name = GetDefaultLanguage.Name AndAlso objLanguage.LanguageFile.ToUpper() <> GetDefaultLanguage.LanguageFile.ToUpper()) Then
            'Create Default Resource File from Default Languague Text File
            'this will be used when ever an English Language File doesn't support particular ID's needed
            'Just create the default resource file on every start up and leave it in the temp folder
            CreateResourcesFileWithBlanksIfMissingID(objLanguage.LanguageFile, cultureInfo, "EFM_Language_Eng")
            Else
            'Create Default Resource File from Default Languague Text File
            'this will be used when ever an English Language File doesn't support particular ID's needed
            'Just create the default resource file on every start up and leave it in the temp folder
            CreateResourcesFile(objLanguage.LanguageFile, cultureInfo, "EFM_Language_Eng")
        End If

        SetLanguage(strCulture, strResourcesPath)

    End Sub


    ''' <summary>
    ''' This function will open the language text file and create the Resource File that will be used by the program
    ''' </summary>
    ''' <param name="TemplateFile">Language Text File that will be used for Translation</param>
    ''' <param name="culture">Culture Info of the Text files language i.e. fr-FR, en-en, zh, es-UY</param>
    ''' <param name="strOutputName">Base name of the output file</param>
    ''' <returns>Path to the Resource File that was created</returns>
    Public Function CreateResourcesFile(ByVal TemplateFile As String, ByVal culture As CultureInfo, ByVal strOutputName As String) As String
        ' For example, "<temp>\GARNEMEX-EFM\1234\EFM_Language_Eng.fr-FR.resources".
        Dim strResourceName As String = $"{strResourcesPath}\{strOutputName}.{culture.Name}.resources"
        Dim srtemplate As StreamReader = New System.IO.StreamReader(TemplateFile)

        ' create output dir if it does not exist
        If Not Directory.Exists(System.IO.Path.GetDirectoryName(strResourceName)) Then Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strResourceName))

        ' Releases the file handles held by the current manager so the existing .resources file
        ' can be overwritten.
        If Not IsNothing(EFM_RM) Then
            EFM_RM.ReleaseAllResources()
        End If

        Dim rw As IResourceWriter = Nothing
        Try
            'https://msdn.microsoft.com/en-us/library/system.resources.resourcewriter(v=vs.110).aspx
            rw = New ResourceWriter(strResourceName)

            'Add Resources
            While srtemplate.Peek <> -1
                Dim strAll As String = Trim(srtemplate.ReadLine())
                ' Lines starting with "#" or ";" and lines without "=" are skipped; the limit of 2
                ' keeps later "=" in the value, so "A=x=y" gives key "A" and value "x=y".
                If Left(strAll, 1) <> "#" AndAlso Left(strAll, 1) <> ";" AndAlso strAll.Contains("=") Then
                    Dim ary() As String = Split(strAll, "=", 2)
                    ' A duplicate key makes ResourceWriter throw an ArgumentException.
                    rw.AddResource(ary(0), ary(1))
                End If

            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The writer is closed even when a repeated key made AddResource throw.
            If rw IsNot Nothing Then rw.Close()
            srtemplate.Close()
            srtemplate = Nothing
        End Try

        Return strResourceName

    End Function

    ''' <summary>
    ''' Check a language text file to see if it contains all the id's in the default language.  Fill in the blanks with the default value.
    ''' </summary>
    ''' <returns>Dictionary of id's that didn't exist with their default value</returns>
    Public Function CreateResourcesFileWithBlanksIfMissingID(ByVal TemplateFile As String, ByVal culture As CultureInfo, ByVal strOutputName As String) As Dictionary(Of String, String)

        Dim strStartupPath As String = Application.StartupPath
        Dim strDefaultLanguageFilePath As String = String.Format("{0}\{1}", strStartupPath, strDefaultLanguageFile)
        Dim srOrigTranslate As StreamReader = New System.IO.StreamReader(TemplateFile)
        Dim srDefaultTranslate As StreamReader = Nothing

        Dim dicDefResources As New Dictionary(Of String, String)
        Dim dicExistingResources As New Dictionary(Of String, String)
        Dim dicMissingResources As New Dictionary(Of String, String)
        Try
            srDefaultTranslate = New System.IO.StreamReader(strDefaultLanguageFilePath)
            While srDefaultTranslate.Peek <> -1
                Dim strAll As String = Trim(srDefaultTranslate.ReadLine())
                If Left(strAll, 1) <> "#" AndAlso Left(strAll, 1) <> ";" AndAlso strAll.Contains("=") Then
                    Dim ary() As String = Split(strAll, "=", 2)
                    ' Only the first occurrence of a repeated key is kept.
                    If Not dicDefResources.ContainsKey(ary(0)) Then dicDefResources.Add(ary(0), ary(1))
                End If
            End While

            While srOrigTranslate.Peek <> -1
                Dim strAll As String = Trim(srOrigTranslate.ReadLine())
                If Left(strAll, 1) <> "#" AndAlso Left(strAll, 1) <> ";" AndAlso strAll.Contains("=") Then
                    Dim ary() As String = Split(strAll, "=", 2)
                    If Not dicExistingResources.ContainsKey(ary(0)) Then dicExistingResources.Add(ary(0), ary(1))
                End If
            End While

            'Check to see if there are any missing ID's 
            For Each strKey In dicDefResources.Keys
                If Not dicExistingResources.ContainsKey(strKey) Then
                    If Not dicExistingResources.ContainsKey(strKey) Then
                        dicMissingResources.Add(strKey, dicDefResources(strKey))
                        ' A missing ID is written as its key in quotes, so "Btn_OK" shows as
                        ' "\"Btn_OK\""; the returned dictionary holds the default text instead.
                        dicExistingResources.Add(strKey, $"""{strKey}""")
                    End If
                End If
            Next

            'Create the ResourcesFile
            Dim strResourceName As String = $"{strResourcesPath}\{strOutputName}.{culture.Name}.resources"

            If Not IsNothing(EFM_RM) Then
                EFM_RM.ReleaseAllResources()
            End If

            If Not Directory.Exists(System.IO.Path.GetDirectoryName(strResourceName)) Then Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strResourceName))

            'https://msdn.microsoft.com/en-us/library/system.resources.resourcewriter(v=vs.110).aspx
            Dim rw As IResourceWriter = New ResourceWriter(strResourceName)

            'Add Resources
            For Each strKey In dicDefResources.Keys
                ' A blank translated value is also replaced by the quoted key.
                rw.AddResource(strKey, IIf(dicExistingResources(strKey).Trim.Length > 0, dicExistingResources(strKey), $"""{strKey}"""))
            Next
            rw.Close()

            Return dicMissingResources
        Catch ex As Exception
            Throw ex
        Finally
            ' Both readers are closed whether writing succeeded or threw.
            If srDefaultTranslate IsNot Nothing Then srDefaultTranslate.Close()
            srDefaultTranslate = Nothing
            srOrigTranslate.Close()
            srOrigTranslate = Nothing
        End Try

    End Function
#End Region

End Module
