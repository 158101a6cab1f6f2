Option Strict Off
Option Explicit On
Public Class CTag
	Inherits CAMFItem
    Private mText As String
    Private mCol As Collection
	
	Public Property Text() As String
		Get
			Text = mText
		End Get
		Set(ByVal Value As String)
			mText = Value
		End Set
	End Property
	
	''' <summary>
	''' Default property, so tag(i) returns a child tag by its 1-based position in the Collection;
	''' Option Strict Off lets the Object convert to CTag.
	''' </summary>
	Default Public ReadOnly Property ItemByIdx(ByVal Index As Integer) As CTag
		Get
			ItemByIdx = mCol.Item(Index)
		End Get
	End Property
	
	''' <summary>
	''' Looks up a child by string key in the same Collection.
	''' </summary>
	Public ReadOnly Property ItemByKey(ByVal Key As String) As CTag
		Get
			ItemByKey = mCol.Item(Key)
		End Get
	End Property
End Class
