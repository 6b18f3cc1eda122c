' Builds the measure section, component index 1 of a CDA structured body, from a list of
' quality-measure statistics. For each measure it appends a narrative block to a string shared by
' all measures: a title table, then a list of performance rates and population counts broken down
' by gender, ethnicity, race and payer. It then rewrites the section text from that string. It
' also builds one CLUSTER organizer per measure that references the measure document by its
' version-specific identifier. The organizer holds the performance-rate components first, then one
' assertion observation per population count, and organizers are appended as section entries in
' the order of QMStatsList.
Imports melralin.solutions.globals
Imports melralin.solutions.globals.swglobals
Imports System.Collections
Imports System.Xml.XPath

Partial Public Class QDACreator

    ''' <summary>
    ''' structureBody must already hold a component at index 1 whose section is not Nothing, or the
    ''' first assignment fails. Each element of QMStatsList is cast to QualityMeasureStats by the
    ''' For Each, so any other element type throws InvalidCastException.
    ''' </summary>
    Private Sub SummaryMeasureSection(ByRef structureBody As POCD_MT000040StructuredBody, ByVal QMStatsList As ArrayList)
        ' i is the next free slot in the current organizer's component array. It is reset to 0 for
        ' every measure, before the performance-rate loop.
        Dim i As Integer
        ' x counts the organizers already written as section entries. It is never reset, so it
        ' runs across all measures and also serves as the index of the entry being built.
        Dim x As Integer = 0
        ' Both lists are replaced by the current measure's own lists at the top of each iteration,
        ' so these initial instances are never read.
        Dim PopulationCountList As New ArrayList
        Dim PerformanceRateList As New ArrayList
        ' Accumulates the narrative of every measure processed so far. The section text is set
        ' from it on each pass, so after the last measure it holds the blocks of all measures in
        ' list order.
        Dim Struchtml As String = ""

        ' An upper bound of -1 creates a zero-length array, which discards any entries the section
        ' already had before this method appends its own.
        structureBody.component(1).section.entry = New POCD_MT000040Entry(-1) {}

        For Each oQMStats As QualityMeasureStats In QMStatsList
            PopulationCountList = oQMStats.PopulationCounts
            PerformanceRateList = oQMStats.PerformanceRate
            Dim html As String = ""
            Dim html2 As String = ""
            ' The measure title and both identifiers are escaped before they enter the markup.
            html = "<table border=""1"" width=""100%""><thead><tr><th>eMeasure Title</th><th>Version neutral identifier</th><th>Version specific identifier</th></tr></thead><tbody><tr><td>" & EncodeText(oQMStats.MeasureTitle) & "</td><td>" & EncodeText(oQMStats.VersionNeutralIdentifier) & "</td><td>" & EncodeText(oQMStats.VersionSpecificIdentifier) & "</td></tr></tbody></table>"
            ' html2 holds the measure's rates and populations as a single narrative list. It is
            ' opened here and closed after both loops below have added their items.
            html2 = "<list>"
            Dim count As Integer = 1
            ' sPlural is empty when there is only one rate, so the label reads just "Performance
            ' Rate". With several rates it becomes "- 1", "- 2" and so on, numbering the labels in
            ' list order.
            Dim sPlural As String = ""
            ' Every element of PerformanceRateList is unboxed as Decimal, so a boxed value of
            ' another numeric type would throw InvalidCastException here.
            For Each nPerfRateData As Decimal In PerformanceRateList
                If PerformanceRateList.Count > 1 Then sPlural = "- " & count.ToString
                ' The rate is stored as a fraction and shown as a percentage. Decimal
                ' multiplication keeps the operand scale, so 0.875 becomes 87.500, and the item
                ' reads "87.500%" (with the current culture's decimal separator).
                html2 &= "<item><content styleCode=""Bold"">Performance Rate" & sPlural & "</content>:" & nPerfRateData * 100 & "%</item> "
                count += 1
            Next
            ' Each population count adds one bold item with its total and a nested list of its
            ' gender, ethnicity, race and payer breakdowns. The narrative takes payers from the
            ' four fixed payer fields, whereas the coded observations further down take them from
            ' PayersList.
            For Each oPopCounts As PopulationCounts In PopulationCountList
                ' Only the six listed population types produce narrative. A PopulationCounts of
                ' any other type adds nothing to html2 but still gets a coded observation in the
                ' second loop below.
                Select Case oPopCounts.PopulationType
                    Case ObservationPopulationInclusion.Denominator
                        html2 &= "<item><content styleCode=""Bold"">Denominator</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString & "</item></list></item>"
                    Case ObservationPopulationInclusion.DenominatorExceptions
                        html2 &= "<item><content styleCode=""Bold"">Denominator Exceptions</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString & "</item></list></item>"
                    Case ObservationPopulationInclusion.DenominatorExclusions
                        html2 &= "<item><content styleCode=""Bold"">Denominator Exclusions</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString.ToString & "</item></list></item>"

                    Case ObservationPopulationInclusion.InitialPatientPopulation
                        html2 &= "<item><content styleCode=""Bold"">Initial Patient Population</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString & "</item></list></item>"
                    Case ObservationPopulationInclusion.Numerator
                        html2 &= "<item><content styleCode=""Bold"">Numerator</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString & "</item></list></item>"
                    Case ObservationPopulationInclusion.NumeratorExclusions
                        html2 &= "<item><content styleCode=""Bold"">Numerator Exclusions</content>:" & oPopCounts.PopulationCount.ToString & "<list><item><content styleCode=""Bold"">Gender- Male</content>:" & oPopCounts.GenderMale.ToString & "</item><item><content styleCode=""Bold"">Gender- Female</content>:" & oPopCounts.GenderFemale.ToString & "</item><item><content styleCode=""Bold"">Gender- Undifferentiated</content>:" & oPopCounts.GenderUndifferentiated.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Not Hispanic or Latino</content>:" & oPopCounts.EthnicityNotHispanic.ToString & "</item><item><content styleCode=""Bold"">Ethnicity- Hispanic or Latino</content>:" & oPopCounts.EthnicityHispanic.ToString & "</item><item><content styleCode=""Bold"">Race- Black or African American</content>:" & oPopCounts.RaceBlack.ToString & "</item><item><content styleCode=""Bold"">Race- White</content>:" & oPopCounts.RaceWhite.ToString & "</item><item><content styleCode=""Bold"">Race- Asian</content>:" & oPopCounts.RaceAsian.ToString & "</item><item><content styleCode=""Bold"">Race- American Indian or Alaska Native</content>:" & oPopCounts.RaceAmericanIndian.ToString & "</item><item><content styleCode=""Bold"">Race- Native Hawaiian or Other Pacific Islander</content>:" & oPopCounts.RaceHawaiian.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicare</content>:" & oPopCounts.PayerMedicare.ToString & "</item><item><content styleCode=""Bold"">Payer - Medicaid</content>:" & oPopCounts.PayerMedicaid.ToString & "</item><item><content styleCode=""Bold"">Payer - Private Health Insurance</content>:" & oPopCounts.PayerPrivate.ToString & "</item><item><content styleCode=""Bold"">Payer - Other</content>:" & oPopCounts.PayerOther.ToString & "</item></list></item>"
                End Select


            Next
            html2 &= "</list>"
            ' The title table comes first and the rate and population list second. Both are
            ' appended to the running text, so earlier measures are kept.
            Struchtml &= html & html2
            ' The section text is recreated on every measure with the full accumulated string. The
            ' last iteration therefore leaves text holding every measure's narrative as the single
            ' string element.
            structureBody.component(1).section.text = New StrucDocText
            structureBody.component(1).section.text.mediaType = Nothing
            structureBody.component(1).section.text.Text = New String(0) {}
            structureBody.component(1).section.text.Text(0) = Struchtml

            ' Grows the entry array to x + 1 slots while keeping the existing ones, so the new
            ' slot at index x can take this measure's organizer.
            ReDim Preserve structureBody.component(1).section.entry(x)
            Dim objOrganizer As New POCD_MT000040Organizer
            objOrganizer.classCode = x_ActClassDocumentEntryOrganizer.CLUSTER
            objOrganizer.moodCode = "EVN"
            ' An upper bound of 2 gives three template id slots, and all three are filled below.
            objOrganizer.templateId = New II(2) {}
            objOrganizer.templateId(0) = New II
            objOrganizer.templateId(0).root = "2.16.840.1.113883.10.20.24.3.98"
            objOrganizer.templateId(1) = New II
            objOrganizer.templateId(1).root = "2.16.840.1.113883.10.20.27.3.17"
            objOrganizer.templateId(2) = New II
            objOrganizer.templateId(2).root = "2.16.840.1.113883.10.20.27.3.1"
            ' SNOMED code for observation parameters, which classifies the organizer as a whole.
            objOrganizer.code = New CD
            objOrganizer.code.code = "252116004"
            objOrganizer.code.displayName = "Observation Parameters"
            objOrganizer.code.codeSystem = "2.16.840.1.113883.6.96" 'snomed
            objOrganizer.statusCode = New CS
            objOrganizer.statusCode.code = "completed"
            ' A single REFR reference links the organizer to the external measure document built
            ' next.
            objOrganizer.reference = New POCD_MT000040Reference(0) {}
            objOrganizer.reference(0) = New POCD_MT000040Reference
            objOrganizer.reference(0).typeCode = x_ActRelationshipExternalReference.REFR
            Dim objExtDoc As New POCD_MT000040ExternalDocument
            objExtDoc.classCode = "#ExternalDocFixMe#"
            objExtDoc.moodCode = "EVN"
            objExtDoc.id = New II(0) {}
            objExtDoc.id(0) = New II
            ' The measure document is identified by the version-specific identifier used as the id
            ' root. The narrative table shows the same value alongside the title.
            Dim SpecificId As String = oQMStats.VersionSpecificIdentifier
            objExtDoc.id(0).root = SpecificId
            objExtDoc.code = New CD
            objExtDoc.code.code = "57024-2"
            objExtDoc.code.displayName = "Health Quality Measure Document"
            ' LOINC code system for the document code "57024-2".
            objExtDoc.code.codeSystem = "2.16.840.1.113883.6.1"
            Dim sQMTitle As String = oQMStats.MeasureTitle
            objExtDoc.text = New ED
            objExtDoc.text.Text = New String(0) {}
            ' The measure title is carried as plain text of the external document. It is set
            ' without the escaping applied in the narrative table.
            objExtDoc.text.Text(0) = sQMTitle
            objOrganizer.reference(0).Item = objExtDoc
            ' Starts with one slot. The loops below grow the array with ReDim Preserve to i + 1
            ' for each component they add. If a measure has neither rates nor populations, that
            ' first slot stays Nothing.
            objOrganizer.component = New POCD_MT000040Component4(0) {}
            ' Rates take the lowest component indexes and population observations follow, so i
            ' carries on from the rate loop into the population loop.
            i = 0

            For Each nPerfRateData As Decimal In PerformanceRateList
                ReDim Preserve objOrganizer.component(i)
                objOrganizer.component(i) = New POCD_MT000040Component4
                ' A plain Object placeholder is stored first, and AddPerformanceRateData is then
                ' handed that Item as the container to fill with the rate and observation id.
                objOrganizer.component(i).Item = New Object

                ' The id depends only on the measure's CMS_No and SecondObsPopulation, not on the
                ' rate. Every rate of one measure gets the same id, which is also the one a
                ' Numerator population references below.
                Dim sObsId As String = GetEMeasureNumerId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                AddPerformanceRateData(objOrganizer.component(i).Item, nPerfRateData, sObsId)
                i = i + 1
            Next

            Dim sObsRef As String

            ' Each population count becomes one assertion observation appended to the organizer
            ' after the performance rates.
            For Each oPopCounts As PopulationCounts In PopulationCountList
                ' Reset on every population so that a type without a branch below does not inherit
                ' the previous population's reference.
                sObsRef = ""
                ' Numerator, Denominator, Denominator Exceptions, Denominator Exclusions and
                ' Initial Patient Population each map to their own GetEMeasure helper. Numerator
                ' Exclusions and any other type keep sObsRef as set above.
                If oPopCounts.PopulationType = ObservationPopulationInclusion.Numerator Then
                    sObsRef = GetEMeasureNumerId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                ElseIf oPopCounts.PopulationType = ObservationPopulationInclusion.Denominator Then
                    sObsRef = GetEMeasureDenomId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                ElseIf oPopCounts.PopulationType = ObservationPopulationInclusion.DenominatorExceptions Then
                    sObsRef = GetEMeasureDenexcepId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                ElseIf oPopCounts.PopulationType = ObservationPopulationInclusion.DenominatorExclusions Then
                    sObsRef = GetEMeasureDenexId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                ElseIf oPopCounts.PopulationType = ObservationPopulationInclusion.InitialPatientPopulation Then
                    sObsRef = GetEMeasureIppId(oQMStats.CMS_No, oQMStats.SecondObsPopulation)
                End If


                Dim objObservation As New POCD_MT000040Observation
                objObservation.classCode = "OBS"
                objObservation.moodCode = x_ActMoodDocumentObservation.EVN
                ' An upper bound of 1 makes two template id slots, and only index 0 is filled
                ' here.
                objObservation.templateId = New II(1) {}
                objObservation.templateId(0) = New II
                objObservation.templateId(0).root = "2.16.840.1.113883.10.20.27.3.5"
                objObservation.code = New CD
                objObservation.code.code = "ASSERTION"
                objObservation.code.displayName = "Assertion"
                ' The observation code is the HL7 ActCode ASSERTION. The population the
                ' observation asserts is carried in its value instead.
                objObservation.code.codeSystem = "2.16.840.1.113883.5.4"
                objObservation.code.codeSystemName = "ActCode"
                objObservation.statusCode = New CS
                objObservation.statusCode.code = "completed"
                objObservation.value = New ANY(0) {}
                ' This CD is replaced a few lines below by objValue, so only the later assignment
                ' reaches the document.
                objObservation.value(0) = New CD()
                Dim objValue As New CD
                Dim objPopValue As New CodeSystemObjStruct
                ' GetObservationPopulationCode maps the population type to its code, display name
                ' and code system. The object created on the previous line is discarded by this
                ' assignment.
                objPopValue = GetObservationPopulationCode(oPopCounts.PopulationType)
                objValue.code = objPopValue.Code
                objValue.displayName = objPopValue.DisplayName
                objValue.codeSystem = objPopValue.CodeSystem
                objValue.codeSystemName = "ObservationValue"
                objObservation.value(0) = objValue
                Dim z As Integer = 0
                ' Sixteen slots (0 to 15). The fixed relationships below fill 0 to 11: one
                ' aggregate count, three sexes, two ethnicities and six races. That leaves 12 to
                ' 15 for payers, so more than four payers index past 15 and throw
                ' IndexOutOfRangeException. Fewer payers leave the trailing slots Nothing.
                objObservation.entryRelationship = New POCD_MT000040EntryRelationship(15) {}
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                ' The aggregate count is attached as a subject relationship with inversionInd set,
                ' while every breakdown that follows is attached as a component.
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.SUBJ
                objObservation.entryRelationship(z).inversionInd = True
                objObservation.entryRelationship(z).Item = New Object
                ' The population's total count goes into slot 0, before any supplemental
                ' breakdowns.
                AddAggregateCount(objObservation.entryRelationship(z).Item, oPopCounts.PopulationCount, 0)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                ' Sex breakdowns use the codes M, F and UN, each with its display name and the
                ' matching gender count, in slots 1 to 3.
                AddSexSupplementalData(objObservation.entryRelationship(z).Item, "M", "Male", oPopCounts.GenderMale)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddSexSupplementalData(objObservation.entryRelationship(z).Item, "F", "Female", oPopCounts.GenderFemale)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddSexSupplementalData(objObservation.entryRelationship(z).Item, "UN", "Undifferentiated", oPopCounts.GenderUndifferentiated)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                ' Ethnicity codes are looked up by their display label through getEthnicCode, and
                ' the same label is passed as the display name. Not Hispanic or Latino fills slot
                ' 4 and Hispanic or Latino slot 5.
                AddEthnicitySupplementalData(objObservation.entryRelationship(z).Item, swglobals.getEthnicCode("Not Hispanic or Latino"), "Not Hispanic or Latino", oPopCounts.EthnicityNotHispanic)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddEthnicitySupplementalData(objObservation.entryRelationship(z).Item, swglobals.getEthnicCode("Hispanic or Latino"), "Hispanic or Latino", oPopCounts.EthnicityHispanic)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                ' Race codes are looked up by label through getRaceCode. Asian, American Indian or
                ' Alaska Native, Black or African American, Native Hawaiian or Other Pacific
                ' Islander, White and Other Race fill slots 6 to 11 in that order. Other Race
                ' appears here but has no line in the narrative list.
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("Asian"), "Asian", oPopCounts.RaceAsian)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("American Indian or Alaska Native"), "American Indian or Alaska Native", oPopCounts.RaceAmericanIndian)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("Black or African American"), "Black or African American", oPopCounts.RaceBlack)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("Native Hawaiian or Other Pacific Islander"), "Native Hawaiian or Other Pacific Islander", oPopCounts.RaceHawaiian)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("White"), "White", oPopCounts.RaceWhite)
                z = z + 1
                objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                objObservation.entryRelationship(z).Item = New Object
                AddRaceSupplementalData(objObservation.entryRelationship(z).Item, swglobals.getRaceCode("Other Race"), "Other Race", oPopCounts.RaceOther)
                z = z + 1
                ' z is 12 on entry, so payers fill slots from 12 upward in PayersList order, each
                ' with its own code, description and count.
                For Each oPayer As PayerStruct In oPopCounts.PayersList
                    objObservation.entryRelationship(z) = New POCD_MT000040EntryRelationship
                    objObservation.entryRelationship(z).typeCode = x_ActRelationshipEntryRelationship.COMP
                    objObservation.entryRelationship(z).Item = New Object
                    AddPayerSupplementalData(objObservation.entryRelationship(z).Item, oPayer.PayerCode, oPayer.PayerDescription, oPayer.CountValue)
                    z = z + 1
                Next

                ' The observation references the measure's population definition through an
                ' external observation whose id root is sObsRef, chosen above from the population
                ' type.
                objObservation.reference = New POCD_MT000040Reference(0) {}
                objObservation.reference(0) = New POCD_MT000040Reference
                objObservation.reference(0).typeCode = x_ActRelationshipExternalReference.REFR
                Dim objExtObs As New POCD_MT000040ExternalObservation
                objExtObs.classCode = "OBS"
                objExtObs.moodCode = "EVN"
                objExtObs.id = New II(0) {}
                objExtObs.id(0) = New II
                objExtObs.id(0).root = sObsRef
                objObservation.reference(0).Item = objExtObs
                ' Appends the observation at index i, after all rates and any earlier populations
                ' of this measure.
                ReDim Preserve objOrganizer.component(i)
                objOrganizer.component(i) = New POCD_MT000040Component4
                objOrganizer.component(i).Item = objObservation
                i = i + 1
            Next
            ' Repeats the resize from the start of the iteration; the array already has x + 1
            ' slots, so this keeps the same size and existing entries.
            ReDim Preserve structureBody.component(1).section.entry(x)
            structureBody.component(1).section.entry(x) = New POCD_MT000040Entry
            structureBody.component(1).section.entry(x).typeCode = x_ActRelationshipEntry.COMP
            structureBody.component(1).section.entry(x).Item = objOrganizer
            ' Advances to the next entry slot, so the next measure's organizer is appended rather
            ' than overwriting this one.
            x = x + 1

        Next
    End Sub

End Class
