Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: registers the default language as the calling program does, before any
''' engine class is made, and gives each test a working folder of its own.
''' </summary>
Public MustInherit Class EngineTest
    Implements IDisposable

    Protected ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "efmtest-" & Guid.NewGuid.ToString("N"))

    Shared Sub New()
        RegistryAccess.SetDefaultLanguageRegistry(DefaultLanguage())
    End Sub

    Protected Sub New()
        Directory.CreateDirectory(WorkFolder)
    End Sub

    Protected Shared Function DefaultLanguage() As clsLanguage
        Return New clsLanguage With {.Name = "English (GARNEMEX)", .LanguageCulture = "en-US", .IsAssociated = True, .IsDefault = True,
            .LanguageFile = Path.Combine(Application.StartupPath, "EFMLanguage_GARNEMEX.txt")}
    End Function

    ''' <summary>The text of an id in the default language file.</summary>
    Protected Shared Function DefaultText(id As String) As String
        Return File.ReadAllLines(DefaultLanguage.LanguageFile).First(Function(l) l.StartsWith(id & "=")).Substring(id.Length + 1)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(WorkFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
