Option Strict Off
Option Explicit On 

Public Class CUser
	Inherits CAMFItem

	'Items required & specific to THIS class
	Private m_Modified As Boolean
	Private m_Name As String
	Private m_Password As String
	Private m_FullName As String
	Private m_Email As String
	Private m_Rights As Integer
	Private m_DateLastUpdate As Date
	Private m_CreationDate As Date

	Public Sub New()
		m_Modified = False
		m_Name = ""
		m_Password = ""
		m_FullName = ""
		m_Email = ""
		' Default of 4 sets only the viewer bit, so a new user is Read only.
		m_Rights = 4
		m_DateLastUpdate = Now
		m_CreationDate = Now
	End Sub

	Public Property Name() As String
		Get
			Name = m_Name
		End Get
		Set(ByVal sName As String)
			' Only a real change sets the flag; reassigning the same value, or Nothing over an
			' empty string, leaves IsModified False.
			If sName <> m_Name Then
				m_Name = sName
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Password() As String
		Get
			Password = m_Password
		End Get
		Set(ByVal sPassword As String)
			If sPassword <> m_Password Then
				m_Password = sPassword
				m_Modified = True
			End If
		End Set
	End Property

	Public Property FullName() As String
		Get
			FullName = m_FullName
		End Get
		Set(ByVal sFullName As String)
			If sFullName <> m_FullName Then
				m_FullName = sFullName
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Rights() As Integer
		Get
			Rights = m_Rights
		End Get
		Set(ByVal nRights As Integer)
			If nRights <> m_Rights Then
				m_Rights = nRights
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Email() As String
		Get
			Email = m_Email
		End Get
		Set(ByVal sMail As String)
			If sMail <> m_Email Then
				m_Email = sMail
				m_Modified = True
			End If
		End Set
	End Property

	Public Property DateLastUpdate() As Date
		Get
			DateLastUpdate = m_DateLastUpdate
		End Get
		Set(ByVal dDate As Date)
			If dDate <> m_DateLastUpdate Then
				m_DateLastUpdate = dDate
				m_Modified = True
			End If
		End Set
	End Property

	Public Property CreationDate() As Date
		Get
			CreationDate = m_CreationDate
		End Get
		Set(ByVal dDate As Date)
			If dDate <> m_CreationDate Then
				m_CreationDate = dDate
				m_Modified = True
			End If
		End Set
	End Property

	Public ReadOnly Property IsNew() As Boolean
		Get
			' An ID of 0 means not yet stored; GetValuesFromRS leaves ID untouched when USR_ID
			' is missing.
			If ID = 0 Then
				IsNew = True
			Else
				IsNew = False
			End If
		End Get
	End Property

	Public ReadOnly Property IsModified() As Boolean
		Get
			IsModified = m_Modified
		End Get
	End Property

	Public ReadOnly Property IsAdministrator() As Boolean
		Get
			' Rights is a bit mask: 1 administrator, 2 data editor, 4 data viewer. For example
			' 6 gives editor and viewer but not administrator.
			IsAdministrator = ((m_Rights And USR_RIGHTS_ADMINISTRATOR) <> 0)
		End Get
	End Property

	Public ReadOnly Property IsDataEditor() As Boolean
		Get
			IsDataEditor = ((m_Rights And USR_RIGHTS_DATAEDIT) <> 0)
		End Get
	End Property

	Public ReadOnly Property IsDataViewer() As Boolean
		Get
			IsDataViewer = ((m_Rights And USR_RIGHTS_DATAVIEW) <> 0)
		End Get
	End Property

	''' <summary>
	''' The highest privilege wins; a value with none of bits 1, 2 or 4 set, such as 0 or 8,
	''' returns Nothing.
	''' </summary>
	Public ReadOnly Property UserType() As String
		Get
			If (IsAdministrator) Then
				UserType = "Full/Read/Write"
			ElseIf (IsDataEditor) Then
				UserType = "Read/Write"
			ElseIf (IsDataViewer) Then
				UserType = "Read only"
			End If
		End Get
	End Property

	Public Sub ResetFlags()
		m_Modified = False
	End Sub

	' Get Values from RecordSet
	Public Sub GetValuesFromRS(ByRef oReader As Object)

		' This item is based on extended class of CAMFItem
		' It uses the CAMFItem property ID to keep track of the
		' Primary Key (USR_ID) (as defined in CAMFItem class)

		Try
			With oReader
				' Each field has its own Try, so a missing or unconvertible column keeps its
				' current value and the remaining fields still load.
				Try
					ID = .Item("USR_ID")
				Catch ex As Exception
					'Ignore if ID is not found in the RecordSet - must be a new user
					'This is not considered an error
				End Try
				Try
					m_Name = NVL(.Item("USR_Name"), "")
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_Password = NVL(.Item("USR_Password"), "")
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_FullName = NVL(.Item("USR_FullName"), "")
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_Rights = NVL(.Item("USR_Rights"), 4)
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_Email = NVL(.Item("USR_Email"), "")
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_DateLastUpdate = NVL(.Item("USR_DateLastUpdated"), Now)
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
				Try
					m_CreationDate = NVL(.Item("USR_CreationDate"), Now)
				Catch ex As Exception
					'Ignore if the field is not found in the RecordSet
					'This is not considered an error
				End Try
			End With
			' Fields are set directly, bypassing the setters, and the flag is cleared, so a
			' loaded user reports unmodified even if it was changed before the load.
			m_Modified = False    'Reset Modified flag so that object can be saved as "original"
		Catch ex As Exception
			Throw New Exception("CUser GetValuesFromRS: " & ex.Message)
		End Try
	End Sub
End Class
