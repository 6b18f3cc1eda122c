' Appends the patient-data section of a clinical document to an XML string the caller is building.
' For every quality-measure stats object in the list, each row of its PatientDataSection is
' matched by runtime type. A recognised row adds one line to an HTML-style narrative table and is
' handed to a matching Add helper, which writes its structured entry into a second buffer. Both
' buffers are filled in the same pass but written out one after the other, so the closed narrative
' text comes before all of the entries. Descriptions pass through EncodeText before they enter the
' markup.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports CDAR2
Imports System.Xml.XPath
Imports System.Web
Imports System.Math
Imports C1.C1Zip

Partial Public Class QDACreator
    ''' <summary>
    ''' xmlBody is ByRef and is only added to, never cleared, so the section lands after whatever
    ''' the caller has already written. For Each converts every element of aQMList to
    ''' CatIQualityMeasureStats, so any other element type throws at runtime. An empty list, or
    ''' measures with no rows, still produce the section with a header-only table and no entries.
    ''' </summary>
    Private Sub BuildCatIPatientData(ByRef xmlBody As String, ByVal aQMList As ArrayList)

        Dim sTable As String = ""
        ' Collects the structured entries. Every Add helper below gets this buffer as its first
        ' argument, and whatever it holds after the loop is written out after the table.
        Dim sNonNegation As String = ""

        xmlBody &= "<component>" &
"<section>" &
"<!--*****************************************************************Patient Data*****************************************************************-->" &
"<!-- This is the templateId for Patient Data section -->" &
"<templateId root=""2.16.840.1.113883.10.20.17.2.4""/>" &
"<!-- This is the templateId for Patient Data QDM section -->" &
"<templateId root=""2.16.840.1.113883.10.20.24.2.1""/>" &
"<code code=""55188-7"" codeSystem=""2.16.840.1.113883.6.1""/>" &
"<title>Patient Data</title>" &
"<text>"

        ' Every branch below must add a row with exactly three cells to match these three header
        ' columns.
        sTable = "<table border=""1"" width=""100%""><thead><tr><th>Data Element</th><th>Value</th><th>Date/Time</th></tr></thead><tbody>"

        ' Rows from all measures are joined in list order with no de-duplication, so a row object
        ' shared by two measures produces two table rows and two entries.
        For Each catIQM As CatIQualityMeasureStats In aQMList
            ' *****************************************Begin Patient Data Section**************************************************
            For Each row As Object In catIQM.PatientDataSection
                ' *****************************************Begin Communication*********************************************************
                If TypeOf row Is CommPatientToProvider Then
                    ' Description fills both the label cell, after a category prefix, and the
                    ' value cell. startdt is read late-bound through Object, so every type that
                    ' reaches this pattern needs a startdt member that CDate can convert. The
                    ' "yyyyMMdd" format keeps only the four-digit year, two-digit month and
                    ' two-digit day and drops the time of day.
                    sTable &= "<tr><td>Communication, From patient to provider: " & EncodeText(CType(row, CommPatientToProvider).Description) & "</td><td>" & EncodeText(CType(row, CommPatientToProvider).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' The table row and the structured entry come from the same row object, so the
                    ' narrative and the entries stay in the same order.
                    AddCommPatientToProvider(sNonNegation, CType(row, CommPatientToProvider))

                ElseIf TypeOf row Is CommProviderToProvider Then
                    ' Same pattern as the patient-to-provider branch; only the label prefix and
                    ' the helper differ.
                    sTable &= "<tr><td>Communication, From provider to provider: " & EncodeText(CType(row, CommProviderToProvider).Description) & "</td><td>" & EncodeText(CType(row, CommProviderToProvider).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddCommProviderToProvider(sNonNegation, CType(row, CommProviderToProvider))
                    ' *****************************************End Communication*********************************************************


                    ' *****************************************Begin Diagnosis*********************************************************
                ElseIf TypeOf row Is DiagnosisActiveStruct Then
                    ' The three diagnosis branches differ only in the status word of the label and
                    ' the helper they call.
                    sTable &= "<tr><td>Diagnosis, Active: " & EncodeText(CType(row, DiagnosisActiveStruct).Description) & "</td><td>" & EncodeText(CType(row, DiagnosisActiveStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddDiagnosisActive(sNonNegation, CType(row, DiagnosisActiveStruct))

                ElseIf TypeOf row Is DiagnosisInActiveStruct Then
                    sTable &= "<tr><td>Diagnosis, Inactive: " & EncodeText(CType(row, DiagnosisInActiveStruct).Description) & "</td><td>" & EncodeText(CType(row, DiagnosisInActiveStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddDiagnosisInActive(sNonNegation, CType(row, DiagnosisInActiveStruct))

                ElseIf TypeOf row Is DiagnosisResolvedStruct Then
                    sTable &= "<tr><td>Diagnosis, Resolved: " & EncodeText(CType(row, DiagnosisResolvedStruct).Description) & "</td><td>" & EncodeText(CType(row, DiagnosisResolvedStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddDiagnosisResolved(sNonNegation, CType(row, DiagnosisResolvedStruct))
                    ' *****************************************End Diagnosis*********************************************************


                    ' *****************************************Begin Diagnostic Study*********************************************************
                ElseIf TypeOf row Is DiagnosticStudyStruct Then
                    sTable &= "<tr><td>Diagnostic Study, Performed: " & EncodeText(CType(row, DiagnosticStudyStruct).Description) & "</td><td>" & EncodeText(CType(row, DiagnosticStudyStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' NotPerformed goes to the helper as a separate argument. The narrative row is
                    ' built the same way whatever its value, so only the structured entry can show
                    ' the difference.
                    AddDiagnosticStudyPeformed(sNonNegation, CType(row, DiagnosticStudyStruct), CType(row, DiagnosticStudyStruct).NotPerformed)
                    ' *****************************************End Diagnostic Study*********************************************************

                    ' *****************************************Begin Encounter*********************************************************
                ElseIf TypeOf row Is EncounterActiveStruct Then
                    ' Encounter rows follow the common pattern: the label prefix shows the status
                    ' and startdt supplies the date cell.
                    sTable &= "<tr><td>Encounter, Active: " & EncodeText(CType(row, EncounterActiveStruct).Description) & "</td><td>" & EncodeText(CType(row, EncounterActiveStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddEncounterActive(sNonNegation, CType(row, EncounterActiveStruct))

                ElseIf TypeOf row Is EncounterPerformedStruct Then
                    sTable &= "<tr><td>Encounter, Performed: " & EncodeText(CType(row, EncounterPerformedStruct).Description) & "</td><td>" & EncodeText(CType(row, EncounterPerformedStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddEncounterPerformed(sNonNegation, CType(row, EncounterPerformedStruct))
                    ' *****************************************End Encounter*********************************************************

                    ' *****************************************Begin Intervention*********************************************************
                ElseIf TypeOf row Is InterventionOrderStruct Then
                    ' This helper takes no NotPerformed argument, unlike the
                    ' performed-intervention branch near the end of the chain.
                    sTable &= "<tr><td>Intervention Order: " & EncodeText(CType(row, InterventionOrderStruct).Description) & "</td><td>" & EncodeText(CType(row, InterventionOrderStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddInterventionOrder(sNonNegation, CType(row, InterventionOrderStruct))
                    ' *****************************************End Intervention*********************************************************

                    ' *****************************************Begin Patient Characteristic Observation*********************************************************
                ElseIf TypeOf row Is PatientCharacterObsStruct Then
                    sTable &= "<tr><td>Patient Characteristic Observation: " & EncodeText(CType(row, PatientCharacterObsStruct).Description) & "</td><td>" & EncodeText(CType(row, PatientCharacterObsStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' The helper name says assertion while the table label says observation; both
                    ' are driven by the same PatientCharacterObsStruct row.
                    AddPatientCharacterObsAssertion(sNonNegation, CType(row, PatientCharacterObsStruct))
                    ' *****************************************End Patient Characteristic Observation*********************************************************

                    ' *****************************************Begin Patient Characteristic Payer*********************************************************
                ElseIf TypeOf row Is PatientCharacteristicPayerStruct Then
                    ' Payer rows print the literal N/A in the date cell and never read startdt, so
                    ' this is the one branch that needs no start date.
                    sTable &= "<tr><td>Patient Characteristic Payer: " & EncodeText(CType(row, PatientCharacteristicPayerStruct).Description) & "</td><td>" & EncodeText(CType(row, PatientCharacteristicPayerStruct).Description) & "</td><td>N/A</td></tr>"
                    AddPatientCharacteristicPayer(sNonNegation, CType(row, PatientCharacteristicPayerStruct))
                    ' *****************************************End Patient Characteristic Payer*********************************************************

                    ' *****************************************Begin Physical Exam*********************************************************
                ElseIf TypeOf row Is PatientExamFindingStruct Then
                    ' The exam-finding helper gets no NotPerformed flag; only the exam-performed
                    ' branch below passes one.
                    sTable &= "<tr><td>Physical Exam, Finding: " & EncodeText(CType(row, PatientExamFindingStruct).Description) & "</td><td>" & EncodeText(CType(row, PatientExamFindingStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddPatientExamFinding(sNonNegation, CType(row, PatientExamFindingStruct))

                ElseIf TypeOf row Is PatientExamPerformedStruct Then
                    sTable &= "<tr><td>Physical Exam, Performed: " & EncodeText(CType(row, PatientExamPerformedStruct).Description) & "</td><td>" & EncodeText(CType(row, PatientExamPerformedStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' As with the other flagged branches, NotPerformed only changes the entry the
                    ' helper writes, not this table row.
                    AddPatientExamPerformed(sNonNegation, CType(row, PatientExamPerformedStruct), CType(row, PatientExamPerformedStruct).NotPerformed)
                    ' *****************************************End Physical Exam*********************************************************

                    ' *****************************************Begin Procedure*********************************************************

                ElseIf TypeOf row Is ProcedureOrderStruct Then
                    ' Procedure orders take no NotPerformed argument; performed procedures below
                    ' do.
                    sTable &= "<tr><td>Procedure, Order: " & EncodeText(CType(row, ProcedureOrderStruct).Description) & "</td><td>" & EncodeText(CType(row, ProcedureOrderStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddProcedureOrder(sNonNegation, CType(row, ProcedureOrderStruct))

                ElseIf TypeOf row Is ProcedurePerformedStruct Then
                    sTable &= "<tr><td>Procedure, Performed: " & EncodeText(CType(row, ProcedurePerformedStruct).Description) & "</td><td>" & EncodeText(CType(row, ProcedurePerformedStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddProcedurePerformed(sNonNegation, CType(row, ProcedurePerformedStruct), CType(row, ProcedurePerformedStruct).NotPerformed)
                    ' *****************************************End Procedure*********************************************************

                    ' *****************************************Begin Risk Category/Assessment*********************************************************
                ElseIf TypeOf row Is RiskCategoryStruct Then
                    sTable &= "<tr><td>Risk Category Assessment: " & EncodeText(CType(row, RiskCategoryStruct).Description) & "</td><td>" & EncodeText(CType(row, RiskCategoryStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' Risk category is the only assessment type handled, and it passes its
                    ' NotPerformed flag like the performed and medication branches.
                    AddRiskCategory(sNonNegation, CType(row, RiskCategoryStruct), CType(row, RiskCategoryStruct).NotPerformed)

                    '********************************************Begin Substance**********************************************************************
                ElseIf TypeOf row Is MedicationAdministeredStruct Then
                    sTable &= "<tr><td>Medication, Administered: " & EncodeText(CType(row, MedicationAdministeredStruct).Description) & "</td><td>" & EncodeText(CType(row, MedicationAdministeredStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    ' Both medication branches pass NotPerformed, so orders as well as
                    ' administrations can carry the flag into their entries.
                    AddMedicationAdministered(sNonNegation, CType(row, MedicationAdministeredStruct), CType(row, MedicationAdministeredStruct).NotPerformed)

                ElseIf TypeOf row Is MedicationOrderStruct Then
                    sTable &= "<tr><td>Medication, Order: " & EncodeText(CType(row, MedicationOrderStruct).Description) & "</td><td>" & EncodeText(CType(row, MedicationOrderStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddMedicationOrder(sNonNegation, CType(row, MedicationOrderStruct), CType(row, MedicationOrderStruct).NotPerformed)
                    '********************************************End Substance**********************************************************************

                ElseIf TypeOf row Is InterventionPerformedStruct Then
                    ' The If chain is tested top to bottom and the first TypeOf match wins. A row
                    ' of a type not listed in any branch is skipped silently, with no table row
                    ' and no entry, so a new data type needs its own branch here as well as its
                    ' own helper.
                    sTable &= "<tr><td>Intervention, Performed: " & EncodeText(CType(row, InterventionPerformedStruct).Description) & "</td><td>" & EncodeText(CType(row, InterventionPerformedStruct).Description) & "</td><td>" & CDate(CType(row, Object).startdt).ToString("yyyyMMdd") & "</td></tr>"
                    AddInterventionPerformed(sNonNegation, CType(row, InterventionPerformedStruct), CType(row, InterventionPerformedStruct).NotPerformed)

                End If


            Next
            ' *****************************************End Patient Data Section******************************************************
        Next


        ' Closing the text element here, before any entries are appended, keeps the narrative
        ' ahead of the structured content inside the section.
        sTable &= "</tbody></table></text>"
        xmlBody &= sTable
        ' Entries from every measure come after the single combined table, not interleaved with it
        ' per measure.
        xmlBody &= sNonNegation
        xmlBody &= "</section></component>"
    End Sub

    ''' <summary>
    ''' SecurityElement.Escape turns the characters &lt;, &gt;, &amp;, " and ' into XML entities so
    ''' descriptions cannot break the markup. A Nothing description yields Nothing, which VB string
    ''' concatenation treats as an empty string, giving an empty cell.
    ''' </summary>
    Private Shared Function EncodeText(ByVal value As String) As String
        Return System.Security.SecurityElement.Escape(value)
    End Function


End Class
