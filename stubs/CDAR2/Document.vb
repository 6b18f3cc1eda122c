' Stand-in for the HL7 CDA R2 class library (CDAR2): the POCD_MT000040 document classes that
' QDACreator fills, with only the members it sets, in the element order of the CDA R2 schema.
Imports System.Xml.Serialization
Imports CDAR2.Enumerations

<XmlType([Namespace]:=V3), XmlRoot("ClinicalDocument", [Namespace]:=V3)>
Public Class POCD_MT000040ClinicalDocument
    <XmlElement("realmCode")> Public realmCode As CS()
    Public typeId As POCD_MT000040InfrastructureRoottypeId
    <XmlElement("templateId")> Public templateId As II()
    Public id As II
    Public code As CE
    Public title As ST
    Public effectiveTime As TS
    Public confidentialityCode As CE
    Public languageCode As CS
    Public versionNumber As INT
    <XmlElement("recordTarget")> Public recordTarget As POCD_MT000040RecordTarget()
    <XmlElement("author")> Public author As POCD_MT000040Author()
    Public custodian As POCD_MT000040Custodian
    Public legalAuthenticator As POCD_MT000040LegalAuthenticator
    <XmlElement("documentationOf")> Public documentationOf As POCD_MT000040DocumentationOf()
    Public component As POCD_MT000040Component2
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040InfrastructureRoottypeId
    <XmlAttribute> Public root As String
    <XmlAttribute> Public extension As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040RecordTarget
    Public patientRole As POCD_MT000040PatientRole
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040PatientRole
    <XmlElement("id")> Public id As II()
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Author
    Public time As TS
    Public assignedAuthor As POCD_MT000040AssignedAuthor
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040AssignedAuthor
    <XmlElement("id")> Public id As II()
    <XmlElement("addr")> Public addr As AD()
    <XmlElement("telecom")> Public telecom As TEL()
    ''' <summary>
    ''' Only assignedPerson is mapped. CDA R2 also allows assignedAuthoringDevice here, which this
    ''' stub skips when reading and cannot write.
    ''' </summary>
    <XmlElement("assignedPerson", GetType(POCD_MT000040Person))> Public Item As Object
    Public representedOrganization As POCD_MT000040Organization
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Person
    <XmlElement("name")> Public name As PN()
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Organization
    <XmlElement("id")> Public id As II()
    <XmlElement("name")> Public name As [ON]()
    <XmlElement("telecom")> Public telecom As TEL()
    <XmlElement("addr")> Public addr As AD()
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Custodian
    Public assignedCustodian As POCD_MT000040AssignedCustodian
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040AssignedCustodian
    Public representedCustodianOrganization As POCD_MT000040CustodianOrganization
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040CustodianOrganization
    <XmlElement("id")> Public id As II()
    Public name As [ON]
    Public telecom As TEL
    Public addr As AD
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040LegalAuthenticator
    Public time As TS
    Public signatureCode As CS
    Public assignedEntity As POCD_MT000040AssignedEntity
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040AssignedEntity
    <XmlElement("id")> Public id As II()
    <XmlElement("addr")> Public addr As AD()
    <XmlElement("telecom")> Public telecom As TEL()
    Public assignedPerson As POCD_MT000040Person
    Public representedOrganization As POCD_MT000040Organization
    <XmlAttribute> Public nullFlavor As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040DocumentationOf
    Public serviceEvent As POCD_MT000040ServiceEvent
    <XmlAttribute> Public typeCode As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040ServiceEvent
    Public effectiveTime As IVL_TS
    <XmlElement("performer")> Public performer As POCD_MT000040Performer1()
    <XmlAttribute> Public classCode As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Performer1
    Public functionCode As CE
    Public assignedEntity As POCD_MT000040AssignedEntity
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Component2
    ''' <summary>
    ''' CDA R2 also allows a nonXMLBody here. This stub maps only structuredBody, so such a body is
    ''' skipped when a document is read.
    ''' </summary>
    <XmlElement("structuredBody", GetType(POCD_MT000040StructuredBody))> Public Item As Object
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040StructuredBody
    <XmlElement("component")> Public component As POCD_MT000040Component3()
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Component3
    Public section As POCD_MT000040Section
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Section
    <XmlElement("templateId")> Public templateId As II()
    Public code As CE
    Public title As ST
    Public text As StrucDocText
    <XmlElement("entry")> Public entry As POCD_MT000040Entry()
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Entry
    ''' <summary>
    ''' Only act and organizer are mapped, where CDA R2 also allows observation, procedure,
    ''' substanceAdministration and other clinical statements. Those are skipped when a document is
    ''' read.
    ''' </summary>
    <XmlElement("act", GetType(POCD_MT000040Act)), XmlElement("organizer", GetType(POCD_MT000040Organizer))> Public Item As Object
    <XmlAttribute> Public typeCode As x_ActRelationshipEntry
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Act
    <XmlElement("templateId")> Public templateId As II()
    <XmlElement("id")> Public id As II()
    Public code As CD
    Public effectiveTime As IVL_TS
    <XmlAttribute> Public classCode As x_ActClassDocumentEntryAct
    <XmlAttribute> Public moodCode As x_DocumentActMood
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Organizer
    <XmlElement("templateId")> Public templateId As II()
    Public code As CD
    Public statusCode As CS
    <XmlElement("reference")> Public reference As POCD_MT000040Reference()
    <XmlElement("component")> Public component As POCD_MT000040Component4()
    <XmlAttribute> Public classCode As x_ActClassDocumentEntryOrganizer
    <XmlAttribute> Public moodCode As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Component4
    ''' <summary>
    ''' Only observation is mapped. The other clinical statements CDA R2 allows here are skipped
    ''' when a document is read.
    ''' </summary>
    <XmlElement("observation", GetType(POCD_MT000040Observation))> Public Item As Object
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Observation
    <XmlElement("templateId")> Public templateId As II()
    <XmlElement("id")> Public id As II()
    Public code As CD
    Public statusCode As CS
    <XmlElement("value")> Public value As ANY()
    <XmlElement("methodCode")> Public methodCode As CE()
    <XmlElement("entryRelationship")> Public entryRelationship As POCD_MT000040EntryRelationship()
    <XmlElement("reference")> Public reference As POCD_MT000040Reference()
    <XmlElement("referenceRange")> Public referenceRange As POCD_MT000040ReferenceRange()
    <XmlAttribute> Public classCode As String
    <XmlAttribute> Public moodCode As x_ActMoodDocumentObservation
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040EntryRelationship
    ''' <summary>
    ''' As in POCD_MT000040Component4, only observation is mapped of the clinical statements CDA R2
    ''' allows here.
    ''' </summary>
    <XmlElement("observation", GetType(POCD_MT000040Observation))> Public Item As Object
    <XmlAttribute> Public typeCode As x_ActRelationshipEntryRelationship
    Private inversionIndValue As Boolean

    ''' <summary>Written only once it has been set.</summary>
    <XmlAttribute> Public Property inversionInd As Boolean
        Get
            Return inversionIndValue
        End Get
        Set(ByVal value As Boolean)
            inversionIndValue = value
            inversionIndSpecified = True
        End Set
    End Property
    <XmlIgnore> Public inversionIndSpecified As Boolean
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040Reference
    ''' <summary>
    ''' CDA R2 also allows externalAct and externalProcedure here. This stub maps only these two.
    ''' </summary>
    <XmlElement("externalObservation", GetType(POCD_MT000040ExternalObservation)), XmlElement("externalDocument", GetType(POCD_MT000040ExternalDocument))> Public Item As Object
    <XmlAttribute> Public typeCode As x_ActRelationshipExternalReference
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040ExternalDocument
    <XmlElement("id")> Public id As II()
    Public code As CD
    Public text As ED
    <XmlAttribute> Public classCode As String
    <XmlAttribute> Public moodCode As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040ExternalObservation
    <XmlElement("id")> Public id As II()
    Public code As CD
    <XmlAttribute> Public classCode As String
    <XmlAttribute> Public moodCode As String
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040ReferenceRange
    Public observationRange As POCD_MT000040ObservationRange
End Class

<XmlType([Namespace]:=V3)>
Public Class POCD_MT000040ObservationRange
    Public value As ANY
End Class
