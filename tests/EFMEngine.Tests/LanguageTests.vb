Public Class LanguageTests
    Inherits EngineTest

    <Fact>
    Public Sub NewProjectTakesItsTextsFromTheDefaultLanguageFile()
        Dim project As New ModelData
        Dim item = project.MenuCustom.Menus("ReportToolStripMenuItem").Items("DefaultReportToolStripMenuItem")
        Assert.Equal(DefaultText("00072"), item.Text)
    End Sub
End Class
