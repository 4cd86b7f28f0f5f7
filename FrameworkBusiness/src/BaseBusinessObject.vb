''' <summary>
''' Base for business objects that combines rule checking with persistence flags. Subclasses report
''' broken rules and warnings through RuleAssert and WarningAssert, which forward to one private
''' ViolatedRules instance; IsValid, HasWarnings and the list and text properties read that same
''' instance back. The IsNew, IsEdited and IsDeleted setters keep at most one flag True, and
''' IsEdited or IsDeleted are ignored while IsNew is True. DBPersist checks the flags in the order
''' new, edited, deleted and calls the matching MustOverride method; a new object is inserted and
''' then, because IsEdited becomes True, also updated in the same call, leaving every flag False.
''' The IEditableObject methods only toggle an in-edit flag and save or restore no values.
''' </summary>
Public MustInherit Class BaseBusinessObject
  Implements System.ComponentModel.IEditableObject

  ' rule handling
  Private m_ViolatedRules As New ViolatedRules
  ' Rules Methods
  Protected Sub WarningAssert(ByVal WarningName As String, ByVal WarningMsg As String, ByVal WarningCriteria As Boolean)
    m_ViolatedRules.WarningAssert(WarningName, WarningMsg, WarningCriteria)
  End Sub
  Protected Sub RuleAssert(ByVal RuleName As String, ByVal ErrorMsg As String, ByVal RuleCriteria As Boolean)
    m_ViolatedRules.Assert(RuleName, ErrorMsg, RuleCriteria)
  End Sub
  Public ReadOnly Property HasWarnings() As Boolean
    Get
      Return m_ViolatedRules.HasWarnings
    End Get
  End Property
  Public ReadOnly Property IsValid() As Boolean
    Get
      Return m_ViolatedRules.IsValid
    End Get
  End Property
  Public ReadOnly Property WarningNotices() As String
    Get
      Return m_ViolatedRules.WarningNotices
    End Get
  End Property
  Public ReadOnly Property ViolatedRules() As String
    Get
      Return m_ViolatedRules.ToString
    End Get
  End Property
  Public ReadOnly Property ViolatedRulesList() As CollectionBase
    Get
      Return m_ViolatedRules.ViolatedRulesCollection
    End Get
  End Property
  Public ReadOnly Property WarningsList() As CollectionBase
    Get
      Return m_ViolatedRules.WarningCollection
    End Get
  End Property

  ' edit support
  Private m_IsInEdit As Boolean = False
  Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
    If Not m_IsInEdit Then
      m_IsInEdit = True
    End If
  End Sub
  Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
    If m_IsInEdit Then
      m_IsInEdit = False
    End If
  End Sub
  Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
    If m_IsInEdit Then
      m_IsInEdit = False

    End If
  End Sub


  ' persistance

  Private m_IsNew As Boolean = False
  Private m_IsEdited As Boolean = False
  Private m_IsDeleted As Boolean = False

  Protected Property IsNew() As Boolean
    Get
      Return m_IsNew
    End Get
    Set(ByVal Value As Boolean)
      m_IsNew = Value
      m_IsEdited = False
      m_IsDeleted = False
    End Set
  End Property

  Protected Property IsEdited() As Boolean
    Get
      Return m_IsEdited
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNew Then
        m_IsEdited = Value
        m_IsNew = False
        m_IsDeleted = False
      End If
    End Set
  End Property

  Public Overridable Property IsDeleted() As Boolean
    Get
      Return m_IsDeleted
    End Get
    Set(ByVal Value As Boolean)
      If Not IsNew Then
        m_IsDeleted = Value
        m_IsNew = False
        m_IsEdited = False
      End If
    End Set
  End Property

  Public Sub DBPersist()
    If IsNew Then
      DBInsert()
      IsNew = False
      m_IsDeleted = False
      IsEdited = True
    End If

    If IsEdited Then
      DBUpdate()
      m_IsDeleted = False
      IsNew = False
      m_IsEdited = False
    End If

    If IsDeleted Then
      DBDelete()
      IsNew = False
      IsEdited = False
      m_IsDeleted = False
    End If

  End Sub

  ' Database methods to be implemented
  Protected MustOverride Sub DBInsert()
  Protected MustOverride Sub DBSelect()

  Protected MustOverride Sub DBDelete()
  Protected MustOverride Sub DBUpdate()

End Class
