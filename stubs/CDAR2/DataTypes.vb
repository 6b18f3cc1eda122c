' Stand-in for the HL7 CDA R2 class library (CDAR2): the HL7 data types that QDACreator uses, with
' only the members it sets, marked so that XmlSerializer writes and reads them as CDA R2 XML in the
' urn:hl7-org:v3 namespace. Values held in ANY arrays are written with xsi:type.
Imports System.Xml.Serialization

Friend Module Hl7
    Friend Const V3 As String = "urn:hl7-org:v3"
End Module

<XmlType([Namespace]:=V3), XmlInclude(GetType(CD)), XmlInclude(GetType(ST)), XmlInclude(GetType(INT)), XmlInclude(GetType(REAL)), XmlInclude(GetType(PQ))>
Public Class ANY
    <XmlAttribute> Public nullFlavor As String

    Public Function Clone() As Object
        Return MemberwiseClone()
    End Function
End Class

<XmlType([Namespace]:=V3)>
Public Class II
    Inherits ANY
    <XmlAttribute> Public root As String
    <XmlAttribute> Public extension As String
End Class

<XmlType([Namespace]:=V3)>
Public Class TEL
    Inherits ANY
    <XmlAttribute> Public value As String
    <XmlAttribute> Public use As String()
End Class

<XmlType([Namespace]:=V3)>
Public Class ED
    Inherits ANY
    Public reference As TEL
    <XmlText> Public Text As String()
End Class

<XmlType([Namespace]:=V3)>
Public Class ST
    Inherits ED
End Class

<XmlType([Namespace]:=V3)>
Public Class CD
    Inherits ANY
    Public originalText As ED
    <XmlAttribute> Public code As String
    <XmlAttribute> Public codeSystem As String
    <XmlAttribute> Public codeSystemName As String
    <XmlAttribute> Public displayName As String
End Class

<XmlType([Namespace]:=V3)>
Public Class CE
    Inherits CD
End Class

<XmlType([Namespace]:=V3)>
Public Class CS
    Inherits CE
End Class

<XmlType([Namespace]:=V3)>
Public Class QTY
    Inherits ANY
End Class

<XmlType([Namespace]:=V3)>
Public Class INT
    Inherits QTY
    <XmlAttribute> Public value As String
End Class

<XmlType([Namespace]:=V3)>
Public Class REAL
    Inherits QTY
    <XmlAttribute> Public value As String
End Class

<XmlType([Namespace]:=V3)>
Public Class PQ
    Inherits QTY
    <XmlAttribute> Public value As String
    <XmlAttribute> Public unit As String
End Class

<XmlType([Namespace]:=V3)>
Public Class TS
    Inherits QTY
    <XmlAttribute> Public value As String
End Class

<XmlType([Namespace]:=V3)>
Public Class IVXB_TS
    Inherits TS
    Private inclusiveValue As Boolean

    ''' <summary>Written only once it has been set.</summary>
    <XmlAttribute> Public Property inclusive As Boolean
        Get
            Return inclusiveValue
        End Get
        Set(ByVal value As Boolean)
            inclusiveValue = value
            inclusiveSpecified = True
        End Set
    End Property
    <XmlIgnore> Public inclusiveSpecified As Boolean
End Class

''' <summary>Names the element, low or high, written for each slot of IVL_TS.Items.</summary>
<XmlType([Namespace]:=V3, IncludeInSchema:=False)>
Public Enum ItemsChoiceType2
    <XmlEnum("low")> IVXB_low
    <XmlEnum("high")> IVXB_high
End Enum

<XmlType([Namespace]:=V3)>
Public Class IVL_TS
    Inherits TS
    ''' <summary>
    ''' Only low and high are mapped here. CDA R2 also allows center and width in an IVL_TS, and
    ''' this stub can neither write nor read them.
    ''' </summary>
    <XmlElement("low", GetType(IVXB_TS)), XmlElement("high", GetType(IVXB_TS)), XmlChoiceIdentifier("ItemsElementName")>
    Public Items As QTY()
    <XmlIgnore> Public ItemsElementName As ItemsChoiceType2()
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXP
    Inherits ST
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXPstreetAddressLine
    Inherits ADXP
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXPcity
    Inherits ADXP
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXPstate
    Inherits ADXP
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXPpostalCode
    Inherits ADXP
End Class

<XmlType([Namespace]:=V3)>
Public Class ADXPcountry
    Inherits ADXP
End Class

<XmlType([Namespace]:=V3)>
Public Class AD
    Inherits ANY
    ''' <summary>
    ''' Only these five address parts are mapped. Other CDA R2 parts, such as houseNumber or county,
    ''' are skipped when a document is read and cannot be written here.
    ''' </summary>
    <XmlElement("streetAddressLine", GetType(ADXPstreetAddressLine)), XmlElement("city", GetType(ADXPcity)), XmlElement("state", GetType(ADXPstate)), XmlElement("postalCode", GetType(ADXPpostalCode)), XmlElement("country", GetType(ADXPcountry))>
    Public Items As ADXP()
End Class

<XmlType([Namespace]:=V3)>
Public Class ENXP
    Inherits ST
End Class

<XmlType([Namespace]:=V3)>
Public Class enprefix
    Inherits ENXP
End Class

<XmlType([Namespace]:=V3)>
Public Class enfamily
    Inherits ENXP
End Class

<XmlType([Namespace]:=V3)>
Public Class engiven
    Inherits ENXP
End Class

<XmlType([Namespace]:=V3)>
Public Class EN
    Inherits ANY
    ''' <summary>
    ''' CDA R2 names may also carry suffix and delimiter parts, which this stub does not map.
    ''' </summary>
    <XmlElement("prefix", GetType(enprefix)), XmlElement("family", GetType(enfamily)), XmlElement("given", GetType(engiven))>
    Public Items As ENXP()
    <XmlText> Public Text As String()
    <XmlAttribute> Public use As String()
End Class

<XmlType([Namespace]:=V3)>
Public Class PN
    Inherits EN
End Class

<XmlType([Namespace]:=V3)>
Public Class [ON]
    Inherits EN
End Class

<XmlType([Namespace]:=V3)>
Public Class StrucDocText
    <XmlText> Public Text As String()
    ' The narrative's elements, as a saved document is read back, written again after Text.
    <XmlAnyElement> Public Any As Xml.XmlElement()
    <XmlAttribute> Public mediaType As String
End Class
