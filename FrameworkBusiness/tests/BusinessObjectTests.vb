Imports NUnit.Framework

<TestFixture>
Public Class BusinessObjectTests

  ''' <summary>An order whose rules and database calls the tests can see.</summary>
  Private Class Order
    Inherits BaseBusinessObject
    ''' <summary>
    ''' Records, in order, which database hooks DBPersist invoked.
    ''' </summary>
    Public ReadOnly Calls As New List(Of String)

    Public Sub Check(ByVal quantity As Integer, ByVal note As String)
      ' The third argument is the broken condition, so True records the rule and False clears it.
      ' With a quantity of 3, neither rule is broken.
      RuleAssert("Quantity", "Quantity must be positive", quantity <= 0)
      RuleAssert("Limit", "At most 10 may be ordered", quantity > 10)
      ' note is read without a Nothing check, so callers pass an empty string for no note.
      WarningAssert("Note", "No note given", note.Length = 0)
      WarningAssert("Bulk", "A bulk order", quantity > 5)
    End Sub
    Public Sub BreakRule(ByVal name As String, ByVal message As String)
      RuleAssert(name, message, True)
    End Sub
    Public Sub MarkNew()
      IsNew = True
    End Sub
    Public Sub MarkEdited()
      IsEdited = True
    End Sub

    Protected Overrides Sub DBInsert()
      Calls.Add("DBInsert")
    End Sub
    Protected Overrides Sub DBSelect()
      Calls.Add("DBSelect")
    End Sub
    Protected Overrides Sub DBDelete()
      Calls.Add("DBDelete")
    End Sub
    Protected Overrides Sub DBUpdate()
      Calls.Add("DBUpdate")
    End Sub
  End Class

  <Test>
  Public Sub RulesAndWarnings()
    Dim o As New Order
    o.Check(3, "rush")
    Assert.IsTrue(o.IsValid)
    Assert.IsFalse(o.HasWarnings)
    Assert.AreEqual("", o.ViolatedRules)

    ' Checking again with a quantity of 11 clears Quantity and breaks only Limit. Both warnings
    ' are joined with <br> in the order they were asserted.
    o.Check(11, "")
    Assert.IsFalse(o.IsValid)
    Assert.AreEqual("At most 10 may be ordered", o.ViolatedRules)
    Assert.IsTrue(o.HasWarnings)
    Assert.AreEqual("No note given<br>A bulk order", o.WarningNotices)

    ' A name keeps one entry: the second break of Quantity replaces the first message. The entry
    ' is listed after Limit, which was already broken.
    o.BreakRule("Quantity", "Not a number")
    o.BreakRule("Quantity", "Quantity is required")
    Assert.AreEqual("At most 10 may be ordered<br>Quantity is required", o.ViolatedRules)

    ' With a quantity of 8, Check clears both the Limit rule and the Quantity rule set by
    ' BreakRule. Only the bulk warning remains, and warnings alone don't make the object invalid.
    o.Check(8, "rush")
    Assert.IsTrue(o.IsValid, "warnings leave the object valid")
    Assert.AreEqual("A bulk order", o.WarningNotices)

    ' ViolatedRules also works on its own, outside a business object, and is queried by rule name.
    Dim rules As New ViolatedRules
    rules.Assert("Name", "A name is required", True)
    Assert.IsTrue(rules.IsBroken("Name"))
    Assert.IsFalse(rules.IsBroken("Limit"))
  End Sub

  <Test>
  Public Sub RuleListsAreReadOnly()
    Dim o As New Order
    ' A quantity of 0 breaks only Quantity (0 <= 0, not > 10) and an empty note warns only Note (0
    ' is not > 5), giving one entry in each list.
    o.Check(0, "")
    Assert.Throws(Of NotSupportedException)(Sub() o.ViolatedRulesList.Clear())
    ' The cast to IList reaches RemoveAt. The counts checked afterwards show that neither failed
    ' change took effect.
    Assert.Throws(Of NotSupportedException)(Sub() CType(o.WarningsList, IList).RemoveAt(0))
    Assert.AreEqual(1, o.ViolatedRulesList.Count)
    Assert.AreEqual(1, o.WarningsList.Count)
  End Sub

  <Test>
  Public Sub DBPersistCallsWhatTheStateNeeds()
    Dim o As New Order
    ' A fresh object is neither new, edited nor deleted, so DBPersist calls no hook.
    o.DBPersist()
    CollectionAssert.IsEmpty(o.Calls)

    o.MarkNew()
    ' After the insert the object is no longer new, and the next persist updates it instead of
    ' inserting it again.
    o.DBPersist()
    o.DBPersist()
    CollectionAssert.AreEqual({"DBInsert", "DBUpdate"}, o.Calls)

    o.Calls.Clear()
    o.MarkEdited()
    o.DBPersist()
    CollectionAssert.AreEqual({"DBUpdate"}, o.Calls)

    o.Calls.Clear()
    ' The object was edited before being marked deleted, yet only DBDelete runs, so deletion takes
    ' precedence.
    o.IsDeleted = True
    o.DBPersist()
    CollectionAssert.AreEqual({"DBDelete"}, o.Calls)
  End Sub

  <Test>
  Public Sub DateUtilityShowsNullDateAsNA()
    Dim day As New DateTime(2024, 5, 17)
    ' NullDate is the marker value: both formats show it as N/A, while any other date uses the
    ' same short or long formatting as DateTime.
    Assert.IsTrue(Utility.DateUtility.IsNullDate(Utility.DateUtility.NullDate))
    Assert.IsFalse(Utility.DateUtility.IsNullDate(day))
    Assert.AreEqual("N/A", Utility.DateUtility.GetShortDateString(Utility.DateUtility.NullDate))
    Assert.AreEqual("N/A", Utility.DateUtility.GetLongDateString(Utility.DateUtility.NullDate))
    Assert.AreEqual(day.ToShortDateString, Utility.DateUtility.GetShortDateString(day))
    Assert.AreEqual(day.ToLongDateString, Utility.DateUtility.GetLongDateString(day))
  End Sub

End Class
