Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic

Public Class Ctip
	Inherits CAMFItem
	
	'Items required & specific to THIS class
	Public tipID As Long
	Public tipTitle As String
	Public tipText As String
	
	' Get Values from RecordSet
	Public Sub GetValuesFromRS(ByRef oReader As Object)
		
		Try
			With oReader
				' Read without a null default, so a record with no ID raises an error instead
				' of loading.
				tipID = .Item("ID")
				tipTitle = NVL(.Item("tipTitle"), "")
				tipText = NVL(.Item("tipText"), "")
				MyBase.ID = tipID
			End With
			
		Catch ex As Exception
			'Pass the error up the stack
			Throw New Exception("Ctip GetValuesFromRS: " & ex.Message)
			
		End Try
		
	End Sub
End Class


Public Class Ctips
	Inherits CAMFCollection
	
	Private m_Session As CSession
	
	
	Public Sub New()
		MyBase.New()
		
		' A tips collection cannot exist without a session, so this constructor always fails.
		Throw New Exception("CTips New: Invalid constructor call - use Session object ")
		
	End Sub
	
	Public Sub New(ByRef oSession As CSession)
		MyBase.New()
		Try
			m_Session = oSession
			' Refuse a session that is not connected; LoadTips takes its connection and ADO
			' mode from it.
			If m_Session.IsUserConnected = False Then Throw New Exception("CTips New: User is not connected")
			
		Catch ex As Exception
			'Errors can be done at Form level.
			'Do not rise VB error here, just pass back the caught message to form level.
			Throw New Exception("CTips New: " & ex.Message)
			
		End Try
	End Sub
	
	'**********************************************
	' UTILITY FUNCTIONS
	'**********************************************
	' Load all tips in a parent class reference collection
	Public Function LoadTips() As Boolean
		
		Dim oTip As Ctip
		Dim oRS As Object
		Dim oCMD As CAMFADO.Command
		
		oCMD = New CAMFADO.Command(m_Session.AdoMode)
		Try
			oCMD.Connection = m_Session.Connect2Database
			oCMD.CommandText = "SELECT * FROM tips"
			
			oRS = oCMD.ExecuteReader
			'Loop through the RecordSet to rebuild collection
			Clear()  'Clear whatever is in the current collection
			With oRS
				Do While .Read
					oTip = New Ctip
					oTip.GetValuesFromRS(oRS)
					AddToCollection(oTip)
				Loop
			End With
			LoadTips = True
			oRS.Close()
			
		Catch ex As Exception
			LoadTips = False
			
			'Pass the error up the stack
			Throw New Exception("CTips LoadTips: " & ex.Message)
			
		Finally
			oCMD = Nothing
			
		End Try
		
	End Function
End Class
