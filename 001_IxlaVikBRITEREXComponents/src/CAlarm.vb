' Holds one alarm record: its folder, category and colour IDs, its text, dates and status, and its
' linked notification, recurrence and attachment objects. Each setter for a scalar field raises a
' shared dirty flag only when the value actually changes. IsModified combines that flag with the
' children's own flags, and ResetFlags clears all of them together. GetValuesFromRS loads the
' fields from a late-bound record by their ALA_ column names. It writes the fields directly, so
' loading never raises the dirty flag.
Option Strict Off
Option Explicit On 

#Region "Imports directives"
Imports System.Data.OleDb
#End Region

Public Class CAlarm
	Inherits CAMFItem
	
	#Region "Variables declaration"
	''' <summary>
	''' This is only the alarm's own dirty flag; the child objects keep separate flags, and
	''' IsModified merges them.
	''' </summary>
	Dim m_Modified As Boolean
	Dim m_FolderID As Long
	Dim m_CategoryID As Long
	Dim m_RecurrenceID As Long
	Dim m_NotificationID As Long
	Dim m_AttachementID As Long
	Dim m_Text As String
	Dim m_StartDate As Date
	Dim m_DateLastUpdate As Date
	Dim m_Reminder As Integer
	Dim m_ReminderDate As Date
	Dim m_Status As Integer
	Dim m_Notification As CNotification
	Dim m_Recurrence As CRecurrence
	Dim m_Attachement As CAttachement
	Dim m_ColorCodingID As Long
	#End Region
	
	#Region "Constructor"
	Public Sub New()
		Me.m_Modified = False
		Me.m_FolderID = 0
		' -1 marks CategoryID, Reminder and ColorCodingID as unset, while the other IDs start at
		' 0.
		Me.m_CategoryID = -1
		Me.m_RecurrenceID = 0
		Me.m_NotificationID = 0
		Me.m_AttachementID = 0
		Me.m_Text = ""
		' All three dates start at Now, which works with the "today on a new item" rule in the
		' date setters below.
		Me.m_StartDate = Now
		Me.m_DateLastUpdate = Now
		Me.m_Reminder = -1
		Me.m_ReminderDate = Now
		Me.m_Status = 0
		' The children are created here, but their setters accept Nothing, so IsModified and
		' ResetFlags still check each one for Nothing.
		Me.m_Notification = New CNotification
		Me.m_Recurrence = New CRecurrence
		Me.m_Attachement = New CAttachement
		Me.m_ColorCodingID = -1
	End Sub
	#End Region
	
	#Region "Public Properties"
	
	Public Property Attachement As CAttachement
		Get
			Attachement = Me.m_Attachement
		End Get
		Set(ByVal Value As CAttachement)
			Me.m_Attachement = Value
		End Set
	End Property
	
	Public Property Recurrence As CRecurrence
		Get
			Recurrence = Me.m_Recurrence
		End Get
		Set(ByVal Value As CRecurrence)
			Me.m_Recurrence = Value
		End Set
	End Property
	
	Public Property Notification As CNotification
		Get
			Notification = Me.m_Notification
		End Get
		Set(ByVal Value As CNotification)
			Me.m_Notification = Value
		End Set
	End Property
	
	''' <summary>
	''' The field is Long but the property is Integer, so only values in Integer range read
	''' back.
	''' </summary>
	Public Property FolderID() As Integer
		Get
			FolderID = Me.m_FolderID
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_FolderID Then
				Me.m_FolderID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property CategoryID() As Integer
		Get
			CategoryID = Me.m_CategoryID
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_CategoryID Then
				Me.m_CategoryID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property NotificationID() As Integer
		Get
			NotificationID = Me.m_NotificationID
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_NotificationID Then
				Me.m_NotificationID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property RecurrenceID() As Integer
		Get
			RecurrenceID = Me.m_RecurrenceID
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_RecurrenceID Then
				Me.m_RecurrenceID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property AttachementID() As Integer
		Get
			AttachementID = Me.m_AttachementID
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_AttachementID Then
				Me.m_AttachementID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property Text() As String
		Get
			Text = Me.m_Text
		End Get
		Set(ByVal Value As String)
			' With Option Strict Off, VB string comparison treats Nothing and "" as equal, so
			' changing between them does not mark the alarm modified.
			If Value <> Me.m_Text Then
				Me.m_Text = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property ReminderDate() As Date
		Get
			ReminderDate = Me.m_ReminderDate
		End Get
		Set(ByVal Value As Date)
			If Value <> Me.m_ReminderDate Then
				' The flag is suppressed only when the alarm is new (ID 0) and the new value falls
				' on today's date. For example, setting a new alarm's reminder to today at 14:00
				' stores it without dirtying the alarm, but setting it to tomorrow marks it
				' modified.
				If Not (Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0) Then Me.m_Modified = True
			End If
			' The value is stored even when the flag is suppressed, unlike the other setters,
			' which skip equal values entirely.
			Me.m_ReminderDate = Value
		End Set
	End Property
	
	Public Property Reminder() As Integer
		Get
			Reminder = Me.m_Reminder
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_Reminder Then
				Me.m_Reminder = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property Status() As Integer
		Get
			Status = Me.m_Status
		End Get
		Set(ByVal Value As Integer)
			If Value <> Me.m_Status Then
				Me.m_Status = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	
	Public Property StartDate() As Date
		Get
			StartDate = Me.m_StartDate
		End Get
		Set(ByVal Value As Date)
			If Value <> Me.m_StartDate Then
				' This follows the same new-item, today-only suppression rule as ReminderDate.
				If Not (Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0) Then Me.m_Modified = True
			End If
			Me.m_StartDate = Value
		End Set
	End Property
	
	Public Property DateLastUpdate() As Date
		Get
			DateLastUpdate = Me.m_DateLastUpdate
		End Get
		Set(ByVal Value As Date)
			If Value <> Me.m_DateLastUpdate Then
				If Not (Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0) Then Me.m_Modified = True
			End If
			Me.m_DateLastUpdate = Value
		End Set
	End Property
	
	Public Property IsModified() As Boolean
		Get
			' If any child reports changes, the result is True, whatever the alarm's own flag
			' says.
			If Me.m_Attachement IsNot Nothing Then
				If Me.m_Attachement.IsModified() Then Return True
			End If
			If Me.m_Notification IsNot Nothing Then
				If Me.m_Notification.IsModified Then Return True
			End If
			If Me.m_Recurrence IsNot Nothing Then
				If Me.m_Recurrence.IsModified Then Return True
			End If
			Return Me.m_Modified
		End Get
		Set(ByVal Value As Boolean)
			' Setting this touches only the alarm's own flag. Assigning False can still read back
			' True if a child is modified, so use ResetFlags to clear everything.
			Me.m_Modified = Value
		End Set
	End Property
	
	Public ReadOnly Property IsNew() As Boolean
		Get
			' An ID of 0 is treated as not yet stored; GetValuesFromRS replaces it with ALA_ID.
			If Me.ID = 0 Then Return True Else Return False
		End Get
	End Property
	
	Public Property ColorCodingID() As Long
		Get
			ColorCodingID = Me.m_ColorCodingID
		End Get
		Set(ByVal Value As Long)
			If Value <> Me.m_ColorCodingID Then
				Me.m_ColorCodingID = Value
				Me.m_Modified = True
			End If
		End Set
	End Property
	#End Region
	
	#Region "Public functions"
	''' <summary>
	''' Clears the alarm's flag and the flag of each child that exists, so IsModified reads False
	''' until something changes again.
	''' </summary>
	Public Sub ResetFlags()
		Me.m_Modified = False
		If Not Me.m_Attachement Is Nothing Then Me.m_Attachement.ResetFlags()
		If Not Me.m_Recurrence Is Nothing Then Me.m_Recurrence.ResetFlags()
		If Not Me.m_Notification Is Nothing Then Me.m_Notification.ResetFlags()
	End Sub
	
	''' <summary>
	''' Only the child IDs are read here; the Notification, Recurrence and Attachement objects keep
	''' whatever they held before.
	''' </summary>
	Public Sub GetValuesFromRS(ByRef Rs As Object)
		Try
			With Rs
				' Each column has its own Try. A missing column or a value that cannot convert,
				' such as DBNull into a numeric field, leaves that field unchanged, and the
				' remaining columns are still read.
				Try
					Me.ID = .Item("ALA_ID")
				Catch ex As Exception
				End Try
				Try
					Me.m_FolderID = .Item("ALA_FolderID")
				Catch ex As Exception
				End Try
				Try
					Me.m_CategoryID = .Item("ALA_CategoryID")
				Catch ex As Exception
				End Try
				Try
					Me.m_NotificationID = .Item("ALA_NotificationID")
				Catch ex As Exception
				End Try
				Try
					Me.m_RecurrenceID = .Item("ALA_RecurrenceID")
				Catch ex As Exception
				End Try
				Try
					Me.m_AttachementID = .Item("ALA_AttachementID")
				Catch ex As Exception
				End Try
				Try
					Me.m_Text = .Item("ALA_Text")
				Catch ex As Exception
				End Try
				Try
					Me.m_StartDate = .Item("ALA_StartDate")
				Catch ex As Exception
				End Try
				Try
					Me.m_Reminder = .Item("ALA_Reminder")
				Catch ex As Exception
				End Try
				Try
					Me.m_ReminderDate = .Item("ALA_ReminderDate")
				Catch ex As Exception
				End Try
				Try
					Me.m_Status = .Item("ALA_Status")
				Catch ex As Exception
				End Try
				Try
					Me.m_DateLastUpdate = .Item("ALA_DateLastUpdate")
				Catch ex As Exception
				End Try
				Try
					Me.m_ColorCodingID = .Item("ALA_ColorCodingID")
				Catch ex As Exception
				End Try
			End With
		Catch ex As Exception
			' The inner catches absorb per-column errors, so this rewraps only failures outside
			' them, adding the class and method name to the message.
			Throw New Exception("CAlarm GetValuesFromRS: " & ex.Message)
		End Try
	End Sub
	#End Region
	
End Class
