' Appends clinical entries for physical exams, procedures, risk category assessments and
' medications to a string owned by the caller. Each entry is one <entry> element with fixed
' template identifiers and values copied from a structure passed in. Every method takes xmlBody
' ByRef and extends it with &=, so entries build up in call order. The caller must supply the
' enclosing section and declare the xsi and sdtc prefixes these fragments use. Code and
' description fields pass through EncodeText, and date fields pass through CDate and a fixed
' format string. Each method with a bNotPerformed flag writes either a plain entry or a negated
' one that nests a reason observation built from the Reason fields.
Partial Public Class QDACreator
    ''' <summary>
    ''' Appends one Physical Exam, Performed entry to the end of xmlBody. Field values are escaped
    ''' by EncodeText. When bNotPerformed is False the Reason fields are not read.
    ''' </summary>
    Private Sub AddPatientExamPerformed(ByRef xmlBody As String, ByVal examPerformed As PatientExamPerformedStruct, ByVal bNotPerformed As Boolean)
        ' Both branches write the same code, text and start/stop interval. The True branch adds
        ' negationInd="true" to the outer observation and nests an RSON reason observation. So a
        ' record switched to not-performed also needs its four Reason fields filled, or those
        ' attributes hold whatever EncodeText returns for them. The whole right-hand string is
        ' built before &= assigns it. If CDate fails on StartDt or EndDt, the exception leaves
        ' xmlBody as it was.
        If bNotPerformed Then
            ' StartDt is read twice here: once for the low bound and once for the single-valued
            ' effectiveTime of the reason observation. EndDt is read only for the high bound. The
            ' "yyyyMMddHHmmss" format gives 14 digits with a 24-hour clock, so a time of 14:07:09
            ' supplies the last six digits 140709. The outer value element is always nullFlavor
            ' UNK, so no exam result is taken from the structure. The reason's code 410666004 and
            ' its displayName "reason" are fixed text, and only the value element carries caller
            ' data.
            xmlBody &= "<entry>" & _
                        "<observation classCode=""OBS"" moodCode=""EVN"" negationInd=""true"">" & _
                        "<!-- Procedure Activity Procedure (Consolidation) template -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.22.4.13""/>" & _
                        "<!-- Physical Exam, Performed template -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.24.3.59""/>" & _
                        "<id root=""c48d899d-7201-4d1a-94ae-e8a333f8d641""/>" & _
                        "<code code=""" & EncodeText(examPerformed.Code) & """ " & _
                              "codeSystem=""" & EncodeText(examPerformed.CodeSystem) & """ " & _
                              "codeSystemName=""" & EncodeText(examPerformed.CodeSystemName) & """ " & _
                              "displayName=""" & EncodeText(examPerformed.Description) & """ " & _
                              "sdtc:valueSet=""" & EncodeText(examPerformed.ValueSet) & """/>" & _
                        "<text>Physical Exam, Performed: " & EncodeText(examPerformed.Description) & "</text>" & _
                        "<statusCode code=""completed""/>" & _
                        "<effectiveTime>" & _
                            "<!-- Attribute: Start Datetime -->" & _
                            "<low value=""" & CDate(examPerformed.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                            "<!-- Attribute: Stop Datetime -->" & _
                            "<high value=""" & CDate(examPerformed.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                        "</effectiveTime>" & _
                        "<value xsi:type=""CD"" nullFlavor=""UNK""/>" & _
                       "<entryRelationship typeCode=""RSON"">" & _
                          "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                             "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                             "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                             "<statusCode code=""completed""/>" & _
                             "<effectiveTime value='" & CDate(examPerformed.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                             "<value xsi:type=""CD"" code = """ & EncodeText(examPerformed.ReasonCode) & """ codeSystem = """ & _
                              EncodeText(examPerformed.ReasonCodeSystem) & """ codeSystemName = """ & _
                              EncodeText(examPerformed.ReasonCodeSystemName) & """ " & _
                              "displayName=""" & EncodeText(examPerformed.ReasonDisplayName) & """/>" & _
                           "</observation>" & _
                          "</entryRelationship>" & _
                       "</observation>" & _
                    "</entry>"
        Else
            ' This string repeats the negated branch without negationInd and without the
            ' entryRelationship. The two branches are separate literals, not shared code. A change
            ' to the template ids, code attributes or time format must be made in both, or
            ' performed and not-performed exams will differ in more than negation.
            xmlBody &= "<entry>" & _
                        "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                        "<!-- Procedure Activity Procedure (Consolidation) template -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.22.4.13""/>" & _
                        "<!-- Physical Exam, Performed template -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.24.3.59""/>" & _
                        "<id root=""c48d899d-7201-4d1a-94ae-e8a333f8d641""/>" & _
                        "<code code=""" & EncodeText(examPerformed.Code) & """ " & _
                              "codeSystem=""" & EncodeText(examPerformed.CodeSystem) & """ " & _
                              "codeSystemName=""" & EncodeText(examPerformed.CodeSystemName) & """ " & _
                              "displayName=""" & EncodeText(examPerformed.Description) & """ " & _
                              "sdtc:valueSet=""" & EncodeText(examPerformed.ValueSet) & """/>" & _
                        "<text>Physical Exam, Performed: " & EncodeText(examPerformed.Description) & "</text>" & _
                        "<statusCode code=""completed""/>" & _
                        "<effectiveTime>" & _
                            "<!-- Attribute: Start Datetime -->" & _
                            "<low value=""" & CDate(examPerformed.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                            "<!-- Attribute: Stop Datetime -->" & _
                            "<high value=""" & CDate(examPerformed.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                        "</effectiveTime>" & _
                        "<value xsi:type=""CD"" nullFlavor=""UNK""/>" & _
                    "</observation>" & _
                "</entry>"
        End If
    End Sub

    ''' <summary>
    ''' Writes a request-mood (RQO) procedure with statusCode "new". There is no not-performed
    ''' variant, so no Reason fields are read. Of the date fields, only StartDt is used, and it
    ''' becomes the author time rather than an effectiveTime. The entry has no effectiveTime element
    ''' at all.
    ''' </summary>
    Private Sub AddProcedureOrder(ByRef xmlBody As String, ByVal procedureOrder As ProcedureOrderStruct)
        ' The code attributes appear in a different order here than in the exam entry (displayName
        ' second). XML attribute order does not matter, so this changes nothing for a parser.
        ' methodCode is always UNK. The assigned author's id is nullFlavor NA, so no author
        ' identity comes from procedureOrder. StartDt is formatted to 14 digits; a time of
        ' 09:30:00 ends the value in 093000.
        xmlBody &= "<entry>" & _
                   "<procedure classCode=""PROC"" moodCode=""RQO"">" & _
                   "<!-- Consolidated Plan of Care Activity Procedure TemplateId (Implied Template) -->" & _
                   "<templateId root=""2.16.840.1.113883.10.20.22.4.41""/>" & _
                   "<!-- QRDA Procedure, Order TemplateId -->" & _
                   "<templateId root=""2.16.840.1.113883.10.20.24.3.63""/>" & _
                   "<id root=""d68b7e32-7810-4f5b-9cc2-acd54b0fd85d""/>" & _
                   "<code code=""" & EncodeText(procedureOrder.Code) & """ " & _
                          "displayName=""" & EncodeText(procedureOrder.Description) & """ " & _
                          "codeSystem=""" & EncodeText(procedureOrder.CodeSystem) & """ " & _
                          "codeSystemName=""" & EncodeText(procedureOrder.CodeSystemName) & """ " & _
                          "sdtc:valueSet=""" & EncodeText(procedureOrder.ValueSet) & """/>" & _
                   "<text>Procedure, Order: " & EncodeText(procedureOrder.Description) & "</text>" & _
                   "<statusCode code=""new""/>" & _
                   "<!-- Attribute: method-->" & _
                   "<methodCode nullFlavor=""UNK""/>" & _
                   "<!-- Attribute: datetime -->" & _
                   "<author>" & _
                   "<time value=""" & CDate(procedureOrder.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                   "<assignedAuthor>" & _
                   "<id nullFlavor=""NA""/>" & _
                   "</assignedAuthor>" & _
                   "</author>" & _
                   "</procedure>" & _
                   "</entry>"
    End Sub

    ''' <summary>
    ''' Follows the same two-branch pattern as the exam method but uses a procedure element with a
    ''' methodCode of UNK. It has no value element, so nothing beyond code, description, value set
    ''' and the start/end interval comes from procedurePerformed unless the Reason fields are
    ''' written.
    ''' </summary>
    Private Sub AddProcedurePerformed(ByRef xmlBody As String, ByVal procedurePerformed As ProcedurePerformedStruct, ByVal bNotPerformed As Boolean)
        ' True selects the negated procedure with an attached reason. False selects the plain one,
        ' where the Reason fields are ignored. In both branches, StartDt and EndDt must convert
        ' with CDate, because both feed the effectiveTime interval.
        If bNotPerformed Then
            ' negationInd="true" is set on the procedure element itself. The RSON reason
            ' observation is nested after methodCode, and its single effectiveTime reuses StartDt
            ' rather than EndDt. The value element is the only place the Reason fields appear. Its
            ' attributes are written with spaces around "=", which XML allows.
            xmlBody &=  "<entry>" & _
                        "<procedure classCode=""PROC"" moodCode=""EVN"" negationInd=""true"">" & _
                        "<!-- Consolidated Procedure Activity Procedure TemplateId (Implied Template) -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.22.4.14""/>" & _
                        "<!-- Procedure, Performed TemplateId -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.24.3.64""/>" & _
                        "<id root=""d68b7e32-7810-4f5b-9cc2-acd54b0fd85d""/>" & _
                        "<code code=""" & EncodeText(procedurePerformed.Code) & """ " & _
                              "displayName=""" & EncodeText(procedurePerformed.Description) & """ " & _
                              "codeSystem=""" & EncodeText(procedurePerformed.CodeSystem) & """ " & _
                              "codeSystemName=""" & EncodeText(procedurePerformed.CodeSystemName) & """ " & _
                              "sdtc:valueSet=""" & EncodeText(procedurePerformed.ValueSet) & """/>" & _
                        "<text>Procedure, Performed: " & EncodeText(procedurePerformed.Description) & "</text>" & _
                        "<statusCode code=""completed""/>" & _
                        "<effectiveTime>" & _
                            "<!-- Attribute: Start Datetime -->" & _
                            "<low value=""" & CDate(procedurePerformed.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                            "<!-- Attribute: End Datetime -->" & _
                            "<high value=""" & CDate(procedurePerformed.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                        "</effectiveTime>" & _
                        "<methodCode nullFlavor=""UNK""/>" & _
                       "<entryRelationship typeCode=""RSON"">" & _
                          "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                             "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                             "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                             "<statusCode code=""completed""/>" & _
                             "<effectiveTime value='" & CDate(procedurePerformed.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                             "<value xsi:type=""CD"" code = """ & EncodeText(procedurePerformed.ReasonCode) & """ codeSystem = """ & _
                              EncodeText(procedurePerformed.ReasonCodeSystem) & """ codeSystemName = """ & _
                              EncodeText(procedurePerformed.ReasonCodeSystemName) & """ " & _
                              "displayName=""" & EncodeText(procedurePerformed.ReasonDisplayName) & """/>" & _
                           "</observation>" & _
                          "</entryRelationship>" & _
                        "</procedure>" & _
                    "</entry>"
        Else
            ' This is the same markup as the negated branch minus negationInd and the reason
            ' entryRelationship. Template ids and attribute layout are duplicated text, so both
            ' literals need the same edits to stay aligned.
            xmlBody &= "<entry>" & _
                        "<procedure classCode=""PROC"" moodCode=""EVN"">" & _
                        "<!-- Consolidated Procedure Activity Procedure TemplateId (Implied Template) -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.22.4.14""/>" & _
                        "<!-- Procedure, Performed TemplateId -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.24.3.64""/>" & _
                        "<id root=""d68b7e32-7810-4f5b-9cc2-acd54b0fd85d""/>" & _
                        "<code code=""" & EncodeText(procedurePerformed.Code) & """ " & _
                              "displayName=""" & EncodeText(procedurePerformed.Description) & """ " & _
                              "codeSystem=""" & EncodeText(procedurePerformed.CodeSystem) & """ " & _
                              "codeSystemName=""" & EncodeText(procedurePerformed.CodeSystemName) & """ " & _
                              "sdtc:valueSet=""" & EncodeText(procedurePerformed.ValueSet) & """/>" & _
                        "<text>Procedure, Performed: " & EncodeText(procedurePerformed.Description) & "</text>" & _
                        "<statusCode code=""completed""/>" & _
                        "<effectiveTime>" & _
                            "<!-- Attribute: Start Datetime -->" & _
                            "<low value=""" & CDate(procedurePerformed.StartDt).ToString("yyyyMMddHHmmss") & """/>" & _
                            "<!-- Attribute: End Datetime -->" & _
                            "<high value=""" & CDate(procedurePerformed.EndDt).ToString("yyyyMMddHHmmss") & """/>" & _
                        "</effectiveTime>" & _
                        "<methodCode nullFlavor=""UNK""/>" & _
                        "</procedure>" & _
                     "</entry>"
        End If
    End Sub

    ''' <summary>
    ''' Writes an assessment-scale observation whose value is the integer-typed RiskValue. The text
    ''' is the fixed phrase "Risk Category Assessment", so Description reaches the output only
    ''' through the code's displayName. EndDt is never read by either branch.
    ''' </summary>
    Private Sub AddRiskCategory(ByRef xmlBody As String, ByVal riskCat As RiskCategoryStruct, ByVal bNotPerformed As Boolean)
        ' The branches differ in more than negation. The negated form has an empty effectiveTime
        ' marked nullFlavor NI and uses StartDt only inside the reason observation. The performed
        ' form writes StartDt as a date-only low bound and has no high bound.
        If bNotPerformed Then
            ' RiskValue is inserted from its ToString result directly, without EncodeText, into an
            ' xsi:type INT value. Its text must therefore already be a plain integer for the
            ' attribute to hold one. The reason effectiveTime uses the full 14-digit timestamp,
            ' unlike the 8-digit low of the performed branch.
            xmlBody &= "<entry>" & _
                       "<observation classCode=""OBS"" moodCode=""EVN"" negationInd=""true"">" & _
                       "<!-- Consolidation Assessment Scale Observation templateId -->" & _
                       "<templateId root=""2.16.840.1.113883.10.20.22.4.69""/>" & _
                       "<!-- Risk Category Assessment -->" & _
                       "<templateId root=""2.16.840.1.113883.10.20.24.3.69""/>" & _
                       "<id root=""F3D6FD73-B2C0-4274-BFD2-A485957734DB""/>" & _
                       "<code code=""" & EncodeText(riskCat.Code) & """ " & _
                             "displayName=""" & EncodeText(riskCat.Description) & """ " & _
                             "codeSystem=""" & EncodeText(riskCat.CodeSystem) & """ " & _
                             "codeSystemName=""" & EncodeText(riskCat.CodeSystemName) & """ " & _
                             "sdtc:valueSet=""" & EncodeText(riskCat.ValueSet) & """/>" & _
                       "<text>Risk Category Assessment</text>" & _
                       "<statusCode code=""completed""/>" & _
                       "<effectiveTime nullFlavor=""NI"">" & _
                         "</effectiveTime>" & _
                       "<value xsi:type=""INT"" value=""" & riskCat.RiskValue.ToString & """/>" & _
                          "<entryRelationship typeCode=""RSON"">" & _
                             "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                                "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime value='" & CDate(riskCat.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                "<value xsi:type=""CD"" code = """ & EncodeText(riskCat.ReasonCode) & """ codeSystem = """ & _
                                 EncodeText(riskCat.ReasonCodeSystem) & """ codeSystemName = """ & _
                                 EncodeText(riskCat.ReasonCodeSystemName) & """ " & _
                                 "displayName=""" & EncodeText(riskCat.ReasonDisplayName) & """/>" & _
                               "</observation>" & _
                              "</entryRelationship>" & _
                             "</observation>" & _
                         "</entry>"
        Else
            ' "yyyyMMdd" drops the time of day. A StartDt at 14:07:09 produces only the eight
            ' year-month-day digits, and any two starts on the same day give the same low value.
            ' The value element carries the same RiskValue as the negated branch.
            xmlBody &= "<entry>" & _
                         "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                         "<!-- Consolidation Assessment Scale Observation templateId -->" & _
                         "<templateId root=""2.16.840.1.113883.10.20.22.4.69""/>" & _
                         "<!-- Risk Category Assessment -->" & _
                         "<templateId root=""2.16.840.1.113883.10.20.24.3.69""/>" & _
                         "<id root=""F3D6FD73-B2C0-4274-BFD2-A485957734DB""/>" & _
                         "<code code=""" & EncodeText(riskCat.Code) & """ " & _
                              "displayName=""" & EncodeText(riskCat.Description) & """ " & _
                              "codeSystem=""" & EncodeText(riskCat.CodeSystem) & """ " & _
                              "codeSystemName=""" & EncodeText(riskCat.CodeSystemName) & """ " & _
                              "sdtc:valueSet=""" & EncodeText(riskCat.ValueSet) & """/>" & _
                         "<text>Risk Category Assessment</text>" & _
                         "<statusCode code=""completed""/>" & _
                         "<effectiveTime>" & _
                             "<low value=""" & CDate(riskCat.StartDt).ToString("yyyyMMdd") & """/>" & _
                         "</effectiveTime>" & _
                         "<value xsi:type=""INT"" value=""" & riskCat.RiskValue.ToString & """/>" & _
                     "</observation>" & _
                 "</entry>"
        End If
    End Sub

    ''' <summary>
    ''' Wraps the medication in an outer act with a fixed SNOMED CT code whose displayName is
    ''' "Administration". That act contains a COMP entryRelationship with a substanceAdministration,
    ''' and the medication's code and value set go in its consumable. StartDt and EndDt are each
    ''' written twice: once on the act and once on the substanceAdministration.
    ''' </summary>
    Private Sub AddMedicationAdministered(ByRef xmlBody As String, ByVal medObj As MedicationAdministeredStruct, ByVal bNotPerformed As Boolean)
        ' True puts negationInd on the outer act, not on the inner substanceAdministration. It
        ' also adds the RSON reason as a second entryRelationship of that act. False writes the
        ' same act without the negation and without the reason.
        If bNotPerformed Then
            ' The text element and the originalText inside the code repeat the same phrase. With
            ' Description "Drug A" and ValueSet "VS1", both read "Medication, Administered: Drug A
            ' (Code List: VS1)". ValueSet is also written a third time as sdtc:valueSet. The
            ' manufacturedMaterial code carries only code, codeSystem and valueSet, with no
            ' codeSystemName or displayName. The reason observation's effectiveTime reuses
            ' StartDt.
            xmlBody &= "<entry>" & _
                        "<act classCode=""ACT"" moodCode=""EVN"" negationInd=""true"">" & _
                        "<!-- Medication, Administered template -->" & _
                        "<templateId root=""2.16.840.1.113883.10.20.24.3.42""/>" & _
                        "<id root=""1.3.6.1.4.1.115"" extension=""5372dfab1d41c8fe9c000125""/>" & _
                        "<code code=""416118004"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Administration""/>" & _
                        "<statusCode code=""completed""/>" & _
                        "<effectiveTime xsi:type=""IVL_TS"">" & _
                           "<low value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                           "<high value='" & CDate(medObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                        "</effectiveTime>" & _
                        "<entryRelationship typeCode=""COMP"">" & _
                            "<substanceAdministration classCode=""SBADM"" moodCode=""EVN"">" & _
                                "<!-- Medication Activity (consolidation) template -->" & _
                                "<templateId root=""2.16.840.1.113883.10.20.22.4.16""/>" & _
                                "<id root=""cc1cd6c0-bdb8-0131-cf1d-0800270f3b14""/>" & _
                                "<text>Medication, Administered: " & EncodeText(medObj.Description) & " " & _
                                       "(Code List: " & EncodeText(medObj.ValueSet) & ")</text>" & _
                                "<statusCode code=""completed""/>" & _
                                "<effectiveTime xsi:type=""IVL_TS"">" & _
                                   "<low value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                   "<high value='" & CDate(medObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                "</effectiveTime>" & _
                                "<consumable>" & _
                                   "<manufacturedProduct classCode=""MANU"">" & _
                                      "<!-- Medication Information (consolidation) template -->" & _
                                      "<templateId root=""2.16.840.1.113883.10.20.22.4.23""/>" & _
                                      "<id root=""cc1cf960-bdb8-0131-cf1d-0800270f3b14""/>" & _
                                      "<manufacturedMaterial>" & _
                                         "<code code=""" & EncodeText(medObj.Code) & """ codeSystem=""" & _
                                          EncodeText(medObj.CodeSystem) & """ sdtc:valueSet=""" & _
                                          EncodeText(medObj.ValueSet) & """>" & _
                                                "<originalText>Medication, Administered: " & EncodeText(medObj.Description) & " " & _
                                       "(Code List: " & EncodeText(medObj.ValueSet) & ")</originalText>" & _
                                         "</code>" & _
                                      "</manufacturedMaterial>" & _
                                   "</manufacturedProduct>" & _
                                "</consumable>" & _
                                "</substanceAdministration>" & _
                          "</entryRelationship>" & _
                          "<entryRelationship typeCode=""RSON"">" & _
                                "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                                    "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                                    "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                                    "<statusCode code=""completed""/>" & _
                                    "<effectiveTime value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                    "<value xsi:type=""CD"" code = """ & EncodeText(medObj.ReasonCode) & """ codeSystem = """ & _
                                     EncodeText(medObj.ReasonCodeSystem) & """ codeSystemName = """ & _
                                     EncodeText(medObj.ReasonCodeSystemName) & """ " & _
                                     "displayName=""" & EncodeText(medObj.ReasonDisplayName) & """/>" & _
                                   "</observation>" & _
                          "</entryRelationship>" & _
                        "</act>" & _
                    "</entry>"
        Else
            ' This matches the negated literal except for negationInd and the trailing reason
            ' entryRelationship. The two are separate strings, so changes to the act, the nested
            ' substanceAdministration or the time formats have to be applied to both.
            xmlBody &= "<entry>" & _
                       "<act classCode=""ACT"" moodCode=""EVN"">" & _
                       "<!-- Medication, Administered template -->" & _
                       "<templateId root=""2.16.840.1.113883.10.20.24.3.42""/>" & _
                       "<id root=""1.3.6.1.4.1.115"" extension=""5372dfab1d41c8fe9c000125""/>" & _
                       "<code code=""416118004"" codeSystem=""2.16.840.1.113883.6.96"" codeSystemName=""SNOMED CT"" displayName=""Administration""/>" & _
                       "<statusCode code=""completed""/>" & _
                       "<effectiveTime xsi:type=""IVL_TS"">" & _
                          "<low value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                          "<high value='" & CDate(medObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                       "</effectiveTime>" & _
                       "<entryRelationship typeCode=""COMP"">" & _
                           "<substanceAdministration classCode=""SBADM"" moodCode=""EVN"">" & _
                               "<!-- Medication Activity (consolidation) template -->" & _
                               "<templateId root=""2.16.840.1.113883.10.20.22.4.16""/>" & _
                               "<id root=""cc1cd6c0-bdb8-0131-cf1d-0800270f3b14""/>" & _
                               "<text>Medication, Administered: " & EncodeText(medObj.Description) & " " & _
                                      "(Code List: " & EncodeText(medObj.ValueSet) & ")</text>" & _
                               "<statusCode code=""completed""/>" & _
                               "<effectiveTime xsi:type=""IVL_TS"">" & _
                                  "<low value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                                  "<high value='" & CDate(medObj.EndDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                               "</effectiveTime>" & _
                               "<consumable>" & _
                                  "<manufacturedProduct classCode=""MANU"">" & _
                                     "<!-- Medication Information (consolidation) template -->" & _
                                     "<templateId root=""2.16.840.1.113883.10.20.22.4.23""/>" & _
                                     "<id root=""cc1cf960-bdb8-0131-cf1d-0800270f3b14""/>" & _
                                     "<manufacturedMaterial>" & _
                                        "<code code=""" & EncodeText(medObj.Code) & """ codeSystem=""" & _
                                         EncodeText(medObj.CodeSystem) & """ sdtc:valueSet=""" & _
                                         EncodeText(medObj.ValueSet) & """>" & _
                                               "<originalText>Medication, Administered: " & EncodeText(medObj.Description) & " " & _
                                      "(Code List: " & EncodeText(medObj.ValueSet) & ")</originalText>" & _
                                        "</code>" & _
                                     "</manufacturedMaterial>" & _
                                  "</manufacturedProduct>" & _
                               "</consumable>" & _
                           "</substanceAdministration>" & _
                      "</entryRelationship>" & _
                     "</act>" & _
                 "</entry>"
        End If
    End Sub

    ''' <summary>
    ''' Writes a request-mood (RQO) substanceAdministration with statusCode "new". The medication
    ''' code goes in the consumable with codeSystemName and displayName, which the administered
    ''' entry omits. Both branches format StartDt and EndDt as date-only values.
    ''' </summary>
    Private Sub AddMedicationOrder(ByRef xmlBody As String, ByVal medObj As MedicationOrderStruct, ByVal bNotPerformed As Boolean)
        ' True adds negationInd="true" to the substanceAdministration and appends an RSON reason
        ' after the consumable. False omits both. In either case the dose appears only inside the
        ' text element, not as a structured element.
        If bNotPerformed Then
            ' The text joins Description, DoseValue and doseUnits. Description "Drug A", DoseValue
            ' "10" and doseUnits "mg" give "Medication, order: Drug A, 10 mg". The outer interval
            ' uses 8-digit dates. The reason observation's effectiveTime formats the same StartDt
            ' with the 14-digit pattern, so the two times in one entry have different precision.
            xmlBody &= "<entry>" & _
                         "<substanceAdministration classCode=""SBADM"" moodCode=""RQO"" negationInd=""true"">" & _
                         "<!-- Plan of Care Activity Substance Administration -->" & _
                         "<templateId root=""2.16.840.1.113883.10.20.22.4.42""/>" & _
                         "<!-- Medication, Order template -->" & _
                         "<templateId root=""2.16.840.1.113883.10.20.24.3.47""/>" & _
                         "<id root=""86cfdef1-016f-4c00-9bfb-8088a0e0ed7c""/>" & _
                         "<text>Medication, order: " & EncodeText(medObj.Description) & ", " & EncodeText(medObj.DoseValue) & " " & EncodeText(medObj.doseUnits) & "</text>" & _
                         "<statusCode code=""new""/>" & _
                         "<effectiveTime xsi:type=""IVL_TS"">" & _
                            "<!-- Attribute: start datetime -->" & _
                            "<low value=""" & CDate(medObj.StartDt).ToString("yyyyMMdd") & """/>" & _
                            "<!-- Attribute: stop datetime -->" & _
                            "<high value=""" & CDate(medObj.EndDt).ToString("yyyyMMdd") & """/>" & _
                         "</effectiveTime>" & _
                         "<!-- Attribute: dose -->" & _
                            "<consumable>" & _
                               "<manufacturedProduct classCode=""MANU"">" & _
                                  "<!-- Medication Information (consolidation) template -->" & _
                                  "<templateId root=""2.16.840.1.113883.10.20.22.4.23""/>" & _
                                  "<id root=""37bfe02a-3e97-4bd6-9197-bbd0ed0de79e""/>" & _
                                  "<manufacturedMaterial>" & _
                                     "<code code=""" & EncodeText(medObj.Code) & """ codeSystem=""" & _
                                      EncodeText(medObj.CodeSystem) & """ codeSystemName=""" & _
                                      EncodeText(medObj.CodeSystemName) & """ displayName=""" & _
                                      EncodeText(medObj.Description) & """ sdtc:valueSet=""" & _
                                      EncodeText(medObj.ValueSet) & """/>" & _
                                  "</manufacturedMaterial>" & _
                               "</manufacturedProduct>" & _
                            "</consumable>" & _
                        "<entryRelationship typeCode=""RSON"">" & _
                           "<observation classCode=""OBS"" moodCode=""EVN"">" & _
                              "<templateId root=""2.16.840.1.113883.10.20.24.3.88""/>" & _
                              "<code code=""410666004"" codeSystem = ""2.16.840.1.113883.6.96"" displayName = ""reason"" codeSystemName=""SNOMED CT""/>" & _
                              "<statusCode code=""completed""/>" & _
                             "<effectiveTime value='" & CDate(medObj.StartDt).ToString("yyyyMMddHHmmss") & "'/>" & _
                             "<value xsi:type=""CD"" code = """ & EncodeText(medObj.ReasonCode) & """ codeSystem = """ & _
                                 EncodeText(medObj.ReasonCodeSystem) & """ codeSystemName = """ & _
                                 EncodeText(medObj.ReasonCodeSystemName) & """ " & _
                                 "displayName=""" & EncodeText(medObj.ReasonDisplayName) & """/>" & _
                           "</observation>" & _
                        "</entryRelationship>" & _
                     "</substanceAdministration>" & _
                 "</entry>"
        Else
    ' This repeats the negated order without negationInd and without the reason entryRelationship.
    ' DoseValue and doseUnits are still read only for the text. StartDt and EndDt still pass
    ' through CDate, and the whole string is built before the assignment, so a conversion failure
    ' leaves xmlBody unchanged.
    xmlBody &= "<entry>" & _
                 "<substanceAdministration classCode=""SBADM"" moodCode=""RQO"">" & _
                 "<!-- Plan of Care Activity Substance Administration -->" & _
                 "<templateId root=""2.16.840.1.113883.10.20.22.4.42""/>" & _
                 "<!-- Medication, Order template -->" & _
                 "<templateId root=""2.16.840.1.113883.10.20.24.3.47""/>" & _
                 "<id root=""86cfdef1-016f-4c00-9bfb-8088a0e0ed7c""/>" & _
                 "<text>Medication, order: " & EncodeText(medObj.Description) & ", " & EncodeText(medObj.DoseValue) & " " & EncodeText(medObj.doseUnits) & "</text>" & _
                 "<statusCode code=""new""/>" & _
                 "<effectiveTime xsi:type=""IVL_TS"">" & _
                    "<!-- Attribute: start datetime -->" & _
                    "<low value=""" & CDate(medObj.StartDt).ToString("yyyyMMdd") & """/>" & _
                    "<!-- Attribute: stop datetime -->" & _
                    "<high value=""" & CDate(medObj.EndDt).ToString("yyyyMMdd") & """/>" & _
                 "</effectiveTime>" & _
                 "<!-- Attribute: dose -->" & _
                    "<consumable>" & _
                       "<manufacturedProduct classCode=""MANU"">" & _
                          "<!-- Medication Information (consolidation) template -->" & _
                          "<templateId root=""2.16.840.1.113883.10.20.22.4.23""/>" & _
                          "<id root=""37bfe02a-3e97-4bd6-9197-bbd0ed0de79e""/>" & _
                          "<manufacturedMaterial>" & _
                             "<code code=""" & EncodeText(medObj.Code) & """ codeSystem=""" & _
                              EncodeText(medObj.CodeSystem) & """ codeSystemName=""" & _
                              EncodeText(medObj.CodeSystemName) & """ displayName=""" & _
                              EncodeText(medObj.Description) & """ sdtc:valueSet=""" & _
                              EncodeText(medObj.ValueSet) & """/>" & _
                          "</manufacturedMaterial>" & _
                       "</manufacturedProduct>" & _
                    "</consumable>" & _
                 "</substanceAdministration>" & _
             "</entry>"
        End If
    End Sub

End Class
