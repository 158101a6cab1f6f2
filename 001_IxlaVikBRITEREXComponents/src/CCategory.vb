Partial Public Class CCategory
	Inherits CAMFItem
    'private variables
    Private m_Modified As Boolean = False
    Private m_Color As Long = 0
    Private m_Name As String = ""
    Private m_DateLastUpdate As Date = Now
    Private mCol As Collection


	'Default indexed property returns category by index
	Default Public ReadOnly Property ItemByIdx(ByVal Index As Integer) As CCategory
		
		Get
			Return mCol.Item(Index)
		End Get
		
	End Property
	
	Public ReadOnly Property ItemByKey(ByVal Key As String) As CCategory
		
		Get
			If Key <> "-1" Then
				ItemByKey = mCol.Item(Key)
			Else
				Exit Property
			End If
		End Get
		
	End Property
	
	'set command color for category
	Public Property Color() As Integer
		
		Get
			Color = m_Color
		End Get
		
		Set(ByVal Value As Integer)
			
			If Value <> m_Color Then
				m_Color = Value
				m_Modified = True
			End If
			
		End Set
		
	End Property
	
	'set/get category name and set flag
	Public Property Name() As String
		
		Get
			Name = m_Name
		End Get
		
		Set(ByVal Value As String)
			
			If Value <> m_Name Then
				m_Name = Value
				m_Modified = True
			End If
			
		End Set
		
	End Property
	
	'set/get last date modification and set flag
	Public Property DateLastUpdate() As Date
		
		Get
			DateLastUpdate = m_DateLastUpdate
		End Get
		
		Set(ByVal Value As Date)
			
			If Value <> m_DateLastUpdate Then
				If Not (Value.ToShortDateString = Now.ToShortDateString And ID = 0) Then _
				m_Modified = True
			End If
			m_DateLastUpdate = Value
			
		End Set
		
	End Property
	
	'is this a new category
	Public ReadOnly Property IsNew() As Boolean
		
		Get
			If ID = 0 Then
				IsNew = True
			Else
				IsNew = False
			End If
		End Get
		
	End Property
	
	'get/set is this a modified category
	Public Property IsModified() As Boolean
		
		Get
			IsModified = m_Modified
		End Get
		
		Set(ByVal Value As Boolean)
			m_Modified = Value
		End Set
		
	End Property
	
	'reset all flags
	Public Sub ResetFlags()
		
		m_Modified = False
		
	End Sub
	
	'get values from ADO recordset
	Public Sub GetValuesFromRS(ByRef oReader As Object)
		
		Try
			
			ID = oReader.Item("CAT_ID")
			m_Name = NVL(oReader.Item("CAT_Name"), "")
			m_Color = NVL(oReader.Item("CAT_Color"), 0)
			m_DateLastUpdate = NVL(oReader.Item("CAT_DateLastUpdate"), Now())
			
		Catch ex As System.Exception
			
			Throw New System.Exception("CCategory GetValuesFromRS: " & ex.Message)
			
		End Try
		
	End Sub
	
End Class
