''' <summary>
''' Uses the library as its calling program did: registers the default language, reads the project
''' file named on the command line, loads each active record, evaluates each active criterion on it
''' with its arrays (XML and DSS, in Arrays\ under the project's working folder), computes the eco
''' values against the reference record, and prints a line per criterion and record.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        RegistryAccess.SetDefaultLanguageRegistry(New clsLanguage With {.Name = "English (GARNEMEX)", .LanguageCulture = "en-US",
            .IsAssociated = True, .IsDefault = True, .LanguageFile = Path.Combine(System.Windows.Forms.Application.StartupPath, "EFMLanguage_GARNEMEX.txt")})
        Dim projectFile As String = Path.GetFullPath(args(0))
        ' Record files and an empty working folder are taken from the project's own folder.
        Directory.SetCurrentDirectory(Path.GetDirectoryName(projectFile))
        Dim project As New ModelData
        project.ReadFrom(projectFile)

        Dim records = project.TimeSeriesRecords.Where(Function(r) r.Active).ToList
        Dim reference As QZData = records.First(Function(r) r.IsReference)
        Dim lines As New Dictionary(Of String, String)
        For Each record In records
            ' The project's settings are handed on to each record and criterion, as the program did.
            record.OutputSelections(project.OutputSelections)
            record.CheckMissing = project.CheckMissing
            record.MissingDataIdentifiers = project.MissingDataIdentifiers
            record.Populate(project.WorkingFolder, "")
            For i As Integer = 1 To project.CriterionCount
                Dim crit As Criterion = project.CriterionByIndex(i)
                If Not crit.Active Then Continue For
                crit.OutputSelections = project.OutputSelections
                record.StartArrayDump(False, project.WorkingFolder, crit.CriterionName, "")
                Dim results As List(Of QZ) = crit.Evaluate(record, "")
                record.EcoValue = crit.GetEcoValue(results(0).Q, record, False)
                record.CloseArrayDump(project.WorkingFolder, crit.AnalysisCode, project.ArraysFormat, "", Nothing)
                record.PostArrayDump(project.WorkingFolder, crit.CriterionName)
                lines(crit.CriterionName & record.TSIdentifier) = String.Format("{0} | {1} | result {2} | eco value {3}",
                    crit.CriterionName, record.TSIdentifier, results(0).Q.ToString("0.###"), record.EcoValue.ToString("0.0##"))
            Next
        Next

        ' Each season's eco value, and its change against the reference season of the same water year.
        For i As Integer = 1 To project.CriterionCount
            Dim crit As Criterion = project.CriterionByIndex(i)
            If Not crit.Active Then Continue For
            Dim eltReference As XmlElement = ArraysElement(project, reference, crit)
            For Each record In records
                Dim eltCurrent As XmlElement = If(record Is reference, eltReference, ArraysElement(project, record, crit))
                crit.ComputeTSEcoValue(eltCurrent, If(record Is reference, Nothing, eltReference), record, project)
                Dim line As String = lines(crit.CriterionName & record.TSIdentifier)
                For Each season As XmlElement In eltCurrent.SelectNodes("season[result/val1]")
                    line &= String.Format(" | {0}: {1}", season.GetAttribute("wy"), CDbl(season.GetAttribute("ecovalue")).ToString("0.0##"))
                    If record IsNot reference Then line &= String.Format(" ({0}%)", CDbl(season.GetAttribute("percent")).ToString("0.#"))
                Next
                Console.WriteLine(line)
            Next
        Next
        project.Dispose()
        Return 0
    End Function

    ''' <summary>The criterion element of a record's arrays document.</summary>
    Private Function ArraysElement(project As ModelData, record As QZData, crit As Criterion) As XmlElement
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(project.WorkingFolder, "Arrays", record.TSIdentifier & "_" & crit.CriterionName & ".xml"))
        Return CType(doc.DocumentElement.SelectSingleNode("criterion"), XmlElement)
    End Function
End Module
