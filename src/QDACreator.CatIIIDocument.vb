' Builds a QRDA calculated summary report (the document title set below) into the class's shared
' doc object, and supplies the code and id lookups that report uses. GenerateCatIII calls SetData
' first, then reads the o-prefixed fields, bProviderInfo and aAdditionalProviders rather than its
' own parameters. It builds one set of name, organization, phone and address objects and attaches
' them, or clones of them, to the author, custodian, legal authenticator and performers. It then
' fills two body sections through SummaryReportingParameters and SummaryMeasureSection and
' attaches the body to doc last. The helpers map enum values to code, display name and code
' system, map a quality type number plus a flag to a fixed id string, and build a count
' observation.
Imports System
Imports System.Xml.Serialization
Imports CDAR2
Imports System.Data.SqlClient
Imports System.Collections

Partial Public Class QDACreator

    ''' <summary>
    ''' Every result gets the same CodeSystem. Code and DisplayName are set only for the seven enum
    ''' members listed, so any other value comes back with those two fields left at their defaults
    ''' instead of raising an error. For example, Numerator gives Code "NUMER" and DisplayName
    ''' "Numerator".
    ''' </summary>
    Public Function GetObservationPopulationCode(ByVal eValue As ObservationPopulationInclusion) As CodeSystemObjStruct
        Dim rHold As New CodeSystemObjStruct
        rHold.CodeSystem = "2.16.840.1.113883.5.1063"
        Select Case eValue
            Case ObservationPopulationInclusion.Denominator
                rHold.Code = "DENOM"
                rHold.DisplayName = "Denominator"
            Case ObservationPopulationInclusion.DenominatorExceptions
                rHold.Code = "DENEXCEP"
                rHold.DisplayName = "Denominator Exceptions"
            Case ObservationPopulationInclusion.DenominatorExclusions
                rHold.Code = "DENEX"
                rHold.DisplayName = "Denominator Exclusions"
            Case ObservationPopulationInclusion.InitialPatientPopulation
                rHold.Code = "IPP"
                rHold.DisplayName = "Initial Patient Population"
            Case ObservationPopulationInclusion.MeasurePopulation
                rHold.Code = "MSRPOPL"
                rHold.DisplayName = "Measure Population"
            Case ObservationPopulationInclusion.Numerator
                rHold.Code = "NUMER"
                rHold.DisplayName = "Numerator"
            Case ObservationPopulationInclusion.NumeratorExclusions
                rHold.Code = "NUMEX"
                rHold.DisplayName = "Numerator Exclusions"
        End Select
        Return rHold
    End Function

    ''' <summary>
    ''' Works like GetObservationPopulationCode with its own code system. The four payer members map
    ''' to single letters A to D, for example Medicaid gives Code "B". Any other value returns only
    ''' the CodeSystem.
    ''' </summary>
    Private Function GetCMSPayerCode(ByVal eValue As CMSPayerEnum) As CodeSystemObjStruct
        Dim rHold As New CodeSystemObjStruct
        rHold.CodeSystem = "2.16.840.1.113883.3.249.12"
        Select Case eValue
            Case CMSPayerEnum.Medicare
                rHold.Code = "A"
                rHold.DisplayName = "Medicare"
            Case CMSPayerEnum.Medicaid
                rHold.Code = "B"
                rHold.DisplayName = "Medicaid"
            Case CMSPayerEnum.PrivateHealthInsurance
                rHold.Code = "C"
                rHold.DisplayName = "Private Health Insurance"
            Case CMSPayerEnum.Other
                rHold.Code = "D"
                rHold.DisplayName = "Other"
        End Select
        Return rHold
    End Function

#Region "Measure Population Ids"

    ''' <summary>
    ''' All five id lookups in this region accept the same ten quality type numbers and throw
    ''' ApplicationException, with the number in the message, for any other number. Adding a quality
    ''' type therefore means adding a case to all five. Only type 69 reads SecondObsType; every
    ''' other type ignores it. This function returns a non-empty id for each of the ten types.
    ''' </summary>
    Private Function GetEMeasureIppId(ByVal qtype As Integer, ByVal SecondObsType As Boolean) As String
        Select Case qtype
            Case 69
                If SecondObsType = True Then
                    Return "95D45B98-C6A1-42F4-A0F5-617DF414A2AE"
                Else
                    Return "3FA95131-7882-49C0-9830-2ACB82E914D8"
                End If
            Case 123
                Return "277C26D8-4C7D-4C19-BCB2-E97FF84AA113"
            Case 127
                Return "8719C1EE-81BB-45B1-B05C-2CB6593E12F1"
            Case 68
                Return "FED9910E-07EF-40E1-B8F0-8B4331CBE8F0"
            Case 147
                Return "34F4027D-C59C-4DC5-834B-89B1E34C219D"
            Case 50
                Return "6832D937-1A47-4C0B-A9D6-B29B66E92AA4"
            Case 139
                Return "48059561-6A9A-4C96-AE51-9E585DC151F7"
            Case 138
                Return "F130623A-0505-466B-A2B7-996AC6D9C05A"
            Case 166
                Return "0830B88A-3DB1-42BC-AD83-5A5C8018094A"
            Case 165
                Return "B936D6B5-151F-47FB-97D8-A5AB9AB00656"
            Case Else
                Throw New ApplicationException("Quality Type not found: " & qtype.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Follows the GetEMeasureIppId pattern: ten known types, a flag that only type 69 reads, and
    ''' an exception for anything else. Every known type returns a non-empty id.
    ''' </summary>
    Private Function GetEMeasureDenomId(ByVal qtype As Integer, ByVal SecondObsType As Boolean) As String
        Select Case qtype
            Case 69
                If SecondObsType = True Then
                    Return "73F6ACC4-B252-42CA-8C3B-330EC37F1294"
                Else
                    Return "47F98343-B180-4CD6-9622-1D913DE255B2"
                End If
            Case 123
                Return "9C30FAF2-EA1C-4F1C-99BA-7A0632E5D736"
            Case 127
                Return "32BF25B7-7448-4B88-8CBC-AEFA213F84ED"
            Case 68
                Return "E7F35F6D-6963-48F5-8F73-8ECE4B7F8F50"
            Case 147
                Return "2F7CF599-3DD4-43C0-BF34-622DAE9617AE"
            Case 50
                Return "6BDAD3A7-4EEB-4BAC-A2D6-DE51AA4DE608"
            Case 139
                Return "4A4E2B46-D62D-458F-BC35-215339971BF4"
            Case 138
                Return "4A7D841F-0C3A-43DB-8220-ED6B1A971AC9"
            Case 166
                Return "27397FA7-B01B-4AE2-A494-C8B98276036A"
            Case 165
                Return "2A53CBF0-510A-429D-814D-CBCA4DC0E2A8"
            Case Else
                Throw New ApplicationException("Quality Type not found: " & qtype.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Six of the known types return an empty string instead of throwing. Callers therefore have to
    ''' tell an empty result apart from the exception, which is raised only for an unknown type
    ''' number.
    ''' </summary>
    Private Function GetEMeasureDenexId(ByVal qtype As Integer, ByVal SecondObsType As Boolean) As String
        Select Case qtype
            Case 69
                If SecondObsType = True Then
                    Return "D98C4592-BDCE-4BDF-8466-2339A98AD00B"
                Else
                    Return "6F3694A9-6AE2-4FED-923A-198489AB47B8"
                End If
            Case 123
                Return "A2DAF3DB-CEF6-4F26-8B8E-5EC3A8D956EF"
            Case 127
                Return ""
            Case 68
                Return ""
            Case 147
                Return ""
            Case 50
                Return ""
            Case 139
                Return ""
            Case 138
                Return ""
            Case 166
                Return "3DF163D2-5021-4C1B-B162-89E55A4880E9"
            Case 165
                Return "57F3D1D7-F9FA-437F-A2B9-406A1498E8C0"
            Case Else
                Throw New ApplicationException("Quality Type not found: " & qtype.ToString)
        End Select
    End Function

    ''' <summary>
    ''' For type 69 both branches return an empty string, so the flag has no effect in this
    ''' function. Six of the ten types return an empty string, and four return ids.
    ''' </summary>
    Private Function GetEMeasureDenexcepId(ByVal qtype As Integer, ByVal SecondObsType As Boolean) As String
        Select Case qtype
            Case 69
                If SecondObsType = True Then
                    Return ""
                Else
                    Return ""
                End If
            Case 123
                Return ""
            Case 127
                Return ""
            Case 68
                Return "171D644F-3B45-4EBA-9A8C-31D3BA193088"
            Case 147
                Return "D3C49689-06FB-4702-8079-F09C074B42B7"
            Case 50
                Return ""
            Case 139
                Return "CD6BFE21-FFFD-494A-A1BB-45C6C8F5561C"
            Case 138
                Return "F8B92E13-AEC3-4B52-B381-E1BD98164F84"
            Case 166
                Return ""
            Case 165
                Return ""
            Case Else
                Throw New ApplicationException("Quality Type not found: " & qtype.ToString)
        End Select
    End Function

    ''' <summary>
    ''' As in the IPP and denominator lookups, each of the ten known types returns a non-empty id,
    ''' and only type 69 uses the flag.
    ''' </summary>
    Private Function GetEMeasureNumerId(ByVal qtype As Integer, ByVal SecondObsType As Boolean) As String
        Select Case qtype
            Case 69
                If SecondObsType = True Then
                    Return "875D8E62-44E5-4249-803D-1B36B57DC2DA"
                Else
                    Return "22AAB4CB-4452-4BA0-8A45-B340A318092D"
                End If
            Case 123
                Return "6163D23C-997B-48B0-BE9E-13A98F365DF6"
            Case 127
                Return "43479DAE-01AD-4540-AB02-C02B78D26810"
            Case 68
                Return "C54E0789-B833-438D-A2A0-63BBB60C13E6"
            Case 147
                Return "9C2D94BD-12B7-4918-9EE5-8C4DEF3AF212"
            Case 50
                Return "8A300BD2-3DB8-458D-B142-FE59B4711CC2"
            Case 139
                Return "74806B4E-0888-47D1-A744-FE8F5972E964"
            Case 138
                Return "FB081A01-4184-43CB-9ADE-0698C1B82082"
            Case 166
                Return "A0558947-9954-4704-A3A3-B96577C456FC"
            Case 165
                Return "5EE417A9-32DB-452F-BAA0-74C5831A4457"
            Case Else
                Throw New ApplicationException("Quality Type not found: " & qtype.ToString)
        End Select
    End Function


#End Region


#Region "Category III"

    ''' <summary>
    ''' SetData receives four of the arguments before anything else runs, because the rest of the
    ''' method reads oAdminPersonObj and oProviderObj. StartDt and EndDt are used twice: once for
    ''' the service event interval and once in SummaryReportingParameters. QMStatsList is only
    ''' passed on to SummaryMeasureSection.
    ''' </summary>
    Public Sub GenerateCatIII(ByVal StartDt As String, ByVal EndDt As String, ByVal PatientObj As PatientObjStruct, ByVal ProviderObj As ProviderObjStruct, ByVal AdminPersonObj As AdminPersonObjStruct, ByVal AdditionalProvidersList As ArrayList, ByVal QMStatsList As ArrayList)
        SetData(PatientObj, ProviderObj, AdminPersonObj, AdditionalProvidersList)

        'PN and ON
        Dim enprefix1 As enprefix
        Dim enfamily1 As enfamily
        Dim engiven1 As engiven
        Dim PNobj As New PN

        ' The legal name has three parts. New ENXP(3) allocates four slots (0 to 3), and prefix,
        ' family and given names fill slots 0 to 2 in that order. The name comes from the admin
        ' person, not the provider.
        PNobj.use = New String(0) {}
        PNobj.use(0) = "L"
        PNobj.Items = New ENXP(3) {}

        enprefix1 = New enprefix
        enprefix1.Text = New String(0) {}
        enprefix1.Text(0) = oAdminPersonObj.Title
        PNobj.Items(0) = enprefix1

        enfamily1 = New enfamily
        enfamily1.Text = New String(0) {}
        enfamily1.Text(0) = oAdminPersonObj.LastName
        PNobj.Items(1) = enfamily1

        engiven1 = New engiven
        engiven1.Text = New String(0) {}
        engiven1.Text(0) = oAdminPersonObj.FirstName
        PNobj.Items(2) = engiven1

        Dim ONobj As New [ON]
        ONobj.Text = New String(0) {}
        ' ONobj carries the provider's Name and becomes the organization name for the author,
        ' custodian, legal authenticator and primary performer.
        ONobj.Text(0) = oProviderObj.Name

        Dim tel1 As New TEL
        tel1.use = New String(0) {}
        tel1.use(0) = "WP"
        ' The phone is written as a tel: URI. For example, a Telephone of "555-0100" gives
        ' "tel:555-0100". The use code WP is set on this single shared object.
        tel1.value = "tel:" & oProviderObj.Phone1.Telephone

        Dim ONobj2 As New [ON]
        ONobj2.Text = New String(0) {}
        ONobj2.Text(0) = oProviderObj.Address.OrganizationName

        Dim ADobj As New AD

        ADobj.Items = New ADXP(5) {}

        ADobj.Items(0) = New ADXPstreetAddressLine
        ' TypeCast ADXPstreetAddressLine1Item to ADXPstreetAddressLine to access members
        CType(ADobj.Items(0), ADXPstreetAddressLine).Text = New String(0) {}
        ' TypeCast ADXPstreetAddressLine1Item to ADXPstreetAddressLine to access members
        CType(ADobj.Items(0), ADXPstreetAddressLine).Text(0) = oProviderObj.Address.Street1

        ADobj.Items(1) = New ADXPstreetAddressLine
        ' TypeCast ADXPstreetAddressLine2Item to ADXPstreetAddressLine to access members
        CType(ADobj.Items(1), ADXPstreetAddressLine).Text = New String(0) {}
        CType(ADobj.Items(1), ADXPstreetAddressLine).Text(0) = oProviderObj.Address.Street2

        ADobj.Items(2) = New ADXPcity
        ' TypeCast ADXPcity1Item to ADXPcity to access members
        CType(ADobj.Items(2), ADXPcity).Text = New String(0) {}
        ' TypeCast ADXPcity1Item to ADXPcity to access members
        CType(ADobj.Items(2), ADXPcity).Text(0) = oProviderObj.Address.City

        ADobj.Items(3) = New ADXPstate
        ' TypeCast ADXPstateItem to ADXPstate to access members
        CType(ADobj.Items(3), ADXPstate).Text = New String(0) {}
        ' TypeCast ADXPstateItem to ADXPstate to access members
        CType(ADobj.Items(3), ADXPstate).Text(0) = oProviderObj.Address.State

        ADobj.Items(4) = New ADXPpostalCode
        ' TypeCast ADXPpostalCode1Item to ADXPpostalCode to access members
        CType(ADobj.Items(4), ADXPpostalCode).Text = New String(0) {}
        ' TypeCast ADXPpostalCode1Item to ADXPpostalCode to access members
        CType(ADobj.Items(4), ADXPpostalCode).Text(0) = oProviderObj.Address.PostalCode

        ADobj.Items(5) = New ADXPcountry
        ' TypeCast ADXPcountryItem to ADXPcountry to access members
        CType(ADobj.Items(5), ADXPcountry).Text = New String(0) {}
        ' TypeCast ADXPcountryItem to ADXPcountry to access members
        CType(ADobj.Items(5), ADXPcountry).Text(0) = oProviderObj.Address.Country

        ' The author's addr and telecom get clones of ADobj and tel1. The author's
        ' representedOrganization below is given ADobj and tel1 themselves, and every later use
        ' takes another clone.
        Dim ADObjAdmin As AD = CType(ADobj.Clone, AD)

        Dim TELObjAdmin As TEL = CType(tel1.Clone, TEL)

        'Create the Root (This has changed per the NSF, this element is always US Realm)
        Dim codeCS As New CS
        doc.realmCode = New CS(0) {}
        codeCS.code = "US"
        doc.realmCode(0) = codeCS

        doc.typeId = New POCD_MT000040InfrastructureRoottypeId
        doc.typeId.root = "2.16.840.1.113883.1.3"
        doc.typeId.extension = "POCD_HD000040"
        ' New II(5) allocates six template id slots, and only slot 0 is filled here.
        doc.templateId = New II(5) {}
        doc.templateId(0) = New II
        doc.templateId(0).root = "2.16.840.1.113883.10.20.27.1.1"

        doc.id = New II
        ' A new GUID is generated on every call, so two reports built from the same input still
        ' get different document ids.
        doc.id.root = Guid.NewGuid.ToString

        ' Setup the CE code
        doc.code = New CE
        ' The document type code is LOINC 55184-6, and the code system name is stated explicitly
        ' next to its OID.
        doc.code.code = "55184-6"
        doc.code.displayName = "Quality Reporting Document Architecture Calculated Summary Report"
        doc.code.codeSystem = "2.16.840.1.113883.6.1"
        doc.code.codeSystemName = "LOINC"

        doc.title = New ST
        ' TypeCast titleItem to ST to access members
        CType(doc.title, ST).Text = New String(0) {}
        ' TypeCast titleItem to ST to access members
        CType(doc.title, ST).Text(0) = "QRDA Calculated Summary Report"

        doc.effectiveTime = New TS
        ' The zz specifier adds the local signed hour offset, for example -05. The author and
        ' authenticator times below also use Now.
        doc.effectiveTime.value = System.DateTime.Now.ToString("yyyyMMddHHmmsszz")

        ' Setup the CE code
        doc.confidentialityCode = New CE
        doc.confidentialityCode.code = "N"
        doc.confidentialityCode.codeSystem = "2.16.840.1.113883.5.25"


        doc.languageCode = New CS
        doc.languageCode.code = "en-US"

        doc.versionNumber = New INT
        doc.versionNumber.value = "1"


        doc.recordTarget = New POCD_MT000040RecordTarget(0) {}

        doc.recordTarget(0) = New POCD_MT000040RecordTarget

        doc.recordTarget(0).patientRole = New POCD_MT000040PatientRole
        ' The patient role gets no real identifier. The id array has two slots, and only slot 0 is
        ' filled, with nullFlavor NA. No field of PatientObj is written to this record target
        ' here.
        doc.recordTarget(0).patientRole.id = New II(1) {}

        doc.recordTarget(0).patientRole.id(0) = New II
        doc.recordTarget(0).patientRole.id(0).nullFlavor = "NA"

        doc.author = New POCD_MT000040Author(0) {}
        'Authors
        doc.author(0) = New POCD_MT000040Author
        doc.author(0).time = New TS
        doc.author(0).time.value = System.DateTime.Now.ToString("yyyyMMddHHmmsszz")
        doc.author(0).assignedAuthor = New POCD_MT000040AssignedAuthor
        doc.author(0).assignedAuthor.id = New II(0) {}
        doc.author(0).assignedAuthor.id(0) = New II
        doc.author(0).assignedAuthor.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"  'Tax Identification number
        doc.author(0).assignedAuthor.id(0).extension = "1234567890"

        doc.author(0).assignedAuthor.addr = New AD(0) {}
        doc.author(0).assignedAuthor.addr(0) = ADObjAdmin

        doc.author(0).assignedAuthor.telecom = New TEL(0) {}
        doc.author(0).assignedAuthor.telecom(0) = TELObjAdmin

        'Setup the Person Object
        Dim PersonObj As New POCD_MT000040Person
        PersonObj.name = New PN(0) {}
        PersonObj.name(0) = PNobj

        ' The author's person name is PNobj itself. The legal authenticator and the primary
        ' performer receive clones of it.
        doc.author(0).assignedAuthor.Item = PersonObj

        doc.author(0).assignedAuthor.representedOrganization = New POCD_MT000040Organization

        ' Setup the array
        doc.author(0).assignedAuthor.representedOrganization.id = New II(0) {}
        doc.author(0).assignedAuthor.representedOrganization.id(0) = New II
        doc.author(0).assignedAuthor.representedOrganization.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"
        doc.author(0).assignedAuthor.representedOrganization.id(0).extension = "1234567890"

        ' Setup the array
        doc.author(0).assignedAuthor.representedOrganization.name = New [ON](0) {}
        doc.author(0).assignedAuthor.representedOrganization.name(0) = ONobj

        ' Setup the array
        doc.author(0).assignedAuthor.representedOrganization.telecom = New TEL(0) {}
        ' The author's organization holds the original tel1 and ADobj. They are the objects every
        ' later Clone call copies from, so changes made through this organization happen before
        ' those clones are taken.
        doc.author(0).assignedAuthor.representedOrganization.telecom(0) = tel1

        ' Setup the array
        doc.author(0).assignedAuthor.representedOrganization.addr = New AD(0) {}
        doc.author(0).assignedAuthor.representedOrganization.addr(0) = ADobj


        ' Setup the array
        doc.custodian = New POCD_MT000040Custodian
        'Setup the custodian 
        doc.custodian.assignedCustodian = New POCD_MT000040AssignedCustodian
        doc.custodian.assignedCustodian.representedCustodianOrganization = New POCD_MT000040CustodianOrganization
        ' Setup the array
        doc.custodian.assignedCustodian.representedCustodianOrganization.id = New II(0) {}
        doc.custodian.assignedCustodian.representedCustodianOrganization.id(0) = New II
        doc.custodian.assignedCustodian.representedCustodianOrganization.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"
        ' The custodian organization uses extension "0002". The legal authenticator's organization
        ' and every performer's organization use "0001" under the same root.
        doc.custodian.assignedCustodian.representedCustodianOrganization.id(0).extension = "0002"
        doc.custodian.assignedCustodian.representedCustodianOrganization.name = CType(ONobj.Clone(), [ON])
        doc.custodian.assignedCustodian.representedCustodianOrganization.telecom = CType(tel1.Clone(), TEL)
        doc.custodian.assignedCustodian.representedCustodianOrganization.addr = CType(ADobj.Clone(), AD)

        ' Setup the legal Authenticator
        doc.legalAuthenticator = New POCD_MT000040LegalAuthenticator
        doc.legalAuthenticator.time = New TS
        doc.legalAuthenticator.time.value = System.DateTime.Now.ToString("yyyyMMddHHmmsszz")
        doc.legalAuthenticator.signatureCode = New CS
        doc.legalAuthenticator.signatureCode.code = "S"
        'Setup the legalauthenticator
        Dim Legalauthenticatorassignedentity As New POCD_MT000040AssignedEntity
        ' The assigned entity carries nullFlavor NI and also gets a full address, telecom, person
        ' and organization. Its single id is a new II with no root or extension set.
        Legalauthenticatorassignedentity.nullFlavor = "NI"
        Legalauthenticatorassignedentity.id = New II(0) {}
        Legalauthenticatorassignedentity.id(0) = New II()
        Legalauthenticatorassignedentity.addr = New AD(0) {}
        Legalauthenticatorassignedentity.addr(0) = CType(ADobj.Clone(), AD)
        Legalauthenticatorassignedentity.telecom = New TEL(0) {}
        Legalauthenticatorassignedentity.telecom(0) = CType(tel1.Clone(), TEL)
        Legalauthenticatorassignedentity.assignedPerson = New POCD_MT000040Person
        Legalauthenticatorassignedentity.assignedPerson.name = New PN(0) {}
        Legalauthenticatorassignedentity.assignedPerson.name(0) = CType(PNobj.Clone(), PN)
        Legalauthenticatorassignedentity.representedOrganization = New POCD_MT000040Organization
        Legalauthenticatorassignedentity.representedOrganization.id = New II(0) {}
        Legalauthenticatorassignedentity.representedOrganization.id(0) = New II
        Legalauthenticatorassignedentity.representedOrganization.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"
        Legalauthenticatorassignedentity.representedOrganization.id(0).extension = "0001"
        Legalauthenticatorassignedentity.representedOrganization.name = New [ON](0) {}
        Legalauthenticatorassignedentity.representedOrganization.name(0) = CType(ONobj.Clone(), [ON])
        Legalauthenticatorassignedentity.representedOrganization.addr = New AD(0) {}
        Legalauthenticatorassignedentity.representedOrganization.addr(0) = CType(ADobj.Clone(), AD)
        Legalauthenticatorassignedentity.representedOrganization.telecom = New TEL(0) {}
        Legalauthenticatorassignedentity.representedOrganization.telecom(0) = CType(tel1.Clone(), TEL)
        doc.legalAuthenticator.assignedEntity = Legalauthenticatorassignedentity

        doc.documentationOf = New POCD_MT000040DocumentationOf(0) {}
        doc.documentationOf(0) = New POCD_MT000040DocumentationOf
        doc.documentationOf(0).typeCode = "DOC"
        doc.documentationOf(0).serviceEvent = New POCD_MT000040ServiceEvent
        doc.documentationOf(0).serviceEvent.classCode = "PCPR"

        'Handling service events
        Dim servicesEventsIvl As New IVL_TS
        ' The interval gets a Value of the current time, in the same format as the other
        ' timestamps, as well as explicit low and high bounds below.
        servicesEventsIvl.Value = System.DateTime.Now.ToString("yyyyMMddHHmmsszz")

        'Handling service events
        servicesEventsIvl.Items = New QTY(1) {}
        Dim servicesEventLow As New IVXB_TS
        ' A blank StartDt or "-" leaves the low bound without a value, but the element is still
        ' added and marked inclusive. Any other value that CDate cannot parse under the current
        ' culture throws InvalidCastException.
        If StartDt.Trim <> "" And StartDt.Trim <> "-" Then
            servicesEventLow.Value = CDate(StartDt).ToString("yyyyMMddHHmmsszz")
        End If


        ' Both bounds are marked inclusive whether or not a date was supplied.
        servicesEventLow.inclusive = True
        servicesEventsIvl.Items(0) = servicesEventLow

        Dim servicesEventHigh As New IVXB_TS
        ' A blank EndDt or "-" is handled like a blank StartDt: the high bound is added with no
        ' value. Any other unparseable value throws.
        If EndDt.Trim <> "" And EndDt.Trim <> "-" Then
            servicesEventHigh.Value = CDate(EndDt).ToString("yyyyMMddHHmmsszz")
        End If

        servicesEventHigh.inclusive = True
        servicesEventsIvl.Items(1) = servicesEventHigh

        'Item low
        servicesEventsIvl.ItemsElementName = New ItemsChoiceType2(1) {}
        servicesEventsIvl.ItemsElementName(0) = ItemsChoiceType2.IVXB_low

        'Item high
        servicesEventsIvl.ItemsElementName(1) = ItemsChoiceType2.IVXB_high

        doc.documentationOf(0).serviceEvent.effectiveTime = servicesEventsIvl

        Dim ProviderAssignedEntity As New POCD_MT000040AssignedEntity
        ProviderAssignedEntity.id = New II(0) {}
        ProviderAssignedEntity.id(0) = New II
        ' The primary performer's id uses a fixed root with the provider's ProviderID as the
        ' extension. The additional performers below use a fresh GUID as the root instead.
        ProviderAssignedEntity.id(0).root = "2.16.840.1.113883.4.6"
        ProviderAssignedEntity.id(0).extension = oProviderObj.ProviderID

        ProviderAssignedEntity.addr = New AD(0) {}
        ProviderAssignedEntity.addr(0) = CType(ADobj.Clone(), AD)

        ProviderAssignedEntity.telecom = New TEL(0) {}
        ProviderAssignedEntity.telecom(0) = CType(tel1.Clone(), TEL)

        ProviderAssignedEntity.assignedPerson = New POCD_MT000040Person
        ProviderAssignedEntity.assignedPerson.name = New PN(0) {}
        ProviderAssignedEntity.assignedPerson.name(0) = CType(PNobj.Clone(), PN)
        ProviderAssignedEntity.representedOrganization = New POCD_MT000040Organization
        ProviderAssignedEntity.representedOrganization.id = New II(0) {}
        ProviderAssignedEntity.representedOrganization.id(0) = New II
        ProviderAssignedEntity.representedOrganization.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"
        ProviderAssignedEntity.representedOrganization.id(0).extension = "0001"
        ProviderAssignedEntity.representedOrganization.name = New [ON](0) {}
        ProviderAssignedEntity.representedOrganization.name(0) = CType(ONobj.Clone(), [ON])
        ProviderAssignedEntity.representedOrganization.telecom = New TEL(0) {}
        ProviderAssignedEntity.representedOrganization.telecom(0) = CType(tel1.Clone(), TEL)
        ProviderAssignedEntity.representedOrganization.addr = New AD(0) {}
        ProviderAssignedEntity.representedOrganization.addr(0) = CType(ADobj.Clone(), AD)

        doc.documentationOf(0).serviceEvent.performer = New POCD_MT000040Performer1(0) {}
        doc.documentationOf(0).serviceEvent.performer(0) = New POCD_MT000040Performer1()
        doc.documentationOf(0).serviceEvent.performer(0).functionCode = New CE
        ' Only the primary performer in slot 0 gets this PP function code. The additional
        ' performers added below have no functionCode.
        doc.documentationOf(0).serviceEvent.performer(0).functionCode.code = "PP"
        doc.documentationOf(0).serviceEvent.performer(0).functionCode.codeSystem = "2.16.840.1.113883.12.443"
        doc.documentationOf(0).serviceEvent.performer(0).functionCode.displayName = "Primary Care Provider"
        doc.documentationOf(0).serviceEvent.performer(0).assignedEntity = ProviderAssignedEntity

        ' Additional performers are added only when bProviderInfo is true and
        ' aAdditionalProviders, the field rather than the AdditionalProvidersList parameter, is
        ' not empty. Otherwise the performer array keeps its single primary entry.
        If bProviderInfo Then
            If aAdditionalProviders.Count > 0 Then

                Dim num As Integer = aAdditionalProviders.Count
                Dim serviceEvent = Me.doc.documentationOf(0).serviceEvent

                ' serviceEvent is the document's own object, so the resized array stays on the
                ' document. ReDim Preserve to num gives num + 1 slots and keeps the primary
                ' provider in slot 0; for example, 3 additional providers give performer(0)
                ' through performer(3).
                ReDim Preserve serviceEvent.performer(num)
                Dim iPerformer As New ProviderObjStruct
                Dim iIndex As Integer = 0
                For Each oProv As Object In aAdditionalProviders
                    ' Each list element is converted from Object to ProviderObjStruct. An element
                    ' of any other type makes this assignment throw InvalidCastException partway
                    ' through, after the performer array has already been resized.
                    iPerformer = oProv
                    ' iIndex is incremented before it is used, so the first additional provider
                    ' lands in slot 1 and slot 0 keeps the primary performer. For example, two
                    ' providers fill slots 1 and 2.
                    iIndex = iIndex + 1
                    Dim PrevProviderAssignedEntity As New POCD_MT000040AssignedEntity


                    Dim PrevpNobj As New PN
                    ' The person name is a single text value taken from the provider's Name, not
                    ' the prefix, family and given parts that the primary performer's PNobj uses.
                    PrevpNobj.Text = New String(0) {}
                    PrevpNobj.Text(0) = iPerformer.Name

                    PrevProviderAssignedEntity.id = New II(0) {}
                    PrevProviderAssignedEntity.id(0) = New II
                    PrevProviderAssignedEntity.id(0).root = Guid.NewGuid.ToString
                    PrevProviderAssignedEntity.id(0).extension = iPerformer.ProviderID

                    PrevProviderAssignedEntity.addr = New AD(0) {}
                    PrevProviderAssignedEntity.addr(0) = New AD
                    PrevProviderAssignedEntity.addr(0) = CType(ADobj.Clone(), AD)

                    PrevProviderAssignedEntity.telecom = New TEL(0) {}
                    PrevProviderAssignedEntity.telecom(0) = CType(tel1.Clone(), TEL)

                    PrevProviderAssignedEntity.assignedPerson = New POCD_MT000040Person
                    PrevProviderAssignedEntity.assignedPerson.name = New PN(0) {}
                    PrevProviderAssignedEntity.assignedPerson.name(0) = New PN
                    PrevProviderAssignedEntity.assignedPerson.name(0) = CType(PrevpNobj.Clone(), PN)
                    PrevProviderAssignedEntity.representedOrganization = New POCD_MT000040Organization
                    PrevProviderAssignedEntity.representedOrganization.id = New II(0) {}
                    PrevProviderAssignedEntity.representedOrganization.id(0) = New II
                    PrevProviderAssignedEntity.representedOrganization.id(0).root = "1.3.6.1.4.1.21367.2005.3.100"
                    PrevProviderAssignedEntity.representedOrganization.id(0).extension = "0001"
                    Dim PrevONobj2 As New [ON]
                    PrevONobj2.Text = New String(0) {}
                    ' The organization name is also the provider's Name, so the person and the
                    ' organization get the same text.
                    PrevONobj2.Text(0) = iPerformer.Name
                    PrevProviderAssignedEntity.representedOrganization.name = New [ON](0) {}
                    PrevProviderAssignedEntity.representedOrganization.name(0) = CType(PrevONobj2.Clone(), [ON])
                    PrevProviderAssignedEntity.representedOrganization.telecom = New TEL(0) {}
                    ' The telecom and address are clones of the primary provider's tel1 and ADobj.
                    ' Each additional performer therefore shows the primary provider's phone and
                    ' address, not its own.
                    PrevProviderAssignedEntity.representedOrganization.telecom(0) = CType(tel1.Clone(), TEL)
                    PrevProviderAssignedEntity.representedOrganization.addr = New AD(0) {}
                    PrevProviderAssignedEntity.representedOrganization.addr(0) = CType(ADobj.Clone(), AD)

                    Me.doc.documentationOf(0).serviceEvent.performer(iIndex) = New POCD_MT000040Performer1()


                    Me.doc.documentationOf(0).serviceEvent.performer(iIndex).assignedEntity = PrevProviderAssignedEntity
                Next
            End If
        End If

        Dim StructureBody As New POCD_MT000040StructuredBody
        ' The component array has an upper bound of StructureBody_Size, so it holds
        ' StructureBody_Size + 1 slots. This method assigns only components 0 and 1 itself.
        ReDim StructureBody.component(StructureBody_Size)

        '------------------------------  BEGIN   SECTION 1 -----------------------------
        '-------------------------------------------------------------------------------
        StructureBody.component(0) = New POCD_MT000040Component3
        StructureBody.component(0).section = New POCD_MT000040Section
        StructureBody.component(0).section.templateId = New II(1) {}
        StructureBody.component(0).section.templateId(0) = New II
        ' Section 1 has two template ids, and its LOINC code and title are both "Reporting
        ' Parameters".
        StructureBody.component(0).section.templateId(0).root = "2.16.840.1.113883.10.20.27.2.2"

        StructureBody.component(0).section.templateId(1) = New II
        StructureBody.component(0).section.templateId(1).root = "2.16.840.1.113883.10.20.27.2.6"


        StructureBody.component(0).section.code = New CE
        StructureBody.component(0).section.code.code = "55187-9"
        StructureBody.component(0).section.code.displayName = "Reporting Parameters"
        StructureBody.component(0).section.code.codeSystem = "2.16.840.1.113883.6.1"

        StructureBody.component(0).section.title = New ST()
        StructureBody.component(0).section.title.Text = New String(0) {}
        StructureBody.component(0).section.title.Text(0) = "Reporting Parameters"


        ' SummaryReportingParameters receives the whole body plus the same raw StartDt and EndDt
        ' strings that fed the service event interval.
        SummaryReportingParameters(StructureBody, StartDt, EndDt)
        '-------------------------------------------------------------------------------
        '------------------------------  END   SECTION 1 -------------------------------

        '------------------------------  BEGIN   SECTION 2 -----------------------------
        '-------------------------------------------------------------------------------

        StructureBody.component(1) = New POCD_MT000040Component3
        StructureBody.component(1).section = New POCD_MT000040Section
        StructureBody.component(1).section.templateId = New II(1) {}
        StructureBody.component(1).section.templateId(0) = New II
        ' Section 2 follows the same pattern as section 1, with its own two template ids and the
        ' LOINC code 55186-1.
        StructureBody.component(1).section.templateId(0).root = "2.16.840.1.113883.10.20.27.2.1"

        StructureBody.component(1).section.templateId(1) = New II
        StructureBody.component(1).section.templateId(1).root = "2.16.840.1.113883.10.20.27.2.3"

        StructureBody.component(1).section.code = New CE
        StructureBody.component(1).section.code.code = "55186-1"
        StructureBody.component(1).section.code.displayName = "Measure Section"
        StructureBody.component(1).section.code.codeSystem = "2.16.840.1.113883.6.1"

        StructureBody.component(1).section.title = New ST()
        StructureBody.component(1).section.title.Text = New String(0) {}
        StructureBody.component(1).section.title.Text(0) = "Measure Section"

        ' SummaryMeasureSection receives the whole body and QMStatsList. That list is not read
        ' anywhere else in this method.
        SummaryMeasureSection(StructureBody, QMStatsList)

        ' doc.component is replaced only after both section helpers return. If either helper
        ' throws, the header fields already written to doc stay in place and doc.component is left
        ' unchanged.
        doc.component = New POCD_MT000040Component2()
        doc.component.Item = StructureBody
    End Sub

    'Cat III
    Private Sub AddAggregateCount(ByRef component As Object, ByVal value As Integer, ByVal ObsRangeValue As Integer)

        'Create the observation
        Dim obs As New POCD_MT000040Observation
        ' Builds one event-mood observation with two template ids and the ActCode MSRAGG. The
        ' result is handed back by assigning it to the ByRef component argument at the end, not
        ' through a return value.
        obs.classCode = "OBS"
        obs.moodCode = x_ActMoodDocumentObservation.EVN
        obs.templateId = New II(1) {}
        obs.templateId(0) = New II
        obs.templateId(0).root = "2.16.840.1.113883.10.20.27.3.3"

        obs.templateId(1) = New II
        obs.templateId(1).root = "2.16.840.1.113883.10.20.27.3.24"

        'Setup the coce
        obs.code = New CD
        obs.code.code = "MSRAGG"
        obs.code.displayName = "rate aggregation"
        obs.code.codeSystem = "2.16.840.1.113883.5.4"
        obs.code.codeSystemName = "ActCode"


            ' Setup the array
            obs.value = New ANY(0) {}

            Dim AggCount As New INT
            ' The count is written as its decimal text. For example, a value of 12 becomes an INT
            ' with value "12".
            AggCount.value = value.ToString
            obs.value(0) = AggCount

            'method code
            Dim MethodCode As New CE
            MethodCode.code = "COUNT"
            MethodCode.displayName = "Count"
            MethodCode.codeSystem = "2.16.840.1.113883.5.84"
            MethodCode.codeSystemName = "ObservationMethod"

            ' Setup the array
            obs.methodCode = New CE(0) {}
            obs.methodCode(0) = MethodCode

            ' A reference range is added only when ObsRangeValue is above zero. For example, value
            ' 12 with ObsRangeValue 40 gives a count of "12" and a range of "40", while an
            ' ObsRangeValue of 0 or less leaves referenceRange unset.
            If ObsRangeValue > 0 Then
                'create obs range
                Dim RefRange As New POCD_MT000040ReferenceRange
                RefRange.observationRange = New POCD_MT000040ObservationRange()
                Dim ObservationRange As New INT
                ObservationRange.value = ObsRangeValue.ToString
                RefRange.observationRange.value = ObservationRange
                ' Setup the array
                obs.referenceRange = New POCD_MT000040ReferenceRange(0) {}
                obs.referenceRange(0) = RefRange
            End If

            ' Because component is passed ByRef, the caller's variable now refers to this new
            ' observation, and whatever it held before is replaced.
            component = obs

    End Sub


#End Region

End Class
