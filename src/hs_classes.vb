' Provides storage types for the plugin. hsCollection is a string-keyed dictionary that ignores
' case and keeps a second list of keys in the order they were added, so values can be reached by
' key or by position. Action and trigger each carry an integer uid and a bag of string parameters.
' Trigger also holds a condition flag.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Collections.Specialized
Imports HomeSeerAPI

Module hs_classes
	<Serializable()> _
	Public Class hsCollection
		Inherits Dictionary(Of String, Object)
		''' <summary>
		''' Keys in the order they were added. Add and Remove keep it in step with the dictionary so
		''' that Item(Integer) can turn a 1-based position into a key. The deserialization
		''' constructor starts it empty.
		''' </summary>
		Private KeyIndex As Collection
		Public Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
			Me.KeyIndex = New Collection
		End Sub

		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
			Me.KeyIndex = New Collection
		End Sub
		''' <summary>
		''' Adds a new key or overwrites an existing one. A new key goes into both the dictionary
		''' and KeyIndex. An existing key, matched without regard to case, only has its value
		''' replaced, so KeyIndex never holds it twice.
		''' </summary>
		Public Overloads Sub Add(ByVal value As Object, ByVal Key As String)
			If Not Me.ContainsKey(Key) Then
				MyBase.Add(Key, value)
				Me.KeyIndex.Add(Key, Key)
			Else
				MyBase.Item(Key) = value
			End If
		End Sub
		Public Overloads Sub Remove(ByVal Key As String)
			' Collection.Remove raises an error for a key it does not hold, and this line skips
			' that error, so removing an unknown key does nothing.
			On Error Resume Next
			MyBase.Remove(Key)
			Me.KeyIndex.Remove(Key)
		End Sub
		''' <summary>
		''' Index is 1-based, as for any VB Collection: 1 removes the first key added, from both
		''' stores.
		''' </summary>
		Public Overloads Sub Remove(ByVal Index As Integer)
			MyBase.Remove(Me.KeyIndex.Item(Index))
			Me.KeyIndex.Remove(Index)
		End Sub
		Default Public Overloads ReadOnly Property Keys(ByVal index As Integer) As Object
			Get
				Dim i As Integer
				Dim key As String = Nothing
				' Walks the dictionary's own key order with a 0-based counter, unlike the 1-based
				' positions that Item(Integer) uses.
				For Each key In MyBase.Keys
					If (i = index) Then Exit For
					i = (i + 1)
				Next
				Return key
			End Get
		End Property
		Public Overloads Property Item(ByVal index As Integer) As Object
			Get
				Return MyBase.Item(Me.KeyIndex.Item(index))
			End Get
			Set(ByVal value As Object)
				MyBase.Item(Me.KeyIndex.Item(index)) = value
			End Set
		End Property
		Public Overloads Property Item(ByVal Key As String) As Object
			Get
				On Error Resume Next
				Return MyBase.Item(Key)
			End Get
			Set(ByVal value As Object)
				If Not Me.ContainsKey(Key) Then
					Me.Add(value, Key)
				Else
					MyBase.Item(Key) = value
				End If
			End Set
		End Property
	End Class
	<Serializable()> _
   Public Class action
		Private _uid As Integer = 0
		Private params As StringDictionary = New StringDictionary
		Public Property uid() As Integer
			Get
				Return Me._uid
			End Get
			Set(ByVal value As Integer)
				Me._uid = value
			End Set
		End Property

		''' <summary>
		''' Params is a StringDictionary, so its keys ignore case. Reading a missing key gives an
		''' empty string, and writing creates the entry or overwrites it.
		''' </summary>
		Default Public Property Item(Key As String) As String
			Get
				On Error Resume Next
				If Me.params.ContainsKey(Key) = False Then
					Return ""
				Else
					Return params(Key)
				End If
			End Get
			Set(value As String)
				On Error Resume Next
				If Me.params.ContainsKey(Key) = False Then
					Me.params.Add(Key, value)
				Else
					Me.params(Key) = value
				End If
			End Set
		End Property
	End Class
	<Serializable()> _
	Public Class trigger
		Private _uid As Integer = 0
		Private params As StringDictionary = New StringDictionary
		Private mvarCondition As Boolean = False 'local copy
		Public Property uid() As Integer
			Get
				Return Me._uid
			End Get
			Set(ByVal value As Integer)
				Me._uid = value
			End Set
		End Property
		Public Property Condition() As Boolean
			Get
				Condition = mvarCondition
			End Get
			Set(ByVal value As Boolean)
				mvarCondition = value
			End Set
		End Property

		''' <summary>
		''' Same rules as the indexer of action: a missing key reads as an empty string.
		''' </summary>
		Default Public Property Item(Key As String) As String
			Get
				On Error Resume Next
				If Me.params.ContainsKey(Key) = False Then
					Return ""
				Else
					Return params(Key)
				End If
			End Get
			Set(value As String)
				On Error Resume Next
				If Me.params.ContainsKey(Key) = False Then
					Me.params.Add(Key, value)
				Else
					Me.params(Key) = value
				End If
			End Set
		End Property

	End Class
End Module
	Public Enum LIFXActions As Integer
		<Description("Set Color")> SetColor = 1
		<Description("Set White")> SetWhite = 2
		<Description("Set Power")> SetPower = 3
		<Description("Set Brightness")> SetBrightness = 4
		<Description("Set Waveform")> SetWaveform = 5
	End Enum
	'************************
	Public Enum LIFXDutyCycle As Integer
		<Description("Effect Color")> EffectColor = -1
		<Description("Equal Between Effect and Original Color")> EqualBetweenColor = 0
		<Description("Original Color")> OriginalColor = 1
	End Enum
	'************************
	Public Enum LIFXChoice As Integer
		<Description("No")> No = 0
		<Description("Yes")> Yes = 1
	End Enum
