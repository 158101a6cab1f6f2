Option Strict Off
Option Explicit On
Imports System.data
Partial Public Class CCategories
	Inherits CAMFCollection
	'member variables
	Private m_Session As CSession
	
	'constructor
	'not use currently
	Public Sub New()
		
		Throw New System.Exception("CCategories New: Invalid constructor call - use Session object ")
		
	End Sub
	
	'constructor
	Public Sub New(ByRef oSession As CSession)
		
		Try
			
			'set session variable
			m_Session = oSession
			
			'check if user is connected
			If Not m_Session.IsUserConnected Then _
			Throw New System.Exception("CCategories New: User is not connected")
			
		Catch ex As System.Exception
			
			Throw New System.Exception("CCategories New: " & ex.Message)
			
		End Try
		
	End Sub
	
	'load one category
	'in - "CatergoryID" - internal ID (BRITEREX DB)
	'out - object or nothing
	Public Function Load(ByVal CategoryID As Long) As CCategory
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim r As Object
		
		Try
			
			' connect to the database
			cmd.Connection = m_Session.Connect2Database
			
			Load = Nothing
			
			'select category
			cmd.CommandText = "SELECT * FROM Categories WHERE CAT_ID=?"
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = CategoryID
			
			'execute the query and return a data reader
			r = cmd.ExecuteReader
			
			'are there data?
			If r.Read Then
				
				'create new category and read data into it
				Load = New CCategory
				Call Load.GetValuesFromRS(r)
				
			End If
			
			'close data reader
			r.Close()
			
		Catch ex As System.Exception
			
			Load = Nothing
			Throw New System.Exception("CCategories Load: " & ex.Message)
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing : r = Nothing
			
		End Try
		
	End Function
	
	'add category
	'in - object
	'out - category ID or zero (error)
	Public Function Add(ByRef oCategory As CCategory) As Long
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim cn As Object : Dim trans As Object
		
		Try
			
			'check data viewer rights
			If m_Session.IsDataViewer Then
				MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
				Exit Function
			End If
			
			'connect to the database
			cn = m_Session.Connect2Database
			
			'start transaction
			trans = cn.BeginTransaction
			
			'create command object for connection
			cmd.InnerCommand = cn.CreateCommand
			cmd.Connection = cn
			cmd.Transaction = trans
			
			cmd.CommandText = "INSERT INTO Categories " & _
			"(CAT_Name,CAT_Color) " & _
			"VALUES " & _
			"(?,?)"
			cmd.Parameters.Add("Name", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oCategory.Name()
			cmd.Parameters.Add("Color", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oCategory.Color()
			Call cmd.ExecuteNonQuery()
			
			'get category ID
			cmd.Parameters.Clear()
			cmd.CommandText = "SELECT @@IDENTITY"
			Add = cmd.ExecuteScalar()
			oCategory.ID = Add
			Call oCategory.ResetFlags()
			
			'commit transaction
			Call trans.Commit()
			
		Catch ex As System.Exception
			
			Add = 0
			Throw New System.Exception("CCategories Add: " & ex.Message)
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing
			
		End Try
		
	End Function
	
	'update category
	'in - category object
	'out - zero
	Public Function Update(ByRef oCategory As CCategory) As Long
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim cn As Object : Dim trans As Object
		
		Try
			
			'check data viewer rights
			If m_Session.IsDataViewer Then
				MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
				Exit Function
			End If
			
			'connect to the database
			cn = m_Session.Connect2Database
			
			'start transaction
			trans = cn.BeginTransaction
			
			'create command object for connection
			cmd.InnerCommand = cn.CreateCommand
			cmd.Connection = cn
			cmd.Transaction = trans
			
			'update category in the DB
			cmd.CommandText = "UPDATE Categories SET " & _
			"CAT_Name=?," & _
			"CAT_Color=?," & _
			"CAT_DateLastUpdate=? " & _
			"WHERE CAT_ID=?"
			cmd.Parameters.Add("Name", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oCategory.Name()
			cmd.Parameters.Add("Color", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oCategory.Color()
			cmd.Parameters.Add("DateLastUpdate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = Now()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oCategory.ID
			Call cmd.ExecuteNonQuery()
			
			Call oCategory.ResetFlags()
			
			'commit transaction
			Call trans.Commit()
			
		Catch ex As System.Exception
			
			Throw New System.Exception("CCategories Update: " & ex.Message)
			
		End Try
		
	End Function
	
	'delete category
	'in - category ID
	'used values - CategoryID
	'out - true if category deleted, false if not
	Public Function Delete(ByVal lngCategoryID As Long) As Boolean
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim cn As Object : Dim trans As Object : Dim strQuery As String
		
		Try
			
			'check data viewer rights
			If m_Session.IsDataViewer Then
				MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
				Exit Function
			End If
			
			'connect to the database
			cn = m_Session.Connect2Database
			
			'start transaction
			trans = cn.BeginTransaction
			
			'create command object for connection
			cmd.InnerCommand = cn.CreateCommand
			cmd.Connection = cn
			cmd.Transaction = trans
			
			'delete category in the DB
			cmd.CommandText = "DELETE FROM Categories WHERE CAT_ID=?"
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'reset alarms
			cmd.CommandText = "UPDATE Alarms SET ALA_CategoryID = -1 WHERE ALA_CategoryID=?"
			cmd.Parameters.Clear()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'reset events
			cmd.CommandText = "UPDATE Events SET EVE_CategoryID = -1 WHERE EVE_CategoryID=?"
			cmd.Parameters.Clear()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'reset notes
			cmd.CommandText = "UPDATE Notes SET NOT_CategoryID = -1 WHERE NOT_CategoryID=?"
			cmd.Parameters.Clear()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'reset tasks
			cmd.CommandText = "UPDATE Tasks SET TSK_CategoryID = -1 WHERE TSK_CategoryID=?"
			cmd.Parameters.Clear()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'reset contacts
			cmd.CommandText = "UPDATE Contacts SET CNT_CategoryID = -1 WHERE CNT_CategoryID=?"
			cmd.Parameters.Clear()
			cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngCategoryID
			Call cmd.ExecuteNonQuery()
			
			'commit transaction
			Call trans.Commit()
			
			Delete = True
			
		Catch ex As System.Exception
			
			Try
				Call trans.Rollback()
			Finally
				Delete = False
				Throw New System.Exception("CCategories Delete: " & ex.Message)
			End Try
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing
			
		End Try
		
	End Function
	
	'get category ID for passed Category Name
	'input - category name
	'output - category ID or -1 if not found
	'used for import from vCalendar and vCard files
	Public Function GetCategoryID4Name(ByRef strCategoryName As String) As Integer
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim r As Object : Dim strQuery As String
		
		Try
			
			'connect to the database
			cmd.Connection = m_Session.Connect2Database
			
			GetCategoryID4Name = -1
			
			'select category
			strQuery = "SELECT * FROM Categories WHERE CAT_Name=?"
			cmd.CommandText = strQuery
			cmd.Parameters.Add("Name", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = strCategoryName
			
			'execute the query and return a data reader
			r = cmd.ExecuteReader
			
			'are there data?
			If r.Read Then
				GetCategoryID4Name = r.Item("CAT_ID")
			End If
			
			'close data reader
			r.Close()
			
		Catch ex As System.Exception
			
			GetCategoryID4Name = -1
			Throw New System.Exception("CCategories GetCategoryID4Name: " & ex.Message)
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing
			
		End Try
		
	End Function
	
	'get category name for passed Category ID
	'input - category ID
	'output - category Name or "" if not found
	'used by import\export vCalendar and vCard
	Public Function GetCategoryName(ByVal CategoryID As Object) As String
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim r As Object : Dim strQuery As String
		
		GetCategoryName = ""
		
		Try
			
			'connect to the database
			cmd.Connection = m_Session.Connect2Database
			
			'select category
			strQuery = "SELECT CAT_Name FROM Categories WHERE CAT_ID=?"
			cmd.CommandText = strQuery
			cmd.Parameters.Add("CategoryID", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = CategoryID
			
			'execute the query and return a data reader
			r = cmd.ExecuteReader
			
			'are there data?
			If r.Read Then
				GetCategoryName = r("CAT_Name")
			End If
			
			'close data reader
			r.Close()
			
		Catch ex As System.Exception
			
			Throw New System.Exception("CNotes GetCategoryName: " & ex.Message)
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing
			
		End Try
		
	End Function
	
	'load categories into collection
	'used to load filtered categories
	'filtering command will build in the GUI
	'any columns could be used
	'i.e. CAT_Name LIKE 'PES%' will load categories starting with PES
	'in - filter criteria
	'out - true or false
	Public Function LoadCategoriesWithCriteria(ByRef strCriteria As String) As Boolean
		Dim cmd As New CAMFADO.Command(m_Session.AdoMode) : Dim r As Object : Dim strQuery As String : Dim ObjItem As CCategory
		
		Try
			
			'connect to the database
			cmd.Connection = m_Session.Connect2Database
			
			'load categories using passed filter
			strQuery = "SELECT * FROM Categories"
			If strCriteria <> "" Then
				strQuery = strQuery & " WHERE " & strCriteria
			End If
			
			cmd.CommandText = strQuery
			
			'execute the query and return a data reader
			r = cmd.ExecuteReader
			
			'clear existing categories
			Call Clear()
			
			'are there data?
			Do While r.Read
				
				'create new category and add to collection
				ObjItem = New CCategory
				Call ObjItem.GetValuesFromRS(r)
				Call Me.AddToCollection(ObjItem)
				
			Loop
			
			'close data reader
			r.Close()
			
			'return true if records are found
			LoadCategoriesWithCriteria = True
			
		Catch ex As System.Exception
			
			LoadCategoriesWithCriteria = False
			Throw New System.Exception("CCategories LoadCategoriesWithCriteria: " & ex.Message)
			
		Finally
			
			'destroy connection command objects if created
			cmd = Nothing
			
		End Try
		
	End Function
	
End Class
