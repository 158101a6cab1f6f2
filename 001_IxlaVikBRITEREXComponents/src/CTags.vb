' CTags reads rows from several lookup tables (states, countries, task statuses, payment methods,
' categories and types, contact lists) into CTag objects that each carry an ID and a name. Each
' query method gets a connection from the session given to the constructor and runs a
' CAMFADO.Command in that session's ADO mode. It reads the results through a late-bound reader
' object. The Load methods refill a collection, the Get methods return a single tag or Nothing,
' and AddCountry and AddState insert a row and then read back its generated key. Any failure is
' rethrown as a new Exception whose message starts with the class and method name.
Option Explicit On 

Imports IxlaVik.BRITEREXComponents.CAMFADO

Public Class CTags
Inherits CAMFCollection

	''' <summary>
	''' Supplies both the ADO mode and the database connection for every query, so it must be set
	''' before any other member is used.
	''' </summary>
	Private m_Session As CSession

	Public Sub New()
		' Throws on every call, so a CTags can only be created with a session and m_Session is
		' never left as Nothing by construction.
		Throw (New Exception("CTags New: Invalid constructor call - use Session object "))
	End Sub

	Public Sub New(ByRef oSession As CSession)
		m_Session = oSession
	End Sub

	''' <summary>
	''' Fills this collection with one CTag per lstStates row, using ST_ID as ID and ST_Name as
	''' Text. It returns True on success and never returns False, because every failure path throws
	''' instead.
	''' </summary>
	Public Function LoadStateTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstStates"
				' Declared as Object, so Read, Item and Close are bound at run time and a wrong
				' column name only shows up when the query runs.
				Dim RSTags As Object = .ExecuteReader()

				' Clearing happens only after ExecuteReader succeeds, so a failed query leaves the
				' previous contents in place.
				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					' A DBNull or non-numeric value cannot be converted here and surfaces as the
					' wrapped exception below.
					Tag.ID = CType(RSTags.Item("ST_ID"), Long)
					Tag.Text = CType(RSTags.Item("ST_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				' Only the message is carried over: the new exception has no inner exception, so
				' the original type and stack trace are not available to callers.
				Throw (New Exception("CTags LoadStateTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Works the same way as LoadStateTags, but over lstCountries with COU_ID and COU_Name.
	''' </summary>
	Public Function LoadCountryTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstCountries"
				Dim RSTags As Object = .ExecuteReader()

				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					Tag.ID = CType(RSTags.Item("COU_ID"), Long)
					Tag.Text = CType(RSTags.Item("COU_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadStateTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Returns a new, detached CTag for the given ID and leaves the collection untouched. The ID is
	''' written into the SQL text, so passing 5 produces "WHERE ST_ID=5".
	''' </summary>
	Public Function GetStateTag(ByVal lngStateID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstStates WHERE ST_ID=" & lngStateID
				Dim RSTags As Object = .ExecuteReader()

				' Only the first row is read; if no row matches, Read returns False and the result
				' is Nothing, which callers must check for.
				If RSTags.Read() Then
					GetStateTag = New CTag
					With GetStateTag
						.ID = CType(RSTags.Item("ST_ID"), Long)
						.Text = CType(RSTags.Item("ST_Name"), String)
					End With
				Else
					GetStateTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetStateTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Follows the same single-row lookup as GetStateTag, but against lstCountries.
	''' </summary>
	Public Function GetCountryTag(ByVal lngCountryID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstCountries WHERE COU_ID=" & lngCountryID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetCountryTag = New CTag
					With GetCountryTag
						.ID = CType(RSTags.Item("COU_ID"), Long)
						.Text = CType(RSTags.Item("COU_Name"), String)
					End With
				Else
					GetCountryTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetCountryTag: " & ex.Message))
			End Try
		End With
	End Function


	''' <summary>
	''' Replaces the contents of the list passed in with every row of lstTaskStatus.
	''' </summary>
	Public Function LoadTaskStatusList(ByRef udtStatusList As CTags) As Boolean
		' Works on the list passed in rather than on Me. Each row goes in through that list's Add,
		' so an Add failure reaches the caller as "CTags LoadTaskStatusList: CTags Add: ...".
		With New CAMFADO.Command(m_Session.AdoMode)

			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstTaskStatus"
				Dim RSStatusList As Object = .ExecuteReader()
				' As in the other loaders, the list is cleared only once the reader has opened.
				udtStatusList.Clear()
				Dim Tag As CTag
				While RSStatusList.Read()
					Tag = New CTag
					Tag.ID = CType(RSStatusList.Item("TS_ID"), Long)
					Tag.Text = CType(RSStatusList.Item("TS_Name"), String)
					udtStatusList.Add(Tag)
				End While

				'cleanup ADO objects
				RSStatusList.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadTaskStatusList: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Looks up one task status by its numeric TS_ID and returns Nothing when there is no match.
	''' </summary>
	Public Function GetStatusTag(ByVal lngStatusID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstTaskStatus WHERE TS_ID=" & lngStatusID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetStatusTag = New CTag
					With GetStatusTag
						.ID = CType(RSTags.Item("TS_ID"), Long)
						.Text = CType(RSTags.Item("TS_Name"), String)
					End With
				Else
					GetStatusTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetStatusTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Despite its name, this matches on TS_Name and returns the tag with its numeric ID. The text
	''' goes through the ? placeholder as a VarChar parameter, and if several rows share the name,
	''' only the first returned row is used.
	''' </summary>
	Public Function GetStatusIDTag(ByVal lngStatus As String) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstTaskStatus WHERE TS_Name=?"
				.Parameters.Add("Name", .GetAdoType(AMFADOType.briterexVarChar)).Value = lngStatus
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetStatusIDTag = New CTag
					With GetStatusIDTag
						.ID = CType(RSTags.Item("TS_ID"), Long)
						.Text = CType(RSTags.Item("TS_Name"), String)
					End With
				Else
					GetStatusIDTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetStatusIDTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Single-row lookup on lstPaymentMethod by PM_ID, returning Nothing when no row matches.
	''' </summary>
	Public Function GetPaymentMethodTag(ByVal PaymentMethodID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentMethod WHERE PM_ID=" & PaymentMethodID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetPaymentMethodTag = New CTag
					With GetPaymentMethodTag
						.ID = CType(RSTags.Item("PM_ID"), Long)
						.Text = CType(RSTags.Item("PM_Name"), String)
					End With
				Else
					GetPaymentMethodTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetPaymentMethodTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Single-row lookup on lstPaymentCategory by PC_ID, returning Nothing when no row matches.
	''' </summary>
	Public Function GetPaymentCategoryTag(ByVal PaymentCategoryID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentCategory WHERE PC_ID=" & PaymentCategoryID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetPaymentCategoryTag = New CTag
					With GetPaymentCategoryTag
						.ID = CType(RSTags.Item("PC_ID"), Long)
						.Text = CType(RSTags.Item("PC_Name"), String)
					End With
				Else
					GetPaymentCategoryTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetPaymentCategoryTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Single-row lookup on lstPaymentType by PT_ID, returning Nothing when no row matches.
	''' </summary>
	Public Function GetPaymentTypeTag(ByVal PaymentTypeID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentType WHERE PT_ID=" & PaymentTypeID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetPaymentTypeTag = New CTag
					With GetPaymentTypeTag
						.ID = CType(RSTags.Item("PT_ID"), Long)
						.Text = CType(RSTags.Item("PT_Name"), String)
					End With
				Else
					GetPaymentTypeTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetPaymentTypeTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Replaces this collection's contents with every lstPaymentMethod row.
	''' </summary>
	Public Function LoadPaymentMethodTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentMethod"
				Dim RSTags As Object = .ExecuteReader()

				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					Tag.ID = CType(RSTags.Item("PM_ID"), Long)
					Tag.Text = CType(RSTags.Item("PM_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadPaymentMethodTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Replaces this collection's contents with every lstPaymentCategory row.
	''' </summary>
	Public Function LoadPaymentCategoryTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentCategory"
				Dim RSTags As Object = .ExecuteReader()

				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					Tag.ID = CType(RSTags.Item("PC_ID"), Long)
					Tag.Text = CType(RSTags.Item("PC_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadPaymentCategoryTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Replaces this collection's contents with every lstPaymentType row.
	''' </summary>
	Public Function LoadPaymentTypeTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstPaymentType"
				Dim RSTags As Object = .ExecuteReader()

				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					Tag.ID = CType(RSTags.Item("PT_ID"), Long)
					Tag.Text = CType(RSTags.Item("PT_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadPaymentTypeTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Appends through the base collection's AddToCollection and returns True. Any error from the
	''' base class is rethrown with the "CTags Add:" prefix.
	''' </summary>
	Public Function Add(ByRef Tag As CTag) As Boolean
		Try
			AddToCollection(Tag)
			Return True

		Catch ex As Exception
			Throw (New Exception("CTags Add: " & ex.Message))
		End Try
	End Function

	''' <summary>
	''' Single-row lookup on lstContactLists by CL_ID, returning Nothing when no row matches.
	''' </summary>
	Public Function GetContactListTag(ByVal ContactListID As Integer) As CTag
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstContactLists WHERE CL_ID=" & ContactListID
				Dim RSTags As Object = .ExecuteReader()

				If RSTags.Read() Then
					GetContactListTag = New CTag
					With GetContactListTag
						.ID = CType(RSTags.Item("CL_ID"), Long)
						.Text = CType(RSTags.Item("CL_Name"), String)
					End With
				Else
					GetContactListTag = Nothing
				End If

				'cleanup ADO objects
				RSTags.Close()

			Catch ex As Exception
				Throw (New Exception("CTags GetContactListTag: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Replaces this collection's contents with every lstContactLists row.
	''' </summary>
	Public Function LoadContactListTags() As Boolean
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				.Connection = m_Session.Connect2Database()
				.CommandText = "SELECT * FROM lstContactLists"
				Dim RSTags As Object = .ExecuteReader()

				Me.Clear()

				While RSTags.Read()
					Dim Tag As New CTag
					Tag.ID = CType(RSTags.Item("CL_ID"), Long)
					Tag.Text = CType(RSTags.Item("CL_Name"), String)
					AddToCollection(Tag)
				End While

				'cleanup ADO objects
				RSTags.Close()
				Return True

			Catch ex As Exception
				Throw (New Exception("CTags LoadContactListTags: " & ex.Message))
			End Try
		End With
	End Function

	''' <summary>
	''' Inserts only the name; the key comes from the database. The new key is both returned and
	''' written into oTag.ID, and the tag is not added to this collection.
	''' </summary>
	Public Function AddCountry(ByRef oTag As CTag) As Long
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				Dim Conn As Object = m_Session.Connect2Database()

				' The inner command is built from the same connection that is then assigned, so
				' the INSERT and the following SELECT @@IDENTITY run on one connection. @@IDENTITY
				' reports the last key generated on the current connection, so a different
				' connection would not return this insert's key.
				.InnerCommand = Conn.CreateCommand()
				.Connection = Conn
				.CommandText = "INSERT INTO lstCountries (COU_Name) VALUES (?)"
				.Parameters.Clear()
				.Parameters.Add("Name", .GetAdoType(AMFADOType.briterexVarChar)).Value = oTag.Text
				.ExecuteNonQuery()

				' The identity query has no placeholder, so the Name parameter from the insert is
				' removed first.
				.Parameters.Clear()
				.CommandText = "SELECT @@IDENTITY"
				' For example, if the inserted row received key 42, ExecuteScalar returns 42,
				' which is converted to Long, returned and stored in oTag.ID.
				AddCountry = CType(.ExecuteScalar(), Long)
				oTag.ID = AddCountry

			Catch ex As Exception
				Throw (New Exception("CTags AddCountry: " & ex.Message))
			End Try
		End With
	End Function

	Public Function AddState(ByRef oTag As CTag) As Long
		With New CAMFADO.Command(m_Session.AdoMode)
			Try
				Dim Conn As Object = m_Session.Connect2Database()

				.InnerCommand = Conn.CreateCommand()
				.Connection = Conn
				.CommandText = "INSERT INTO lstStates (ST_Name) VALUES (?)"
				.Parameters.Clear()
				.Parameters.Add("Name", .GetAdoType(AMFADOType.briterexVarChar)).Value = oTag.Text
				.ExecuteNonQuery()

				.Parameters.Clear()
				.CommandText = "SELECT @@IDENTITY"
				AddState = CType(.ExecuteScalar(), Long)
				oTag.ID = AddState

			Catch ex As Exception
				Throw (New Exception("CTags AddState: " & ex.Message))
			End Try
		End With
	End Function

End Class
