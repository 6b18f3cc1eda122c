' Builds, loads and saves an HL7 CDA clinical document held in the doc field. SetData resets the
' object through CleanData and stores the patient, provider, admin-person and extra-provider
' inputs. SummaryReportingParameters fills the first section of a structured body with a
' reporting-period narrative and entry. OutputString, SaveCDA or SaveCDAWriteToFile then turn the
' document into XML, and both save paths run the same steps: fix the encoding declaration, swap a
' placeholder token, turn escaped narrative markup back into elements, add a stylesheet
' instruction and write the file. LoadCDA instead replaces doc from a file on disk.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports CDAr2

Partial Public Class QDACreator
    Private StructureBody_Size As Integer
    ''' <summary>
    ''' The document that every serialize and save method works on; LoadCDA and CleanData replace it
    ''' with a different instance.
    ''' </summary>
    Private doc As New POCD_MT000040ClinicalDocument

    Private oPatientObj As PatientObjStruct
    Private oProviderObj As ProviderObjStruct
    Private oAdminPersonObj As AdminPersonObjStruct
    ''' <summary>
    ''' Set by SetData to the caller's own ArrayList reference, not a copy of it.
    ''' </summary>
    Private aAdditionalProviders As New ArrayList

    ''' <summary>
    ''' True whenever SetData received a list, even an empty one.
    ''' </summary>
    Private bProviderInfo As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Serializes doc with urn:hl7-org:v3 as the default namespace and returns the text unchanged,
    ''' so its declaration still says utf-16; SaveCDAWriteToFile accepts such a string.
    ''' </summary>
    Public Function OutputString() As String
        ' Create the XML Serializer.

        Dim ser As New XmlSerializer(doc.GetType(), "urn:hl7-org:v3")

        ' Serialize the object to string.
        Using sw As New StringWriter()
            ser.Serialize(sw, doc)
            OutputString = sw.ToString()
            sw.Close()
        End Using
    End Function

    Public Function LoadCDA(ByVal PathAndFileName As String) As String
        Dim bLoaded As Boolean
        Try

            ' Create an XmlSerializer for the ClinicalDocument type.
            Dim ser As New XmlSerializer(GetType(POCD_MT000040ClinicalDocument))

            ' Reads the class instance from the XML document.
            Using reader As XmlReader = XmlReader.Create(PathAndFileName)
                ' If reading or deserializing throws, this assignment is skipped and doc keeps its
                ' earlier value.
                doc = DirectCast(ser.Deserialize(reader), POCD_MT000040ClinicalDocument)
            End Using
            bLoaded = True
        Catch ex As Exception
            MessageBox.Show("Failed to load xml document")
            MessageBox.Show(ex.ToString())
        End Try
        ' The result is the Boolean as text, "True" or "False", not a Boolean.
        Return CStr(bLoaded)
    End Function

    Public Function SaveCDA(ByVal fileName As String) As Boolean
        Dim ser As XmlSerializer
        Dim xml As String
        Dim xmlDoc As XmlDocument
        Try
            ' Serialize the document to string.
            ser = New XmlSerializer(doc.GetType(), "urn:hl7-org:v3")
            Using sw As New StringWriter()
                ser.Serialize(sw, doc)
                xml = sw.ToString()
                sw.Close()
            End Using

            ' A StringWriter is UTF-16, so the serializer declares utf-16; XmlDocument.Save
            ' follows the declaration's encoding, which makes the saved file UTF-8.
            xml = xml.Replace("encoding=""utf-16""", "encoding=""utf-8""")
            ' Every occurrence of the placeholder token anywhere in the text becomes DOC.
            xml = xml.Replace("#ExternalDocFixMe#", "DOC")

            xmlDoc = New XmlDocument
            ' With no resolver, loading does not fetch external DTDs or entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(xml)
            ' The serializer escapes markup held in string fields, such as the narrative list
            ' built in SummaryReportingParameters, so a section text that holds no elements is
            ' turned back into real elements here.
            For Each narrative As XmlNode In xmlDoc.SelectNodes("//*[local-name()='section']/*[local-name()='text'][not(*)]")
                ' A narrative whose unescaped text is not well-formed XML throws here, and the
                ' save reports failure through the Catch.
                narrative.InnerXml = narrative.InnerText
            Next
            ' Parsed once more, so whitespace between the narrative's elements is dropped as it is
            ' everywhere else in the document.
            xmlDoc.LoadXml(xmlDoc.OuterXml)

            ' Add the stylesheet reference.
            xmlDoc.InsertBefore(xmlDoc.CreateProcessingInstruction("xml-stylesheet", String.Format("type={0}text/xsl{1} href={2}{3}{4}", """"c, """"c, """"c, "CDA.xsl", """"c)), xmlDoc.DocumentElement)
            ' The format call yields type="text/xsl" href="CDA.xsl", placed before the root
            ' element; the href is relative, so a viewer looks for CDA.xsl beside the saved file.
            xmlDoc.Save(fileName)
            SaveCDA = True
        Catch ex As Exception
            SaveCDA = False
            MessageBox.Show("Error when trying to save CDA.")
            MessageBox.Show(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the same steps as SaveCDA on XML text from the caller, such as OutputString's result;
    ''' xml is ByVal, so the caller's string is not changed.
    ''' </summary>
    Public Function SaveCDAWriteToFile(ByVal fileName As String, ByVal xml As String) As Boolean
        Dim xmlDoc As XmlDocument
        Try
            xml = xml.Replace("encoding=""utf-16""", "encoding=""utf-8""")
            xml = xml.Replace("#ExternalDocFixMe#", "DOC")

            xmlDoc = New XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(xml)
            For Each narrative As XmlNode In xmlDoc.SelectNodes("//*[local-name()='section']/*[local-name()='text'][not(*)]")
                narrative.InnerXml = narrative.InnerText
            Next
            xmlDoc.LoadXml(xmlDoc.OuterXml)

            ' Add the stylesheet reference.
            xmlDoc.InsertBefore(xmlDoc.CreateProcessingInstruction("xml-stylesheet", String.Format("type={0}text/xsl{1} href={2}{3}{4}", """"c, """"c, """"c, "CDA.xsl", """"c)), xmlDoc.DocumentElement)
            xmlDoc.Save(fileName)
            SaveCDAWriteToFile = True
        Catch ex As Exception
            SaveCDAWriteToFile = False
            MessageBox.Show("Error when trying to save CDA.")
            MessageBox.Show(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Must run before the document is built, because CleanData replaces doc with an empty document
    ''' and discards anything loaded or built earlier.
    ''' </summary>
    Public Sub SetData(ByVal PatientObj As PatientObjStruct, ByVal ProviderObj As ProviderObjStruct, ByVal AdminPersonObj As AdminPersonObjStruct, ByVal AdditionalProvidersList As ArrayList)
        CleanData()
        oPatientObj = PatientObj
        oProviderObj = ProviderObj
        oAdminPersonObj = AdminPersonObj

        aAdditionalProviders = AdditionalProvidersList
        bProviderInfo = AdditionalProvidersList IsNot Nothing
    End Sub

    Private Sub CleanData()
        oPatientObj = New PatientObjStruct
        oProviderObj = New ProviderObjStruct
        oAdminPersonObj = New AdminPersonObjStruct
        StructureBody_Size = 2
        doc = New POCD_MT000040ClinicalDocument
    End Sub

#Region " Summary Reporting Parameters "
    ''' <summary>
    ''' Precondition: structureBody.component(0) and its section must already exist, since this
    ''' method only writes into them.
    ''' </summary>
    Private Sub SummaryReportingParameters(ByRef structureBody As POCD_MT000040StructuredBody, ByVal StartDt As String, ByVal EndDt As String)
        Dim StrucDoc_Value As String
        ' Month names follow the current culture. A value that is not a date, such as "", spaces or
        ' "-", leaves its side of the period empty.
        StrucDoc_Value = "<list><item>Reporting period: " & If(IsDate(StartDt), CDate(StartDt).ToString("dd MMMM yyyy"), "") & " - " & If(IsDate(EndDt), CDate(EndDt).ToString("dd MMMM yyyy"), "") & "</item></list>"

        structureBody.component(0).section.text = New StrucDocText
        ' ReDim without Preserve, so the narrative holds exactly this one string.
        ReDim structureBody.component(0).section.text.Text(0)
        structureBody.component(0).section.text.Text(0) = StrucDoc_Value

        ' Also without Preserve: any entries already in this section are dropped, and the act
        ' becomes the only entry.
        ReDim structureBody.component(0).section.entry(0)
        Dim reportingParametersAct As New POCD_MT000040Act
        reportingParametersAct.classCode = Enumerations.x_ActClassDocumentEntryAct.ACT
        reportingParametersAct.moodCode = Enumerations.x_DocumentActMood.EVN
        ReDim reportingParametersAct.templateId(1)
        reportingParametersAct.templateId(0) = New CDAr2.II()
        reportingParametersAct.templateId(0).root = "2.16.840.1.113883.10.20.17.3.8"
        reportingParametersAct.templateId(1) = New CDAr2.II()
        reportingParametersAct.templateId(1).root = "2.16.840.1.113883.10.20.27.3.23"
        ReDim reportingParametersAct.id(0)
        reportingParametersAct.id(0) = New CDAr2.II()
        reportingParametersAct.id(0).root = "55a43e20-6463-46eb-81c3-9a3a1ad41225"
        reportingParametersAct.code = New CD()
        reportingParametersAct.code.code = "252116004"
        reportingParametersAct.code.displayName = "Observation Parameters"
        reportingParametersAct.code.codeSystem = "2.16.840.1.113883.6.96"

        Dim period As New IVL_TS
        ReDim period.Items(1)
        Dim DTSupplied As CDAr2.IVXB_TS
        Dim DTSupplied2 As CDAr2.IVXB_TS
        DTSupplied2 = New CDAr2.IVXB_TS
        DTSupplied = New CDAr2.IVXB_TS
        ' Start value cases: "" gives nullFlavor NI; blanks or "-" leave the bound with neither
        ' value nor null flavor; anything else goes through CDate and is written as eight digits,
        ' year, month, day. A non-date there throws to the caller, unlike the IsDate-guarded
        ' narrative.
        If StartDt <> "" Then
            If StartDt.Trim <> "" And StartDt.Trim <> "-" Then CType(DTSupplied, CDAr2.TS).value = CDate(StartDt).ToString("yyyyMMdd")
        Else
            CType(DTSupplied, CDAr2.ANY).nullFlavor = "NI"
        End If
        ' Only the low bound is marked inclusive; inclusive on the high bound is left unset.
        DTSupplied.inclusive = True
        period.Items(0) = DTSupplied

        ' The end date follows the same three cases as the start date.
        If EndDt <> "" Then
            If EndDt.Trim <> "" And EndDt.Trim <> "-" Then CType(DTSupplied2, CDAr2.TS).value = CDate(EndDt).ToString("yyyyMMdd")
        Else
            CType(DTSupplied2, CDAr2.ANY).nullFlavor = "NI"
        End If
        period.Items(1) = DTSupplied2
        ' ItemsElementName pairs with Items by index, so position 0 serializes as low and 1 as
        ' high; both arrays must keep the same length and order.
        ReDim period.ItemsElementName(1)
        period.ItemsElementName(0) = ItemsChoiceType2.IVXB_low
        period.ItemsElementName(1) = ItemsChoiceType2.IVXB_high

        reportingParametersAct.effectiveTime = period

        structureBody.component(0).section.entry(0) = New POCD_MT000040Entry
        structureBody.component(0).section.entry(0).typeCode = Enumerations.x_ActRelationshipEntry.COMP
        structureBody.component(0).section.entry(0).Item = reportingParametersAct

    End Sub
#End Region

End Class
