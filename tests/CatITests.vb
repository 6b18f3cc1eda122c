Imports System.IO.Compression

''' <summary>The Category I export of a patient list into the zip archive, and saving a caller's XML
''' as a CDA file (jobs 3 and 7).</summary>
Public Class CatITests

    ''' <summary>
    ''' Every data-row kind that each patient's measure carries, in order: the test expects one
    ''' table row and one entry per kind, the first entry's code to come from CommPatientToProvider
    ''' and the last entry's material code from MedicationOrderStruct, so adding, removing or
    ''' reordering kinds changes those checks.
    ''' </summary>
    Private Shared ReadOnly RowKinds As Type() = {
        GetType(QDACreator.CommPatientToProvider), GetType(QDACreator.CommProviderToProvider),
        GetType(QDACreator.DiagnosisActiveStruct), GetType(QDACreator.DiagnosisInActiveStruct), GetType(QDACreator.DiagnosisResolvedStruct),
        GetType(QDACreator.DiagnosticStudyStruct), GetType(QDACreator.EncounterActiveStruct), GetType(QDACreator.EncounterPerformedStruct),
        GetType(QDACreator.InterventionOrderStruct), GetType(QDACreator.InterventionPerformedStruct),
        GetType(QDACreator.PatientCharacterObsStruct), GetType(QDACreator.PatientCharacteristicPayerStruct),
        GetType(QDACreator.PatientExamFindingStruct), GetType(QDACreator.PatientExamPerformedStruct),
        GetType(QDACreator.ProcedureOrderStruct), GetType(QDACreator.ProcedurePerformedStruct), GetType(QDACreator.RiskCategoryStruct),
        GetType(QDACreator.MedicationAdministeredStruct), GetType(QDACreator.MedicationOrderStruct)}

    ''' <summary>One data row of the kind, each text field holding its name and the kind's code; the
    ''' description says what a clinician would write.</summary>
    Private Shared Function Row(ByVal kind As Type, ByVal notPerformed As Boolean) As Object
        ' The instance is held as a ValueType so that each FieldInfo.SetValue below changes this
        ' one boxed copy; setting fields of an unboxed structure through reflection would change
        ' only a temporary copy and leave the row empty.
        Dim result As ValueType = CType(Activator.CreateInstance(kind), ValueType)
        ' Only the kind's public fields are visited, so a case whose field the kind lacks is
        ' skipped for that kind.
        For Each field In kind.GetFields()
            Select Case field.Name
                Case "StartDt" : field.SetValue(result, "2014-03-05 14:07:09")
                Case "EndDt" : field.SetValue(result, "2014-03-06 09:30:00")
                Case "NotPerformed" : field.SetValue(result, notPerformed)
                Case "RiskValue" : field.SetValue(result, 3)
                Case "Value" : field.SetValue(result, "72.5")
                Case "Code" : field.SetValue(result, "C-" & kind.Name)
                ' The ampersand and the less-than sign make the output escape the text; the parsed
                ' document must give the text back unchanged.
                Case "Description" : field.SetValue(result, "Diet & exercise, BMI < 25")
                ' Any other text field gets its own name, so a field named ReasonCode holds
                ' "ReasonCode", which the reason-observation check below looks for.
                Case Else : If field.FieldType Is GetType(String) Then field.SetValue(result, field.Name)
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds one patient with a single measure whose data section holds one Row per entry of
    ''' RowKinds, all sharing the same notPerformed flag.
    ''' </summary>
    Private Shared Function Patient(ByVal firstName As String, ByVal birthTime As String, ByVal notPerformed As Boolean) As QDACreator.CatIPatient
        Dim person As New QDACreator.PatientObjStruct With {.PatientID = "P-" & firstName, .FirstName = firstName, .LastName = "Doe", .BirthTime = birthTime, .PreferedLanguage = "en"}
        person.Sex.Code = "F"
        person.Race = New QDACreator.RaceObjStruct With {.Code = "2106-3", .DisplayName = "White"}
        ' The ampersand checks that the street is escaped when written and read back intact.
        person.Address.Street1 = "Smith & Sons Court"
        ' VersionSpecificIdentifier is the value the test later expects as the measure's external
        ' document id.
        Dim measure As New QDACreator.CatIQualityMeasureStats With {.MeasureTitle = "Measure 50: BMI < 25 & follow-up", .VersionNeutralIdentifier = "neutral-50",
            .VersionSpecificIdentifier = "specific-50", .VersionNumber = 2, .PatientDataSection = New ArrayList(RowKinds.Select(Function(k) Row(k, notPerformed)).ToArray())}
        Return New QDACreator.CatIPatient With {.PatientObj = person, .QMList = New ArrayList From {measure}}
    End Function

    <Fact>
    Sub GenerateCatIZipsOneDocumentPerPatientWithABirthTime()
        ' Becomes the working folder, under which the export writes qrda_output/compressed.
        Dim folder As String = NewWorkFolder()
        ' Two patients named Ann Doe, told apart by their ids.
        Dim twin As QDACreator.CatIPatient = Patient("Ann", "1950-07-04", False)
        ' The twin is a separate object from the first Ann, so changing its id gives two patients
        ' with the same name but different ids.
        twin.PatientObj.PatientID = "P-Ann-2"
        ' Cy has an empty birth time; the expected entry names below hold only Ann, Ann and Bea,
        ' so that patient produces no document.
        Dim patients As New ArrayList From {Patient("Ann", "1950-07-04", False), Patient("Bea", "1961-02-10", True), Patient("Cy", "", False), twin}
        Using New SqlServerStandIn()
            ' The export must finish without showing any message box.
            Assert.Empty(AnswerMessageBoxes(DialogResult.OK, Sub() Call New QDACreator().GenerateCatI("2014-01-01", "2014-12-31", New QDACreator.ProviderObjStruct With {.ProviderID = "35"}, New QDACreator.AdminPersonObjStruct(), patients)))
        End Using
        Dim zip As String = Assert.Single(Directory.GetFiles(Path.Combine(folder, "qrda_output", "compressed")))
        Using archive As ZipArchive = ZipFile.OpenRead(zip)
            ' The first three letters of each entry name, sorted, show both Anns and Bea.
            Assert.Equal({"Ann", "Ann", "Bea"}, archive.Entries.Select(Function(e) e.Name.Substring(0, 3)).OrderBy(Function(n) n))
            For Each entry In archive.Entries
                Dim doc As New XmlDocument()
                Using reader As New StreamReader(entry.Open(), Text.Encoding.UTF8)
                    doc.LoadXml(reader.ReadToEnd())
                End Using
                Dim ns As New XmlNamespaceManager(doc.NameTable)
                ns.AddNamespace("h", "urn:hl7-org:v3")
                ' Entries not starting with "AnnDoe-" are Bea's, since Cy has none.
                Dim ann As Boolean = entry.Name.StartsWith("AnnDoe-")
                Assert.NotNull(doc.SelectSingleNode("/processing-instruction('xml-stylesheet')"))
                Assert.Equal(If(ann, "Ann", "Bea"), doc.SelectSingleNode("//h:patient/h:name/h:given", ns).InnerText)
                ' The birth time is written as digits with a zeroed time of day, e.g. "1950-07-04"
                ' becomes 19500704000000.
                Assert.Equal(If(ann, "19500704000000", "19610210000000"), doc.SelectSingleNode("//h:patient/h:birthTime/@value", ns).Value)
                ' The period start "2014-01-01" passed to GenerateCatI comes out as 20140101.
                Assert.Equal("20140101", doc.SelectSingleNode("//h:section[h:code/@code='55187-9']//h:low/@value", ns).Value)
                Dim measures As XmlNode = doc.SelectSingleNode("//h:section[h:code/@code='55186-1']", ns)
                ' One measure in QMList gives one row in the measure table.
                Assert.Equal(1, measures.SelectNodes("h:text//h:tbody/h:tr", ns).Count)
                Assert.Equal("specific-50", measures.SelectSingleNode("h:entry//h:externalDocument/h:id/@root", ns).Value)
                Dim data As XmlNode = doc.SelectSingleNode("//h:section[h:code/@code='55188-7']", ns)
                Assert.Equal(RowKinds.Length, data.SelectNodes("h:text//h:tbody/h:tr", ns).Count)
                Assert.Equal(RowKinds.Length, data.SelectNodes("h:entry", ns).Count)
                Assert.Equal("C-CommPatientToProvider", data.SelectSingleNode("h:entry[1]/*/h:code/@code", ns).Value)
                Assert.Equal("Smith & Sons Court", doc.SelectSingleNode("//h:patientRole/h:addr/h:streetAddressLine", ns).InnerText)
                Assert.Equal(RowKinds.Length, data.SelectNodes("h:text//h:td[.='Diet & exercise, BMI < 25']", ns).Count)
                Assert.Equal("Diet & exercise, BMI < 25", data.SelectSingleNode("h:entry[1]/*/h:code/@displayName", ns).Value)
                Assert.Equal("2.16.840.1.113883.10.20.24.3.96", data.SelectSingleNode("h:entry/*[h:templateId/@root='2.16.840.1.113883.10.20.24.3.14']/h:entryRelationship/*/h:templateId[2]/@root", ns).Value)
                Assert.Equal("2.16.840.1.113883.6.1", data.SelectSingleNode("h:entry/*[h:templateId/@root='2.16.840.1.113883.10.20.24.3.55']/h:code/@codeSystem", ns).Value)
                Assert.Equal("C-MedicationOrderStruct", data.SelectSingleNode("h:entry[last()]//h:manufacturedMaterial/h:code/@code", ns).Value)
                ' Ann's rows have NotPerformed False, so none are negated; Bea's rows all have it
                ' True, and seven of her entries are expected to carry negationInd.
                Assert.Equal(If(ann, 0, 7), data.SelectNodes("h:entry/*[@negationInd='true']", ns).Count)
                ' Each negated entry is expected to carry a reason observation whose value code is
                ' the field-name text Row put into ReasonCode.
                Assert.Equal(If(ann, 0, 7), data.SelectNodes("h:entry/*/h:entryRelationship[@typeCode='RSON']/h:observation/h:value[@code='ReasonCode']", ns).Count)
            Next
        End Using
    End Sub

    <Fact>
    Sub SaveCDAWriteToFileSavesWellFormedTextAsUtf8AndRefusesBrokenText()
        Dim saved As String = Path.Combine(NewWorkFolder(), "caller.xml")
        Dim creator As New QDACreator()
        ' The input declares utf-16, yet the saved file is checked as UTF-8 below.
        Assert.True(creator.SaveCDAWriteToFile(saved, "<?xml version=""1.0"" encoding=""utf-16""?><ClinicalDocument xmlns=""urn:hl7-org:v3""><title>Café</title></ClinicalDocument>"))
        Dim bytes As Byte() = File.ReadAllBytes(saved)
        ' This decoder throws on invalid bytes, so decoding itself proves the file is valid UTF-8,
        ' including the é.
        Dim text As String = New Text.UTF8Encoding(False, True).GetString(bytes)
        Assert.Contains("encoding=""utf-8""", text)
        Assert.Contains("<?xml-stylesheet type=""text/xsl"" href=""CDA.xsl""?>", text)
        Assert.Contains("<title>Café</title>", text)

        ' Starting at True makes the assertion below show that the call returned False rather than
        ' leaving the default.
        Dim result As Boolean = True
        ' The unclosed title element makes the text malformed XML.
        Dim texts As List(Of String) = AnswerMessageBoxes(DialogResult.OK, Sub() result = creator.SaveCDAWriteToFile(saved & ".broken", "<ClinicalDocument><title></ClinicalDocument>"))
        Assert.False(result)
        Assert.Equal("Error when trying to save CDA.", texts.First())
        Assert.False(File.Exists(saved & ".broken"))
    End Sub

End Class
