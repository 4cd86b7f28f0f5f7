' Shared helpers that use 1/1/1800 as a sentinel for a missing date and format dates, showing N/A
' for it.
Namespace Utility

Public Class DateUtility

  Private Sub New()
    ' no instance methods
    ' so hide constructor
  End Sub

  Public Shared ReadOnly Property NullDate() As DateTime
    Get
      ' Parsed on each read; the text reads the same in month-first and day-first cultures.
      Return DateTime.Parse("1/1/1800")
    End Get
  End Property

  Public Shared Function IsNullDate(ByVal theDate As DateTime) As Boolean
    Return (theDate = NullDate)
  End Function

  Public Shared Function GetShortDateString(ByVal theDate As DateTime) As String
    ' Any date other than the sentinel gets the current culture's short format.
    If theDate = NullDate Then
      Return "N/A"
    ElseIf theDate <> NullDate Then
      Return theDate.ToShortDateString
    End If
  End Function

  Public Shared Function GetLongDateString(ByVal theDate As DateTime) As String
    If theDate = NullDate Then
      Return "N/A"
    ElseIf theDate <> NullDate Then
      Return theDate.ToLongDateString
    End If
  End Function

End Class

End Namespace
