' Defines the errors raised when field-rule expressions fail to evaluate, and a keyed collection
' of FieldRule objects. Each evaluation exception builds one multi-line message from the field ID,
' the expressions being evaluated, caller-supplied details, XML dumps of the rule (and section,
' where relevant) and the underlying error text. The collection keys every rule by its FieldID,
' whichever way it is added. It can be rebuilt from either serialized form and runs cache
' validation across all its rules.
#Region "Exception Classes"

Public Class FieldRuleReadOnlyException
  Inherits System.Exception

  ''' <summary>
  ''' Both rzFieldRule and rzFormSection are read directly while the message is built, so a Nothing
  ''' argument fails with a NullReferenceException inside this constructor. The rule's and the
  ''' section's ReadOnly expressions both appear, because either one can make the field read-only.
  ''' </summary>
  Public Sub New(rzFieldRule As FieldRule, rzFormSection As FormSection, rstrDetails As String, rstrExceptionText As String)

    MyBase.New("Exception whilst evaluating Read-Only Field rule. Contact your Cimera administrator." & Constants.vbCrLf & _
                "Field ID: " & rzFieldRule.FieldID & Constants.vbCrLf & _
                "Rule ReadOnly Expression: " & rzFieldRule.ReadOnlyExpression & Constants.vbCrLf & _
                "Section ReadOnly Expression: " & rzFormSection.ReadOnlyExpression & Constants.vbCrLf & _
                rstrDetails & Constants.vbCrLf & _
                "FieldRule:" & Constants.vbCrLf & rzFieldRule.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "FormSection:" & Constants.vbCrLf & rzFormSection.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "ReadOnly Evaluation Exception: " & Constants.vbCrLf & rstrExceptionText)
  End Sub

End Class

Public Class FieldRuleMandatoryEvaluationException
  Inherits System.Exception

  ''' <summary>
  ''' Same message layout as the read-only exception, but it reports the Mandatory expressions of
  ''' both the rule and its section.
  ''' </summary>
  Public Sub New(rzFieldRule As FieldRule, rzFormSection As FormSection, rstrDetails As String, rstrExceptionText As String)

    MyBase.New("Exception whilst evaluating Mandatory Field rule. Contact your Cimera administrator." & Constants.vbCrLf & _
                "Field ID: " & rzFieldRule.FieldID & Constants.vbCrLf & _
                "Field Mandatory Expression: " & rzFieldRule.MandatoryExpression & Constants.vbCrLf & _
                "Section Mandatory Expression: " & rzFormSection.MandatoryExpression & Constants.vbCrLf & _
                rstrDetails & Constants.vbCrLf & _
                "Field Rule:" & Constants.vbCrLf & rzFieldRule.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "FormSection:" & Constants.vbCrLf & rzFormSection.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "Mandatory Evaluation Exception: " & Constants.vbCrLf & rstrExceptionText)
  End Sub

End Class

Public Class FieldRuleCrossFieldValidationEvaluationException
  Inherits System.Exception


  ''' <summary>
  ''' Takes no FormSection, so the message carries only the rule's CrossFieldValidation expression
  ''' and the rule's XML.
  ''' </summary>
  Public Sub New(rzFieldRule As FieldRule, rstrDetails As String, rstrExceptionText As String)

    MyBase.New("Exception whilst performing Cross-Field validation. Contact your Cimera administrator." & Constants.vbCrLf & _
                "Field ID: " & rzFieldRule.FieldID & Constants.vbCrLf & _
                "Cross Field Validation Expression: " & rzFieldRule.CrossFieldValidation & Constants.vbCrLf & _
                rstrDetails & Constants.vbCrLf & _
                "Field Rule:" & Constants.vbCrLf & rzFieldRule.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "Cross Field Evaluation Exception: " & Constants.vbCrLf & rstrExceptionText)
  End Sub

End Class

Public Class FieldRuleSimpleValidationEvaluationException
  Inherits System.Exception


  ''' <summary>
  ''' Mirrors the cross-field exception but reports the SimpleValidation expression instead.
  ''' </summary>
  Public Sub New(rzFieldRule As FieldRule, rstrDetails As String, rstrExceptionText As String)

    MyBase.New("Exception whilst performing Simple Field validation. Contact your Cimera administrator." & Constants.vbCrLf & _
                "Field ID: " & rzFieldRule.FieldID & Constants.vbCrLf & _
                "Simple Validation Expression: " & rzFieldRule.SimpleValidation & Constants.vbCrLf & _
                rstrDetails & Constants.vbCrLf & _
                "Field Rule:" & Constants.vbCrLf & rzFieldRule.GetXMLFormattedString & Constants.vbCrLf & Constants.vbCrLf & _
                "Simple Field Evaluation Exception: " & Constants.vbCrLf & rstrExceptionText)
  End Sub

End Class

Public Class InvalidFieldReferenceException
  Inherits System.Exception

  ''' <summary>
  ''' The caller's message is passed to the base unchanged, with no field or section context added.
  ''' </summary>
  Public Sub New(rMsg As String)
    MyBase.New(rMsg)
  End Sub

End Class

#End Region

Public Class FieldRuleCollection : Inherits XMLSerializableKeyedCollectionBase

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Round-trips through SerializeObject and the SerializedObject constructor, so the copy holds
  ''' FieldRule objects built by the deserialising constructor rather than the same instances.
  ''' </summary>
  Public Function Clone() As FieldRuleCollection
    Return New FieldRuleCollection(Me.SerializeObject)
  End Function

  Public Sub New(rzSO As SerializedObject)
    'Deserialise an object'
    MyBase.New(rzSO)
  End Sub

  Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
    MyBase.New(rzXMLSerializedObject)
  End Sub

  ''' <summary>
  ''' Each serialized member becomes a FieldRule and goes through Add, so deserialised rules are
  ''' keyed by FieldID just like rules added directly.
  ''' </summary>
  Protected Overrides Sub NewMember(rzSO As SerializedObject)
    Me.Add(New FieldRule(rzSO))
  End Sub

  Protected Overrides Sub NewMember(rzXMLSerializedObject As XMLSerializedObject)
    Me.Add(New FieldRule(rzXMLSerializedObject))
  End Sub

  ''' <summary>
  ''' The key is the rule's FieldID, which is what the string indexer looks up later.
  ''' </summary>
  Public Overloads Sub Add(rzFieldRule As FieldRule)
    Me.AddItem(rzFieldRule, rzFieldRule.FieldID)
  End Sub

  ''' <summary>
  ''' Uses the same FieldID key as Add, but goes through the base's AddReplaceItem.
  ''' </summary>
  Public Overloads Sub AddReplace(rzFieldRule As FieldRule)
    Me.AddReplaceItem(rzFieldRule, rzFieldRule.FieldID)
  End Sub

  ''' <summary>
  ''' rintIndex is passed to AddItemAfter together with the FieldID key, so position and key are set
  ''' in one call.
  ''' </summary>
  Public Overloads Sub AddAfter(rzFieldRule As FieldRule, rintIndex As Integer)
    Me.AddItemAfter(rzFieldRule, rzFieldRule.FieldID, rintIndex)
  End Sub

  ''' <summary>
  ''' Each rule receives this whole collection as well as the field definitions, so its check can
  ''' look at sibling rules. All rules write into the same rzCacheMsgs, in enumeration order.
  ''' </summary>
  Public Sub CacheValidation(rzCache As CacheBase, rzFieldDefs As FieldDefCollection, rstrHostObjectID As String, rzCacheMsgs As CacheValidationMessages)
    For Each rzFieldRule As FieldRule In Me
      rzFieldRule.CacheValidation(rzCache, Me, rzFieldDefs, rstrHostObjectID, rzCacheMsgs)
    Next
  End Sub

  'Indexers'

  ''' <summary>
  ''' The members as the base collection holds them, by 1-based index or by field id.
  ''' </summary>
  Private ReadOnly Property Members(rintIndex As Int32) As Object
    Get
      Return MyBase.Item(rintIndex)
    End Get
  End Property

  Private ReadOnly Property Members(rstrFieldID As String) As Object
    Get
      Return MyBase.Item(rstrFieldID)
    End Get
  End Property

  Default Public Overloads ReadOnly Property Item(rintIndex As Int32) As FieldRule
    Get
      ' The CType cast throws InvalidCastException if the base holds a member that is not a
      ' FieldRule.
      Return CType(Me.Members(rintIndex), FieldRule)
    End Get
  End Property

  Default Public Overloads ReadOnly Property Item(rstrFieldID As String) As FieldRule
    Get
      ' Looks up by the FieldID key that Add, AddReplace and AddAfter store.
      Return CType(Me.Members(rstrFieldID), FieldRule)
    End Get
  End Property

End Class
