' Keeps two name-keyed lists, broken rules and warnings, that callers update by asserting a
' condition: True records or replaces the entry, False removes it. Each list is a RulesCollection
' whose CollectionBase hooks throw unless its own Add or Remove has raised a guard flag, so
' outside code can read the lists but not change them through the collection's methods. IsValid,
' HasWarnings and IsBroken answer from the counts and names, while ToString and WarningNotices
' join the descriptions with <br>.
Imports System.Text

Public Class ViolatedRules
	#Region "Structure"

	Structure Rule
		Private _name As String
		Private _description As String

		Friend Sub New(ByVal name As String, ByVal description As String)
			_name = name
			_description = description
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return _name
			End Get
		End Property

		Public ReadOnly Property Description() As String
			Get
				Return _description
			End Get
		End Property
	End Structure

	Public Class RulesCollection
		Inherits CollectionBase
		''' <summary>
		''' Raised only around Add and Remove; while False, the OnClear, OnInsert, OnRemove and
		''' OnSet hooks throw NotSupportedException.
		''' </summary>
		Private _validToEdit As Boolean = False

		Default Public ReadOnly Property Item(ByVal index As Integer) As Rule
			Get
				Return CType(List(index), Rule)
			End Get
		End Property

		Friend Sub Add(ByVal name As String, ByVal description As String)
			' Removing first keeps names unique: asserting the same name twice leaves one entry
			' with the latest description, moved to the end.
			Remove(name)
			_validToEdit = True
			List.Add(New Rule(name, description))
			_validToEdit = False
		End Sub

		Friend Sub Remove(ByVal name As String)
			Dim r As Rule
			_validToEdit = True

			For i As Integer = 0 To List.Count - 1
				r = CType(List(i), Rule)
				If r.Name = name Then
					' Exit For is needed because the list is now shorter than the loop bound fixed
					' at entry, so continuing would index past the end.
					List.Remove(List.Item(i))
					Exit For
				End If
			Next

			_validToEdit = False
		End Sub

		Friend Function Contains(ByVal name As String) As Boolean
			' Checks to see if a rule has been violated
			Dim r As Rule
			For i As Integer = 0 To List.Count - 1
				r = CType(List(i), Rule)
				If r.Name = name Then
					Return True
				End If
			Next

			Return False
		End Function

		Protected Overrides Sub OnClear()
			If Not _validToEdit Then Throw New NotSupportedException("Cannot Clear the Collection directly")
		End Sub

		Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal val As Object)
			If Not _validToEdit Then Throw New NotSupportedException("Cannot Insert into the Collection directly")
		End Sub

		Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal val As Object)
			If Not _validToEdit Then Throw New NotSupportedException("Cannot Remove from the Collection directly")
		End Sub

		Protected Overrides Sub OnSet(ByVal index As Integer, ByVal val As Object, ByVal newValue As Object)
			If Not _validToEdit Then Throw New NotSupportedException("Cannot Modify the Collection directly")
		End Sub
	End Class
#End Region

	Private _Notices As New RulesCollection
	Private _rules As New RulesCollection

	''' <summary>
	''' True adds or replaces the rule; False removes it and does nothing when the name is absent.
	''' </summary>
	Public Sub Assert(ByVal name As String, ByVal description As String, ByVal isBroken As Boolean)
		If isBroken Then
			_rules.Add(name, description)
		Else
			_rules.Remove(name)
		End If
	End Sub

	Public Sub WarningAssert(ByVal name As String, ByVal description As String, ByVal isBroken As Boolean)
		If isBroken Then
			_Notices.Add(name, description)
		Else
			_Notices.Remove(name)
		End If
	End Sub

	Public ReadOnly Property IsValid() As Boolean
		Get
			Return (_rules.Count = 0)
		End Get
	End Property

	Public ReadOnly Property HasWarnings() As Boolean
		Get
			' True when any warning is recorded; independent of IsValid.
			Return Not (_Notices.Count = 0)
		End Get
	End Property

	Public Function IsBroken(ByVal name As String) As Boolean
		Return _rules.Contains(name)
	End Function

	Public ReadOnly Property ViolatedRulesCollection() As RulesCollection
		Get
			Return _rules
		End Get
	End Property

	Public ReadOnly Property WarningCollection() As RulesCollection
		Get
			Return _Notices
		End Get
	End Property

	Public ReadOnly Property WarningNotices() As String
		Get
			Dim sb As New StringBuilder
			Dim first As Boolean = True

			' The first item gets no separator: descriptions "A" and "B" give "A<br>B", and no
			' warnings give an empty string.
			For Each r As Rule In _Notices
				If first Then
					first = False
				Else
					sb.Append("<br>")
				End If
				sb.Append(r.Description)
			Next

			Return sb.ToString
		End Get
	End Property

	''' <summary>
	''' Joins the broken-rule descriptions the same way WarningNotices joins warnings.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim sb As New StringBuilder
		Dim first As Boolean = True

		For Each r As Rule In _rules
			If first Then
				first = False
			Else
				sb.Append("<br>")
			End If
			sb.Append(r.Description)
		Next

		Return sb.ToString
	End Function
End Class
