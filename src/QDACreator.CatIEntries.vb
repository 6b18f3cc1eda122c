' Appends entries for a ClinicalDocument as raw XML text to a string that the caller owns and
' passes ByRef, and it also closes that document. Each Add method takes one record and runs its
' coded text fields through EncodeText. It formats the record's dates with CDate and a yyyyMMdd or
' yyyyMMddHHmmss pattern. It then concatenates one complete entry element, with fixed template ids
' and fixed codes around those values. The methods share no state except that string, so entries
' come out in the order they are called. BuildCatIClosing closes the document elements and has to
' run after the last entry.
Partial Public Class QDACreator

#Region "CATEGORY I CLOSING"

    ''' <summary>
    ''' Writes the closing tags for structuredBody, component and ClinicalDocument, in that order,
    ''' and opens nothing. So every entry, and any section element opened around the entries, must
    ''' already be closed when it runs. Calling it before the last entry, or twice, leaves the XML
    ''' malformed.
    ''' </summary>
    Private Sub BuildCatIClosing(ByRef xmlBody As String)
        ' Strings are immutable, so &= builds a new string, and ByRef is what hands that string
        ' back to the caller's variable. Passed ByVal, the appended tags would be lost on return,
        ' and the same holds for every Add method here.
        xmlBody &= "</structuredBody></component></ClinicalDocument>"
    End Sub

#End Region

#Region "CATEGORY I SUBSECTIONS"

#Region "COMMUNICATION SUBSECTION"

    ''' <summary>
    ''' Appends one communication act. The direction comes from the participants: the patient is the
    ''' author (AUT) and a medical practitioner is the recipient (IRCP). Code, CodeSystem,
    ''' CodeSystemName, Description and ValueSet are escaped by EncodeText before they are inserted.
    ''' </summary>
    Private Sub AddCommPatientToProvider(ByRef xmlBody As String, Comm As CommPatientToProvider)


        ' The whole fragment is built before the assignment happens, so if EncodeText or CDate
        ' throws, xmlBody keeps its earlier content and no half entry is written. Only the low
        ' bound of effectiveTime carries data, because the high element sits inside an XML
        ' comment. StartDt is cut to yyyyMMdd, eight digits with no time, so a start at 00:05 and
        ' one at 23:55 on the same day give the same value.
        xmlBody &= "<entry><act classCode=""ACT"" moodCode=""EVN"">" & _
                            "<templateId root=""2.16.840.1.113883.10.20.24.3.2""/>" & _
                            "<id root=""F3D6FD73-B2C0-4274-BFD2-A485957734DB""/>" & _
                            "<code code=""" & EncodeText(Comm.Code) & """ codeSystem=""" & EncodeText(Comm.CodeSystem) & """ codeSystemName=""" & EncodeText(Comm.CodeSystemName) & """ displayName=""" & EncodeText(Comm.Description) & """ sdtc:valueSet=""" & EncodeText(Comm.ValueSet) & """/>" & _
                            "<text>Communication, From patient to provider: " & EncodeText(Comm.Description) & "</text>" & _
                            "<statusCode code=""completed""/>" & _
                            "<effectiveTime>" & _
                                "<low value=""" & CDate(Comm.StartDt).ToString("yyyyMMdd") & """/>" & _
                                "<!-- <high value=""20111231"" /> -->" & _
                            "</effectiveTime>" & _
                            "<participant typeCode=""AUT"">" & _
                                "<participantRole classCode=""PAT"">" & _
                                    "<code code=""116154003"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Patient""/>" & _
                                "</participantRole>" & _
                            "</participant>" & _
                            "<participant typeCode=""IRCP"">" & _
                                "<participantRole classCode=""ASSIGNED"">" & _
                                    "<code code=""158965000"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Medical Practitioner""/>" & _
                                "</participantRole>" & _
                            "</participant>" & _
                        "</act>" & _
                    "</entry>"

    End Sub

    ''' <summary>
    ''' Builds the same act as AddCommPatientToProvider, with three differences: the
    ''' provider-to-provider templateId, its own text prefix, and the Medical Practitioner code on
    ''' both the author (AUT) and the recipient (IRCP) participant. So the two participants differ
    ''' only by typeCode. The id root is the same literal that AddCommPatientToProvider writes.
    ''' </summary>
    Private Sub AddCommProviderToProvider(ByRef xmlBody As String, Comm As CommProviderToProvider)


        ' Code, CodeSystem, CodeSystemName, Description and ValueSet go through EncodeText because
        ' they land inside double-quoted attributes or text content. StartDt is formatted rather
        ' than escaped. As in the patient version, only the low bound is live, at day precision.
        ' Description appears twice, as displayName and after the text prefix.
        xmlBody &= "<entry><act classCode=""ACT"" moodCode=""EVN"">" & _
                            "<templateId root=""2.16.840.1.113883.10.20.24.3.4""/>" & _
                            "<id root=""F3D6FD73-B2C0-4274-BFD2-A485957734DB""/>" & _
                            "<code code=""" & EncodeText(Comm.Code) & """ codeSystem=""" & EncodeText(Comm.CodeSystem) & """ codeSystemName=""" & EncodeText(Comm.CodeSystemName) & """ displayName=""" & EncodeText(Comm.Description) & """ sdtc:valueSet=""" & EncodeText(Comm.ValueSet) & """/>" & _
                            "<text>Communication, From provider to provider: " & EncodeText(Comm.Description) & "</text>" & _
                            "<statusCode code=""completed""/>" & _
                            "<effectiveTime>" & _
                                "<low value=""" & CDate(Comm.StartDt).ToString("yyyyMMdd") & """/>" & _
                                "<!-- <high value=""20111231"" /> -->" & _
                            "</effectiveTime>" & _
                            "<participant typeCode=""AUT"">" & _
                                "<participantRole classCode=""ASSIGNED"">" & _
                                    "<code code=""158965000"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Medical Practitioner""/>" & _
                                "</participantRole>" & _
                            "</participant>" & _
                            "<participant typeCode=""IRCP"">" & _
                                "<participantRole classCode=""ASSIGNED"">" & _
                                    "<code code=""158965000"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Medical Practitioner""/>" & _
                                "</participantRole>" & _
                            "</participant>" & _
                        "</act>" & _
                    "</entry>"

    End Sub

#End Region

#Region "DIAGNOSIS"

    ''' <summary>
    ''' Emits a problem observation whose code element is the fixed diagnosis concept. The diagnosis
    ''' itself goes in the value element, taken from diagnosisObj.Code and CodeSystem and tagged
    ''' with ValueSet. EndDt is never read here, because the high bound is written as nullFlavor
    ''' UNK. StartDt becomes yyyyMMddHHmmss, where HH is the 24-hour clock, so a 2:30 PM start ends
    ''' in 143000. ValueSet is written twice, in the text after Code List and in sdtc:valueSet.
    ''' </summary>
    Private Sub AddDiagnosisActive(ByRef xmlBody As String, diagnosisObj As DiagnosisActiveStruct)

        ' Here low and high use single-quoted attributes, unlike most of this file, so an edit
        ' must keep each quote pair matching. The problem status sub-observation is fixed to the
        ' active status code whatever the diagnosis object holds.
        xmlBody &= "<entry>" & _
                            "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                "<!--  Problem observation template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.22.4.4""/>" & _
                                "<!--  Diagnosis active template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.24.3.11""/>" & _
                                "<id root=""1.3.6.1.4.1.115"" extension=""5372dfab1d41c8fe9c0000aa""/>" & _
                                "<code code=""282291009"" displayName=""diagnosis"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED-CT""/>" & _
                                "<text>Diagnosis, Active: " & EncodeText(diagnosisObj.Description) & " (Code List: " & EncodeText(diagnosisObj.ValueSet) & ")</text>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime>" & _
                                    "<!-- Attribute: admission datetime -->" & _
                                    "<low value='" & CDate(diagnosisObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                    "<!-- Attribute: discharge datetime -->" & _
                                    "<high nullFlavor='UNK'/>" & _
                                 "</effectiveTime>" & _
                                 "<value code=""" & EncodeText(diagnosisObj.Code) & """ codeSystem=""" & EncodeText(diagnosisObj.CodeSystem) & """ xsi:type=""CD"" sdtc:valueSet=""" & EncodeText(diagnosisObj.ValueSet) & """/>" & _
                                 "<entryRelationship typeCode=""REFR"">" & _
                                    "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                        "<!-- Problem Status (consolidation) template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.22.4.6""/>" & _
                                        "<!-- Problem Status, Active template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.24.3.94""/>" & _
                                        "<id root=""cb132b80-bdb8-0131-cf1d-0800270f3b14""/>" & _
                                        "<code code=""33999-4"" codeSystem=""2.16.840.1.113883.6.1"" codeSystemName=""LOINC"" displayName=""status""/>" & _
                                        "<statusCode code=""completed""/>" & _
                                        "<value xsi:type=""CD"" code=""55561003"" displayName=""active"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT""/>" & _
                                    "</observation>" & _
                                 "</entryRelationship>" & _
                            "</observation>" & _
                        "</entry>"

    End Sub

    ''' <summary>
    ''' Has the same shape as AddDiagnosisActive but uses the inactive templates, the inactive
    ''' status value and a real high bound. EndDt goes through CDate like StartDt, so an inactive
    ''' diagnosis needs an end date that converts. Otherwise CDate throws InvalidCastException and
    ''' nothing is appended. Nothing checks that EndDt falls after StartDt; both are written as
    ''' received.
    ''' </summary>
    Private Sub AddDiagnosisInActive(ByRef xmlBody As String, diagnosisObj As DiagnosisInActiveStruct)

        ' The outer observation id is a literal that AddDiagnosisResolved and both encounter
        ' methods also write. The status sub-observation id is shared with AddDiagnosisResolved.
        ' So the entry's kind is given by its templateId roots and status value, not by any id.
        xmlBody &= "<entry>" & _
                            "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                "<!--  Problem observation template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.22.4.4""/>" & _
                                "<!--  Diagnosis inactive template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.24.3.13""/>" & _
                                "<id root=""2a620155-9d11-439e-92b3-5d9815ff4de8""/>" & _
                                "<code code=""282291009"" displayName=""diagnosis"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED-CT""/>" & _
                                "<text>Diagnosis, Inactive: " & EncodeText(diagnosisObj.Description) & " (Code List: " & EncodeText(diagnosisObj.ValueSet) & ")</text>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime>" & _
                                    "<!-- Attribute: admission datetime -->" & _
                                    "<low value='" & CDate(diagnosisObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                    "<!-- Attribute: discharge datetime -->" & _
                                    "<high value='" & CDate(diagnosisObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                "</effectiveTime>" & _
                                 "<value code=""" & EncodeText(diagnosisObj.Code) & """ codeSystem=""" & EncodeText(diagnosisObj.CodeSystem) & """ xsi:type=""CD"" sdtc:valueSet=""" & EncodeText(diagnosisObj.ValueSet) & """/>" & _
                                 "<entryRelationship typeCode=""REFR"">" & _
                                    "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                        "<!-- Problem Status (consolidation) template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.22.4.6""/>" & _
                                        "<!-- Problem Status, inactive template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.24.3.95""/>" & _
                                        "<id root=""bb0df042-77ee-4ee2-bc85-24adffdef4cc""/>" & _
                                        "<code code=""33999-4"" codeSystem=""2.16.840.1.113883.6.1"" codeSystemName=""LOINC"" displayName=""status""/>" & _
                                        "<statusCode code=""completed""/>" & _
                                        "<value xsi:type=""CD"" code=""73425007"" displayName=""inactive"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT""/>" & _
                                    "</observation>" & _
                                "</entryRelationship>" & _
                            "</observation>" & _
                        "</entry>"

    End Sub

    ''' <summary>
    ''' Differs from AddDiagnosisInActive only in three places: the second templateId root, the
    ''' Diagnosis, Resolved text prefix, and the status value with displayName resolved. Both bounds
    ''' are required and are formatted to 14 digits, so a day-only end date still gets a 000000 time
    ''' part.
    ''' </summary>
    Private Sub AddDiagnosisResolved(ByRef xmlBody As String, diagnosisObj As DiagnosisResolvedStruct)

        ' The nested observation under entryRelationship REFR holds the status. Its code is the
        ' fixed status concept and its value is the fixed resolved concept. So the diagnosis state
        ' comes from which Add method the caller picks, never from a field of diagnosisObj.
        xmlBody &= "<entry>" & _
                            "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                "<!--  Problem observation template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.22.4.4""/>" & _
                                "<!--  Diagnosis inactive template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.24.3.14""/>" & _
                                "<id root=""2a620155-9d11-439e-92b3-5d9815ff4de8""/>" & _
                                "<code code=""282291009"" displayName=""diagnosis"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED-CT""/>" & _
                                "<text>Diagnosis, Resolved: " & EncodeText(diagnosisObj.Description) & " (Code List: " & EncodeText(diagnosisObj.ValueSet) & ")</text>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime>" & _
                                    "<!-- Attribute: admission datetime -->" & _
                                    "<low value='" & CDate(diagnosisObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                    "<!-- Attribute: discharge datetime -->" & _
                                    "<high value='" & CDate(diagnosisObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                "</effectiveTime>" & _
                                 "<value code=""" & EncodeText(diagnosisObj.Code) & """ codeSystem=""" & EncodeText(diagnosisObj.CodeSystem) & """ xsi:type=""CD"" sdtc:valueSet=""" & EncodeText(diagnosisObj.ValueSet) & """/>" & _
                                 "<entryRelationship typeCode=""REFR"">" & _
                                    "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                        "<!-- Problem Status (consolidation) template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.22.4.6""/>" & _
                                        "<!-- Problem Status, Resolved template -->" & _
                                        "<templateId root=""2.16.840.1.113883.10.20.24.3.96""/>" & _
                                        "<id root=""bb0df042-77ee-4ee2-bc85-24adffdef4cc""/>" & _
                                        "<code code=""33999-4"" codeSystem=""2.16.840.1.113883.6.1"" codeSystemName=""LOINC"" displayName=""status""/>" & _
                                        "<statusCode code=""completed""/>" & _
                                        "<value xsi:type=""CD"" code=""413322009"" displayName=""resolved"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT""/>" & _
                                    "</observation>" & _
                                "</entryRelationship>" & _
                            "</observation>" & _
                        "</entry>"

    End Sub

#End Region

#Region "DIAGNOSTIC STUDY, PERFORMED"

    ''' <summary>
    ''' Chooses one of two entry shapes from bNotPerformed, which the caller passes alongside the
    ''' struct. Both shapes carry the same two templates, code, text and 14-digit low and high
    ''' bounds. Both set the observation value to nullFlavor UNK, so no study result is recorded
    ''' either way. The not-performed shape adds a negation flag and a nested reason.
    ''' </summary>
    Private Sub AddDiagnosticStudyPeformed(ByRef xmlBody As String, diagnosticStudy As DiagnosticStudyStruct, bNotPerformed As Boolean)

        ' Only this branch reads ReasonCode, ReasonCodeSystem, ReasonCodeSystemName and
        ' ReasonDisplayName. When the flag is False those fields are ignored.
        If (bNotPerformed) Then

            ' negationInd true on the outer observation marks the study as not done. The nested
            ' reason observation under typeCode RSON takes a single effectiveTime value from
            ' StartDt, in single quotes, so the reason carries the study's start stamp and not
            ' EndDt. Its value attributes have spaces around the equals signs, which XML accepts.
            xmlBody &= "<entry>" & _
                            "<observation classCode=""OBS"" moodCode=""EVN"" negationInd=""true"">" & _
                                "<!-- Consolidated Procedure Activity Observation templateId (Implied Template) -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.22.4.13""/>" & _
                                "<!-- Diagnostic Study, Performed template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.24.3.18""/>" & _
                                "<id root=""1fad091f-7b4e-4661-b61c-53f9a82515b6""/>" & _
                                "<code code=""" & EncodeText(diagnosticStudy.Code) & """ codeSystem=""" & EncodeText(diagnosticStudy.CodeSystem) & """ displayName=""" & EncodeText(diagnosticStudy.Description) & """ codeSystemName=""" & EncodeText(diagnosticStudy.CodeSystemName) & """ sdtc:valueSet=""" & EncodeText(diagnosticStudy.ValueSet) & """/>" & _
                                "<text>Diagnostic Study, Performed: " & EncodeText(diagnosticStudy.Description) & "</text>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime>" & _
                                     "<!-- Attribute: Start Datetime -->" & _
                                     "<low value=""" & CDate(diagnosticStudy.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                        "<!-- Attribute: End Datetime -->" & _
                                        "<high value=""" & CDate(diagnosticStudy.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                    "</effectiveTime>" & _
                                    "<value xsi:type=""CD"" nullFlavor=""UNK""/>" & _
                                    "<entryRelationship typeCode=""RSON"">" & _
                                        "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                            "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                                            "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                                            "<statusCode code=""completed""/>" & _
                                            "<effectiveTime value='" & CDate(diagnosticStudy.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                            "<value xsi:type=""CD"" code = """ & EncodeText(diagnosticStudy.ReasonCode) & """ codeSystem = """ & EncodeText(diagnosticStudy.ReasonCodeSystem) & """ codeSystemName = """ & EncodeText(diagnosticStudy.ReasonCodeSystemName) & """ displayName=""" & _
                                                EncodeText(diagnosticStudy.ReasonDisplayName) & """/>" & _
                                        "</observation>" & _
                                    "</entryRelationship>" & _
                            "</observation>" & _
                        "</entry>"

        Else

            ' The performed shape ends after the UNK value: it has no entryRelationship and no
            ' negationInd, and it reads no Reason field. EndDt is still converted, so this branch
            ' also throws on an end value that CDate cannot read.
            xmlBody &= "<entry>" & _
                           "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                               "<!-- Consolidated Procedure Activity Observation templateId (Implied Template) -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.22.4.13""/>" & _
                               "<!-- Diagnostic Study, Performed template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.24.3.18""/>" & _
                               "<id root=""1fad091f-7b4e-4661-b61c-53f9a82515b6""/>" & _
                               "<code code=""" & EncodeText(diagnosticStudy.Code) & """ codeSystem=""" & EncodeText(diagnosticStudy.CodeSystem) & """ displayName=""" & EncodeText(diagnosticStudy.Description) & """ codeSystemName=""" & EncodeText(diagnosticStudy.CodeSystemName) & """ sdtc:valueSet=""" & _
                                    EncodeText(diagnosticStudy.ValueSet) & """/>" & _
                               "<text>Diagnostic Study, Performed: " & EncodeText(diagnosticStudy.Description) & "</text>" & _
                               "<statusCode code=""completed""/>" & _
                               "<effectiveTime>" & _
                                    "<!-- Attribute: Start Datetime -->" & _
                                    "<low value=""" & CDate(diagnosticStudy.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                    "<!-- Attribute: End Datetime -->" & _
                                    "<high value=""" & CDate(diagnosticStudy.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                               "</effectiveTime>" & _
                               "<value xsi:type=""CD"" nullFlavor=""UNK""/>" & _
                           "</observation>" & _
                       "</entry>"

        End If

    End Sub

#End Region

#Region "ENCOUNTER"

    ''' <summary>
    ''' Writes an encounter with statusCode active, yet it still gives both admission and discharge
    ''' bounds. So EndDt is mandatory and passes through CDate like StartDt. The code element puts
    ''' displayName before codeSystem, unlike the communication acts. Attribute order carries no
    ''' meaning in XML, so either order reads the same.
    ''' </summary>
    Private Sub AddEncounterActive(ByRef xmlBody As String, encounterObj As EncounterActiveStruct)


        ' The text element is Encounter, Active: followed by the escaped Description. The id root
        ' is a fixed literal shared with AddEncounterPerformed and the diagnosis entries, so it
        ' does not tell one encounter from another.
        xmlBody &= "<entry>" & _
                            "<encounter classCode=""ENC"" moodCode=""EVN"">" & _
                                    "<!-- Encounter activities template -->" & _
                                    "<templateId root=""2.16.840.1.113883.10.20.22.4.49""/>" & _
                                    "<!-- Encounter active template -->" & _
                                    "<templateId root=""2.16.840.1.113883.10.20.24.3.21""/>" & _
                                    "<id root=""2a620155-9d11-439e-92b3-5d9815ff4de8""/>" & _
                                    "<code code=""" & EncodeText(encounterObj.Code) & """ displayName=""" & EncodeText(encounterObj.Description) & """ codeSystem=""" & EncodeText(encounterObj.CodeSystem) & """ codeSystemName=""" & EncodeText(encounterObj.CodeSystemName) & """ sdtc:valueSet=""" & _
                                        EncodeText(encounterObj.ValueSet) & """/>" & _
                                    "<text>Encounter, Active: " & EncodeText(encounterObj.Description) & "</text>" & _
                                    "<statusCode code=""active""/>" & _
                                    "<effectiveTime>" & _
                                        "<!-- Attribute: admission datetime -->" & _
                                        "<low value=""" & CDate(encounterObj.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                        "<!-- Attribute: discharge datetime -->" & _
                                        "<high value=""" & CDate(encounterObj.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                    "</effectiveTime>" & _
                            "</encounter>" & _
                        "</entry>"

    End Sub

    ''' <summary>
    ''' Follows AddEncounterActive except for the second templateId root, the Encounter, Performed
    ''' text prefix and statusCode completed. The span marked Length of Stay is not computed here. A
    ''' reader derives it from the two 14-digit stamps: a low ending 080000 and a high ending 173000
    ''' on the same day mean nine and a half hours.
    ''' </summary>
    Private Sub AddEncounterPerformed(ByRef xmlBody As String, encounterObj As EncounterPerformedStruct)


        ' The low and high bounds use the same yyyyMMddHHmmss pattern, so both stamps compare
        ' digit by digit. Changing only one pattern would give bounds of different precision.
        xmlBody &= "<entry>" & _
                            "<encounter classCode=""ENC"" moodCode=""EVN"">" & _
                                    "<!-- Encounter activities template -->" & _
                                    "<templateId root=""2.16.840.1.113883.10.20.22.4.49""/>" & _
                                    "<!-- Encounter active template -->" & _
                                    "<templateId root=""2.16.840.1.113883.10.20.24.3.23""/>" & _
                                    "<id root=""2a620155-9d11-439e-92b3-5d9815ff4de8""/>" & _
                                    "<code code=""" & EncodeText(encounterObj.Code) & """ displayName=""" & EncodeText(encounterObj.Description) & """ codeSystem=""" & EncodeText(encounterObj.CodeSystem) & """ codeSystemName=""" & EncodeText(encounterObj.CodeSystemName) & """ sdtc:valueSet=""" & _
                                        EncodeText(encounterObj.ValueSet) & """/>" & _
                                    "<text>Encounter, Performed: " & EncodeText(encounterObj.Description) & "</text>" & _
                                    "<statusCode code=""completed""/>" & _
                                    "<!-- Length of Stay -->" & _
                                    "<effectiveTime>" & _
                                        "<!-- Attribute: admission datetime -->" & _
                                        "<low value=""" & CDate(encounterObj.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                        "<!-- Attribute: discharge datetime -->" & _
                                        "<high value=""" & CDate(encounterObj.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                    "</effectiveTime>" & _
                            "</encounter>" & _
                        "</entry>"

    End Sub

#End Region

#Region "INTERVENTION, ORDER"

    ''' <summary>
    ''' Writes a request-mood act (moodCode RQO), so the entry records an order rather than
    ''' something carried out, with statusCode completed. StartDt is written twice, as the author
    ''' time and as the low bound, and EndDt gives the high bound. The assignedAuthor id has a root
    ''' and no extension, so no particular author is named.
    ''' </summary>
    Private Sub AddInterventionOrder(ByRef xmlBody As String, interventionOrder As InterventionOrderStruct)

        ' No text element is produced, unlike most entries here, so Description shows up only as
        ' the displayName attribute of the code element.
        xmlBody &= "<entry>" & _
                           "<act classCode=""ACT"" moodCode=""RQO"">" & _
                               "<!-- Plan of Care Activity Act template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.22.4.39""/>" & _
                               "<!-- Intervention Order template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.24.3.31""/>" & _
                               "<id root=""db734647-fc99-424c-a864-7e3cda82e703""/>" & _
                               "<code code=""" & EncodeText(interventionOrder.Code) & """ codeSystem=""" & EncodeText(interventionOrder.CodeSystem) & """ codeSystemName=""" & EncodeText(interventionOrder.CodeSystemName) & """ displayName=""" & EncodeText(interventionOrder.Description) & """ sdtc:valueSet=""" & _
                                    EncodeText(interventionOrder.ValueSet) & """/>" & _
                               "<statusCode code=""completed""/>" & _
                               "<author>" & _
                                   "<time value=""" & CDate(interventionOrder.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                       "<assignedAuthor>" & _
                                           "<id root=""2.16.840.1.113883.4.6""/>" & _
                                       "</assignedAuthor>" & _
                               "</author>" & _
                               "<effectiveTime>" & _
                                       "<low value=""" & CDate(interventionOrder.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                       "<high value=""" & CDate(interventionOrder.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                               "</effectiveTime>" & _
                           "</act>" & _
                       "</entry>"

    End Sub

#End Region

#Region "PATIENT EXAM"

#Region "Finding"

    ''' <summary>
    ''' Records an exam finding with a physical quantity value (xsi:type PQ). The code element says
    ''' what was examined; the value element holds the measured amount. Value and ValueUnits are
    ''' escaped and written as they are, without numeric parsing. For example, Value 72 with
    ''' ValueUnits /min gives value="72" unit="/min".
    ''' </summary>
    Private Sub AddPatientExamFinding(ByRef xmlBody As String, examFinding As PatientExamFindingStruct)


        ' Start and stop bounds both come from the struct at 14-digit precision, so EndDt must
        ' convert like StartDt. The value element carries no codeSystem, unlike the coded values
        ' elsewhere in this class.
        xmlBody &= "<entry>" & _
                           "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                               "<!-- Result observation template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.22.4.2""/>" & _
                               "<!-- Physical Exam, Finding template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.24.3.57""/>" & _
                               "<id root=""391a621a-a7b6-4eb0-8daa-841e8ab3b465""/>" & _
                               "<code code=""" & EncodeText(examFinding.Code) & """ codeSystem=""" & EncodeText(examFinding.CodeSystem) & """ codeSystemName=""" & EncodeText(examFinding.CodeSystemName) & """ displayName=""" & EncodeText(examFinding.Description) & """ sdtc:valueSet=""" & _
                               EncodeText(examFinding.ValueSet) & """/>" & _
                               "<text>Physical Exam, Finding: " & EncodeText(examFinding.Description) & "</text>" & _
                               "<statusCode code=""completed""/>" & _
                               "<effectiveTime>" & _
                                       "<!-- Attribute: Start Datetime -->" & _
                                       "<low value=""" & CDate(examFinding.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                                       "<!-- Attribute: Stop Datetime -->" & _
                                       "<high value=""" & CDate(examFinding.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                               "</effectiveTime>" & _
                               "<value xsi:type=""PQ"" value=""" & EncodeText(examFinding.Value) & """ unit=""" & EncodeText(examFinding.ValueUnits) & """/>" & _
                           "</observation>" & _
                       "</entry>"

    End Sub

#End Region

#End Region

#End Region

#Region "CATEGORY I SUBSECTIONS"

#Region "PATIENT CHARACTERISTICS"

#Region "BIRTHDATE"

    ''' <summary>
    ''' Writes an assertion observation inside an entry with typeCode DRIV. The id nullFlavor NI and
    ''' the ASSERTION code are fixed, so everything that varies sits in the value element and the
    ''' effectiveTime.
    ''' </summary>
    Private Sub AddPatientCharacterObsAssertion(ByRef xmlBody As String, charObsAssertion As PatientCharacterObsStruct)


        ' effectiveTime is one value from StartDt in yyyyMMdd form, so the time of day is dropped.
        ' The value attributes come from the struct's Code, CodeSystem, CodeSystemName,
        ' Description and ValueSet, each through EncodeText.
        xmlBody &= "<entry typeCode=""DRIV"">" & _
                        "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                            "<templateId root=""2.16.840.1.113883.10.20.22.4.85""/>" & _
                            "<id nullFlavor=""NI""/>" & _
                            "<code code=""ASSERTION"" codeSystem=""2.16.840.1.113883.5.4""/>" & _
                            "<statusCode code=""completed""/>" & _
                            "<effectiveTime value=""" & CDate(charObsAssertion.StartDt).ToString("yyyyMMdd") & """/>" & _
                            "<value xsi:type=""CD"" code=""" & EncodeText(charObsAssertion.Code) & """ codeSystem=""" & EncodeText(charObsAssertion.CodeSystem) & """ codeSystemName=""" & EncodeText(charObsAssertion.CodeSystemName) & """ displayName=""" & EncodeText(charObsAssertion.Description) & """ sdtc:valueSet=""" & _
                            EncodeText(charObsAssertion.ValueSet) & """/>" & _
                        "</observation>" & _
                    "</entry>"

    End Sub

#End Region

#Region "PAYER"

    ''' <summary>
    ''' The payer entry has no effectiveTime, so it reads neither StartDt nor EndDt, and no CDate
    ''' call can fail here. Only the coded value comes from the struct, under a fixed payment-source
    ''' code.
    ''' </summary>
    Private Sub AddPatientCharacteristicPayer(ByRef xmlBody As String, patientCharPayer As PatientCharacteristicPayerStruct)

        ' The observation is closed before the entry. Since every piece is one concatenated
        ' string, a tag added here must keep that nesting order or the document stops being well
        ' formed.
        xmlBody &= "<entry>" & _
                        "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                            "<templateId root=""2.16.840.1.113883.10.20.24.3.55""/>" & _
                            "<id root=""4ddf1cc3-e325-472e-ad76-b2c66a5ee164""/>" & _
                            "<code code=""48768-6"" codeSystem=""2.16.840.1.113883.6.1"" codeSystemName=""LOINC"" displayName=""Payment source""/>" & _
                            "<statusCode code=""completed""/>" & _
                            "<value xsi:type=""CD"" code=""" & EncodeText(patientCharPayer.Code) & """ codeSystem=""" & EncodeText(patientCharPayer.CodeSystem) & """ codeSystemName=""" & EncodeText(patientCharPayer.CodeSystemName) & """ displayName=""" & EncodeText(patientCharPayer.Description) & """ sdtc:valueSet=""" & _
                                EncodeText(patientCharPayer.ValueSet) & """/>" & _
                        "</observation>" & _
                        "</entry>"

    End Sub

#End Region

#End Region

#End Region

End Class
