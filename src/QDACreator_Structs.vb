' Builds part of a CDA XML document as text, and declares the value types that carry clinical,
' patient, provider and measure data. AddInterventionPerformed takes one
' InterventionPerformedStruct and appends a complete entry element to the caller's string. Its
' Boolean argument chooses between a negated act that carries a reason observation and a plain
' act. The nested structures are plain field holders that keep dates as strings;
' AddInterventionPerformed turns its dates into Date values only while writing. Their ArrayList
' members start as Nothing until a caller assigns a list. The two enums give population kinds and
' payer categories fixed numbers.
Partial Public Class QDACreator

    ''' <summary>
    ''' xmlBody is ByRef, so the fragment is concatenated onto whatever the caller has already
    ''' built, and repeated calls grow one string in call order. If CDate throws, xmlBody stays
    ''' unchanged, because the whole right-hand expression is evaluated before the assignment.
    ''' </summary>
    Private Sub AddInterventionPerformed(ByRef xmlBody As String, intervention As InterventionPerformedStruct, bNotPerformed As Boolean)
        ' The negation is chosen by this argument, not by intervention.NotPerformed. The caller
        ' must pass the flag it wants. The four Reason fields are read only in this branch.
        If bNotPerformed Then
            ' StartDt and EndDt are parsed with CDate using the current culture, and text it
            ' cannot read as a date throws InvalidCastException. The low and high times keep
            ' minutes, so 2014-03-05 14:30 becomes "201403051430". The reason observation's
            ' effectiveTime keeps seconds, so the same start becomes "20140305143000". Field
            ' values are escaped by EncodeText.
            xmlBody = xmlBody & "<entry><act classCode=""ACT"" moodCode=""EVN"" negationInd=""true""><!-- Consolidation CDA: Procedure Activity Act template --><templateId root=""2.16.840.1.113883.10.20.22.4.12""/><templateId root=""2.16.840.1.113883.10.20.24.3.32""/><id root=""db734647-fc99-424c-a864-7e3cda82e703""/><code code=""" & _
                EncodeText(intervention.Code) & """ codeSystem=""" & EncodeText(intervention.CodeSystem) & """ codeSystemName=""" & EncodeText(intervention.CodeSystemName) & _
                """ displayName=""" & EncodeText(intervention.Description) & """ sdtc:valueSet=""" & EncodeText(intervention.ValueSet) & _
                """/><statusCode code=""completed""/><effectiveTime><low value=""" & CDate(intervention.StartDt).ToString("yyyyMMddHHmm") & _
                """/><high value=""" & CDate(intervention.EndDt).ToString("yyyyMMddHHmm") & _
                """/></effectiveTime><entryRelationship typeCode=""RSON""><observation classCode=""OBS"" moodCode=""EVN""><templateId root=""2.16.840.1.113883.10.20.24.3.88""/><code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/><statusCode code=""completed""/><effectiveTime value='" & _
                CDate(intervention.StartDt).ToString("yyyyMMddHHmmss") & "'/><value xsi:type=""CD"" code = """ & EncodeText(intervention.ReasonCode) & _
                """ codeSystem = """ & EncodeText(intervention.ReasonCodeSystem) & """ codeSystemName = """ & EncodeText(intervention.ReasonCodeSystemName) & _
                """ displayName=""" & EncodeText(intervention.ReasonDisplayName) & """/></observation></entryRelationship></act></entry>"
        Else
            ' This is the same act as the negated branch, minus negationInd and the RSON
            ' relationship, so the Reason fields are ignored. StartDt and EndDt still go through
            ' CDate, so unreadable dates throw here too. Both branches write the same fixed id
            ' root, so every entry built here carries an identical id.
            xmlBody = xmlBody & "<entry><act classCode=""ACT"" moodCode=""EVN""><!-- Consolidation CDA: Procedure Activity Act template --><templateId root=""2.16.840.1.113883.10.20.22.4.12""/><templateId root=""2.16.840.1.113883.10.20.24.3.32""/><id root=""db734647-fc99-424c-a864-7e3cda82e703""/><code code=""" & _
                EncodeText(intervention.Code) & """ codeSystem=""" & EncodeText(intervention.CodeSystem) & """ codeSystemName=""" & EncodeText(intervention.CodeSystemName) & _
                """ displayName=""" & EncodeText(intervention.Description) & """ sdtc:valueSet=""" & EncodeText(intervention.ValueSet) & _
                """/><statusCode code=""completed""/><effectiveTime><low value=""" & CDate(intervention.StartDt).ToString("yyyyMMddHHmm") & _
                """/><high value=""" & CDate(intervention.EndDt).ToString("yyyyMMddHHmm") & _
                """/></effectiveTime></act></entry>"
        End If
    End Sub


#Region "File Structs"
    ''' <summary>
    ''' Inside a Structure, Dim declares a public field, so every member here and in the structures
    ''' below can be set directly by callers. This type holds only a code, its system and a display
    ''' name, with no value set or system name.
    ''' </summary>
    Public Structure CodeSystemObjStruct
        Dim DisplayName As String
        Dim Code As String
        Dim CodeSystem As String
    End Structure
    ''' <summary>
    ''' A timed encounter with code and value set, but with no reason or negation fields.
    ''' </summary>
    Public Structure EncounterPerformedStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim Code As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure
    ''' <summary>
    ''' Pairs NotPerformed with four Reason fields, the same shape InterventionPerformedStruct gives
    ''' AddInterventionPerformed for its negated branch.
    ''' </summary>
    Public Structure ProcedurePerformedStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        Dim NotPerformed As Boolean
        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
    End Structure
    ''' <summary>
    ''' Holds a single StartDt, so an order is one point in time with no end.
    ''' </summary>
    Public Structure ProcedureOrderStruct
        Dim StartDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
    End Structure
    Public Structure MedicationOrderStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        ''' <summary>
        ''' The dose is kept as two strings, the amount and its units, with no numeric type or
        ''' check.
        ''' </summary>
        Dim DoseValue As String
        Dim doseUnits As String

        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
        Dim NotPerformed As Boolean
    End Structure
    Public Structure MedicationAdministeredStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String

        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
        Dim NotPerformed As Boolean
    End Structure

    ''' <summary>
    ''' Like the order structures, this has a single StartDt and no end.
    ''' </summary>
    Public Structure PatientCharacterObsStruct
        Dim StartDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
    End Structure
    ''' <summary>
    ''' Has no date fields at all, only the coded payer.
    ''' </summary>
    Public Structure PatientCharacteristicPayerStruct
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
    End Structure
    Public Structure PatientExamPerformedStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
        Dim NotPerformed As Boolean
    End Structure
    Public Structure PatientExamFindingStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        ''' <summary>
        ''' The finding's result is held as text with separate units, so numeric and coded results
        ''' share one String field.
        ''' </summary>
        Dim Value As String
        Dim ValueUnits As String
    End Structure
    Public Structure InterventionOrderStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
    End Structure
    ''' <summary>
    ''' AddInterventionPerformed reads StartDt and EndDt through CDate, so both must be text it can
    ''' parse in the current culture. Description becomes displayName, and ValueSet becomes
    ''' sdtc:valueSet.
    ''' </summary>
    Public Structure InterventionPerformedStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String

        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
        ''' <summary>
        ''' AddInterventionPerformed does not read this field; it takes the negation choice from its
        ''' own argument.
        ''' </summary>
        Dim NotPerformed As Boolean
    End Structure
    ''' <summary>
    ''' Each communication record has a single StartDt and no end date.
    ''' </summary>
    Public Structure CommProviderToProvider
        Dim StartDt As String
        Dim Code As String
        Dim Description As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure


    Public Structure CommPatientToProvider
        Dim StartDt As String
        Dim Code As String
        Dim Description As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure

    Public Structure EncounterActiveStruct
        Dim StartDt As String
        Dim EndDt As String
        Dim Description As String
        Dim Code As String
        Dim ValueSet As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
    End Structure


    ''' <summary>
    ''' Active, inactive and resolved diagnoses share an identical field layout but are separate
    ''' types. A value of one can't be assigned to another without copying each field.
    ''' </summary>
    Public Structure DiagnosisActiveStruct
        Dim Description As String
        Dim StartDt As String
        Dim EndDt As String
        Dim Code As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure
    Public Structure DiagnosisInActiveStruct
        Dim Description As String
        Dim StartDt As String
        Dim EndDt As String
        Dim Code As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure
    Public Structure DiagnosisResolvedStruct
        Dim Description As String
        Dim StartDt As String
        Dim EndDt As String
        Dim Code As String
        Dim CodeSystem As String
        Dim ValueSet As String
        Dim CodeSystemName As String
    End Structure
    Public Structure DiagnosticStudyStruct
        Dim Description As String
        Dim StartDt As String
        Dim EndDt As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        Dim ValueSet As String

        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
        Dim ReasonDisplayName As String
        Dim NotPerformed As Boolean
    End Structure

    Public Structure RiskCategoryStruct
        Dim StartDt As String
        ''' <summary>
        ''' Unlike the String dates elsewhere, EndDt is Object, so it may hold Nothing, a Date or
        ''' text. Any reader must handle each of these.
        ''' </summary>
        Dim EndDt As Object
        Dim Description As String
        Dim ValueSet As String
        Dim Code As String
        Dim CodeSystem As String
        Dim CodeSystemName As String
        ''' <summary>
        ''' RiskValue is an Integer and is 0 when never set, which can't be told apart from a real
        ''' 0.
        ''' </summary>
        Dim RiskValue As Integer
        Dim NotPerformed As Boolean
        Dim ReasonDisplayName As String
        Dim ReasonCode As String
        Dim ReasonCodeSystem As String
        Dim ReasonCodeSystemName As String
    End Structure


    Public Structure PhoneObjStruct
        Dim Telephone As String
        Dim Use As String
    End Structure

    Public Structure AddressObjStruct
        Dim OrganizationName As String
        Dim Street1 As String
        Dim Street2 As String
        Dim City As String
        Dim State As String
        Dim PostalCode As String
        Dim Country As String
    End Structure

    Public Structure AdminPersonObjStruct
        Dim FirstName As String
        Dim LastName As String
        Dim Title As String
    End Structure
    Public Structure RaceObjStruct
        Dim Code As String
        Dim DisplayName As String
    End Structure
    Public Structure GenderObjStruct
        Dim Code As String
        Dim DisplayName As String
    End Structure

    ''' <summary>
    ''' Address and Phone1 are nested structures, so copying a ProviderObjStruct copies them by
    ''' value as well.
    ''' </summary>
    Public Structure ProviderObjStruct
        Dim ProviderID As String
        Dim Name As String
        Dim Address As AddressObjStruct
        Dim Phone1 As PhoneObjStruct
        Dim JobTitle As String
    End Structure


    Public Structure PatientObjStruct
        Dim PatientID As String
        Dim FirstName As String
        Dim LastName As String
        Dim Title As String
        Dim SSN As String
        Dim Address As AddressObjStruct
        Dim Phone1 As PhoneObjStruct
        ''' <summary>
        ''' A second PhoneObjStruct, shaped the same as Phone1.
        ''' </summary>
        Dim Mobile As PhoneObjStruct
        Dim BirthTime As String
        Dim Race As RaceObjStruct
        ''' <summary>
        ''' An ArrayList is a reference type. It is Nothing until assigned, and copying the
        ''' structure copies only the reference, so two copies share and change the same list.
        ''' </summary>
        Dim RaceGroups As ArrayList
        ''' <summary>
        ''' Ethnicity reuses RaceObjStruct, so it is also just a code and a display name.
        ''' </summary>
        Dim Ethnicity As RaceObjStruct

        Dim Sex As GenderObjStruct
        Dim PreferedLanguage As String

    End Structure

    Public Structure CatIPatient
        Dim PatientObj As PatientObjStruct
        ''' <summary>
        ''' Like RaceGroups, QMList is a shared reference that is Nothing in a new CatIPatient. A
        ''' list must be assigned before items are added.
        ''' </summary>
        Dim QMList As ArrayList
    End Structure
    Public Structure CatIQualityMeasureStats
        ''' <summary>
        ''' CMS_No, NQF_No and VersionNumber are Integers, so leading zeros in a source value are
        ''' lost and must be restored when formatting.
        ''' </summary>
        Dim CMS_No As Integer
        Dim NQF_No As Integer

        Dim MeasureTitle As String
        Dim VersionNeutralIdentifier As String
        Dim VersionSpecificIdentifier As String
        Dim VersionNumber As Integer

        Dim ProviderObj As ProviderObjStruct
        Dim AdminPersonObj As AdminPersonObjStruct

        ''' <summary>
        ''' An untyped ArrayList; readers cast each element to whatever type was added.
        ''' </summary>
        Dim PatientDataSection As ArrayList
    End Structure

    Public Structure PayerStruct
        Dim PayerDescription As String
        Dim PayerCode As String
        ''' <summary>
        ''' CountValue is an Integer count for one payer, 0 when never set.
        ''' </summary>
        Dim CountValue As Integer
    End Structure

    Public Structure PopulationCounts
        ''' <summary>
        ''' When never set, this is 0, which is DenominatorExclusions rather than an empty value.
        ''' </summary>
        Dim PopulationType As ObservationPopulationInclusion
        Dim PopulationCount As Integer
        Dim GenderMale As Integer
        Dim GenderFemale As Integer
        Dim GenderUndifferentiated As Integer
        Dim EthnicityNotHispanic As Integer
        Dim EthnicityHispanic As Integer
        Dim RaceAsian As Integer
        Dim RaceAmericanIndian As Integer
        Dim RaceBlack As Integer
        Dim RaceHawaiian As Integer
        Dim RaceWhite As Integer
        Dim RaceOther As Integer
        Dim PayerMedicare As Integer
        Dim PayerMedicaid As Integer
        Dim PayerPrivate As Integer
        Dim PayerOther As Integer
        ''' <summary>
        ''' Holds payer entries beyond the four fixed payer counters above. Like the other lists, it
        ''' is Nothing until assigned.
        ''' </summary>
        Dim PayersList As ArrayList
    End Structure

    Public Structure QualityMeasureStats
        Dim CMS_No As Integer
        Dim NQF_No As Integer
        Dim MeasureTitle As String
        Dim VersionNeutralIdentifier As String
        Dim VersionSpecificIdentifier As String
        ''' <summary>
        ''' PerformanceRate and PopulationCounts are separate untyped lists. PopulationCounts shares
        ''' its name with the PopulationCounts structure but is a field of type ArrayList.
        ''' </summary>
        Dim PerformanceRate As ArrayList
        Dim PopulationCounts As ArrayList
        Dim VersionNumber As Integer
        ''' <summary>
        ''' Defaults to False when a new QualityMeasureStats is created without setting it.
        ''' </summary>
        Dim SecondObsPopulation As Boolean
    End Structure


#End Region


#Region "File Enums"

    ''' <summary>
    ''' The numbers are explicit, so reordering the members keeps each one's value. Stored or
    ''' compared numbers stay stable only as long as these assignments are unchanged.
    ''' </summary>
    Public Enum ObservationPopulationInclusion
        DenominatorExclusions = 0
        Denominator = 1
        DenominatorExceptions = 2
        InitialPatientPopulation = 3
        MeasurePopulation = 4
        Numerator = 5
        NumeratorExclusions = 6
    End Enum


    ''' <summary>
    ''' The members take implicit values 0 to 3 in declaration order, so Medicare is 0 and is also
    ''' the default. Inserting a member shifts every later number.
    ''' </summary>
    Public Enum CMSPayerEnum
        Medicare
        Medicaid
        PrivateHealthInsurance
        Other

    End Enum

#End Region


End Class
