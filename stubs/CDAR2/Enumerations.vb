' Stand-in for the HL7 CDA R2 class library (CDAR2): the structural code enumerations, with the
' members QDACreator uses; XmlSerializer writes each member's name as the attribute value.
Namespace Enumerations

    Public Enum x_ActClassDocumentEntryAct
        ACT
    End Enum

    Public Enum x_DocumentActMood
        EVN
    End Enum

    Public Enum x_ActRelationshipEntry
        COMP
    End Enum

    Public Enum x_ActClassDocumentEntryOrganizer
        CLUSTER
    End Enum

    Public Enum x_ActMoodDocumentObservation
        EVN
    End Enum

    Public Enum x_ActRelationshipEntryRelationship
        COMP
        SUBJ
    End Enum

    Public Enum x_ActRelationshipExternalReference
        REFR
    End Enum

End Namespace
