Imports System.Xml

Imports System.Net.Mail

Imports System.Text
Imports System.Text.RegularExpressions

Imports System.IO

Imports C1.C1Zip
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals.swglobals

Partial Public Class QDACreator

#Region "Category III Supplemental Data"

    ''' <summary>
    ''' Builds the postal code observation from a fixed SNOMED-CT code, the ZIP as a text value, and
    ''' one subject relationship carrying the count. The caller's component variable is replaced
    ''' rather than filled, so whatever object it held before is dropped. Unlike the race, sex,
    ''' ethnicity and payer helpers, this one forwards a real ObservationRangeValue to
    ''' AddAggregateCount.
    ''' </summary>
    Private Sub AddPostalCodeSupplementalData(ByRef component As Object, ByVal ZipCode As String, ByVal valueCount As Integer, ByVal ObservationRangeValue As Integer)

        Dim postalCodeComponent As New POCD_MT000040Observation

        postalCodeComponent.classCode = "OBS"
        postalCodeComponent.moodCode = x_ActMoodDocumentObservation.EVN

        ' In VB the number in New II(0) {} is the upper bound, so this is a one-element array. Its
        ' slot starts as Nothing, which is why index 0 is given a new II on the next line.
        postalCodeComponent.templateId = New II(0) {}
        postalCodeComponent.templateId(0) = New II
        postalCodeComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.10" 'templateId for this content module  ' Use this for the postal code/sex observation

        postalCodeComponent.code = New CD
        postalCodeComponent.code.code = "184102003"
        postalCodeComponent.code.displayName = "patient postal code"
        postalCodeComponent.code.codeSystem = "2.16.840.1.113883.6.96"
        postalCodeComponent.code.codeSystemName = "SNOMED-CT"

        postalCodeComponent.statusCode = New CS
        postalCodeComponent.statusCode.code = "completed"

        postalCodeComponent.value = New ANY(0) {}
        Dim PostalCodeValue As New ST
        ' ST.Text is a string array, so the ZIP goes in as its single element, written exactly as
        ' the caller passed it.
        PostalCodeValue.Text = New String() {ZipCode}
        postalCodeComponent.value(0) = PostalCodeValue ' the textual value

        ' now the aggregate count entry relationship
        postalCodeComponent.entryRelationship = New POCD_MT000040EntryRelationship(0) {}
        postalCodeComponent.entryRelationship(0) = New POCD_MT000040EntryRelationship
        postalCodeComponent.entryRelationship(0).typeCode = x_ActRelationshipEntryRelationship.SUBJ
        postalCodeComponent.entryRelationship(0).inversionInd = True
        ' Item starts as a plain Object and is then handed, with the count and the range value, to
        ' AddAggregateCount, where the nested count content is produced. The relationship is SUBJ
        ' with inversionInd True, the shape shown in the XML sketches of the other helpers.
        postalCodeComponent.entryRelationship(0).Item = New Object
        AddAggregateCount(postalCodeComponent.entryRelationship(0).Item, valueCount, ObservationRangeValue)

        ' Assigning only at the end means the caller's variable changes just once, after the whole
        ' observation is built.
        component = postalCodeComponent
    End Sub

    ''' <summary>
    ''' Builds a continuous variable measure observation. The code is null-flavored OTH with
    ''' original text pointing at the literal "Time Difference", the value is a physical quantity,
    ''' the method code is MEDIAN, and a REFR reference names the population by id. Every call gets
    ''' the same fixed code text, whatever measure the value belongs to.
    ''' </summary>
    Private Sub AddContinuousVariableMeasure(ByRef component As Object, ByVal value As String, ByVal valueUnits As String, ByVal externObsRef As String, ByVal ObsRangeValue As Integer)



        ' This observation will be in the data criteria section of the document.
        Dim cvmComponent As New POCD_MT000040Observation
        cvmComponent.classCode = "OBS"
        cvmComponent.moodCode = x_ActMoodDocumentObservation.EVN

        ' Here's the template id for this content module
        cvmComponent.templateId = New II(0) {}
        cvmComponent.templateId(0) = New II
        cvmComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.26"

        ' This will vary depending on your IG.
        cvmComponent.code = New CD
        cvmComponent.code.nullFlavor = "OTH"
        cvmComponent.code.originalText = New ED
        cvmComponent.code.originalText.reference = New TEL
        cvmComponent.code.originalText.reference.value = "Time Difference"


        cvmComponent.statusCode = New CS
        ' Status is usually computed via the performance measures QDM Mapping
        ' and can be “Active”, “Completed”, “Suspended”
        cvmComponent.statusCode.code = "completed"

        ' Here's the value of the observation.  It's a physical quantity.
        cvmComponent.value = New ANY(0) {}
        cvmComponent.value(0) = New PQ
        ' value is a String, so the quantity is written exactly as the caller formatted it. For
        ' example, value "3.5" with valueUnits "h" gives a PQ with value "3.5" and unit "h". No
        ' culture conversion happens here, unlike in AddPerformanceRateData.
        Dim valuePQ As New PQ
        valuePQ.unit = valueUnits
        valuePQ.value = value
        cvmComponent.value(0) = valuePQ

        ' Median is the statistical value of interest...
        Dim methodCodeCE As New CE
        methodCodeCE.code = "MEDIAN"
        methodCodeCE.displayName = "Median"
        methodCodeCE.codeSystem = "2.16.840.1.113883.5.84"
        methodCodeCE.codeSystemName = "ObservationMethod"

        ' methodCode is a one-element CE array holding only the MEDIAN code, so a different
        ' statistic would need a different CE here.
        cvmComponent.methodCode = New CE(0) {}
        cvmComponent.methodCode(0) = methodCodeCE

        ' Now the external discription of the numerator population.
        cvmComponent.reference = New POCD_MT000040Reference(0) {}
        cvmComponent.reference(0) = New POCD_MT000040Reference
        cvmComponent.reference(0).typeCode = x_ActRelationshipExternalReference.REFR
        ' The external observation carries classCode, moodCode and the id root from externObsRef
        ' but no code, so the population is identified by the externObsRef id alone.
        Dim exobs As New POCD_MT000040ExternalObservation
        exobs.classCode = "OBS"
        exobs.moodCode = "EVN"
        exobs.id = New II(0) {}
        exobs.id(0) = New II
        exobs.id(0).root = externObsRef
        cvmComponent.reference(0).Item = exobs

        ' Zero and negative values leave referenceRange as Nothing. For example, ObsRangeValue 12
        ' yields one reference range whose INT value is "12", while 0 or -1 yields none.
        If ObsRangeValue > 0 Then
            Dim cvmReferenceRange1 As New POCD_MT000040ReferenceRange
            cvmReferenceRange1.observationRange = New POCD_MT000040ObservationRange
            Dim referenceValueInt As New INT
            ' INT.value is a string. Integer.ToString adds no group separators, so 1500 becomes
            ' "1500".
            referenceValueInt.value = ObsRangeValue.ToString
            cvmReferenceRange1.observationRange.value = referenceValueInt

            cvmComponent.referenceRange = New POCD_MT000040ReferenceRange(0) {}
            cvmComponent.referenceRange(0) = cvmReferenceRange1
        End If


        ' Now add it to the data criteria section.
        component = cvmComponent

    End Sub

    ''' <summary>
    ''' Builds the ethnicity observation sketched in the comment below: a fixed SNOMED-CT "Ethnic
    ''' Group" code, the given code and description as a CD in the CDC race and ethnicity code
    ''' system, and a subject relationship holding ValueCount. The code and description strings are
    ''' stored as given, with no lookup against that code system.
    ''' </summary>
    Private Sub AddEthnicitySupplementalData(ByRef component As Object, ByVal EthnicCode As String, ByVal EthnicDescription As String, ByVal ValueCount As Integer)

        ' first the ethnicity observation
        '    <component>
        '        <observation classCode="OBS" moodCode="EVN">
        '            <templateId root="2.16.840.1.113883.10.20.27.3.7"/>
        '            <code code="364699009" displayName="Ethnic Group" codeSystem="2.16.840.1.113883.6.96" codeSystemName="SNOMED-CT"/>
        '            <statusCode code="completed"/>
        '            <value xsi:type="CD" code="{ethnicityCode}" displayName="{ethnicityDescription}" codeSystem="2.16.840.1.113883.6.238" codeSystemName="Race &amp; Ethnicity - CDC"/>
        '            <entryRelationship typeCode="SUBJ" inversionInd="true">
        '                    <!-- code(aggregate count)/code/displayName/codeSystem/codeSystemName -->
        '                    <value xsi:type="INT" value="5"/>
        '                </observation>
        '            </entryRelationship>
        '        </observation>
        '    </component>
        ' 

        Dim ethnicityComponent As New POCD_MT000040Observation


        ethnicityComponent.classCode = "OBS"
        ethnicityComponent.moodCode = x_ActMoodDocumentObservation.EVN

        ethnicityComponent.templateId = New II(0) {}
        ethnicityComponent.templateId(0) = New II
        ethnicityComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.7" 'templateId for this content module  ' Use this for the postal code/sex observation

        ethnicityComponent.code = New CD
        ethnicityComponent.code.code = "364699009"
        ethnicityComponent.code.displayName = "Ethnic Group"
        ethnicityComponent.code.codeSystem = "2.16.840.1.113883.6.96"
        ethnicityComponent.code.codeSystemName = "SNOMED-CT"

        ethnicityComponent.statusCode = New CS
        ethnicityComponent.statusCode.code = "completed"

        ethnicityComponent.value = New ANY(0) {}
        ethnicityComponent.value(0) = New CD
        Dim EthnicityValue As New CD
        EthnicityValue.code = EthnicCode
        EthnicityValue.displayName = EthnicDescription
        EthnicityValue.codeSystem = "2.16.840.1.113883.6.238"
        EthnicityValue.codeSystemName = "Race & Ethnicity - CDC"

        ethnicityComponent.value(0) = EthnicityValue

        ' now the aggregate count entry relationship
        ethnicityComponent.entryRelationship = New POCD_MT000040EntryRelationship(0) {}
        ethnicityComponent.entryRelationship(0) = New POCD_MT000040EntryRelationship
        ethnicityComponent.entryRelationship(0).typeCode = x_ActRelationshipEntryRelationship.SUBJ
        ethnicityComponent.entryRelationship(0).inversionInd = True
        ethnicityComponent.entryRelationship(0).Item = New Object
        ' Nothing passed to the Integer range parameter converts to 0 in VB, so AddAggregateCount
        ' receives a range value of 0 here, the same as an explicit 0.
        AddAggregateCount(ethnicityComponent.entryRelationship(0).Item, ValueCount, Nothing)

        component = ethnicityComponent

    End Sub

    ''' <summary>
    ''' Builds the payer observation, which differs from the other supplemental helpers in three
    ''' ways: two template ids, an id carrying nullFlavor NA, and a LOINC code instead of a
    ''' SNOMED-CT one. The payer code and description go into a CD in the Source of Payment Typology
    ''' code system. Value is the count passed on to AddAggregateCount.
    ''' </summary>
    Private Sub AddPayerSupplementalData(ByRef component As Object, ByVal PayersCode As String, ByVal PayersDescription As String, ByVal Value As Integer)
        Dim payerComponent As New POCD_MT000040Observation
        payerComponent.classCode = "OBS"
        payerComponent.moodCode = x_ActMoodDocumentObservation.EVN

        ' New II(1) {} has upper bound 1, giving two slots, and both are filled below. A third
        ' template id needs the bound raised to 2 first, or the assignment to index 2 throws
        ' IndexOutOfRangeException.
        payerComponent.templateId = New II(1) {}
        payerComponent.templateId(0) = New II
        payerComponent.templateId(0).root = "2.16.840.1.113883.10.20.24.3.55" 'templateId for this content module  ' Use this for the postal code/sex observation

        payerComponent.templateId(1) = New II
        payerComponent.templateId(1).root = "2.16.840.1.113883.10.20.27.3.9"

        payerComponent.id = New II(0) {}
        payerComponent.id(0) = New II
        ' The id holds no identifier value, only nullFlavor NA, so every payer observation built
        ' here carries the same id element.
        payerComponent.id(0).nullFlavor = "NA"

        payerComponent.code = New CD
        payerComponent.code.code = "48768-6"
        payerComponent.code.displayName = "Payment source"
        payerComponent.code.codeSystem = "2.16.840.1.113883.6.1"
        payerComponent.code.codeSystemName = "LOINC"

        payerComponent.statusCode = New CS
        payerComponent.statusCode.code = "completed"

        payerComponent.value = New ANY(0) {}
        payerComponent.value(0) = New CD
        Dim PayersValue As New CD
        PayersValue.code = PayersCode
        PayersValue.displayName = PayersDescription
        PayersValue.codeSystem = "2.16.840.1.113883.3.221.5"
        PayersValue.codeSystemName = "Source of Payment Typology"

        payerComponent.value(0) = PayersValue

        ' now the aggregate count entry relationship
        payerComponent.entryRelationship = New POCD_MT000040EntryRelationship(0) {}
        payerComponent.entryRelationship(0) = New POCD_MT000040EntryRelationship
        payerComponent.entryRelationship(0).typeCode = x_ActRelationshipEntryRelationship.SUBJ
        payerComponent.entryRelationship(0).inversionInd = True
        payerComponent.entryRelationship(0).Item = New Object
        ' As with race, sex and ethnicity, Nothing reaches AddAggregateCount as 0 for the range
        ' value.
        AddAggregateCount(payerComponent.entryRelationship(0).Item, Value, Nothing)

        component = payerComponent
    End Sub

    ''' <summary>
    ''' Builds the race observation in the shape of the XML sketch below. It mirrors the ethnicity
    ''' helper, sharing its CDC race and ethnicity value code system, and differs only in the
    ''' SNOMED-CT code and display name.
    ''' </summary>
    Private Sub AddRaceSupplementalData(ByRef component As Object, ByVal RaceCode As String, ByVal RaceDescription As String, ByVal ValueCount As Integer)

        ' <component>
        '    <observation classCode="OBS" moodCode="EVN">
        '        <templateId root="2.16.840.1.113883.10.20.27.3.8"/>
        '        <code code="103579009" displayName="Race" codeSystem="2.16.840.1.113883.6.96" codeSystemName="SNOMED-CT"/>
        '        <statusCode code="completed"/>
        '        <value xsi:type="CD" code="{raceCode}" displayName="{raceDescription}" codeSystem="2.16.840.1.113883.6.238" codeSystemName="Race &amp; Ethnicity - CDC"/>
        '        <entryRelationship typeCode="SUBJ" inversionInd="true">
        '                <!-- code(aggregate count)/code/displayName/codeSystem/codeSystemName -->
        '                <value xsi:type="INT" value="5"/>
        '            </observation>
        '        </entryRelationship>
        '    </observation>
        ' </component>

        Dim raceComponent As New POCD_MT000040Observation

        raceComponent.classCode = "OBS"
        raceComponent.moodCode = x_ActMoodDocumentObservation.EVN

        raceComponent.templateId = New II(0) {}
        raceComponent.templateId(0) = New II
        raceComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.8" 'templateId for this content module  ' Use this for the postal code/sex observation

        raceComponent.code = New CD
        raceComponent.code.code = "103579009"
        raceComponent.code.displayName = "Race"
        raceComponent.code.codeSystem = "2.16.840.1.113883.6.96"
        raceComponent.code.codeSystemName = "SNOMED-CT"

        raceComponent.statusCode = New CS
        raceComponent.statusCode.code = "completed"

        raceComponent.value = New ANY(0) {}
        raceComponent.value(0) = New CD
        Dim RaceValue As New CD
        RaceValue.code = RaceCode
        RaceValue.displayName = RaceDescription
        RaceValue.codeSystem = "2.16.840.1.113883.6.238"
        RaceValue.codeSystemName = "Race & Ethnicity - CDC"

        raceComponent.value(0) = RaceValue

        ' now the aggregate count entry relationship
        raceComponent.entryRelationship = New POCD_MT000040EntryRelationship(0) {}
        raceComponent.entryRelationship(0) = New POCD_MT000040EntryRelationship
        raceComponent.entryRelationship(0).typeCode = x_ActRelationshipEntryRelationship.SUBJ
        raceComponent.entryRelationship(0).inversionInd = True
        raceComponent.entryRelationship(0).Item = New Object
        AddAggregateCount(raceComponent.entryRelationship(0).Item, ValueCount, Nothing)

        component = raceComponent
    End Sub

    ''' <summary>
    ''' Builds the patient sex observation. SexCode and SexDescription are written as given into a
    ''' CD whose code system is HL7 administrative gender, matching the sketch below.
    ''' </summary>
    Private Sub AddSexSupplementalData(ByRef component As Object, ByVal SexCode As String, ByVal SexDescription As String, ByVal ValueCount As Integer)

        ' <component>
        '<observation classCode="OBS" moodCode="EVN">
        '	<templateId root="2.16.840.1.113883.10.20.27.3.6"/>
        '	<code code="184100006" displayName="patient sex" codeSystem="2.16.840.1.113883.6.96" codeSystemName="SNOMED-CT"/>
        '	<statusCode code="completed"/>
        '	<value xsi:type="CD" code="{sexCode}" displayName="{sexDescription}" codeSystem="2.16.840.1.113883.5.1" codeSystemName="HL7AdministrativeGenderCode"/>
        '	<entryRelationship typeCode="SUBJ" inversionInd="true">
        '			<!-- code(aggregate count)/code/displayName/codeSystem/codeSystemName -->
        '			<value xsi:type="INT" value="5"/>
        '		</observation>
        '	</entryRelationship>
        '</observation>
        '       </component>


        Dim sexComponent As New POCD_MT000040Observation

        sexComponent.classCode = "OBS"
        sexComponent.moodCode = x_ActMoodDocumentObservation.EVN

        sexComponent.templateId = New II(0) {}
        sexComponent.templateId(0) = New II
        sexComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.6" 'templateId for this content module  ' Use this for the postal code/sex observation

        sexComponent.code = New CD
        sexComponent.code.code = "184100006"
        sexComponent.code.displayName = "patient sex"
        sexComponent.code.codeSystem = "2.16.840.1.113883.6.96"
        sexComponent.code.codeSystemName = "SNOMED-CT"

        sexComponent.statusCode = New CS
        sexComponent.statusCode.code = "completed"

        sexComponent.value = New ANY(0) {}
        sexComponent.value(0) = New CD
        Dim sexValue As New CD
        sexValue.code = SexCode
        sexValue.displayName = SexDescription
        sexValue.codeSystem = "2.16.840.1.113883.5.1"
        sexValue.codeSystemName = "HL7AdministrativeGenderCode"

        sexComponent.value(0) = sexValue

        ' now the aggregate count entry relationship
        sexComponent.entryRelationship = New POCD_MT000040EntryRelationship(0) {}
        sexComponent.entryRelationship(0) = New POCD_MT000040EntryRelationship
        sexComponent.entryRelationship(0).typeCode = x_ActRelationshipEntryRelationship.SUBJ
        sexComponent.entryRelationship(0).inversionInd = True
        sexComponent.entryRelationship(0).Item = New Object
        ' Nothing becomes 0 for the range argument, as in every helper here except the postal code
        ' one.
        AddAggregateCount(sexComponent.entryRelationship(0).Item, ValueCount, Nothing)

        component = sexComponent


    End Sub

    ''' <summary>
    ''' Builds the performance rate observation from a LOINC "Performance Rate" code, the rate as a
    ''' REAL, and a reference to an external observation coded NUMER whose id is externObsRefID.
    ''' Unlike the supplemental helpers, it adds no count relationship. The rate is written as
    ''' given, with no scaling or rounding.
    ''' </summary>
    Private Sub AddPerformanceRateData(ByRef component As Object, ByVal PerformanceRateValue As Decimal, ByVal externObsRefID As String)

        '<entry>
        '<observation classCode="OBS" moodCode="EVN">
        'Add the percentage rat
        Dim prComponent As New POCD_MT000040Observation

        prComponent.classCode = "OBS"
        prComponent.moodCode = x_ActMoodDocumentObservation.EVN

        prComponent.templateId = New II(0) {}
        prComponent.templateId(0) = New II
        prComponent.templateId(0).root = "2.16.840.1.113883.10.20.27.3.25" 'mips template id

        prComponent.code = New CD
        prComponent.code.code = "72510-1"
        prComponent.code.displayName = "Performance Rate"
        prComponent.code.codeSystem = "2.16.840.1.113883.6.1"
        prComponent.code.codeSystemName = "LOINC"

        prComponent.statusCode = New CS
        prComponent.statusCode.code = "completed"

        prComponent.value = New ANY(0) {}
        prComponent.value(0) = New REAL
        ' Decimal.ToString keeps the value's scale, so 0.75D is written "0.75" but 0.750D is
        ' written "0.750". Round the value before the call if a fixed number of places is needed.
        Dim perfValue As New REAL
        ' The invariant culture writes the period as the decimal separator on every machine.
        perfValue.value = PerformanceRateValue.ToString(Globalization.CultureInfo.InvariantCulture)
        prComponent.value(0) = perfValue

        prComponent.reference = New POCD_MT000040Reference(0) {}
        prComponent.reference(0) = New POCD_MT000040Reference
        prComponent.reference(0).typeCode = x_ActRelationshipExternalReference.REFR
        Dim exObs As New POCD_MT000040ExternalObservation
        exObs.classCode = "OBS"
        exObs.moodCode = "EVN"
        exObs.id = New II(0) {}
        exObs.id(0) = New II
        exObs.id(0).root = externObsRefID
        ' Unlike the external observation in AddContinuousVariableMeasure, this one carries a
        ' NUMER code alongside the id.
        exObs.code = New CD
        exObs.code.code = "NUMER"
        exObs.code.displayName = "Numerator"
        exObs.code.codeSystem = "2.16.840.1.113883.5.1063"
        exObs.code.codeSystemName = "ObservationValue"
        prComponent.reference(0).Item = exObs
        ' component is replaced by the finished observation, as in the other helpers.
        component = prComponent

    End Sub

#End Region

#Region "Category I"

    ''' <summary>
    ''' Writes one Category I XML file per patient into a "compressed" folder under the path stored
    ''' in mu_setup, zips those files, and removes the loose copies. QMPatientList elements must be
    ''' CatIPatient objects. A failure while reading the path ends the method after a message, but
    ''' exceptions later in the loop or the zip steps are not caught here.
    ''' </summary>
    Public Sub GenerateCatI(ByVal StartDt As String, ByVal EndDt As String, ByVal providerObj As ProviderObjStruct, _
                            ByVal AdminPersonObj As AdminPersonObjStruct, ByVal QMPatientList As ArrayList)

        ' Starts as "" and changes only when the query returns a row; the setup check after the
        ' Try relies on this starting value.
        Dim folderpath As String = ""
        Dim sqldr As SqlClient.SqlDataReader
        Dim sFilePath As String
        Dim sFilename As String
        Dim myArray As New ArrayList
        Dim blnError As Boolean = False
        Try
            Dim strSQL As String = "select ccr_path from mu_setup"
            ' If the query throws, control passes to the Catch, which sets blnError so the method
            ' stops once the Finally has run.
            sqldr = dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, strSQL)

            While sqldr.Read
                ' Every row is read and the last one wins. Because the compressed folder is always
                ' appended, folderpath stays "" only when mu_setup returns no rows at all. Only
                ' that case reaches the setup message below.
                folderpath = Path.Combine(sNullToEmpty(sqldr.Item("ccr_path")), "compressed") & Path.DirectorySeparatorChar
            End While
            sqldr.Close()
        Catch ex As Exception
            ' blnError carries the failure past the Finally, where the reader is closed, to the
            ' Exit Sub below.
            MessageBox.Show("Failed to retrieve QRDA save path. Error 6998")
            blnError = True
        Finally
            ' On the normal path Close runs a second time here, which a SqlDataReader allows.
            If sqldr IsNot Nothing Then
                sqldr.Close()
            End If
        End Try
        If blnError Then
            Exit Sub
        End If

        If folderpath = "" Then
            MessageBox.Show("Please setup the QRDA save path before proceeding")
            Exit Sub
        End If

        ' An existing folder is emptied of its files before new ones are written, so archives and
        ' XML left by an earlier run are removed. GetFiles lists only the top level, so subfolders
        ' and their contents stay.
        If Not FileIO.FileSystem.DirectoryExists(folderpath) Then
            FileIO.FileSystem.CreateDirectory(folderpath)
        Else
            Dim files As String() = System.IO.Directory.GetFiles(folderpath)
            For Each file As String In files
                FileIO.FileSystem.DeleteFile(file)
            Next
        End If

        ' For Each casts each ArrayList element to CatIPatient, so an element of another type
        ' fails here at run time rather than at compile time.
        For Each sqr As CatIPatient In QMPatientList


            Dim header As String = ""
            'Build Header
            SetData(sqr.PatientObj, providerObj, AdminPersonObj, Nothing)
            ' A False return skips this patient entirely: no sections are built, no file is
            ' written, and the patient is absent from the zip. This happens for a missing birth
            ' time or for any exception while building the header.
            If Not BuildCatIHeader(header, StartDt, EndDt) Then Continue For

            'Build Measure Context Section, in QRDA.
            BuildCatIReportParametersSection(header, StartDt, EndDt)
            ' BuildCatIHeader ends with component and structuredBody opened. The section builders
            ' append inside them to the same string in document order, and BuildCatIClosing runs
            ' last.
            BuildCatIMeasureSection(header, sqr.QMList)
            BuildCatIPatientData(header, sqr.QMList)
            BuildCatIClosing(header)
            ' First and last name are joined with no separator. The patient id keeps apart two
            ' patients of the same name, as the time, with hh (12-hour clock) plus tt (AM/PM),
            ' has one-second resolution.
            sFilename = oPatientObj.FirstName & oPatientObj.LastName & "-" & oPatientObj.PatientID & "-" & Format(Now, "yyyy_MM_dd_hh_mm_ss_tt") & ".xml"
            ' With FirstName "A", LastName "B" and PatientID "7", the name is "AB-7-" followed by
            ' the timestamp and ".xml", placed directly in folderpath, which already ends with a
            ' separator.
            sFilePath = folderpath & sFilename
            ' Only files whose save reports success are listed, so only those are zipped and later
            ' deleted. A file that failed to save is left out of both steps.
            If SaveCDAWriteToFile(sFilePath, header) Then
                myArray.Add(sFilePath)
            End If

        Next
        ' The zip name reads Now separately from the file names, so its timestamp can be later
        ' than theirs. Like them it uses hh with tt, and tt takes the current culture's AM/PM
        ' designator.
        Dim Zipfilepath As String = folderpath & "qrda1_" & Format(Now, "yyyy_MM_dd_hh_mm_ss_tt") & ".zip"
        ' Entries are added by the full path of each saved file, and the archive is written into
        ' the same folder as those files.
        Dim MyZipFile As New C1ZipFile(Zipfilepath, True)
        For Each oentry As String In myArray
            MyZipFile.Entries.Add(oentry)
        Next

        ' Close comes before the deletes below, so the archive is finished before its source files
        ' are removed.
        MyZipFile.Close()
        ' Once the loose XML files are deleted, each patient's document exists only inside the
        ' zip.
        For Each ostr As String In myArray
            FileIO.FileSystem.DeleteFile(ostr)
        Next

    End Sub
    Private Function BuildCatIHeader(ByRef xmlString As String, ByVal startDt As String, ByVal endDt As String) As Boolean
        ' Street2 is appended after a comma and a space only when it has visible characters.
        ' Street1 "A" with Street2 "B" gives "A, B", while Street2 "  " leaves "A".
        Dim patientAddress As String = Me.oPatientObj.Address.Street1
        Dim providerAddress As String = Me.oProviderObj.Address.Street1

        ' VB's <> treats a Nothing string as equal to "", so a missing Street2 stops at this test
        ' and .Trim is never called on Nothing.
        If (Me.oPatientObj.Address.Street2 <> "") Then
            If Me.oPatientObj.Address.Street2.Trim <> "" Then
                patientAddress = patientAddress & ", " & Me.oPatientObj.Address.Street2
            End If
        End If
        If (Me.oProviderObj.Address.Street2 <> "") Then
            If Me.oProviderObj.Address.Street2.Trim <> "" Then
                providerAddress = providerAddress & ", " & Me.oProviderObj.Address.Street2
            End If
        End If
        ' Tested before the Try, so a patient with no birth time is rejected early. A non-empty
        ' but unparseable birth time makes CDate throw inside the Try instead, which also returns
        ' False.
        If Me.oPatientObj.BirthTime = "" Then
            Return False
        End If

        ' The whole string is built in one expression and assigned at the end. An exception from
        ' CDate or from a missing member therefore leaves xmlString as it was, and the caller sees
        ' False.
        Try

            ' Timestamps use yyyyMMddHHmmss, a 24-hour clock, unlike the hh/tt file names in
            ' GenerateCatI. Now is read separately for effectiveTime, author time and
            ' legalAuthenticator time, so these can differ by a second. BirthTime, startDt and
            ' endDt are parsed by CDate under the current culture, so their text must be in a form
            ' that culture accepts. Element text such as names and addresses goes through
            ' EncodeText.
            xmlString = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                "<ClinicalDocument xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns = ""urn:hl7-org:v3"" xmlns:voc = ""urn:hl7-org:v3/voc"" xmlns:sdtc = ""urn:hl7-org:sdtc"">" & _
                    "<!-- QRDA Header -->" & _
                    "<realmCode code=""US""/>" & _
                    "<typeId root=""2.16.840.1.113883.1.3"" extension=""POCD_HD000040""/>" & _
                    "<!-- US Realm Header Template Id -->" & _
                    "<templateId root=""2.16.840.1.113883.10.20.22.1.1""/>" & _
                    "<!-- QRDA templateId -->" & _
                    "<templateId root=""2.16.840.1.113883.10.20.24.1.1""/>" & _
                    "<!-- QDM-based QRDA templateId -->" & _
                    "<templateId root=""2.16.840.1.113883.10.20.24.1.2""/>" & _
                    "<!-- This is the globally unique identifier for this QRDA document -->" & _
                    "<id root=""5b010313-eff2-432c-9909-6193d8416fac""/>" & _
                    "<!-- QRDA document type code -->" & _
                    "<code code=""55182-0"" codeSystem=""2.16.840.1.113883.6.1"" codeSystemName=""LOINC"" displayName=""Quality Measure Report""/>" & _
                    "<title>QRDA Incidence Report</title>" & _
                    "<!-- This is the document creation time -->" & _
                    "<effectiveTime value=""" & Now.ToString("yyyyMMddHHmmss") & """/>" & _
                    "<confidentialityCode code=""N"" codeSystem=""2.16.840.1.113883.5.25""/>" & _
                    "<languageCode code=""eng""/>" & _
                    "<!-- reported patient -->" & _
                    "<recordTarget>" & _
                    "<patientRole>" & _
                    "<!--PatientId-->" & _
                    "<id extension=""" & Me.oPatientObj.PatientId & """ root=""2.16.840.1.113883.4.572""/>" & _
                    "<addr use=""HP"">" & _
                    "<streetAddressLine>" & EncodeText(patientAddress) & "</streetAddressLine>" & _
                    "<city>" & EncodeText(Me.oPatientObj.Address.City) & "</city>" & _
                    "<state>" & EncodeText(Me.oPatientObj.Address.State) & "</state>" & _
                    "<postalCode>" & EncodeText(Me.oPatientObj.Address.PostalCode) & "</postalCode>" & _
                    "<country>" & EncodeText(Me.oPatientObj.Address.Country) & "</country>" & _
                    "</addr>" & _
                    "<telecom use=""WP"" value=""tel:" & (Me.oPatientObj.Phone1.Telephone) & """/>" & _
                    "<patient>" & _
                    "<name>" & _
                    "<given>" & EncodeText(Me.oPatientObj.FirstName) & "</given>" & _
                    "<family>" & EncodeText(Me.oPatientObj.LastName) & "</family>" & _
                    "</name>" & _
                    "<administrativeGenderCode code=""" & Me.oPatientObj.Sex.Code & """ codeSystem=""2.16.840.1.113883.5.1"" codeSystemName=""HL7 AdministrativeGender""/>" & _
                    "<birthTime value=""" & CDate(Me.oPatientObj.BirthTime).ToString("yyyyMMddHHmmss") & """/>" & _
                    "<raceCode code=""" & Me.oPatientObj.Race.Code & """ displayName=""" & Me.oPatientObj.Race.DisplayName & """ codeSystemName=""CDC Race and Ethnicity"" codeSystem=""2.16.840.1.113883.6.238""/>" & _
                    "<ethnicGroupCode code=""" & Me.oPatientObj.Ethnicity.Code & """ displayName=""" & Me.oPatientObj.Ethnicity.DisplayName & """ codeSystemName=""CDC Race and Ethnicity"" codeSystem=""2.16.840.1.113883.6.238""/>" & _
                    "<languageCommunication>" & _
                    "<templateId root=""2.16.840.1.113883.3.88.11.83.2"" assigningAuthorityName=""HITSP/C83""/>" & _
                    "<templateId root=""1.3.6.1.4.1.19376.1.5.3.1.2.1"" assigningAuthorityName=""IHE/PCC""/>" & _
                    "<languageCode code=""" & Me.oPatientObj.PreferedLanguage & """/>" & _
                    "</languageCommunication>" & _
                    "</patient>" & _
                    "</patientRole>" & _
                    "</recordTarget>" & _
                    "<!-- Example of an author who is a device -->" & _
                    "<author>" & _
                    "<time value=""" & Now.ToString("yyyyMMddHHmmss") & """/>" & _
                    "<assignedAuthor>" & _
                    "<id extension=""" & Me.oProviderObj.ProviderId & """ root=""2.16.840.1.113883.4.6""/>" & _
                    "<addr>" & _
                    "<streetAddressLine>" & EncodeText(providerAddress) & "</streetAddressLine>" & _
                    "<city>" & EncodeText(Me.oProviderObj.Address.City) & "</city>" & _
                    "<state>" & EncodeText(Me.oProviderObj.Address.State) & "</state>" & _
                    "<postalCode>" & EncodeText(Me.oProviderObj.Address.PostalCode) & "</postalCode>" & _
                    "<country>" & EncodeText(Me.oProviderObj.Address.Country) & "</country>" & _
                    "</addr>" & _
                    "<telecom use=""WP"" value=""tel:" & (Me.oProviderObj.Phone1.Telephone) & """/>" & _
                    "<assignedPerson>" & _
                    "<name>" & _
                    "<prefix>" & EncodeText(Me.oAdminPersonObj.Title) & "</prefix>" & _
                    "<family>" & EncodeText(Me.oAdminPersonObj.LastName) & "</family>" & _
                    "<given>" & EncodeText(Me.oAdminPersonObj.FirstName) & "</given>" & _
                    "</name>" & _
                    "</assignedPerson>" & _
                    "</assignedAuthor>" & _
                    "</author>" & _
                    "<custodian>" & _
                    "<assignedCustodian>" & _
                    "<representedCustodianOrganization>" & _
                    "<id root=""2.16.840.1.113883.19.5""/>" & _
                    "<name>" & EncodeText(Me.oProviderObj.Address.OrganizationName) & "</name>" & _
                    "<telecom use=""WP"" value=""tel:" & (Me.oProviderObj.Phone1.Telephone) & """/>" & _
                    "<addr>" & _
                    "<streetAddressLine>" & EncodeText(providerAddress) & "</streetAddressLine>" & _
                    "<city>" & EncodeText(Me.oProviderObj.Address.City) & "</city>" & _
                    "<state>" & EncodeText(Me.oProviderObj.Address.State) & "</state>" & _
                    "<postalCode>" & EncodeText(Me.oProviderObj.Address.PostalCode) & "</postalCode>" & _
                    "<country>" & EncodeText(Me.oProviderObj.Address.Country) & "</country>" & _
                    "</addr>" & _
                    "</representedCustodianOrganization>" & _
                    "</assignedCustodian>" & _
                    "</custodian>" & _
                    "<legalAuthenticator>" & _
                    "<time value=""" & Now.ToString("yyyyMMddHHmmss") & """/>" & _
                    "<signatureCode code=""S""/>" & _
                    "<assignedEntity>" & _
                    "<id root=""bc01a5d1-3a34-4286-82cc-43eb04c972a7""/>" & _
                    "<addr>" & _
                    "<streetAddressLine>" & EncodeText(providerAddress) & "</streetAddressLine>" & _
                    "<city>" & EncodeText(Me.oProviderObj.Address.City) & "</city>" & _
                    "<state>" & EncodeText(Me.oProviderObj.Address.State) & "</state>" & _
                    "<postalCode>" & EncodeText(Me.oProviderObj.Address.PostalCode) & "</postalCode>" & _
                    "<country>" & EncodeText(Me.oProviderObj.Address.Country) & "</country>" & _
                    "</addr>" & _
                    "<telecom use=""WP"" value=""tel:" & (Me.oProviderObj.Phone1.Telephone) & """/>" & _
                    "<assignedPerson>" & _
                    "<name>" & _
                    "<given>" & EncodeText(Me.oAdminPersonObj.FirstName) & "</given>" & _
                    "<family>" & EncodeText(Me.oAdminPersonObj.LastName) & "</family>" & _
                    "</name>" & _
                    "</assignedPerson>" & _
                    "<representedOrganization>" & _
                    "<id root=""2.16.840.1.113883.19.5""/>" & _
                    "<name>" & EncodeText(Me.oProviderObj.Address.OrganizationName) & "</name>" & _
                    "</representedOrganization>" & _
                    "</assignedEntity>" & _
                    "</legalAuthenticator>" & _
                    "<!-- TODO: This is where the provider information will go." & _
            "It is currently hard coded, but should be replaced with the providers" & _
            "and the time over which they are performing. -->" & _
                    "<documentationOf typeCode=""DOC"">" & _
                    "<serviceEvent classCode=""PCPR"">" & _
                    "<!-- care provision -->" & _
                    "<effectiveTime>" & _
                    "<low value=""" & CDate(startDt).ToString("yyyyMMddHHmmss") & """/>" & _
                    "<high value=""" & CDate(endDt).ToString("yyyyMMddHHmmss") & """/>" & _
                    "</effectiveTime>" & _
                    "<!-- You can include multiple performers, each with an NPI, TIN, CCN. -->" & _
                    "<performer typeCode=""PRF"">" & _
                    "<assignedEntity>" & _
                    "<!-- This is the provider id -->" & _
                    "<id root=""2.16.840.1.113883.4.6"" extension=""" & Me.oProviderObj.ProviderId & """ />" & _
                    "</assignedEntity>" & _
                    "</performer>" & _
                    "</serviceEvent>" & _
                    "</documentationOf>" & _
                    "<component>" & _
                    "<structuredBody>"

            ' The document is left open at structuredBody; the sections that GenerateCatI builds
            ' next append to this same string.
            Return True
        Catch ex As Exception
            ' Returning False instead of rethrowing lets GenerateCatI move on to the next patient.
            Return False
        End Try
    End Function

#End Region

End Class
