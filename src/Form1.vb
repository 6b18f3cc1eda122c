' After a Yes/No confirmation, fills the form-level provider and admin-person structures and
' passes them to QDACreator.GenerateCatI, along with a date range and the measure list.
' GetProviderInfo runs first so the structures are populated before generation.
Imports CDAR2


Public Class Form1
	Dim ProviderId As Integer = 1
	Dim OfficeId As Integer
	Dim VisitId As Integer
	Dim aPatientProviderIds As New ArrayList()
	Dim aAdditionalProviders As New ArrayList()
    Dim patientObj As QDACreator.PatientObjStruct = New QDACreator.PatientObjStruct()
	Dim providerObj As QDACreator.ProviderObjStruct = New QDACreator.ProviderObjStruct()
	Dim adminPersonObj As QDACreator.AdminPersonObjStruct = New QDACreator.AdminPersonObjStruct()
	Dim aQMeasures As New ArrayList()
	
	
	Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
		' Answering No leaves every field untouched and generates nothing.
		Dim myresult = MessageBox.Show("Are you sure you would like to create a QDA Document?", "Validation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		If myresult = Windows.Forms.DialogResult.Yes Then
			GetProviderInfo()
			
			Dim audStartDt As String = ""
			Dim today As String
			audStartDt = "05/01/2012"
			' ToShortDateString follows the current culture, so this end date's format may differ
			' from the fixed start string.
			today = Date.Today.ToShortDateString
			Dim o As New QDACreator()
			o.GenerateCatI(audStartDt, today, providerObj, adminPersonObj, aQMeasures)
		Else
			Exit Sub
		End If
	End Sub
	
	''' <summary>
	''' ByRef lets the caller's variables receive the same start and end dates that Button1_Click
	''' builds.
	''' </summary>
	Private Sub SetOptions(ByRef StartDt As String, ByRef EndDt As String)
		StartDt = "05/01/2012"
		EndDt = Date.Today.ToShortDateString
		
	End Sub
	
	Private Sub GetMeasureSection()
		Dim QM As New QDACreator.QualityMeasureStats()
		
		' Each call appends another default stats object, and all of them reach GenerateCatI.
		aQMeasures.Add(QM)
	
	End Sub
	
	Private Sub GetProviderInfo()
		providerObj.ProviderID = "35"
		providerObj.Name = "Dr. Alex Morgan"
		providerObj.Phone1.Telephone = "555-555-0100"
		
		adminPersonObj.Title = "MA"
		adminPersonObj.FirstName = "Jordan"
		adminPersonObj.LastName = "Reed"
		
	End Sub
	
	
End Class
