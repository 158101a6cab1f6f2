' Provides shared constants and helpers for the components: 1/0 boolean values, sequence numbers
' for the MetaData table, error codes with their matching messages, user-rights values and a
' message title. It also holds a global pool of OleDb connections, which set_commands fills from a
' session. Small helpers substitute DBNull values, build date literals for SQL, and map day and
' month numbers to names and back. Report accumulator fields at the end are public, module-level
' state shared across the project.
Option Strict Off
Option Explicit On 

#Region "Imports directives"
	Imports System.Data.OleDb
#End Region

Module basGlobal
	
	#Region "Briterex Constants"
	
	''' <summary>
	''' These are Short 1/0 flags for places that store booleans as integers.
	''' </summary>
	Public Const VTRUE As Short = 1
	Public Const VFALSE As Short = 0
	
	Public Const TASKSDUEDATES As String = "Tasks Due Dates" 'Folder for notifications about tasks with due dates
	
	'Info for MetaData table
	Public Const SEQ_CONTACTS As Short = 1
	Public Const SEQ_TASKS As Short = 2
	Public Const SEQ_NOTES As Short = 3
	Public Const SEQ_EVENTS As Short = 4
	Public Const SEQ_ALARMS As Short = 5
	Public Const SEQ_USERS As Short = 6
	Public Const SEQ_NOTIFICATIONS As Short = 7
	Public Const SEQ_RECURRENCES As Short = 8
	Public Const SEQ_CATEGORIES As Short = 9
	Public Const SEQ_ATTACHEMENTS As Short = 10
	Public Const SEQ_PHONELOGS As Short = 11
	Public Const SEQ_FOLDERS As Short = 12
	
	''' <summary>
	''' Codes 100–107 each pair with the message constant below that shares the same stem.
	''' </summary>
	Public Const ERR_NOALARMFOUND As Short = 100 'No alarm found
	Public Const ERR_NONOTEFOUND As Short = 101 'No note found
	Public Const ERR_NOTASKFOUND As Short = 102 'No task found
	Public Const ERR_NOEVENTFOUND As Short = 103 'No event found
	Public Const ERR_NOCONTACTFOUND As Short = 104 'No contact found
	Public Const ERR_INSUFICIENT_RIGHTS As Short = 105 'You don't have rights to update data
	Public Const ERR_FOLDEREXISTSINDEST As Short = 106 'The destination folder contains a folder with the same name
	Public Const ERR_DESTFOLDERISCHILD As Short = 107 'The destination folder is a child of source folder
	
	' Error messages
	Public Const ERR_NOALARMFOUNDMSG As String = "No alarm found"
	Public Const ERR_NONOTEFOUNDMSG As String = "No note found"
	Public Const ERR_NOTASKFOUNDMSG As String = "No task found"
	Public Const ERR_NOEVENTFOUNDMSG As String = "No event found"
	Public Const ERR_NOCONTACTFOUNDMSG As String = "No contact found"
	Public Const ERR_INSUFICIENT_RIGHTS_MSG As String = "You don't have rights to insert/edit data"
	Public Const ERR_FOLDEREXISTSINDEST_MSG As String = "The destination folder contains a folder with the same name"
	Public Const ERR_DESTFOLDERISCHILD_MSG As String = "The destination folder is a child of source folder"
	
	'Only local administrator and entire rights (administrator and guest)
	Public Const USR_RIGHTS_ADMINISTRATOR As Short = 1
	''' <summary>
	''' The rights values 1, 2 and 4 are distinct powers of two, so they can be combined and tested
	''' as bit flags.
	''' </summary>
	Public Const USR_RIGHTS_DATAEDIT As Short = 2
	Public Const USR_RIGHTS_DATAVIEW As Short = 4
	
	Public Const MESSAGE_TITLE As String = "BRITEREX Daily Planner and PIM"
	#End Region
	
	#Region "Global variables ADO Connections"
	''' <summary>
	''' Both arrays span indexes 0 to 16; set_commands fills only slots 1 to 15, and used_commands
	''' tracks each slot's in-use state in parallel.
	''' </summary>
	Public COMMANDS(16) As OleDbConnection
	Public used_commands(16) As Boolean
	#End Region
	
	#Region "Public functions"
	''' <summary>
	''' Opens 15 connections through the session and marks each one free. Calling it again replaces
	''' the connections in slots 1 to 15.
	''' </summary>
	Public Sub set_commands(ByVal m_session As CSession)
		Dim count As Integer
		' Cache mode is switched off while the connections are opened and back on afterwards, so
		' each Connect2Database call here runs with it off.
		m_session.m_AdoCacheMode = False
		For count = 1 To 15
			COMMANDS(count) = m_session.Connect2Database
			used_commands(count) = False
		Next 
		m_session.m_AdoCacheMode = True
	End Sub
	
	''' <summary>
	''' Only DBNull is replaced; Nothing and every other value pass through unchanged.
	''' </summary>
	Public Function NVL(ByVal varField As Object, ByVal varValueDefault As Object) As Object
		If IsDBNull(varField) Then
			NVL = varValueDefault
		Else
			NVL = varField
		End If
	End Function
	
	''' <summary>
	''' Formats the date as two-digit day, abbreviated month name and four-digit year, using the
	''' current culture for the month name, and wraps the result in CAST('…' AS DATETIME) for
	''' inlining into SQL text. The time of day is dropped.
	''' </summary>
	Public Function GetSharpDate4DB(ByVal dtmValue As Date) As String
		' Returns date as a string formatted following Sharp requests
		Dim strTemp As String
		strTemp = Format(dtmValue, "dd-MMM-yyyy")
		GetSharpDate4DB = "CAST('" & strTemp & "' AS DATETIME)"
	End Function
	
	''' <summary>
	''' Index 0 is Monday here, unlike .NET DayOfWeek, where 0 is Sunday. An index outside 0–6
	''' returns Nothing.
	''' </summary>
	Public Function DayName(ByVal lngDayIndex As Integer) As String
		Select Case lngDayIndex
			Case 0 : DayName = "Monday"
			Case 1 : DayName = "Tuesday"
			Case 2 : DayName = "Wendsday"
			Case 3 : DayName = "Thursday"
			Case 4 : DayName = "Friday"
			Case 5 : DayName = "Saturday"
			Case 6 : DayName = "Sunday"
		End Select
	End Function
	
	''' <summary>
	''' The two-digit prefix makes the names sort in calendar order as plain strings. An index
	''' outside 1–12 returns Nothing.
	''' </summary>
	Public Function MonthName(ByVal lngMonthIndex As Integer) As String
		Select Case lngMonthIndex
			Case 1 : MonthName = "01 January"
			Case 2 : MonthName = "02 February"
			Case 3 : MonthName = "03 March"
			Case 4 : MonthName = "04 April"
			Case 5 : MonthName = "05 May"
			Case 6 : MonthName = "06 June"
			Case 7 : MonthName = "07 July"
			Case 8 : MonthName = "08 August"
			Case 9 : MonthName = "09 September"
			Case 10 : MonthName = "10 October"
			Case 11 : MonthName = "11 November"
			Case 12 : MonthName = "12 December"
		End Select
	End Function
	
	''' <summary>
	''' This inverts MonthName: only its exact strings map back, and any other input returns 0.
	''' </summary>
	Public Function MonthNumber(ByVal nMonthName As String) As Integer
		Select Case nMonthName
			Case "01 January" : MonthNumber = 1
			Case "02 February" : MonthNumber = 2
			Case "03 March" : MonthNumber = 3
			Case "04 April" : MonthNumber = 4
			Case "05 May" : MonthNumber = 5
			Case "06 June" : MonthNumber = 6
			Case "07 July" : MonthNumber = 7
			Case "08 August" : MonthNumber = 8
			Case "09 September" : MonthNumber = 9
			Case "10 October" : MonthNumber = 10
			Case "11 November" : MonthNumber = 11
			Case "12 December" : MonthNumber = 12
		End Select
	End Function
	
	#End Region
	
	#Region "Global variables AvoidCompilerWarning"
	
	'*********************************************************************************
	' Reports variables
	'*********************************************************************************
	
	Public exp_tot_cost As Double
	''' <summary>
	''' These are module-level Public fields, so their values persist between calls and are shared
	''' by all code that uses them.
	''' </summary>
	Public exp_num_reimbursed As Long 'numri i kursimeve qe kthehen
	Public exp_cost_reimbursed As Double 'Vlera e kursimeve qe kthehen
	Public exp_num_non_reimbursed As Long 'Numri i kursimeve qe nuk kthehen
	Public exp_cost_non_reimbursed As Double 'Vlera e kursimeve qe nuk kthehen
	
	#End Region
End Module
