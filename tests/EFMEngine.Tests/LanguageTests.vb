Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Covers how interface texts are chosen from language files, the registry entries behind that
''' choice, plotter locations and a project's own language list. Tests that change the process-wide
''' language run inside KeepLanguageState, so that later tests start from the default texts again.
''' </summary>
Public Class LanguageTests
    Inherits EngineTest

    <Fact>
    Public Sub NewProjectTakesItsTextsFromTheDefaultLanguageFile()
        Dim project As New ModelData
        Dim item = project.MenuCustom.Menus("ReportToolStripMenuItem").Items("DefaultReportToolStripMenuItem")
        ' The expected text comes from DefaultText for the same id 00072, so the check does not
        ' fix the wording of the default file.
        Assert.Equal(DefaultText("00072"), item.Text)
    End Sub

    ' ---- Translated languages: texts, missing ids, fall-back ----

    <Fact>
    Public Sub CurrentLanguageGivesItsTextsWithMissingIdsFilled()
        ' The file holds ids 00072 and 01197 only; 01196 is left out on purpose, to show how a
        ' missing id is filled.
        Dim french = WriteLanguage("Français", "fr-FR", "00072=Par défaut", "01197=Cette date n'existe pas")
        KeepLanguageState(
            Sub()
                Dim project As New ModelData
                ' The current language is set after the ModelData was made; the checks below
                ' expect the French texts once ReleaseLanguageLock has been called.
                RegistryAccess.SetCurrentLanguage(french)
                project.ReleaseLanguageLock()

                Dim day As New MonthDay
                Assert.Equal("Par défaut", ModLanguage.EFM_RM.GetString("00072"))
                ' "13/01" names a month that does not exist, so SetMonthDay raises the text of id
                ' 01197, here in French.
                Assert.Equal("Cette date n'existe pas", Assert.ThrowsAny(Of Exception)(Sub() day.SetMonthDay("13/01")).Message)
                ' 01196 is not in the file: its resource is filled, with the id in quotes.
                Assert.Equal("""01196""", Assert.ThrowsAny(Of Exception)(Sub() day.SetMonthDay("abc")).Message)
            End Sub)
    End Sub

    <Fact>
    Public Sub LastActiveLanguageGivesItsTextsUntilDeleted()
        Dim german = WriteLanguage("Deutsch", "de-DE", "00072=Standard-Bericht")
        KeepLanguageState(
            Sub()
                RegistryAccess.SetLastActiveLanguageRegistry(german)
                Dim stored = RegistryAccess.GetLastActiveProgramLanguage()
                ' Comparing arrays checks name, file and culture in one assertion; the stored
                ' entry must give back all three as they were written.
                Assert.Equal({"Deutsch", german.LanguageFile, "de-DE"}, {stored.Name, stored.LanguageFile, stored.LanguageCulture})

                Dim project As New ModelData
                ' With no current language set, a new ModelData takes its texts from the last
                ' active language.
                Assert.Equal("Standard-Bericht", ReportMenuText(project))

                RegistryAccess.DeleteLastActiveLanguageFromRegistry()
                Assert.Null(RegistryAccess.GetLastActiveProgramLanguage())
                ' A new ModelData is made so the texts are set up again after the last active
                ' entry is gone; it then falls back to the default file.
                project = New ModelData
                Assert.Equal(DefaultText("00072"), ReportMenuText(project))
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingLanguageFileFallsBackToLastActiveThenDefault()
        Dim french = WriteLanguage("Français", "fr-FR", "00072=Par défaut")
        Dim german = WriteLanguage("Deutsch", "de-DE", "00072=Standard-Bericht")
        ' The project file has no Languages element, so ReadFrom has only the registry to choose a
        ' language from.
        Dim projectFile = Path.Combine(WorkFolder, "plain.xml")
        File.WriteAllText(projectFile, "<Model><Version VersionID=""1""/><Title>T</Title><Author>A</Author><Description>D</Description>" &
            "<Settings UseSI=""0"" plotpositionFF=""0"" plotpositionFD=""0""/></Model>")
        KeepLanguageState(
            Sub()
                ' Current is French and last active is German; deleting the French file forces the
                ' first fall-back step.
                RegistryAccess.SetCurrentLanguage(french)
                RegistryAccess.SetLastActiveLanguageRegistry(german)
                File.Delete(french.LanguageFile)
                Dim project As New ModelData
                Assert.Equal("Standard-Bericht", ReportMenuText(project))
                ' Reading a project and making an HDF5Transform set the texts up by the same rules.
                project.ReleaseLanguageLock()
                project.ReadFrom(projectFile)
                Assert.Equal("Standard-Bericht", ReportMenuText(project))
                project.ReleaseLanguageLock()
                ' Only the constructor is run; the check on the next line shows it set EFM_RM to
                ' the German texts.
                Dim transform As New HDF5Transform
                Assert.Equal("Standard-Bericht", ModLanguage.EFM_RM.GetString("00072"))

                ' With the German file gone as well, both registry choices fail and the default
                ' texts and en-US UI culture are used.
                File.Delete(german.LanguageFile)
                Assert.Equal(DefaultText("00072"), ReportMenuText(New ModelData))
                Assert.Equal("en-US", Thread.CurrentThread.CurrentUICulture.Name)
            End Sub)
    End Sub

    <Fact>
    Public Sub LanguageWithoutCultureTakesTheThreadCulture()
        ' Culture "None" also gives the file name EFMLanguage_None.txt through WriteLanguage.
        Dim plain = WriteLanguage("English (plain)", "None", "00072=Plain report")
        KeepLanguageState(
            Sub()
                RegistryAccess.SetCurrentLanguage(plain)
                Assert.Equal("Plain report", ReportMenuText(New ModelData))
                ' The language names no culture, so strCulture ends as en-US, the culture the
                ' checks expect of the test thread.
                Assert.Equal("en-US", ModLanguage.strCulture)
            End Sub)
    End Sub

    ' ---- Registry settings ----

    <Fact>
    Public Sub ProgramLanguagesAreStoredReadAndDeleted()
        Dim french = WriteLanguage("Français", "fr-FR", "00072=Par défaut")
        Dim german = WriteLanguage("Deutsch", "de-DE", "00072=Standard-Bericht")
        ' Each language is stored under its own name; this test does not go through
        ' KeepLanguageState.
        RegistryAccess.SetLanguageRegistryValues(french.Name, french)
        RegistryAccess.SetLanguageRegistryValues(german.Name, german)

        Dim stored = RegistryAccess.GetLanguageFromRegistry("Français")
        Assert.Equal({"Français", french.LanguageFile, "fr-FR"}, {stored.Name, stored.LanguageFile, stored.LanguageCulture})
        ' A name that was never stored gives Nothing rather than an exception.
        Assert.Null(RegistryAccess.GetLanguageFromRegistry("Italiano"))
        ' The keys come back upper-cased, DEUTSCH before FRANÇAIS, though French was stored first.
        Assert.Equal({"DEUTSCH", "FRANÇAIS"}, RegistryAccess.GetLanguagesFromRegistry().Languages.Keys.ToArray())
        Assert.True(RegistryAccess.IsAssociatedLanguage(german))
        ' The default language sits under its own key, not among the program languages.
        Assert.False(RegistryAccess.IsAssociatedLanguage(DefaultLanguage))

        ' Deleting by name removes only that language; German stays associated.
        RegistryAccess.DeleteLanguageFromRegistry("Français")
        Assert.False(RegistryAccess.IsAssociatedLanguage(french))
        Assert.True(RegistryAccess.IsAssociatedLanguage(german))

        ' French is stored again so that DeleteAllAssociatedLanguagesFromRegistry has more than
        ' one entry to remove.
        RegistryAccess.SetLanguageRegistryValues(french.Name, french)
        RegistryAccess.DeleteAllAssociatedLanguagesFromRegistry()
        Assert.Empty(RegistryAccess.GetLanguagesFromRegistry().Languages)
        ' Deleting all program languages leaves the default language entry in place.
        Assert.NotNull(RegistryAccess.GetDefaultLanguageRegistry())
    End Sub

    <Fact>
    Public Sub CurrentLanguageIsKeptPerProcessAndDeleted()
        Dim french = WriteLanguage("Français", "fr-FR", "00072=Par défaut")
        ' Current-language entries are listed by process id as strings, so the id is kept as a
        ' string for Contains.
        Dim myId = Process.GetCurrentProcess.Id.ToString
        KeepLanguageState(
            Sub()
                RegistryAccess.SetCurrentLanguage(french)
                Dim stored = RegistryAccess.GetCurrentLanguage()
                Assert.Equal({"Français", french.LanguageFile, "fr-FR"}, {stored.Name, stored.LanguageFile, stored.LanguageCulture})
                Assert.Contains(myId, RegistryAccess.GetCurrentLanguagesProcessIDs())

                RegistryAccess.DeleteCurrentLanguage()
                Assert.Null(RegistryAccess.GetCurrentLanguage())
                Assert.DoesNotContain(myId, RegistryAccess.GetCurrentLanguagesProcessIDs())

                RegistryAccess.SetCurrentLanguage(french)
                ' Deleting by this process's id has the same effect as DeleteCurrentLanguage.
                RegistryAccess.DeleteCurrentLangaugeRegistry(CInt(myId))
                Assert.Null(RegistryAccess.GetCurrentLanguage())
            End Sub)
    End Sub

    <Fact>
    Public Sub CleaningCurrentLanguagesDropsEntriesOfEndedProcessesOnly()
        Dim french = WriteLanguage("Français", "fr-FR", "00072=Par défaut")
        Dim myId = Process.GetCurrentProcess.Id.ToString
        ' An id no running process had when EndedProcessId looked, used to fake an entry of an
        ' instance that has ended.
        Dim endedId = EndedProcessId()
        KeepLanguageState(
            Sub()
                RegistryAccess.SetCurrentLanguage(french)
                ' An entry left behind by an instance that ended without cleaning up.
                Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\GARNEMEX\GARNEMEX-EFM\Languages\CurrentLanguage\" & endedId)
                    key.SetValue("Name", "Deutsch")
                End Using

                ' CleanCurrentLanguagesRegistry is an instance method, so a RegistryAccess is made
                ' just to call it.
                Call New RegistryAccess().CleanCurrentLanguagesRegistry()
                ' Only the entry of this process survives; the one under the ended id is removed.
                Assert.Equal({myId}, RegistryAccess.GetCurrentLanguagesProcessIDs().ToArray())
                Assert.Equal("Français", RegistryAccess.GetCurrentLanguage().Name)
            End Sub)
    End Sub

    <Fact>
    Public Sub StringValuesAreStoredAndReadBack()
        RegistryAccess.SetStringRegistryValue("TestSetting", "fr-FR")
        Try
            Assert.Equal("fr-FR", RegistryAccess.GetStringRegistryValue("TestSetting", "en-US"))
            ' A name with no stored value gives back the default passed in.
            Assert.Equal("none", RegistryAccess.GetStringRegistryValue("NoSuchSetting", "none"))
        Finally
            ' The value is deleted straight through the registry, so no later run finds it.
            Registry.CurrentUser.OpenSubKey("SOFTWARE\GARNEMEX\GARNEMEX-EFM", True).DeleteValue("TestSetting")
        End Try
    End Sub

    <Fact>
    Public Sub PlotterLocationsAreStoredReadAndDeleted()
        ' Without a version the location is stored as the Default entry.
        RegistryAccess.SetPlotterRegistry("/opt/plotter")
        RegistryAccess.SetPlotterRegistry("/opt/plotter-2.5", "2.5.000")
        RegistryAccess.SetPlotterRegistry("/opt/plotter-2.6", "2.6.000")
        Try
            Assert.Equal("/opt/plotter", RegistryAccess.GetPlotterRegistry())
            Assert.Equal("/opt/plotter-2.5", RegistryAccess.GetPlotterRegistry("2.5.000"))
            Dim all = RegistryAccess.GetPlottersRegistry()
            ' The keys are sorted before comparing, since the order GetPlottersRegistry gives is
            ' not asserted.
            Assert.Equal({"2.5.000", "2.6.000", "Default"}, all.Keys.OrderBy(Function(k) k).ToArray())
            Assert.Equal("/opt/plotter-2.6", all("2.6.000"))
            ' "DEFAULT" finds the entry stored as "Default", so the lookup ignores case.
            Assert.True(RegistryAccess.ExistPlotterRegistry("DEFAULT"))

            RegistryAccess.DeletePlotterRegistry("2.5.000")
            Assert.False(RegistryAccess.ExistPlotterRegistry("2.5.000"))
            Assert.True(RegistryAccess.ExistPlotterRegistry("2.6.000"))

            ' Deleting all keeps the default location.
            RegistryAccess.DeleteAllPlotterRegistry()
            Assert.Equal({"Default"}, RegistryAccess.GetPlottersRegistry().Keys.ToArray())
            Assert.Equal("/opt/plotter", RegistryAccess.GetPlotterRegistry())
        Finally
            ' Both calls are needed: DeleteAllPlotterRegistry keeps the default location, which
            ' DeletePlotterRegistry then removes.
            RegistryAccess.DeleteAllPlotterRegistry()
            RegistryAccess.DeletePlotterRegistry()
        End Try
        Assert.False(RegistryAccess.ExistPlotterRegistry())
    End Sub

    ' ---- The project's own language list ----

    <Fact>
    Public Sub ProjectFileLanguagesAreReadAndWrittenBack()
        Dim projectFile = Path.Combine(WorkFolder, "languages.xml")
        ' Three Language elements: "Français" selected, "FRANÇAIS" with another file, and one with
        ' no name.
        File.WriteAllText(projectFile,
            "<Model><Version VersionID=""1""/><Title>T</Title><Author>A</Author><Description>D</Description>" &
            "<Settings UseSI=""0"" plotpositionFF=""0"" plotpositionFD=""0""/>" &
            "<Languages><Language name=""Français"" language_file=""fr.txt"" language_culture=""fr-FR"" is_selected=""true""/>" &
            "<Language name=""FRANÇAIS"" language_file=""other.txt""/><Language language_file=""unnamed.txt""/></Languages></Model>")
        Dim project As New ModelData
        project.ReadFrom(projectFile)

        Dim read = project.LanguagesCustom.Languages
        ' Only one key remains: the second entry clashes with the first once upper-cased, and the
        ' unnamed one is dropped; the first entry's file fr.txt is the one kept.
        Assert.Equal({"FRANÇAIS"}, read.Keys.ToArray())
        Assert.Equal({"fr.txt", "fr-FR"}, {read("FRANÇAIS").LanguageFile, read("FRANÇAIS").LanguageCulture})
        Assert.True(read("FRANÇAIS").IsSelected)

        ' AsXML and SetFromXML on a fresh clsLanguages must round-trip the entry, keeping the
        ' name's original case and the flags.
        Dim written = project.LanguagesCustom.AsXML()
        Dim again As New clsLanguages
        again.SetFromXML(written)
        Dim copy = again.Languages("FRANÇAIS")
        Assert.Equal({"Français", "fr.txt", "fr-FR"}, {copy.Name, copy.LanguageFile, copy.LanguageCulture})
        Assert.Equal({True, False, False}, {copy.IsSelected, copy.IsAssociated, copy.IsDefault})
    End Sub

    ' ---- Helpers ----

    Private Shared Function ReportMenuText(project As ModelData) As String
        Return project.MenuCustom.Menus("ReportToolStripMenuItem").Items("DefaultReportToolStripMenuItem").Text
    End Function

    ''' <summary>A language whose text file, written into the work folder, holds only the given lines.</summary>
    Private Function WriteLanguage(name As String, culture As String, ParamArray lines As String()) As clsLanguage
        ' The file name is built from the culture, so two languages written with the same culture
        ' share one file and the second overwrites the first.
        Dim file = Path.Combine(WorkFolder, $"EFMLanguage_{culture}.txt")
        ' The file opens with a comment line, followed by the id=text lines given.
        IO.File.WriteAllLines(file, {"# test language"}.Concat(lines))
        Return New clsLanguage With {.Name = name, .LanguageCulture = culture, .LanguageFile = file}
    End Function

    ''' <summary>Runs a job that changes the interface language, then puts the process-wide state back.</summary>
    Private Shared Sub KeepLanguageState(job As Action)
        ' EFM_RM, strCulture and both thread cultures are process-wide, so they are saved here and
        ' put back in the Finally block.
        Dim manager = ModLanguage.EFM_RM, culture = ModLanguage.strCulture
        Dim threadCulture = Thread.CurrentThread.CurrentCulture, uiCulture = Thread.CurrentThread.CurrentUICulture
        ' Unlocks the files it read, so that the job can write them anew.
        If manager IsNot Nothing Then manager.ReleaseAllResources()
        Try
            job()
        Finally
            ' Removes the registry entries a job may have written, so the next test reads no
            ' current or last active language.
            RegistryAccess.DeleteCurrentLanguage()
            RegistryAccess.DeleteLastActiveLanguageFromRegistry()
            ' Writes the default texts again, over any language that took the same culture.
            ModLanguage.SetGUILanguage(RegistryAccess.GetDefaultLanguageRegistry())
            ' The manager made by the reset is released before the saved one is put back, so it
            ' holds no language file open.
            ModLanguage.EFM_RM.ReleaseAllResources()
            ModLanguage.EFM_RM = manager
            ModLanguage.strCulture = culture
            Thread.CurrentThread.CurrentCulture = threadCulture
            Thread.CurrentThread.CurrentUICulture = uiCulture
        End Try
    End Sub

    Private Shared Function EndedProcessId() As String
        ' Counts down from 999999 past every id in the snapshot of running processes; the result
        ' was free when the snapshot was taken.
        Dim id = 999999
        Dim running = Process.GetProcesses().Select(Function(p) p.Id).ToList()
        While running.Contains(id)
            id -= 1
        End While
        Return id.ToString
    End Function
End Class
