Imports System.Data.SqlClient

Namespace Global.melralin.solutions.globals

    ''' <summary>
    ''' The program's shared values: its SQL Server connection and the CDC Race and Ethnicity codes
    ''' (code system 2.16.840.1.113883.6.238) for the display names the documents use.
    ''' </summary>
    Public Module swglobals

        ''' <summary>
        ''' A module field, so every caller shares this one connection object and its open or closed
        ''' state; it is built from the QRDAConnectionString setting.
        ''' </summary>
        Public gDBConnection1 As New SqlConnection(Global.melralin.solutions.chirowrite.qrdabuilder.My.Settings.QRDAConnectionString)

        ''' <summary>
        ''' Only the two exact display names map to codes. Any other text, Nothing or a different
        ''' spelling, falls through to the empty string rather than an error.
        ''' </summary>
        Public Function getEthnicCode(ByVal sEthnicity As String) As String
            Select Case sEthnicity
                Case "Hispanic or Latino"
                    Return "2135-2"
                Case "Not Hispanic or Latino"
                    Return "2186-5"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Works like getEthnicCode: six exact display names map to codes (for example "White"
        ''' gives "2106-3"), and anything else gives the empty string.
        ''' </summary>
        Public Function getRaceCode(ByVal sRace As String) As String
            Select Case sRace
                Case "American Indian or Alaska Native"
                    Return "1002-5"
                Case "Asian"
                    Return "2028-9"
                Case "Black or African American"
                    Return "2054-5"
                Case "Native Hawaiian or Other Pacific Islander"
                    Return "2076-8"
                Case "White"
                    Return "2106-3"
                Case "Other Race"
                    Return "2131-1"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Nothing and DBNull both become the empty string instead of failing later, and any other
        ''' value uses its own ToString.
        ''' </summary>
        Public Function sNullToEmpty(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString
        End Function

    End Module

End Namespace
