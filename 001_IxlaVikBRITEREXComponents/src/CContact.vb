' Holds one contact's personal, home, work and free-form details in memory, loads them from a data
' row and tracks whether anything has changed since loading. GetValuesFromRS fills the private
' fields straight from named CNT_ columns, one column at a time, and then clears the change flag,
' so a freshly loaded contact reads as unmodified. After that, nearly every property setter
' compares the incoming value with the stored one and raises the shared m_Modified flag only on a
' real change. Callers read that flag through IsModified and clear it with ResetFlags or by
' setting IsModified. Whether the contact counts as new depends only on the inherited ID being
' zero.
Imports System.Drawing.Imaging
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel


''' <summary>
''' Derives from CAMFItem, which supplies the ID property that IsNew, the date setters and
''' GetValuesFromRS all use.
''' </summary>
Public Class CContact : Inherits CAMFItem
	''' <summary>
	''' Shared change flag: raised by the setters when a value actually differs, and cleared at the
	''' end of GetValuesFromRS, by ResetFlags or through the IsModified setter.
	''' </summary>
	Private m_Modified As Boolean = False
	Private m_New As Boolean = True
	Private m_FolderID As Integer = 0
	''' <summary>
	''' Starts at -1, unlike FolderID and ContactListID which start at 0, until a value is assigned
	''' or loaded from CNT_CategoryID.
	''' </summary>
	Private m_CategoryID As Integer = -1
	Private m_FirstName As String = ""
	Private m_LastName As String = ""
	Private m_MI As String = ""
	Private m_Suffix As String = ""
	Private m_Dear As String = ""
	Private m_Address As String = ""
	Private m_City As String = ""
	Private m_State As String = ""
	Private m_Country As String = ""
	Private m_PostalCode As String = ""
	Private m_Region As String = ""
	Private m_Phone As String = ""
	Private m_MobilePhone As String = ""
	Private m_Email As String = ""
       Private m_URL As String = ""
       Private m_JobTitle As String = ""
	''' <summary>
	''' Unset dates hold Date.FromOADate(0), the OLE Automation zero date, because Date is a value
	''' type and cannot be Nothing here.
	''' </summary>
	Private m_BirthDate As Date = Date.FromOADate(0)
	Private m_Anniversary As Date = Date.FromOADate(0)
	Private m_Company As String = ""
	Private m_WorkAddress As String = ""
	Private m_WorkCity As String = ""
	Private m_WorkState As String = ""
	Private m_WorkCountry As String = ""
	Private m_WorkPostalCode As String = ""
	Private m_WorkRegion As String = ""
	Private m_WorkPhone As String = ""
	Private m_WorkExtension As String = ""
	Private m_WorkFax As String = ""
	Private m_WorkEmail As String = ""
	Private m_WorkURL As String = ""
       Private m_WorkOffice As String = ""
	Private m_WorkDepartment As String = ""
       Private m_Profession As String = ""
       Private m_AssistantName As String = ""
	Private m_LastMeetingDate As Date = Date.FromOADate(0)
	Private m_ReferredBy As String = ""
	Private m_Notes As String = ""
	Private m_CustomField1 As String = ""
	Private m_CustomField2 As String = ""
	''' <summary>
	''' Initialised to the current date and time when the object is constructed, so a new contact
	''' carries that moment until a setter or a loaded CNT_DateLastUpdate replaces it.
	''' </summary>
	Private m_DateLastUpdate As Date = Now()
	''' <summary>
	''' No initialiser, so it starts as DP_HOME, the enum's zero value.
	''' </summary>
	Private m_DefaultPhone As DEFAULTPHONE
	''' <summary>
	''' Raw image bytes, Nothing until assigned or loaded; the setters compare the array reference,
	''' not its contents.
	''' </summary>
	Private m_Photo1() As Byte
	Private m_Photo2() As Byte
	''' <summary>
	''' No initialiser, so it starts at 0, which is also the fallback passed to NVL when
	''' CNT_ContactListID is read.
	''' </summary>
	Private m_ContactListID As Integer
	Private m_ColorCodingID As Long = - 1

	''' <summary>
	''' Members take the values 0 to 3 in declaration order, and GetValuesFromRS converts
	''' CNT_DefaultPhone by that number, so reordering members changes how stored values are read.
	''' </summary>
	Public Enum DEFAULTPHONE
		DP_HOME
		DP_MOBILE
		DP_WORK
		DP_WORKPLUSEXT
	End Enum

	Public Property FolderID() As Integer
		Get
			Return m_FolderID
		End Get
		Set(ByVal Value As Integer)
			' Unlike the other setters, this one neither compares nor raises m_Modified, so
			' changing only the folder leaves IsModified as it was.
			m_FolderID = Value
		End Set
	End Property

	Public Property CategoryID() As Integer
		Get
			Return m_CategoryID
		End Get
		Set(ByVal Value As Integer)
			' Pattern shared by the setters below: assign and flag only when the value really
			' differs, so writing back the same value leaves the contact unmodified.
			If Value <> m_CategoryID Then
				m_CategoryID = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public ReadOnly Property FullName() As String
		Get
			Dim s As String
			' Joins last and first names with ", " only when both are present, then appends the
			' initial with a period and the suffix. For example Last "Doe", First "Jane", MI "Q",
			' Suffix "Jr" gives "Doe, Jane Q. Jr", while only First "Jane" gives "Jane".
			s = m_LastName & IIf(m_LastName <> "" And m_FirstName <> "", ", ", "") & m_FirstName
			If m_MI <> "" Then s = s & " " & m_MI & "."
			If m_Suffix <> "" Then s = s & " " & m_Suffix

			FullName = s
		End Get
	End Property

	Public Property FirstName() As String
		Get
			Return m_FirstName
		End Get
		Set(ByVal Value As String)
			' VB string comparison treats Nothing and "" as equal, so assigning Nothing to a field
			' that holds "" neither stores it nor flags a change.
			If Value <> m_FirstName Then
				m_FirstName = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property LastName() As String
		Get
			Return m_LastName
		End Get
		Set(ByVal Value As String)
			If Value <> m_LastName Then
				m_LastName = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property MI() As String
		Get
			Return m_MI
		End Get
		Set(ByVal Value As String)
			If Value <> m_MI Then
				m_MI = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Suffix() As String
		Get
			Return m_Suffix
		End Get
		Set(ByVal Value As String)
			If Value <> m_Suffix Then
				m_Suffix = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Dear() As String
		Get
			Return m_Dear
		End Get
		Set(ByVal Value As String)
			If Value <> m_Dear Then
				m_Dear = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Address() As String
		Get
			Return m_Address
		End Get
		Set(ByVal Value As String)
			If Value <> m_Address Then
				m_Address = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property City() As String
		Get
			Return m_City
		End Get
		Set(ByVal Value As String)
			If Value <> m_City Then
				m_City = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property State() As String
		Get
			Return m_State
		End Get
		Set(ByVal Value As String)
			If Value <> m_State Then
				m_State = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Country() As String
		Get
			Return m_Country
		End Get
		Set(ByVal Value As String)
			If Value <> m_Country Then
				m_Country = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property PostalCode() As String
		Get
			Return m_PostalCode
		End Get
		Set(ByVal Value As String)
			If Value <> m_PostalCode Then
				m_PostalCode = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Region() As String
		Get
			Return m_Region
		End Get
		Set(ByVal Value As String)
			If Value <> m_Region Then
				m_Region = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Phone() As String
		Get
			Return m_Phone
		End Get
		Set(ByVal Value As String)
			If Value <> m_Phone Then
				m_Phone = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property MobilePhone() As String
		Get
			Return m_MobilePhone
		End Get
		Set(ByVal Value As String)
			If Value <> m_MobilePhone Then
				m_MobilePhone = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Email() As String
		Get
			Return m_Email
		End Get
		Set(ByVal Value As String)
			If Value <> m_Email Then
				m_Email = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property URL() As String
		Get
			Return m_URL
		End Get
		Set(ByVal Value As String)
			If Value <> m_URL Then
				m_URL = Value
				m_Modified = True
			End If
		End Set
	End Property

       Public Property JobTitle() As String
           Get
               Return m_JobTitle
           End Get
           Set(ByVal Value As String)
               If Value <> m_JobTitle Then
                   m_JobTitle = Value
                   m_Modified = True
               End If
           End Set
       End Property

	Public Property BirthDate() As Date
		Get
			Return m_BirthDate
		End Get
		Set(ByVal Value As Date)
			' The value is always stored, but the flag is raised only when it differs and either
			' the contact already has a nonzero ID or the new value falls on a day other than
			' today. For example, on a new contact with ID 0, setting BirthDate to any time today
			' stores it silently, while setting it to yesterday raises m_Modified.
			If Value <> m_BirthDate Then
				'Hack
				If Value.ToShortDateString <> Now.ToShortDateString Or Me.ID <> 0 Then
					m_Modified = True
				End If
			End If
			' Assigned outside the If, so a change that was not flagged is still kept.
			m_BirthDate = Value
		End Set
	End Property

	Public Property Anniversary() As Date
		Get
			Return m_Anniversary
		End Get
		Set(ByVal Value As Date)
			' Same rule as BirthDate: on a contact whose ID is 0, a value falling on today's date
			' is stored without raising the flag.
			If Value <> m_Anniversary Then
				'Hack
				If Value.ToShortDateString <> Now.ToShortDateString Or Me.ID <> 0 Then
					m_Modified = True
				End If
			End If
			m_Anniversary = Value
		End Set
	End Property

	Public Property Company() As String
		Get
			Return m_Company
		End Get
		Set(ByVal Value As String)
			If Value <> m_Company Then
				m_Company = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkAddress() As String
		Get
			Return m_WorkAddress
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkAddress Then
				m_WorkAddress = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkCity() As String
		Get
			Return m_WorkCity
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkCity Then
				m_WorkCity = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkCountry() As String
		Get
			Return m_WorkCountry
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkCountry Then
				m_WorkCountry = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkState() As String
		Get
			Return m_WorkState
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkState Then
				m_WorkState = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkPostalCode() As String
		Get
			Return m_WorkPostalCode
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkPostalCode Then
				m_WorkPostalCode = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkRegion() As String
		Get
			Return m_WorkRegion
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkRegion Then
				m_WorkRegion = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkPhone() As String
		Get
			Return m_WorkPhone
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkPhone Then
				m_WorkPhone = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkExtension() As String
		Get
			Return m_WorkExtension
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkExtension Then
				m_WorkExtension = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkFax() As String
		Get
			Return m_WorkFax
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkFax Then
				m_WorkFax = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkEmail() As String
		Get
			Return m_WorkEmail
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkEmail Then
				m_WorkEmail = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property WorkURL() As String
		Get
			Return m_WorkURL
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkURL Then
				m_WorkURL = Value
				m_Modified = True
			End If
		End Set
	End Property

       Public Property WorkOffice() As String
           Get
               Return m_WorkOffice
           End Get
           Set(ByVal Value As String)
               If Value <> m_WorkOffice Then
                   m_WorkOffice = Value
                   m_Modified = True
               End If
           End Set
       End Property

	Public Property WorkDepartment() As String
		Get
			Return m_WorkDepartment
		End Get
		Set(ByVal Value As String)
			If Value <> m_WorkDepartment Then
				m_WorkDepartment = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Profession() As String
		Get
			Return m_Profession
		End Get
		Set(ByVal Value As String)
			If Value <> m_Profession Then
				m_Profession = Value
				m_Modified = True
			End If
		End Set
	End Property
       Public Property AssistantName() As String
           Get
               Return m_AssistantName
           End Get
           Set(ByVal Value As String)
               If Value <> m_AssistantName Then
                   m_AssistantName = Value
                   m_Modified = True
               End If
           End Set
       End Property

	Public Property LastmeetingDate() As Date
		Get
			Return m_LastMeetingDate
		End Get
		Set(ByVal Value As Date)
			' Same rule as BirthDate; the comparison uses the short date strings of the current
			' culture, so only the day matters, not the time.
			If Value <> m_LastMeetingDate Then
				'Hack
				If Value.ToShortDateString <> Now.ToShortDateString Or Me.ID <> 0 Then
					m_Modified = True
				End If
			End If
			m_LastMeetingDate = Value
		End Set
	End Property

	Public Property ReferredBy() As String
		Get
			Return m_ReferredBy
		End Get
		Set(ByVal Value As String)
			If Value <> m_ReferredBy Then
				m_ReferredBy = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Notes() As String
		Get
			Return m_Notes
		End Get
		Set(ByVal Value As String)
			If Value <> m_Notes Then
				m_Notes = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property CustomField1() As String
		Get
			Return m_CustomField1
		End Get
		Set(ByVal Value As String)
			If Value <> m_CustomField1 Then
				m_CustomField1 = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property CustomField2() As String
		Get
			Return m_CustomField2
		End Get
		Set(ByVal Value As String)
			If Value <> m_CustomField2 Then
				m_CustomField2 = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property DateLastUpdate() As Date
		Get
			Return m_DateLastUpdate
		End Get
		Set(ByVal Value As Date)
			' Same rule as BirthDate, so stamping a new contact with Now does not by itself make
			' it modified, whereas the same stamp on a contact with a nonzero ID does.
			If Value <> m_DateLastUpdate Then
				'Hack
				If Value.ToShortDateString <> Now.ToShortDateString Or Me.ID <> 0 Then
					m_Modified = True
				End If
			End If
			m_DateLastUpdate = Value
		End Set
	End Property

	Public Property DefaultPhoneNo() As DEFAULTPHONE
		Get
			Return m_DefaultPhone
		End Get
		Set(ByVal Value As DEFAULTPHONE)
			' Compares the enum's underlying numbers, so assigning DP_HOME to a contact that never
			' had a default set is no change.
			If Value <> m_DefaultPhone Then
				m_DefaultPhone = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property IsModified() As Boolean
		Get
			Return m_Modified
		End Get
		Set(ByVal Value As Boolean)
			' Sets the flag directly with no comparison, letting callers force a contact modified
			' or mark it unmodified.
			m_Modified = Value
		End Set
	End Property

	Public ReadOnly Property IsNew() As Boolean
		Get
			' Depends only on the inherited ID, so a contact becomes not-new as soon as
			' GetValuesFromRS or a caller gives it a nonzero ID.
			If Me.ID = 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Public Property Photo1() As Byte()
		Get
			Return m_Photo1
		End Get
		Set(ByVal Value As Byte())
			' Reference comparison: assigning a different array with identical bytes still flags a
			' change, while editing the current array in place and assigning it back does not.
			If Value IsNot m_Photo1 Then
				m_Photo1 = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property Photo2() As Byte()
		Get
			Return m_Photo2
		End Get
		Set(ByVal Value As Byte())
			If Value IsNot m_Photo2 Then
				m_Photo2 = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property ContactListID() As Integer
		Get
			Return m_ContactListID
		End Get
		Set(ByVal Value As Integer)
			' Integer comparison, so reassigning the current list number, including the default 0,
			' does not flag a change.
			If Value <> m_ContactListID Then
				m_ContactListID = Value
				m_Modified = True
			End If
		End Set
	End Property

	Public Property ColorCodingID() As Long
		Get
			Return m_ColorCodingID
		End Get
		Set(ByVal Value As Long)
			' Long comparison against the -1 start value, so assigning -1 to a new contact is no
			' change.
			If Value <> m_ColorCodingID Then
				m_ColorCodingID = Value
				m_Modified = True
			End If
		End Set
	End Property

''' <summary>
''' Clears only the change flag; ID and all field values are left as they are.
''' </summary>
Public Sub ResetFlags()
	m_Modified = False
End Sub


       ''' <summary>
       ''' oReader is late-bound, so any object whose Item accepts a column name works. Each column
       ''' is read in its own Try, so a missing column or a failed conversion leaves that field at
       ''' its current value and loading moves on to the next one.
       ''' </summary>
       Public Sub GetValuesFromRS(ByRef oReader As Object)

           Try


               Try
                   ' Goes through the inherited ID property, so a nonzero CNT_ID makes IsNew
                   ' return False.
                   ID = oReader.Item("CNT_ID")
               Catch ex As Exception

               End Try

               Try
                   ' Fields are written directly instead of through the setters, so loading skips
                   ' the change checks and the today-date rule.
                   m_FolderID = oReader.Item("CNT_FolderID")
               Catch ex As Exception

               End Try

               Try
                   m_CategoryID = oReader.Item("CNT_CategoryID")
               Catch ex As Exception

               End Try

               Try
                   ' A DBNull in a string column fails the conversion to String and is swallowed
                   ' here, leaving the default "" or whatever the field held before.
                   m_FirstName = oReader.Item("CNT_FirstName")
               Catch ex As Exception

               End Try


               Try
                   m_LastName = oReader.Item("CNT_LastName")
               Catch ex As Exception

               End Try

               Try
                   m_MI = oReader.Item("CNT_MI")
               Catch ex As Exception

               End Try


               Try
                   m_Suffix = oReader.Item("CNT_Suffix")
               Catch ex As Exception

               End Try


               Try
                   m_Dear = oReader.Item("CNT_Dear")
               Catch ex As Exception

               End Try


               Try
                   m_Address = oReader.Item("CNT_Address")
               Catch ex As Exception

               End Try

               Try
                   m_City = oReader.Item("CNT_City")
               Catch ex As Exception

               End Try

               Try
                   m_State = oReader.Item("CNT_State")
               Catch ex As Exception

               End Try

               Try
                   m_Country = oReader.Item("CNT_Country")
               Catch ex As Exception

               End Try

               Try
                   m_PostalCode = oReader.Item("CNT_PostalCode")
               Catch ex As Exception

               End Try

               Try
                   m_Region = oReader.Item("CNT_Region")
               Catch ex As Exception

               End Try

               Try
                   m_Phone = oReader.Item("CNT_Phone")
               Catch ex As Exception

               End Try

               Try
                   m_MobilePhone = oReader.Item("CNT_MobilePhone")
               Catch ex As Exception

               End Try

               Try
                   m_Email = oReader.Item("CNT_Email")
               Catch ex As Exception

               End Try

               Try
                   m_URL = oReader.Item("CNT_URL")
               Catch ex As Exception

               End Try

               Try
                   m_JobTitle = oReader.Item("CNT_JobTitle")
               Catch ex As Exception

               End Try

               Try
                   ' A null or unreadable date column keeps the field's current value, which is
                   ' the OLE zero date on a newly constructed contact.
                   m_BirthDate = oReader.Item("CNT_BirthDate")
               Catch ex As Exception

               End Try

               Try
                   m_Anniversary = oReader.Item("CNT_Anniversary")
               Catch ex As Exception

               End Try

               Try
                   m_Company = oReader.Item("CNT_Company")
               Catch ex As Exception

               End Try

               Try
                   m_WorkAddress = oReader.Item("CNT_WorkAddress")
               Catch ex As Exception

               End Try

               Try
                   m_WorkCity = oReader.Item("CNT_WorkCity")
               Catch ex As Exception

               End Try

               Try
                   m_WorkState = oReader.Item("CNT_WorkState")
               Catch ex As Exception

               End Try

               Try
                   m_WorkCountry = oReader.Item("CNT_WorkCountry")
               Catch ex As Exception

               End Try

               Try
                   m_WorkPostalCode = oReader.Item("CNT_WorkPostalCode")
               Catch ex As Exception

               End Try

               Try
                   m_WorkRegion = oReader.Item("CNT_WorkRegion")
               Catch ex As Exception

               End Try

               Try
                   m_WorkPhone = oReader.Item("CNT_WorkPhone")
               Catch ex As Exception

               End Try

               Try
                   m_WorkExtension = oReader.Item("CNT_WorkExtension")
               Catch ex As Exception

               End Try

               Try
                   m_WorkFax = oReader.Item("CNT_WorkFax")
               Catch ex As Exception

               End Try

               Try
                   m_WorkEmail = oReader.Item("CNT_WorkEmail")
               Catch ex As Exception

               End Try

               Try
                   m_WorkURL = oReader.Item("CNT_WorkURL")
               Catch ex As Exception

               End Try

               Try
                   m_WorkOffice = oReader.Item("CNT_WorkOffice")
               Catch ex As Exception

               End Try

               Try
                   m_WorkDepartment = oReader.Item("CNT_WorkDepartment")
               Catch ex As Exception

               End Try

               Try
                   m_Profession = oReader.Item("CNT_Profession")
               Catch ex As Exception

               End Try

               Try
                   m_AssistantName = oReader.Item("CNT_AssistantName")
               Catch ex As Exception

               End Try

               Try
                   m_LastMeetingDate = oReader.Item("CNT_LastMeetingDate")
               Catch ex As Exception

               End Try

               Try
                   m_ReferredBy = oReader.Item("CNT_ReferredBy")
               Catch ex As Exception

               End Try

               Try
                   ' Routed through NVL with "" as the fallback, unlike the other string columns,
                   ' which rely only on the surrounding Try.
                   m_Notes = NVL(oReader.Item("CNT_Notes"), "")
               Catch ex As Exception

               End Try

               Try
                   m_CustomField1 = oReader.Item("CNT_CustomField1")
               Catch ex As Exception

               End Try

               Try
                   m_CustomField2 = oReader.Item("CNT_CustomField2")
               Catch ex As Exception

               End Try

               Try
                   m_DateLastUpdate = oReader.Item("CNT_DateLastUpdate")
               Catch ex As Exception

               End Try

               Try
                   ' The loaded number is converted to DEFAULTPHONE without a range check, so a
                   ' value outside 0 to 3 is stored as an unnamed enum value.
                   m_DefaultPhone = oReader.Item("CNT_DefaultPhone")
               Catch ex As Exception

               End Try

               Try
                   ' Routed through NVL with Nothing as the fallback, so a photo column with no
                   ' data should end as Nothing.
                   m_Photo1 = NVL(oReader.Item("CNT_Image1"), Nothing)
               Catch ex As Exception

               End Try

               Try
                   m_Photo2 = NVL(oReader.Item("CNT_Image2"), Nothing)
               Catch ex As Exception

               End Try

               Try
                   ' Routed through NVL with 0 as the fallback, matching the field's default.
                   m_ContactListID = NVL(oReader.Item("CNT_ContactListID"), 0)
               Catch ex As Exception

               End Try

               Try
                   m_ColorCodingID = oReader.Item("CNT_ColorCodingID")
               Catch ex As Exception

               End Try


               ' Runs after every column has been tried, even when some failed, so loading never
               ' leaves the contact marked modified.
               m_New = False
               m_Modified = False
           Catch ex As Exception
               ' Any exception that escapes the per-column handlers is rethrown with this prefix
               ' added to its message.
               Throw New Exception("CContact GetValuesFromRS: " & ex.Message)
           End Try
       End Sub


	''' <summary>
	''' Maps a DEFAULTPHONE value to its display text. No return type is declared, so the result is
	''' an Object.
	''' </summary>
	Private Function DefaultPhoneName(ByVal phoneType As DEFAULTPHONE)
		' Untyped, so for a value outside the four cases it stays Nothing and the function returns
		' Nothing.
		Dim s

		Select Case phoneType
			Case DEFAULTPHONE.DP_HOME
				s = "Home"
			Case DEFAULTPHONE.DP_MOBILE
				s = "Mobile"
			Case DEFAULTPHONE.DP_WORKPLUSEXT
				s = "Work Plus Extension"
			Case DEFAULTPHONE.DP_WORK
				s = "Work"
		End Select

		DefaultPhoneName = s
	End Function
End Class
