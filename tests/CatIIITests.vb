''' <summary>The Category III summary report, saved and loaded again, and the population codes
''' (jobs 4, 5 and 6).</summary>
Public Class CatIIITests

    ''' <summary>
    ''' Splits count patients so that each pair of groups is 1 and count - 1: one male, one
    ''' Hispanic, one Asian, and the rest female, not Hispanic, White and on the single Medicare
    ''' payer. For count 8 that gives 1 and 7, which the denominator checks below rely on.
    ''' </summary>
    Private Shared Function Population(ByVal type As QDACreator.ObservationPopulationInclusion, ByVal count As Integer) As QDACreator.PopulationCounts
        Dim payers As New ArrayList From {New QDACreator.PayerStruct With {.PayerCode = "1", .PayerDescription = "Medicare", .CountValue = count - 1}}
        Return New QDACreator.PopulationCounts With {.PopulationType = type, .PopulationCount = count, .GenderMale = 1, .GenderFemale = count - 1,
            .EthnicityHispanic = 1, .EthnicityNotHispanic = count - 1, .RaceWhite = count - 1, .RaceAsian = 1, .PayerMedicare = count - 1, .PayersList = payers}
    End Function

    ''' <summary>
    ''' Five populations in a fixed order (IPP 10, DENOM 8, DENEX 2, NUMER 6, NUMEX 1) and one
    ''' performance rate per element of rates. The title holds &lt; and &amp;, so the saved XML must
    ''' escape them and give the same text back.
    ''' </summary>
    Private Shared Function Measure(ByVal cms As Integer, ByVal secondObs As Boolean, ByVal rates As Decimal()) As QDACreator.QualityMeasureStats
        Return New QDACreator.QualityMeasureStats With {.CMS_No = cms, .SecondObsPopulation = secondObs, .MeasureTitle = "Measure " & cms & ": BMI < 25 & follow-up",
            .VersionNeutralIdentifier = "neutral-" & cms, .VersionSpecificIdentifier = "specific-" & cms, .VersionNumber = 2,
            .PerformanceRate = New ArrayList(rates), .PopulationCounts = New ArrayList From {
                Population(QDACreator.ObservationPopulationInclusion.InitialPatientPopulation, 10),
                Population(QDACreator.ObservationPopulationInclusion.Denominator, 8),
                Population(QDACreator.ObservationPopulationInclusion.DenominatorExclusions, 2),
                Population(QDACreator.ObservationPopulationInclusion.Numerator, 6),
                Population(QDACreator.ObservationPopulationInclusion.NumeratorExclusions, 1)}}
    End Function

    ''' <summary>Builds a report for the measures, with one additional provider.</summary>
    Private Shared Function Report(ByVal ParamArray measures As QDACreator.QualityMeasureStats()) As QDACreator
        ' Fixes the start of the reporting period at 2014-01-01; the overload below takes any
        ' start text, such as "-".
        Return Report("2014-01-01", measures)
    End Function

    ''' <summary>
    ''' Every report gets the same main provider (id 35, with a phone and a city), an admin as
    ''' author, one other provider (id 36), an empty patient and an end date of 2014-12-31.
    ''' GenerateCatIII fills the creator, which the tests then read through OutputString or SaveCDA.
    ''' </summary>
    Private Shared Function Report(ByVal startDt As String, ByVal ParamArray measures As QDACreator.QualityMeasureStats()) As QDACreator
        Dim provider As New QDACreator.ProviderObjStruct With {.ProviderID = "35", .Name = "Dr. Alex Morgan"}
        provider.Phone1.Telephone = "555-555-0100"
        provider.Address.City = "Springfield"
        Dim admin As New QDACreator.AdminPersonObjStruct With {.Title = "MA", .FirstName = "Jordan", .LastName = "Reed"}
        Dim others As New ArrayList From {New QDACreator.ProviderObjStruct With {.ProviderID = "36", .Name = "Dr. Sam Lee"}}
        Dim creator As New QDACreator()
        creator.GenerateCatIII(startDt, "2014-12-31", New QDACreator.PatientObjStruct(), provider, admin, others, New ArrayList(measures))
        Return creator
    End Function

    ''' <summary>
    ''' The HL7 elements sit in a default namespace, so XPath can reach them only through a prefix.
    ''' ns comes back ByRef because it has to be built on this document's own NameTable.
    ''' </summary>
    Private Shared Function Load(ByVal xml As String, ByRef ns As XmlNamespaceManager) As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        ns = New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("h", "urn:hl7-org:v3")
        ns.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        Return doc
    End Function

    ''' <summary>
    ''' Gives each matched node's Value in document order, which for attribute and text nodes is
    ''' their text. The ordered arrays asserted below depend on that order.
    ''' </summary>
    Private Shared Function Values(ByVal node As XmlNode, ByVal ns As XmlNamespaceManager, ByVal xpath As String) As String()
        Return node.SelectNodes(xpath, ns).Cast(Of XmlNode)().Select(Function(n) n.Value).ToArray()
    End Function

    <Fact>
    Sub SaveCDAWritesTheSummaryReportAsCdaXml()
        Dim saved As String = Path.Combine(NewWorkFolder(), "summary.xml")
        Dim creator As QDACreator = Report(Measure(123, False, {0.75D, 0.5D}), Measure(69, True, {0.25D}))
        Dim result As Boolean
        ' SaveCDA runs under AnswerMessageBoxes answering OK; the list it returns must be empty,
        ' and SaveCDA must return True.
        Assert.Empty(AnswerMessageBoxes(DialogResult.OK, Sub() result = creator.SaveCDA(saved)))
        Assert.True(result)
        Dim ns As XmlNamespaceManager = Nothing
        ' The in-memory output already holds one organizer per measure before the saved file is
        ' read.
        Assert.Equal(2, Load(creator.OutputString(), ns).SelectNodes("//h:organizer", ns).Count)
        Dim doc As XmlDocument = Load(File.ReadAllText(saved, Text.Encoding.UTF8), ns)
        ' The saved file must carry an xml-stylesheet instruction for CDA.xsl and a root element
        ' in the HL7 namespace.
        Assert.Equal("type=""text/xsl"" href=""CDA.xsl""", CType(doc.SelectSingleNode("/processing-instruction('xml-stylesheet')"), XmlProcessingInstruction).Data)
        Assert.Equal("urn:hl7-org:v3", doc.DocumentElement.NamespaceURI)
        ' The author's phone gets a tel: prefix, and the author's person name is the admin's last
        ' name, not the provider's.
        Assert.Equal({"tel:555-555-0100"}, Values(doc, ns, "//h:author//h:assignedAuthor/h:telecom/@value"))
        Assert.Equal({"Reed"}, Values(doc, ns, "//h:author//h:assignedPerson/h:name/h:family/text()"))
        ' Dates given as yyyy-MM-dd come out as yyyyMMdd in the act's low and high bounds, in that
        ' order.
        Assert.Equal({"20140101", "20141231"}, Values(doc, ns, "//h:act/h:effectiveTime/*/@value"))
        Assert.Contains("Reporting period: 01 January 2014 - 31 December 2014", doc.SelectSingleNode("//h:section[h:code/@code='55187-9']/h:text", ns).InnerText)
        ' The main provider is the first performer, and the other providers follow in list order.
        Assert.Equal({"35", "36"}, Values(doc, ns, "//h:serviceEvent/h:performer/h:assignedEntity/h:id/@extension"))
        Assert.Equal("Dr. Sam Lee", doc.SelectSingleNode("//h:serviceEvent/h:performer[2]//h:assignedPerson/h:name", ns).InnerText)

        Dim organizers As XmlNodeList = doc.SelectNodes("//h:organizer", ns)
        Assert.Equal(2, organizers.Count)
        Dim first As XmlNode = organizers(0)
        ' Measure 123 was passed first, so the first organizer refers to its version-specific
        ' identifier through an external document.
        Assert.Equal({"DOC"}, Values(first, ns, "h:reference/h:externalDocument/@classCode"))
        Assert.Equal({"specific-123"}, Values(first, ns, "h:reference/h:externalDocument/h:id/@root"))
        Assert.Equal("Measure 123: BMI < 25 & follow-up", first.SelectSingleNode("h:reference/h:externalDocument/h:text", ns).InnerText)
        ' Rates keep their list order: 0.75D and 0.5D come out as "0.75" and "0.5".
        Assert.Equal({"0.75", "0.5"}, Values(first, ns, "h:component/h:observation[h:templateId/@root='2.16.840.1.113883.10.20.27.3.25']/h:value/@value"))
        ' The population observations follow the order of PopulationCounts, each with its HL7
        ' code.
        Assert.Equal({"IPP", "DENOM", "DENEX", "NUMER", "NUMEX"}, Values(first, ns, "h:component/h:observation[h:templateId/@root='2.16.840.1.113883.10.20.27.3.5']/h:value/@code"))
        ' For CMS 123 each population gets a fixed id, except the numerator exclusion, whose id is
        ' empty.
        Assert.Equal({"277C26D8-4C7D-4C19-BCB2-E97FF84AA113", "9C30FAF2-EA1C-4F1C-99BA-7A0632E5D736", "A2DAF3DB-CEF6-4F26-8B8E-5EC3A8D956EF", "6163D23C-997B-48B0-BE9E-13A98F365DF6", ""},
                     Values(first, ns, "h:component/h:observation[h:templateId/@root='2.16.840.1.113883.10.20.27.3.5']/h:reference/h:externalObservation/h:id/@root"))
        ' Traces Population(8): the SUBJ observation holds the total 8, White holds 8 - 1 = 7,
        ' Hispanic holds 1 with xsi:type INT, and the payer observation is named by the payer's
        ' description.
        Dim denominator As XmlNode = first.SelectSingleNode("h:component/h:observation[h:value/@code='DENOM']", ns)
        Assert.Equal({"8"}, Values(denominator, ns, "h:entryRelationship[@typeCode='SUBJ']/h:observation/h:value/@value"))
        Assert.Equal({"7"}, Values(denominator, ns, "h:entryRelationship/h:observation[h:value/@code='2106-3']/h:entryRelationship/h:observation/h:value/@value"))
        Assert.Equal({"1"}, Values(denominator, ns, "h:entryRelationship/h:observation[h:value/@code='2135-2']/h:entryRelationship/h:observation/h:value/@value"))
        Assert.Equal({"INT"}, Values(denominator, ns, "h:entryRelationship/h:observation[h:value/@code='2135-2']/h:entryRelationship/h:observation/h:value/@xsi:type"))
        Assert.Equal({"Medicare"}, Values(denominator, ns, "h:entryRelationship/h:observation[h:templateId/@root='2.16.840.1.113883.10.20.27.3.9']/h:value/@displayName"))
        ' CMS 69 built with SecondObsPopulation True has an IPP id of its own.
        Assert.Equal({"95D45B98-C6A1-42F4-A0F5-617DF414A2AE"}, Values(organizers(1), ns, "h:component/h:observation[h:value/@code='IPP']/h:reference/h:externalObservation/h:id/@root"))

        ' Rate labels are numbered only where a measure has more than one rate.
        Dim narrative As String = doc.SelectSingleNode("//h:section[h:code/@code='55186-1']/h:text", ns).InnerText
        ' Measure 123 has the two rates 0.75 and 0.5, so its labels are numbered 1 and 2. Measure
        ' 69's single 0.25 gets the plain label, and no third label may appear.
        Assert.Contains("Performance Rate- 1:75.00%", narrative)
        Assert.Contains("Performance Rate- 2:50.0%", narrative)
        Assert.Contains("Performance Rate:25.00%", narrative)
        Assert.DoesNotContain("Performance Rate- 3", narrative)
        Assert.Contains("Measure 69: BMI < 25 & follow-up", narrative)

        ' Every report gets an id of its own, and a start date given as "-" leaves the low bound empty.
        Dim other As XmlDocument = Load(Report("-", Measure(123, False, {0.5D})).OutputString(), ns)
        Assert.NotEqual(Values(doc, ns, "/h:ClinicalDocument/h:id/@root"), Values(other, ns, "/h:ClinicalDocument/h:id/@root"))
        Assert.Equal({"20141231"}, Values(other, ns, "//h:act/h:effectiveTime/*/@value"))
    End Sub

    <Fact>
    Sub LoadCDAReadsASavedReportBackAndRefusesAMissingFile()
        Dim saved As String = Path.Combine(NewWorkFolder(), "summary.xml")
        ' The file to load is first written by SaveCDA from a one-rate report, with OK answering
        ' any message box.
        Assert.Empty(AnswerMessageBoxes(DialogResult.OK, Sub() Report(Measure(123, False, {0.75D})).SaveCDA(saved)))
        Dim loaded As New QDACreator()
        ' LoadCDA reports success as the text "True", not as a Boolean.
        Assert.Equal("True", loaded.LoadCDA(saved))
        Dim ns As XmlNamespaceManager = Nothing
        ' After LoadCDA, a fresh creator's OutputString must still show the period, the rate typed
        ' as REAL and all five population values typed as CD, so the xsi:type information survives
        ' the round trip.
        Dim doc As XmlDocument = Load(loaded.OutputString(), ns)
        Assert.Equal({"20140101", "20141231"}, Values(doc, ns, "//h:act/h:effectiveTime/*/@value"))
        Assert.Equal({"0.75"}, Values(doc, ns, "//h:value[@xsi:type='REAL']/@value"))
        Assert.Equal(5, doc.SelectNodes("//h:organizer/h:component/h:observation[h:value/@xsi:type='CD']", ns).Count)
        Assert.Contains("Reporting period: 01 January 2014 - 31 December 2014", doc.SelectSingleNode("//h:section[h:code/@code='55187-9']/h:text", ns).InnerText)

        Dim result As String = Nothing
        ' A missing file gives "False", and the first message box shown names the failure.
        Dim texts As List(Of String) = AnswerMessageBoxes(DialogResult.OK, Sub() result = loaded.LoadCDA(saved & ".missing"))
        Assert.Equal("False", result)
        Assert.Equal("Failed to load xml document", texts.First())
    End Sub

    <Fact>
    Sub PopulationIdsFollowTheCmsNumberAndOnlyCms69TheSecondObservation()
        Dim ns As XmlNamespaceManager = Nothing
        ' Each call builds a new one-measure report with a 0.5 rate and returns every
        ' externalObservation id root in document order. Each Load reassigns the captured ns to
        ' match the document just parsed.
        Dim ids As Func(Of Integer, Boolean, String()) =
            Function(cms, secondObs) Values(Load(Report(Measure(cms, secondObs, {0.5D})).OutputString(), ns), ns, "//h:externalObservation/h:id/@root")
        ' Only CMS 69 changes its ids when SecondObsPopulation is set; CMS 123 keeps the same ids
        ' either way.
        Assert.NotEqual(ids(69, False), ids(69, True))
        Assert.Equal(ids(123, False), ids(123, True))
        ' The rate refers to the numerator; CMS 50 has no denominator exclusion and no population
        ' has a numerator exclusion id, so those ids are empty.
        Assert.Equal({"8A300BD2-3DB8-458D-B142-FE59B4711CC2", "6832D937-1A47-4C0B-A9D6-B29B66E92AA4", "6BDAD3A7-4EEB-4BAC-A2D6-DE51AA4DE608", "", "8A300BD2-3DB8-458D-B142-FE59B4711CC2", ""}, ids(50, False))
        ' A CMS number with no known population ids, such as 999, makes building the report throw
        ' ApplicationException.
        Assert.Throws(Of ApplicationException)(Sub() Report(Measure(999, False, {0.5D})))
    End Sub

    <Fact>
    Sub EachPopulationGivesItsHl7Code()
        ' Covers seven population kinds, including DenominatorExceptions and MeasurePopulation,
        ' which the report tests never build.
        Dim expected As New Dictionary(Of QDACreator.ObservationPopulationInclusion, String()) From {
            {QDACreator.ObservationPopulationInclusion.Denominator, {"DENOM", "Denominator"}},
            {QDACreator.ObservationPopulationInclusion.DenominatorExceptions, {"DENEXCEP", "Denominator Exceptions"}},
            {QDACreator.ObservationPopulationInclusion.DenominatorExclusions, {"DENEX", "Denominator Exclusions"}},
            {QDACreator.ObservationPopulationInclusion.InitialPatientPopulation, {"IPP", "Initial Patient Population"}},
            {QDACreator.ObservationPopulationInclusion.MeasurePopulation, {"MSRPOPL", "Measure Population"}},
            {QDACreator.ObservationPopulationInclusion.Numerator, {"NUMER", "Numerator"}},
            {QDACreator.ObservationPopulationInclusion.NumeratorExclusions, {"NUMEX", "Numerator Exclusions"}}}
        Dim creator As New QDACreator()
        For Each pair In expected
            ' Each code must pair the short HL7 code with its display name, and all of them share
            ' the one code system OID asserted below.
            Dim code As QDACreator.CodeSystemObjStruct = creator.GetObservationPopulationCode(pair.Key)
            Assert.Equal(pair.Value, {code.Code, code.DisplayName})
            Assert.Equal("2.16.840.1.113883.5.1063", code.CodeSystem)
        Next
    End Sub

End Class
