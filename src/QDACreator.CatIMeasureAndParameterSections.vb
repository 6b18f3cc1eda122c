Imports C1.C1Zip

Imports CDA = CDAR2

Imports System



Partial Public Class QDACreator

    ''' <summary>
    ''' Each ArrayList element is converted to CatIQualityMeasureStats by the For Each, so an
    ''' element of another type throws InvalidCastException. An empty list still produces a
    ''' header-only table and no entries.
    ''' </summary>
    Private Sub BuildCatIMeasureSection(ByRef xmlString As String, ByVal aQMList As ArrayList)

        Dim qm As CatIQualityMeasureStats
        Dim sTable As String = ""
        Dim sEntries As String = ""
        ' Table rows and entries are collected in separate strings during one pass, because a CDA
        ' section needs its text block closed before any entry follows.
        xmlString &= "<component><section><!--*****************************************************************Measure(Section)*****************************************************************--><!-- This is the templateId for Measure Section --><templateId root=""2.16.840.1.113883.10.20.24.2.2""/><!-- This is the templateId for Measure Section QDM --><templateId root=""2.16.840.1.113883.10.20.24.2.3""/><!-- This is the LOINC code for ""Measure document"". This stays the same for all measure section required by QRDA standard --><code code=""55186-1"" codeSystem=""2.16.840.1.113883.6.1""/><title>Measure Section</title><text>"
        sTable = "<table border=""1"" width=""100%""><thead><tr><th>eMeasure Title</th><th>Version neutral identifier</th><th>eMeasure Version Number</th><th>Version specific identifier</th></tr></thead><tbody>"
        For Each qm In aQMList
            ' VersionNumber is written with ToString and no EncodeText, unlike the string fields.
            sTable &= "<tr><td>" & EncodeText(qm.MeasureTitle) & "</td><td>" & EncodeText(qm.VersionNeutralIdentifier) & "</td><td>" & qm.VersionNumber.ToString() & "</td><td>" & EncodeText(qm.VersionSpecificIdentifier) & "</td></tr>"
            sEntries &= "<entry><organizer classCode=""CLUSTER"" moodCode=""EVN""><!-- This is the templateId for Measure Reference --><templateId root=""2.16.840.1.113883.10.20.24.3.98""/><!-- This is the templateId for eMeasure Reference QDM --><templateId root=""2.16.840.1.113883.10.20.24.3.97""/><statusCode code=""completed""/><!-- Containing isBranch external references --><reference typeCode=""REFR""><externalDocument classCode=""DOC"" moodCode=""EVN""><!-- SHALL: This is the version specific identifier for eMeasure: QualityMeasureDocument/id it is a GUID--><id root=""" & EncodeText(qm.VersionSpecificIdentifier) & """/><!-- SHOULD This is the title of the eMeasure --><text>" & EncodeText(qm.MeasureTitle) & "</text><!-- SHOULD: setId is the eMeasure version neutral id  --><setId root=""" & EncodeText(qm.VersionNeutralIdentifier) & """/><!-- This is the sequential eMeasure Version number --><versionNumber value=""" & qm.VersionNumber.ToString() & """/></externalDocument></reference></organizer></entry>"
        Next
        ' This closes both the table and the text element that was opened at the end of the header
        ' string.
        sTable &= "</tbody></table></text>"
        xmlString &= sTable
        xmlString &= sEntries
        xmlString &= "</section></component>"
    End Sub
    ''' <summary>
    ''' CDate parses the date strings with the current culture and throws on unparseable input. For
    ''' example, 2012-01-01 becomes "01 January 2012" in the narrative and "20120101" in the low
    ''' value.
    ''' </summary>
    Private Sub BuildCatIReportParametersSection(ByRef xmlBody As String, ByVal StartDt As String, ByVal EndDt As String)
        xmlBody &= "<component><section><!-- This is the templateId for Reporting Parameters section --><templateId root=""2.16.840.1.113883.10.20.17.2.1""/><code code=""55187-9"" codeSystem=""2.16.840.1.113883.6.1""/><title>Reporting Parameters</title><text><list><item>Reporting period: " & CDate(StartDt).ToString("dd MMMM yyyy") & " - " & CDate(EndDt).ToString("dd MMMM yyyy") & "</item></list></text><entry typeCode=""DRIV""><act classCode=""ACT"" moodCode=""EVN""><!-- This is the templateId for Reporting Parameteres Act --><templateId root=""2.16.840.1.113883.10.20.17.3.8""/><code code=""252116004"" codeSystem=""2.16.840.1.113883.6.96"" displayName=""Observation Parameters""/><effectiveTime><low value=""" & CDate(StartDt).ToString("yyyyMMdd") & """/><high value=""" & CDate(EndDt).ToString("yyyyMMdd") & """/></effectiveTime></act></entry></section></component>"
    End Sub
End Class
